' Stand-in for DevExpress.XtraGrid (GridControl, GridView, GridColumn of the DevExpress WinForms
' grid): the GridControl hosts a DataGridView that shows the DataSource through the view's columns.

Namespace DevExpress.XtraGrid

    Public Class GridControl
        Inherits Control
        Implements ISupportInitialize

        Friend ReadOnly Grid As New DataGridView
        Private mMainView As BaseView
        Private mDataSource As Object
        Public ReadOnly Property RepositoryItems As New List(Of RepositoryItem)
        Public ReadOnly Property ViewCollection As New List(Of BaseView)
        Public Property MenuManager As Object

        Public Sub New()
            Grid.Dock = DockStyle.Fill
            Controls.Add(Grid)
        End Sub

        Public Property MainView As BaseView
            Get
                Return mMainView
            End Get
            Set(value As BaseView)
                mMainView = value
                If value IsNot Nothing Then value.GridControl = Me
            End Set
        End Property

        ''' <summary>The data shown (a DataTable); the main view rebuilds its columns for it.</summary>
        Public Property DataSource As Object
            Get
                Return mDataSource
            End Get
            Set(value As Object)
                mDataSource = value
                If mMainView IsNot Nothing Then mMainView.Bind()
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Columns

    Public Class OptionsColumn
        Public Property AllowEdit As Boolean = True
        Public Property FixedWidth As Boolean
    End Class

    Public Class GridColumn
        Inherits Component
        Public Property Caption As String = ""
        Public Property FieldName As String = ""
        Public Property Name As String = ""
        Public Property ColumnEdit As RepositoryItem
        Public Property Visible As Boolean
        Public Property VisibleIndex As Integer = -1
        Public Property Width As Integer = 75
        Public ReadOnly Property OptionsColumn As New OptionsColumn
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Base

    Public Class CellValueChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Value As Object
        Public Sub New(rowHandle As Integer, column As GridColumn, value As Object)
            Me.RowHandle = rowHandle
            Me.Column = column
            Me.Value = value
        End Sub
    End Class

    Public Delegate Sub CellValueChangedEventHandler(sender As Object, e As CellValueChangedEventArgs)

    Public MustInherit Class BaseView
        Inherits Component
        Implements ISupportInitialize

        Public Property Name As String = ""
        Public Overridable Property GridControl As GridControl
        Friend MustOverride Sub Bind()

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Grid.ViewInfo

    Public Class GridHitInfo
        Public Property RowHandle As Integer = GridView.InvalidRowHandle
        Public Property Column As GridColumn
        Public ReadOnly Property InRowCell As Boolean
            Get
                Return Column IsNot Nothing AndAlso RowHandle >= 0
            End Get
        End Property
    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Grid

    Public Class GridViewAppearances
        Public ReadOnly Property HeaderPanel As New DevExpress.Utils.AppearanceObject
    End Class

    ''' <summary>
    ''' AllowFilter and AllowGroup, like ShowGroupPanel and every GridOptionsMenu flag, are never
    ''' read by Bind, so no filtering, grouping, group panel or column menu appears, unlike the
    ''' DevExpress grid.
    ''' </summary>
    Public Class GridOptionsCustomization
        Public Property AllowColumnMoving As Boolean = True
        Public Property AllowColumnResizing As Boolean = True
        Public Property AllowFilter As Boolean = True
        Public Property AllowGroup As Boolean = True
        Public Property AllowSort As Boolean = True
    End Class

    Public Class GridOptionsMenu
        Public Property EnableColumnMenu As Boolean = True
        Public Property EnableFooterMenu As Boolean = True
        Public Property EnableGroupPanelMenu As Boolean = True
    End Class

    Public Class GridOptionsView
        Public Property ShowGroupPanel As Boolean = True
    End Class

    ''' <summary>
    ''' Shows the rows of the grid's DataSource in its DataGridView, one column per visible GridColumn
    ''' (VisibleIndex order), with the column's repository editor. A row handle is the row's index.
    ''' </summary>
    Public Class GridView
        Inherits BaseView

        Public Const InvalidRowHandle As Integer = Integer.MinValue
        Public ReadOnly Property Appearance As New GridViewAppearances
        Public ReadOnly Property Columns As New List(Of GridColumn)
        Public ReadOnly Property OptionsCustomization As New GridOptionsCustomization
        Public ReadOnly Property OptionsMenu As New GridOptionsMenu
        Public ReadOnly Property OptionsView As New GridOptionsView
        Public Property ColumnPanelRowHeight As Integer = -1
        Public Property RowHeight As Integer = -1

        Public Event DoubleClick As EventHandler
        Public Event CellValueChanging As CellValueChangedEventHandler
        Public Event CellValueChanged As CellValueChangedEventHandler

        Private mGridControl As GridControl
        Private mUpdating As Integer
        Private mEditCell As New Point(-1, -1)
        Private mEditOld As Object
        Private mCombo As ComboBox

        Public Overrides Property GridControl As GridControl
            Get
                Return mGridControl
            End Get
            Set(value As GridControl)
                If mGridControl Is value Then Exit Property
                mGridControl = value
                If value Is Nothing Then Exit Property
                Dim g As DataGridView = value.Grid
                g.AutoGenerateColumns = False
                g.AllowUserToAddRows = False
                g.AllowUserToDeleteRows = False
                g.MultiSelect = False
                g.EditMode = DataGridViewEditMode.EditOnEnter
                g.BackgroundColor = Color.White
                AddHandler g.CellValueChanged, AddressOf Grid_CellValueChanged
                AddHandler g.EditingControlShowing, AddressOf Grid_EditingControlShowing
                AddHandler g.CellBeginEdit, Sub(s, e)
                                                mEditCell = New Point(e.ColumnIndex, e.RowIndex)
                                                mEditOld = g.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
                                            End Sub
                AddHandler g.CellPainting, AddressOf Grid_CellPainting
                AddHandler g.DataError, Sub(s, e) e.ThrowException = False
                AddHandler g.MouseDoubleClick, Sub(s, e) RaiseEvent DoubleClick(Me, New DevExpress.Utils.DXMouseEventArgs(e))
            End Set
        End Property

        Private ReadOnly Property Grid As DataGridView
            Get
                Return mGridControl?.Grid
            End Get
        End Property

        ''' <summary>Rebuilds the DataGridView columns from the visible GridColumns and binds the data.</summary>
        Friend Overrides Sub Bind()
            Dim g As DataGridView = Grid
            If g Is Nothing Then Exit Sub
            g.DataSource = Nothing
            g.Columns.Clear()
            ' Only the Font of HeaderPanel reaches the header cells; its other appearance settings
            ' have no effect here.
            If Appearance.HeaderPanel.Font IsNot Nothing Then g.ColumnHeadersDefaultCellStyle.Font = Appearance.HeaderPanel.Font
            If ColumnPanelRowHeight > 0 Then
                g.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
                g.ColumnHeadersHeight = ColumnPanelRowHeight
            End If
            If RowHeight > 0 Then g.RowTemplate.Height = RowHeight
            g.AllowUserToOrderColumns = OptionsCustomization.AllowColumnMoving
            g.AllowUserToResizeColumns = OptionsCustomization.AllowColumnResizing
            For Each gc As GridColumn In Columns.Where(Function(c) c.Visible AndAlso c.VisibleIndex >= 0).OrderBy(Function(c) c.VisibleIndex)
                Dim col As DataGridViewColumn = MakeColumn(gc)
                col.Tag = gc
                col.Name = gc.Name
                col.DataPropertyName = gc.FieldName
                col.HeaderText = gc.Caption
                col.ReadOnly = Not gc.OptionsColumn.AllowEdit
                col.SortMode = If(OptionsCustomization.AllowSort, DataGridViewColumnSortMode.Automatic, DataGridViewColumnSortMode.NotSortable)
                If gc.OptionsColumn.FixedWidth Then
                    col.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                    col.Width = gc.Width
                Else
                    ' Like the grid's automatic column width: the free columns share what is left.
                    col.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    col.MinimumWidth = 20
                    col.FillWeight = gc.Width
                End If
                g.Columns.Add(col)
            Next
            g.DataSource = mGridControl.DataSource
        End Sub

        Private Function MakeColumn(gc As GridColumn) As DataGridViewColumn
            Dim ri As RepositoryItem = gc.ColumnEdit
            If TypeOf ri Is RepositoryItemImageComboBox Then
                Dim ric As RepositoryItemImageComboBox = ri
                Dim col As New DataGridViewComboBoxColumn()
                col.DataSource = ric.Items.ToList()
                col.DisplayMember = "Description"
                col.ValueMember = "Value"
                col.DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton
                col.FlatStyle = FlatStyle.Flat
                Return col
            ElseIf TypeOf ri Is RepositoryItemComboBox Then
                Dim col As New DataGridViewComboBoxColumn()
                col.Items.AddRange(DirectCast(ri, RepositoryItemComboBox).Items.ToArray())
                col.DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton
                col.FlatStyle = FlatStyle.Flat
                Return col
            ElseIf TypeOf ri Is RepositoryItemDateEdit Then
                Dim col As New DataGridViewTextBoxColumn() With {.CellTemplate = New GridTextCell()}
                Dim fmt As String = DirectCast(ri, RepositoryItemDateEdit).DisplayFormat.FormatString
                ' An empty DisplayFormat shows date and time here ("G"), whereas a DevExpress date
                ' editor shows the short date by default.
                col.DefaultCellStyle.Format = If(fmt = "", "G", fmt)
                col.ValueType = GetType(Date)
                Return col
            End If
            Return New DataGridViewTextBoxColumn() With {.CellTemplate = New GridTextCell()}
        End Function

        Private Function ColumnOf(index As Integer) As GridColumn
            Return DirectCast(Grid.Columns(index).Tag, GridColumn)
        End Function

        ''' <summary>The drop-down of a combo cell commits the chosen entry at once and shows the entries' images.</summary>
        Private Sub Grid_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
            If mCombo IsNot Nothing Then
                RemoveHandler mCombo.SelectionChangeCommitted, AddressOf Combo_SelectionChangeCommitted
                RemoveHandler mCombo.DrawItem, AddressOf Combo_DrawItem
                mCombo = Nothing
            End If
            Dim cb As ComboBox = TryCast(e.Control, ComboBox)
            If cb Is Nothing Then Exit Sub
            mCombo = cb
            Dim ric As RepositoryItemImageComboBox = TryCast(ColumnOf(Grid.CurrentCell.ColumnIndex).ColumnEdit, RepositoryItemImageComboBox)
            If ric IsNot Nothing Then
                cb.DrawMode = DrawMode.OwnerDrawFixed
                AddHandler cb.DrawItem, AddressOf Combo_DrawItem
                ' The entry of the cell's value is the one selected when the editor opens.
                Dim v As Object = Grid.CurrentCell.Value
                cb.SelectedIndex = ric.Items.FindIndex(Function(i) Object.Equals(i.Value, v))
            Else
                cb.DrawMode = DrawMode.Normal
            End If
            AddHandler cb.SelectionChangeCommitted, AddressOf Combo_SelectionChangeCommitted
        End Sub

        Private Sub Combo_SelectionChangeCommitted(sender As Object, e As EventArgs)
            Grid.NotifyCurrentCellDirty(True)
            Grid.EndEdit()
        End Sub

        Private Sub Combo_DrawItem(sender As Object, e As DrawItemEventArgs)
            e.DrawBackground()
            If e.Index < 0 Then Exit Sub
            Dim cb As ComboBox = sender
            Dim item As DevExpress.XtraEditors.Controls.ImageComboBoxItem = TryCast(cb.Items(e.Index), DevExpress.XtraEditors.Controls.ImageComboBoxItem)
            If item Is Nothing Then Exit Sub
            Dim ric As RepositoryItemImageComboBox = ColumnOf(Grid.CurrentCell.ColumnIndex).ColumnEdit
            Dim x As Integer = e.Bounds.X + 2
            Dim img As Image = ric.GetImage(item.ImageIndex)
            If img IsNot Nothing Then
                e.Graphics.DrawImage(img, x, e.Bounds.Y + (e.Bounds.Height - img.Height) \ 2, img.Width, img.Height)
                x += img.Width + 3
            End If
            TextRenderer.DrawText(e.Graphics, item.Description, e.Font, New Rectangle(x, e.Bounds.Y, e.Bounds.Right - x, e.Bounds.Height),
                                  e.ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
        End Sub

        Private Sub Grid_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
            Dim gc As GridColumn = ColumnOf(e.ColumnIndex)
            Dim value As Object = Grid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
            ' An editor left with the value it opened with changes nothing.
            Dim edited As Boolean = mEditCell = New Point(e.ColumnIndex, e.RowIndex)
            mEditCell = New Point(-1, -1)
            If edited AndAlso (Object.Equals(value, mEditOld) OrElse
                               (value IsNot Nothing AndAlso mEditOld IsNot Nothing AndAlso value.ToString() = mEditOld.ToString())) Then Exit Sub
            ' Both events are raised together after the value is committed, whereas DevExpress
            ' raises CellValueChanging while the user is still editing (each key typed or entry
            ' picked), before the value reaches the row.
            RaiseEvent CellValueChanging(Me, New CellValueChangedEventArgs(e.RowIndex, gc, value))
            RaiseEvent CellValueChanged(Me, New CellValueChangedEventArgs(e.RowIndex, gc, value))
        End Sub

        ''' <summary>Image combo cells show the entry's image before its description.</summary>
        Private Sub Grid_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
            Dim ric As RepositoryItemImageComboBox = TryCast(ColumnOf(e.ColumnIndex).ColumnEdit, RepositoryItemImageComboBox)
            If ric Is Nothing Then Exit Sub
            Dim item As DevExpress.XtraEditors.Controls.ImageComboBoxItem = ric.Items.FirstOrDefault(Function(i) Object.Equals(i.Value, e.Value))
            Dim selected As Boolean = (e.State And DataGridViewElementStates.Selected) <> 0
            Using br As New SolidBrush(If(selected, e.CellStyle.SelectionBackColor, e.CellStyle.BackColor))
                e.Graphics.FillRectangle(br, e.CellBounds)
            End Using
            e.Paint(e.CellBounds, DataGridViewPaintParts.Border)
            If item IsNot Nothing Then
                Dim x As Integer = e.CellBounds.X + 3
                Dim img As Image = ric.GetImage(item.ImageIndex)
                If img IsNot Nothing Then
                    e.Graphics.DrawImage(img, x, e.CellBounds.Y + (e.CellBounds.Height - img.Height) \ 2, img.Width, img.Height)
                    x += img.Width + 3
                End If
                Dim textRect As New Rectangle(x, e.CellBounds.Y, e.CellBounds.Right - x, e.CellBounds.Height)
                TextRenderer.DrawText(e.Graphics, item.Description, If(e.CellStyle.Font, Grid.Font), textRect,
                                      If(selected, e.CellStyle.SelectionForeColor, e.CellStyle.ForeColor),
                                      TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
            End If
            e.Handled = True
        End Sub

        Public Property FocusedRowHandle As Integer
            Get
                If Grid Is Nothing OrElse Grid.CurrentCell Is Nothing Then Return InvalidRowHandle
                Return Grid.CurrentCell.RowIndex
            End Get
            Set(value As Integer)
                If Grid Is Nothing OrElse value < 0 OrElse value >= Grid.Rows.Count OrElse Grid.Columns.Count = 0 Then Exit Property
                Dim colIndex As Integer = If(Grid.CurrentCell Is Nothing, 0, Grid.CurrentCell.ColumnIndex)
                Grid.CurrentCell = Grid.Rows(value).Cells(colIndex)
            End Set
        End Property

        ''' <summary>The DataRow shown at a row handle, or Nothing when there is no such row.</summary>
        Public Function GetDataRow(rowHandle As Integer) As DataRow
            If Grid Is Nothing OrElse rowHandle < 0 OrElse rowHandle >= Grid.Rows.Count Then Return Nothing
            Dim drv As DataRowView = TryCast(Grid.Rows(rowHandle).DataBoundItem, DataRowView)
            Return drv?.Row
        End Function

        Public Sub RefreshRow(rowHandle As Integer)
            If Grid IsNot Nothing AndAlso rowHandle >= 0 AndAlso rowHandle < Grid.Rows.Count Then Grid.InvalidateRow(rowHandle)
        End Sub

        ''' <summary>
        ''' Only the DataGridView's layout is suspended here; data changes still reach the grid at
        ''' once, unlike the DevExpress BeginDataUpdate, which holds back data updates until
        ''' EndDataUpdate.
        ''' </summary>
        Public Sub BeginDataUpdate()
            mUpdating += 1
            Grid?.SuspendLayout()
        End Sub

        Public Sub EndDataUpdate()
            If mUpdating = 0 Then Exit Sub
            mUpdating -= 1
            If Grid Is Nothing Then Exit Sub
            Grid.ResumeLayout()
            If mUpdating = 0 Then Grid.Invalidate()
        End Sub

        ''' <summary>Ends the cell editor, committing its value.</summary>
        Public Sub CloseEditor()
            If Grid IsNot Nothing AndAlso Grid.IsCurrentCellInEditMode Then Grid.EndEdit()
        End Sub

        ''' <summary>Commits the value of the open cell editor into the row.</summary>
        Public Sub PostEditor()
            If Grid IsNot Nothing AndAlso Grid.IsCurrentCellDirty Then Grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End Sub

        ''' <summary>What lies at a point of the grid control (client coordinates).</summary>
        Public Function CalcHitInfo(pt As Point) As ViewInfo.GridHitInfo
            Dim hi As New ViewInfo.GridHitInfo
            If Grid Is Nothing Then Return hi
            Dim ht As DataGridView.HitTestInfo = Grid.HitTest(pt.X, pt.Y)
            If ht.RowIndex >= 0 Then hi.RowHandle = ht.RowIndex
            If ht.Type = DataGridViewHitTestType.Cell AndAlso ht.ColumnIndex >= 0 Then hi.Column = ColumnOf(ht.ColumnIndex)
            Return hi
        End Function
    End Class

    ''' <summary>A text cell whose typed text is read as its column's editor reads it: a date and time for
    ''' a date editor, a number kept between MinValue and MaxValue (whole unless IsFloatValue) for a spin
    ''' editor. Text that can't be read leaves the value as it was.</summary>
    Friend Class GridTextCell
        Inherits DataGridViewTextBoxCell

        Public Overrides Function ParseFormattedValue(formattedValue As Object, cellStyle As DataGridViewCellStyle, formattedValueTypeConverter As TypeConverter, valueTypeConverter As TypeConverter) As Object
            Dim gc As GridColumn = TryCast(OwningColumn?.Tag, GridColumn)
            Dim text As String = If(formattedValue, "").ToString().Trim()
            If gc IsNot Nothing AndAlso TypeOf gc.ColumnEdit Is RepositoryItemSpinEdit Then
                Dim sp As RepositoryItemSpinEdit = gc.ColumnEdit
                Dim d As Decimal
                ' Unreadable text silently keeps the old value here; the DevExpress grid instead
                ' reports the value as invalid and keeps the editor open.
                If Not Decimal.TryParse(text, d) Then Return Value
                If Not sp.IsFloatValue Then d = Math.Round(d)
                If sp.MaxValue > sp.MinValue Then d = Math.Min(sp.MaxValue, Math.Max(sp.MinValue, d))
                Return Convert.ChangeType(d, If(ValueType, GetType(Decimal)))
            ElseIf gc IsNot Nothing AndAlso TypeOf gc.ColumnEdit Is RepositoryItemDateEdit Then
                Dim d As Date
                If Not Date.TryParse(text, d) Then Return Value
                Return d
            End If
            Return MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
        End Function
    End Class

End Namespace
