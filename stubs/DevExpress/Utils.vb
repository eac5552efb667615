' Stand-in for DevExpress.Utils (appearance, format and image-collection helpers of the DevExpress
' WinForms controls), built on System.Windows.Forms and System.Drawing.
Namespace DevExpress.Utils

    Public Enum DefaultBoolean
        [True]
        [False]
        [Default]
    End Enum

    Public Enum FormatType
        None
        DateTime
    End Enum

    Public Class FormatInfo
        Public Property FormatString As String = ""
        Public Property FormatType As FormatType = FormatType.None
    End Class

    Public Class AppearanceOptions
        Public Property UseBackColor As Boolean
        Public Property UseFont As Boolean
        Public Property UseForeColor As Boolean
    End Class

    ''' <summary>Colours and font of a control part; Changed tells the owner to apply them.</summary>
    Public Class AppearanceObject
        Private mBack As Color = Color.Empty
        Private mFore As Color = Color.Empty
        Private mFont As Font
        Public ReadOnly Property Options As New AppearanceOptions
        Public Event Changed As EventHandler

        Public Property BackColor As Color
            Get
                Return mBack
            End Get
            Set(value As Color)
                mBack = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return mFore
            End Get
            Set(value As Color)
                mFore = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property Font As Font
            Get
                Return mFont
            End Get
            Set(value As Font)
                mFont = value
                RaiseEvent Changed(Me, EventArgs.Empty)
            End Set
        End Property

        ''' <summary>Puts the colours and font that are set on a control.</summary>
        Public Sub ApplyTo(c As Control)
            If mBack <> Color.Empty Then c.BackColor = mBack
            If mFore <> Color.Empty Then c.ForeColor = mFore
            If mFont IsNot Nothing Then c.Font = mFont
        End Sub
    End Class

    ''' <summary>Mouse arguments of the DevExpress controls' mouse events.</summary>
    Public Class DXMouseEventArgs
        Inherits MouseEventArgs
        Public Sub New(e As MouseEventArgs)
            MyBase.New(e.Button, e.Clicks, e.X, e.Y, e.Delta)
        End Sub
    End Class

    ''' <summary>Images of an ImageCollection, by index, with a key name each.</summary>
    Public Class ImageCollectionImages
        Private ReadOnly mImages As New List(Of Image)
        Private ReadOnly mKeys As New List(Of String)

        Default Public ReadOnly Property Item(index As Integer) As Image
            Get
                Return mImages(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return mImages.Count
            End Get
        End Property

        Public Sub Add(img As Image)
            mImages.Add(img)
            mKeys.Add("")
        End Sub

        Public Sub Clear()
            mImages.Clear()
            mKeys.Clear()
        End Sub

        Public Sub SetKeyName(index As Integer, name As String)
            mKeys(index) = name
        End Sub
    End Class

    ''' <summary>A list of images, filled from the designer's ImageStream.</summary>
    Public Class ImageCollection
        Inherits Component
        Implements ISupportInitialize

        Public ReadOnly Property Images As New ImageCollectionImages
        Private mStream As ImageCollectionStreamer

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Property ImageStream As ImageCollectionStreamer
            Get
                Return mStream
            End Get
            Set(value As ImageCollectionStreamer)
                mStream = value
                Images.Clear()
                If value IsNot Nothing Then
                    For Each img As Image In value.Images
                        Images.Add(img)
                    Next
                End If
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>
    ''' The images of an ImageCollection as stored in a .resx: a sequence of PNG images, each preceded by
    ''' its length as a 4-byte little-endian Int32.
    ''' </summary>
    <TypeConverter(GetType(ImageCollectionStreamerConverter))>
    Public Class ImageCollectionStreamer
        Public ReadOnly Property Images As New List(Of Image)

        Public Sub New()
        End Sub

        Public Sub New(data As Byte())
            Dim pos As Integer = 0
            While pos + 4 <= data.Length
                Dim len As Integer = BitConverter.ToInt32(data, pos)
                pos += 4
                Using ms As New IO.MemoryStream(data, pos, len)
                    ' A copy, so the image no longer needs the stream.
                    Images.Add(New Bitmap(Image.FromStream(ms)))
                End Using
                pos += len
            End While
        End Sub
    End Class

    Public Class ImageCollectionStreamerConverter
        Inherits TypeConverter

        Public Overrides Function CanConvertFrom(context As ITypeDescriptorContext, sourceType As Type) As Boolean
            Return sourceType Is GetType(Byte()) OrElse MyBase.CanConvertFrom(context, sourceType)
        End Function

        Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As Globalization.CultureInfo, value As Object) As Object
            If TypeOf value Is Byte() Then Return New ImageCollectionStreamer(DirectCast(value, Byte()))
            Return MyBase.ConvertFrom(context, culture, value)
        End Function
    End Class

End Namespace

Namespace DevExpress.LookAndFeel

    Public Enum LookAndFeelStyle
        Skin
        UltraFlat
    End Enum

    ''' <summary>Skin settings are accepted and kept; no skin engine draws them.</summary>
    Public Class UserLookAndFeel
        Public Property SkinName As String = ""
        Public Property Style As LookAndFeelStyle = LookAndFeelStyle.Skin
        Public Property UseDefaultLookAndFeel As Boolean = True
    End Class

End Namespace

Namespace DevExpress.Skins
    Public Class SkinManager
        ''' <summary>Form skins are accepted; the stand-in draws plain WinForms forms.</summary>
        Public Shared Sub EnableFormSkins()
        End Sub
    End Class
End Namespace

Namespace DevExpress.UserSkins
    Public Class BonusSkins
        ''' <summary>Extra skins are accepted; the stand-in has no skin engine.</summary>
        Public Shared Sub Register()
        End Sub
    End Class
End Namespace
