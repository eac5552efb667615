' Stand-in for DevExpress.XtraBars (BarManager, bars, bar items and popup menu of the DevExpress
' WinForms controls): the main-menu bar is shown as a ToolStrip, the status bar as a StatusStrip and
' a popup menu as a ContextMenuStrip.
Namespace DevExpress.XtraBars

    ''' <summary>
    ''' Only Default and Right are defined here; the DevExpress enumeration also has Left.
    ''' </summary>
    Public Enum BarItemLinkAlignment
        [Default]
        Right
    End Enum

    ''' <summary>
    ''' Only Always and Never are defined here; DevExpress also has OnlyInCustomizing and
    ''' OnlyInRuntime.
    ''' </summary>
    Public Enum BarItemVisibility
        Always
        Never
    End Enum

    ''' <summary>
    ''' Only Top and Bottom are defined here; the DevExpress enumeration also has None, Left, Right
    ''' and Standalone.
    ''' </summary>
    Public Enum BarDockStyle
        Top
        Bottom
    End Enum

    Public Enum BarCanDockStyle
        All
        Bottom
    End Enum

    Public Class ItemClickEventArgs
        Inherits EventArgs
        Public ReadOnly Property Item As BarItem
        Public Sub New(item As BarItem)
            Me.Item = item
        End Sub
    End Class

    Public Delegate Sub ItemClickEventHandler(sender As Object, e As ItemClickEventArgs)

    ''' <summary>A command of a bar or popup menu; each place that shows it is a ToolStripItem.</summary>
    Public MustInherit Class BarItem
        Inherits Component

        Private mCaption As String = ""
        Private mGlyph As Image
        Private mAlignment As BarItemLinkAlignment = BarItemLinkAlignment.Default
        Private mVisibility As BarItemVisibility = BarItemVisibility.Always
        Friend ReadOnly Links As New List(Of ToolStripItem)

        Public Property Id As Integer
        Public Property Name As String = ""
        Public Property Tag As Object
        Public Property Manager As BarManager

        Public Event ItemClick As ItemClickEventHandler

        Public Property Caption As String
            Get
                Return mCaption
            End Get
            Set(value As String)
                mCaption = value
                UpdateLinks()
            End Set
        End Property

        Public Property Glyph As Image
            Get
                Return mGlyph
            End Get
            Set(value As Image)
                mGlyph = value
                UpdateLinks()
            End Set
        End Property

        Public Property Alignment As BarItemLinkAlignment
            Get
                Return mAlignment
            End Get
            Set(value As BarItemLinkAlignment)
                mAlignment = value
                UpdateLinks()
            End Set
        End Property

        Public Property Visibility As BarItemVisibility
            Get
                Return mVisibility
            End Get
            Set(value As BarItemVisibility)
                mVisibility = value
                UpdateLinks()
            End Set
        End Property

        Friend Overridable Sub UpdateLink(tsi As ToolStripItem)
            tsi.Text = mCaption
            ' A status-bar link gets no image here, so a Glyph set on a status bar item is never
            ' shown, whereas DevExpress draws the Glyph of a static item in the status bar.
            If Not TypeOf tsi Is ToolStripStatusLabel Then tsi.Image = mGlyph
            tsi.Alignment = If(mAlignment = BarItemLinkAlignment.Right, ToolStripItemAlignment.Right, ToolStripItemAlignment.Left)
            tsi.Available = mVisibility <> BarItemVisibility.Never
        End Sub

        Friend Sub UpdateLinks()
            For Each tsi As ToolStripItem In Links
                UpdateLink(tsi)
            Next
        End Sub

        ''' <summary>Makes the ToolStripItem that shows this item in a bar, status bar or menu.</summary>
        Friend Overridable Function CreateLink(kind As String) As ToolStripItem
            Dim tsi As ToolStripItem
            If kind = "menu" Then
                tsi = New ToolStripMenuItem()
            Else
                tsi = New ToolStripButton()
                tsi.TextImageRelation = TextImageRelation.ImageBeforeText
                tsi.ImageScaling = ToolStripItemImageScaling.None
            End If
            AddHandler tsi.Click, Sub() OnClick()
            Links.Add(tsi)
            UpdateLink(tsi)
            Return tsi
        End Function

        Friend Sub RemoveLinks()
            For Each tsi As ToolStripItem In Links.ToArray()
                If tsi.Owner IsNot Nothing Then tsi.Owner.Items.Remove(tsi)
                tsi.Dispose()
            Next
            Links.Clear()
        End Sub

        ''' <summary>Does what a click on the item does.</summary>
        Public Sub PerformClick()
            OnClick()
        End Sub

        Friend Overridable Sub OnClick()
            Dim e As New ItemClickEventArgs(Me)
            RaiseEvent ItemClick(Me, e)
            If Manager IsNot Nothing Then Manager.OnItemClick(e)
        End Sub
    End Class

    Public Class BarButtonItem
        Inherits BarItem
    End Class

    ''' <summary>A toggle: a click flips Checked, which raises CheckedChanged, then ItemClick.</summary>
    Public Class BarCheckItem
        Inherits BarItem

        Private mChecked As Boolean
        Public Event CheckedChanged As ItemClickEventHandler

        Public Property Checked As Boolean
            Get
                Return mChecked
            End Get
            Set(value As Boolean)
                If mChecked = value Then Exit Property
                mChecked = value
                UpdateLinks()
                RaiseEvent CheckedChanged(Me, New ItemClickEventArgs(Me))
            End Set
        End Property

        Public Property BindableChecked As Boolean
            Get
                Return Checked
            End Get
            Set(value As Boolean)
                Checked = value
            End Set
        End Property

        Friend Overrides Sub UpdateLink(tsi As ToolStripItem)
            MyBase.UpdateLink(tsi)
            If TypeOf tsi Is ToolStripButton Then DirectCast(tsi, ToolStripButton).Checked = mChecked
            If TypeOf tsi Is ToolStripMenuItem Then DirectCast(tsi, ToolStripMenuItem).Checked = mChecked
        End Sub

        Friend Overrides Sub OnClick()
            Checked = Not Checked
            MyBase.OnClick()
        End Sub
    End Class

    ''' <summary>A text shown in a bar (the status bar's caption).</summary>
    Public Class BarStaticItem
        Inherits BarItem

        Private mTextAlignment As StringAlignment = StringAlignment.Near

        Public Property TextAlignment As StringAlignment
            Get
                Return mTextAlignment
            End Get
            Set(value As StringAlignment)
                mTextAlignment = value
                UpdateLinks()
            End Set
        End Property

        Friend Overrides Function CreateLink(kind As String) As ToolStripItem
            If kind = "menu" Then Return MyBase.CreateLink(kind)
            Dim tsi As ToolStripItem
            If kind = "status" Then
                tsi = New ToolStripStatusLabel() With {.Spring = True}
            Else
                tsi = New ToolStripLabel()
            End If
            ' No Click handler is attached to a status or bar link, so clicking the caption raises
            ' no ItemClick, unlike a DevExpress BarStaticItem, whose links raise ItemClick when
            ' clicked.
            Links.Add(tsi)
            UpdateLink(tsi)
            Return tsi
        End Function

        Friend Overrides Sub UpdateLink(tsi As ToolStripItem)
            MyBase.UpdateLink(tsi)
            Select Case mTextAlignment
                Case StringAlignment.Near : tsi.TextAlign = ContentAlignment.MiddleLeft
                Case StringAlignment.Center : tsi.TextAlign = ContentAlignment.MiddleCenter
                Case Else : tsi.TextAlign = ContentAlignment.MiddleRight
            End Select
        End Sub
    End Class

    Public Class LinkPersistInfo
        Public ReadOnly Property Item As BarItem
        Public ReadOnly Property BeginGroup As Boolean
        Public Sub New(item As BarItem)
            Me.New(item, False)
        End Sub
        Public Sub New(item As BarItem, beginGroup As Boolean)
            Me.Item = item
            Me.BeginGroup = beginGroup
        End Sub
    End Class

    ''' <summary>
    ''' BuildBar reads only MinHeight of these; the rest have no effect here, whereas DevExpress
    ''' uses them for the bar's border, close button, customization and row layout.
    ''' </summary>
    Public Class BarOptions
        Public Property AllowQuickCustomization As Boolean = True
        Public Property DisableClose As Boolean
        Public Property DisableCustomization As Boolean
        Public Property DrawBorder As Boolean = True
        Public Property DrawDragBorder As Boolean = True
        Public Property MinHeight As Integer
        Public Property MultiLine As Boolean
        Public Property UseWholeRow As Boolean
    End Class

    Public Class Bar
        Public Property BarName As String = ""
        Public Property Text As String = ""
        ''' <summary>
        ''' DockCol, DockRow and CanDockStyle are only stored: BuildBar docks a bar by StatusBar and
        ''' DockStyle alone, and its strip has a hidden grip, so it can't be dragged, floated or
        ''' redocked as a DevExpress bar can.
        ''' </summary>
        Public Property DockCol As Integer
        Public Property DockRow As Integer
        Public Property DockStyle As BarDockStyle = BarDockStyle.Top
        Public Property CanDockStyle As BarCanDockStyle = BarCanDockStyle.All
        Public ReadOnly Property LinksPersistInfo As New List(Of LinkPersistInfo)
        Public ReadOnly Property OptionsBar As New BarOptions
        Public Property Manager As BarManager
        ''' <summary>The ToolStrip (StatusStrip for a bottom bar) that shows the bar.</summary>
        Friend Strip As ToolStrip
    End Class

    ''' <summary>The area of the form where bars dock.</summary>
    Public Class BarDockControl
        Inherits Control
    End Class

    Public Class BarManagerProperties
        Public Property AllowLinkLighting As Boolean = True
        Public Property DefaultGlyphSize As Size = New Size(16, 16)
        Public Property DefaultLargeGlyphSize As Size = New Size(32, 32)
    End Class

    Public Class BarAndDockingController
        Inherits Component
        Implements ISupportInitialize

        ''' <summary>
        ''' The controller's LookAndFeel and PropertiesBar are kept but never applied to any bar or
        ''' item here, while DevExpress applies them to the bars it controls.
        ''' </summary>
        Public ReadOnly Property LookAndFeel As New DevExpress.LookAndFeel.UserLookAndFeel
        Public ReadOnly Property PropertiesBar As New BarManagerProperties

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub
        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class BarManagerItems
        Private ReadOnly mManager As BarManager
        Private ReadOnly mItems As New List(Of BarItem)

        Friend Sub New(manager As BarManager)
            mManager = manager
        End Sub

        Default Public ReadOnly Property Item(index As Integer) As BarItem
            Get
                Return mItems(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Public Sub Add(item As BarItem)
            item.Manager = mManager
            mItems.Add(item)
        End Sub

        Public Sub AddRange(items As BarItem())
            For Each it As BarItem In items
                Add(it)
            Next
        End Sub

        Public Function CreateButton(caption As String) As BarButtonItem
            Dim bt As New BarButtonItem With {.Caption = caption, .Id = mManager.MaxItemId}
            mManager.MaxItemId += 1
            Add(bt)
            Return bt
        End Function

        ''' <summary>Removes the item from the manager and from every bar and menu that shows it.</summary>
        Public Sub Remove(item As BarItem)
            mItems.Remove(item)
            mManager.Unlink(item)
        End Sub
    End Class

    ''' <summary>Owns the bars and items of a form and builds their strips when initialization ends.</summary>
    Public Class BarManager
        Inherits Component
        Implements ISupportInitialize

        Public ReadOnly Property Bars As New List(Of Bar)
        Public ReadOnly Property DockControls As New List(Of BarDockControl)
        Public ReadOnly Property Items As BarManagerItems
        Public Property Controller As BarAndDockingController
        Public Property Form As Control
        Public Property MainMenu As Bar
        Public Property StatusBar As Bar
        Public Property MaxItemId As Integer
        Friend ReadOnly PopupMenus As New List(Of PopupMenu)

        Public Event ItemClick As ItemClickEventHandler

        Public Sub New(container As IContainer)
            Items = New BarManagerItems(Me)
            container.Add(Me)
        End Sub

        Friend Sub OnItemClick(e As ItemClickEventArgs)
            RaiseEvent ItemClick(Me, e)
        End Sub

        Friend Sub Unlink(item As BarItem)
            For Each b As Bar In Bars
                b.LinksPersistInfo.RemoveAll(Function(l) l.Item Is item)
            Next
            For Each pm As PopupMenu In PopupMenus
                pm.Links.Remove(item)
            Next
            item.RemoveLinks()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        ''' <summary>
        ''' Strips are built only here and only when Form is set, so a bar added to Bars after
        ''' EndInit gets no strip, unlike a bar added to a DevExpress BarManager at run time.
        ''' </summary>
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            If Form Is Nothing Then Exit Sub
            For Each b As Bar In Bars
                If b.Strip Is Nothing Then BuildBar(b)
            Next
        End Sub

        Private Sub BuildBar(b As Bar)
            b.Manager = Me
            Dim isStatus As Boolean = b Is StatusBar OrElse b.DockStyle = BarDockStyle.Bottom
            Dim ts As ToolStrip
            If isStatus Then
                ts = New StatusStrip() With {.SizingGrip = False}
            Else
                ts = New ToolStrip() With {.GripStyle = ToolStripGripStyle.Hidden, .CanOverflow = True}
                If b.OptionsBar.MinHeight > 0 Then ts.MinimumSize = New Size(0, b.OptionsBar.MinHeight)
            End If
            ts.Name = b.BarName
            ts.Text = b.Text
            ' A ToolStrip lays right-aligned items out from the right edge, so they go in reversed to
            ' keep the bar's left-to-right order.
            Dim rightItems As New List(Of ToolStripItem)
            For Each l As LinkPersistInfo In b.LinksPersistInfo
                Dim tsi As ToolStripItem = l.Item.CreateLink(If(isStatus, "status", "bar"))
                Dim target As System.Collections.IList = If(l.Item.Alignment = BarItemLinkAlignment.Right, rightItems, ts.Items)
                If l.BeginGroup Then target.Add(New ToolStripSeparator() With {.Alignment = tsi.Alignment})
                target.Add(tsi)
            Next
            rightItems.Reverse()
            ts.Items.AddRange(rightItems.ToArray())
            b.Strip = ts
            Dim dockWanted As DockStyle = If(isStatus, DockStyle.Bottom, DockStyle.Top)
            Dim host As BarDockControl = DockControls.FirstOrDefault(Function(d) d.Dock = dockWanted)
            If host IsNot Nothing Then
                ts.Dock = DockStyle.Fill
                host.Controls.Add(ts)
                host.Height = Math.Max(ts.PreferredSize.Height, If(isStatus, 0, b.OptionsBar.MinHeight))
            Else
                ts.Dock = dockWanted
                Form.Controls.Add(ts)
            End If
        End Sub
    End Class

    ''' <summary>A context menu of bar items, shown as a ContextMenuStrip.</summary>
    Public Class PopupMenu
        Inherits Component
        Implements ISupportInitialize

        Private mManager As BarManager
        Private mStrip As ContextMenuStrip
        Friend ReadOnly Links As New List(Of BarItem)
        Private ReadOnly mShown As New List(Of KeyValuePair(Of BarItem, ToolStripItem))
        Public Property Name As String = ""

        Public Sub New(container As IContainer)
            container.Add(Me)
        End Sub

        Public Property Manager As BarManager
            Get
                Return mManager
            End Get
            Set(value As BarManager)
                If mManager IsNot Nothing Then mManager.PopupMenus.Remove(Me)
                mManager = value
                If value IsNot Nothing Then value.PopupMenus.Add(Me)
            End Set
        End Property

        Public Sub AddItems(items As BarItem())
            Links.AddRange(items)
        End Sub

        ''' <summary>Shows the menu at a screen position; a click on an entry raises its ItemClick.</summary>
        Public Sub ShowPopup(position As Point)
            ' The entries of the previous showing are dropped from their items.
            For Each pair As KeyValuePair(Of BarItem, ToolStripItem) In mShown
                pair.Key.Links.Remove(pair.Value)
            Next
            mShown.Clear()
            If mStrip IsNot Nothing Then mStrip.Dispose()
            mStrip = New ContextMenuStrip()
            For Each it As BarItem In Links
                Dim tsi As ToolStripItem = it.CreateLink("menu")
                mShown.Add(New KeyValuePair(Of BarItem, ToolStripItem)(it, tsi))
                mStrip.Items.Add(tsi)
            Next
            mStrip.Show(position)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
