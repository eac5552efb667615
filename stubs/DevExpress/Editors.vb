' Stand-in for DevExpress.XtraEditors (XtraForm, MemoEdit, SimpleButton and the repository editors
' that the grid columns use), built on System.Windows.Forms.
Namespace DevExpress.XtraEditors

    ''' <summary>
    ''' Only Default, MiddleCenter and MiddleRight are defined here; DevExpress has the other top,
    ''' middle and bottom positions too.
    ''' </summary>
    Public Enum ImageLocation
        [Default]
        MiddleCenter
        MiddleRight
    End Enum

    ''' <summary>A Form; skin settings are kept but not drawn.</summary>
    Public Class XtraForm
        Inherits Form
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
    End Class

    ''' <summary>A multi-line scrollable text box whose Properties set read-only, colours and font.</summary>
    Public Class MemoEdit
        Inherits TextBox

        Public ReadOnly Property Properties As Repository.RepositoryItemMemoEdit

        Public Sub New()
            Multiline = True
            AcceptsReturn = True
            AcceptsTab = True
            ScrollBars = ScrollBars.Vertical
            WordWrap = True
            Properties = New Repository.RepositoryItemMemoEdit()
            AddHandler Properties.Changed, AddressOf ApplyProperties
        End Sub

        Private Sub ApplyProperties(sender As Object, e As EventArgs)
            MyBase.ReadOnly = Properties.ReadOnly
            Properties.Appearance.ApplyTo(Me)
            MyBase.BorderStyle = If(Properties.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.Flat,
                                    System.Windows.Forms.BorderStyle.FixedSingle, System.Windows.Forms.BorderStyle.Fixed3D)
        End Sub
    End Class

    ''' <summary>A Button with the DevExpress appearance and image placement properties.</summary>
    Public Class SimpleButton
        Inherits Button

        Public ReadOnly Property Appearance As New DevExpress.Utils.AppearanceObject
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        Private mImageLocation As ImageLocation = ImageLocation.Default

        Public Sub New()
            AddHandler Appearance.Changed, Sub() Appearance.ApplyTo(Me)
        End Sub

        Public Property AllowFocus As Boolean
            Get
                Return GetStyle(ControlStyles.Selectable)
            End Get
            Set(value As Boolean)
                SetStyle(ControlStyles.Selectable, value)
            End Set
        End Property

        Public Property ImageLocation As ImageLocation
            Get
                Return mImageLocation
            End Get
            Set(value As ImageLocation)
                mImageLocation = value
                Select Case value
                    Case ImageLocation.MiddleCenter : ImageAlign = ContentAlignment.MiddleCenter
                    Case ImageLocation.MiddleRight : ImageAlign = ContentAlignment.MiddleRight
                    Case Else : ImageAlign = ContentAlignment.MiddleLeft
                End Select
            End Set
        End Property
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Controls

    Public Enum ButtonPredefines
        Combo
    End Enum

    Public Enum TextEditStyles
        Standard
        DisableTextEditor
    End Enum

    Public Enum BorderStyles
        [Default]
        Flat
    End Enum

    Public Class EditorButton
        Public Property Kind As ButtonPredefines
        Public Sub New(kind As ButtonPredefines)
            Me.Kind = kind
        End Sub
    End Class

    ''' <summary>An entry of an image combo box: the text shown, the value stored, the image index.</summary>
    Public Class ImageComboBoxItem
        Public Property Description As String = ""
        Public Property Value As Object
        Public Property ImageIndex As Integer = -1
        Public Overrides Function ToString() As String
            Return Description
        End Function
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Mask
    Public Class MaskProperties
        ''' <summary>
        ''' EditMask is stored but never applied to an editor or grid cell here, so typed text is
        ''' not masked, unlike the DevExpress text editor.
        ''' </summary>
        Public Property EditMask As String = ""
    End Class
End Namespace

Namespace DevExpress.XtraEditors.Repository

    ''' <summary>Settings of an editor; the grid builds its column editor from them.</summary>
    Public Class RepositoryItem
        Inherits Component
        Implements ISupportInitialize

        Private mReadOnly As Boolean
        Private mBorderStyle As Controls.BorderStyles = Controls.BorderStyles.Default
        Public Property AutoHeight As Boolean = True
        Public Property Name As String = ""
        Public ReadOnly Property Appearance As New DevExpress.Utils.AppearanceObject
        Public Event Changed As EventHandler

        Public Sub New()
            AddHandler Appearance.Changed, Sub() OnChanged()
        End Sub

        Public Property [ReadOnly] As Boolean
            Get
                Return mReadOnly
            End Get
            Set(value As Boolean)
                mReadOnly = value
                OnChanged()
            End Set
        End Property

        Public Property BorderStyle As Controls.BorderStyles
            Get
                Return mBorderStyle
            End Get
            Set(value As Controls.BorderStyles)
                mBorderStyle = value
                OnChanged()
            End Set
        End Property

        Protected Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            OnChanged()
        End Sub
    End Class

    Public Class RepositoryItemTextEdit
        Inherits RepositoryItem
        Public ReadOnly Property Mask As New DevExpress.XtraEditors.Mask.MaskProperties
        Public ReadOnly Property DisplayFormat As New DevExpress.Utils.FormatInfo
        Public ReadOnly Property EditFormat As New DevExpress.Utils.FormatInfo
    End Class

    Public Class RepositoryItemMemoEdit
        Inherits RepositoryItemTextEdit
    End Class

    Public Class RepositoryItemButtonEdit
        Inherits RepositoryItemTextEdit
        Public ReadOnly Property Buttons As New List(Of Controls.EditorButton)
        ''' <summary>
        ''' TextEditStyle and Buttons are only stored: DisableTextEditor doesn't stop typing in a
        ''' grid cell here as it does in DevExpress.
        ''' </summary>
        Public Property TextEditStyle As Controls.TextEditStyles = Controls.TextEditStyles.Standard
    End Class

    ''' <summary>A drop-down list of Items.</summary>
    Public Class RepositoryItemComboBox
        Inherits RepositoryItemButtonEdit
        Public ReadOnly Property Items As New List(Of Object)
    End Class

    ''' <summary>A drop-down of ImageComboBoxItem entries, drawn with the images of SmallImages.</summary>
    Public Class RepositoryItemImageComboBox
        Inherits RepositoryItemButtonEdit
        Public ReadOnly Property Items As New List(Of Controls.ImageComboBoxItem)
        Public Property SmallImages As Object
        Public Property LargeImages As Object

        ''' <summary>The image of the entry at index, from the ImageCollection set as SmallImages.</summary>
        Friend Function GetImage(imageIndex As Integer) As Image
            ' Only an ImageCollection yields images; an ImageList set as SmallImages, which
            ' DevExpress also accepts, gives Nothing here.
            Dim ic As DevExpress.Utils.ImageCollection = TryCast(SmallImages, DevExpress.Utils.ImageCollection)
            If ic Is Nothing OrElse imageIndex < 0 OrElse imageIndex >= ic.Images.Count Then Return Nothing
            Return ic.Images(imageIndex)
        End Function
    End Class

    Public Class RepositoryItemTimeEdit
        Inherits RepositoryItemButtonEdit
    End Class

    ''' <summary>Date and time editing.</summary>
    Public Class RepositoryItemDateEdit
        Inherits RepositoryItemButtonEdit
        Public Property AllowNullInput As DevExpress.Utils.DefaultBoolean = DevExpress.Utils.DefaultBoolean.Default
        Public Property CalendarTimeEditing As DevExpress.Utils.DefaultBoolean = DevExpress.Utils.DefaultBoolean.Default
        Public ReadOnly Property CalendarTimeProperties As New RepositoryItemTimeEdit
    End Class

    ''' <summary>Numbers between MinValue and MaxValue; whole numbers unless IsFloatValue.</summary>
    Public Class RepositoryItemSpinEdit
        Inherits RepositoryItemButtonEdit
        Public Property IsFloatValue As Boolean = True
        Public Property MinValue As Decimal
        Public Property MaxValue As Decimal
    End Class

End Namespace
