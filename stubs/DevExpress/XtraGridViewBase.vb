' Stand-in for DevExpress.XtraGrid.Views.Base (commercial WinForms suite, not to be had here): the view
' that reads, writes and shows the rows of its GridControl's data source.
Imports System.ComponentModel
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid

Namespace DevExpress.XtraGrid.Views.Base

    Public Enum ShowFilterPanelMode
        [Default]
        ShowAlways
        Never
    End Enum

    Partial Public Class CellValueChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Value As Object

        Public Sub New(iRowHandle As Integer, colColumn As GridColumn, oValue As Object)
            RowHandle = iRowHandle
            Column = colColumn
            Value = oValue
        End Sub
    End Class

    Public Delegate Sub CellValueChangedEventHandler(sender As Object, e As CellValueChangedEventArgs)

    Partial Public Class FocusedRowChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property PrevFocusedRowHandle As Integer
        Public ReadOnly Property FocusedRowHandle As Integer

        Public Sub New(iPrevFocusedRowHandle As Integer, iFocusedRowHandle As Integer)
            PrevFocusedRowHandle = iPrevFocusedRowHandle
            FocusedRowHandle = iFocusedRowHandle
        End Sub
    End Class

    Public Delegate Sub FocusedRowChangedEventHandler(sender As Object, e As FocusedRowChangedEventArgs)

    ''' <summary>A view on a GridControl; it receives the grid's mouse, key and click events (sender is the view).</summary>
    Partial Public Class BaseView
        Inherits Component
        Implements ISupportInitialize

        Friend Enum ViewEvent
            Click
            DoubleClick
            MouseDown
            MouseUp
            MouseMove
            KeyDown
        End Enum

        Private _grdControl As GridControl
        Protected _iInit As Integer

        Public Property Name As String = ""

        Public Event Click As EventHandler
        Public Event DoubleClick As EventHandler
        Public Event MouseDown As MouseEventHandler
        Public Event MouseUp As MouseEventHandler
        Public Event MouseMove As MouseEventHandler
        Public Event KeyDown As KeyEventHandler

        Public Property GridControl As GridControl
            Get
                Return _grdControl
            End Get
            Set(value As GridControl)
                If value Is _grdControl Then Exit Property
                _grdControl = value
                If value IsNot Nothing AndAlso value.MainView Is Nothing Then
                    value.MainView = Me
                Else
                    OnGridChanged()
                End If
            End Set
        End Property

        Friend Sub AttachGrid(grdControl As GridControl)
            _grdControl = grdControl
            OnGridChanged()
        End Sub

        ''' <summary>The view is put on a grid (or its setup finished): it takes the grid's data.</summary>
        Protected Friend Overridable Sub OnGridChanged()
        End Sub

        Friend Sub RaiseViewEvent(eEvent As ViewEvent, e As EventArgs)
            Select Case eEvent
                Case ViewEvent.Click : RaiseEvent Click(Me, e)
                Case ViewEvent.DoubleClick : RaiseEvent DoubleClick(Me, e)
                Case ViewEvent.MouseDown : RaiseEvent MouseDown(Me, DirectCast(e, MouseEventArgs))
                Case ViewEvent.MouseUp : RaiseEvent MouseUp(Me, DirectCast(e, MouseEventArgs))
                Case ViewEvent.MouseMove : RaiseEvent MouseMove(Me, DirectCast(e, MouseEventArgs))
                Case ViewEvent.KeyDown : RaiseEvent KeyDown(Me, DirectCast(e, KeyEventArgs))
            End Select
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            _iInit += 1
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            If _iInit > 0 Then _iInit -= 1
            If _iInit = 0 Then OnGridChanged()
        End Sub
    End Class

    ''' <summary>
    ''' A view of rows and columns. A row handle is the row's index in the list the grid shows (the
    ''' DataView, which the grid itself sorts and filters); invalid handles read as Nothing.
    ''' </summary>
    Partial Public Class ColumnView
        Inherits BaseView

        Private ReadOnly _colColumns As GridColumnCollection
        Private ReadOnly _colFormatConditions As New StyleFormatConditionCollection
        Private ReadOnly _typOptionsBehavior As New GridOptionsBehavior
        Private ReadOnly _typOptionsView As New GridOptionsView
        Private ReadOnly _typOptionsSelection As New GridOptionsSelection
        Private ReadOnly _typOptionsCustomization As New GridOptionsCustomization
        Private ReadOnly _typOptionsNavigation As New GridOptionsNavigation
        Private _iFocusedRow As Integer = 0
        Private _iLastFocusedRow As Integer = GridControl.InvalidRowHandle
        Private _iDataVersion As Integer
        Private _blList As IBindingList
        Private _bSyncing As Boolean
        Private _bAutoColumns As Boolean
        Private _bFocusPending As Boolean
        Private _bFocusDeferred As Boolean
        Private _colFocusPending As GridColumn
        Private _iPosting As Integer
        Private _bRepairQueued As Boolean
        Private _bShownPending As Boolean
        Private _sActiveFilterString As String = ""
        Private _bActiveFilterEnabled As Boolean = True

        Public Event CellValueChanged As CellValueChangedEventHandler
        Public Event CellValueChanging As CellValueChangedEventHandler
        Public Event ShownEditor As EventHandler
        Public Event FocusedRowChanged As FocusedRowChangedEventHandler

        Public Sub New()
            _colColumns = New GridColumnCollection(Me)
            _colFormatConditions._vwOwner = Me
            For Each typOptions As ViewOptionsBase In {_typOptionsBehavior, _typOptionsView, _typOptionsSelection, _typOptionsCustomization, _typOptionsNavigation}
                typOptions._vwOwner = Me
            Next
        End Sub

        Friend ReadOnly Property Grid As GridControl
            Get
                Return MyBase.GridControl
            End Get
        End Property

#Region "Options and collections"

        Public ReadOnly Property Columns As GridColumnCollection
            Get
                Return _colColumns
            End Get
        End Property

        ''' <summary>The shown columns, in their order.</summary>
        Public ReadOnly Property VisibleColumns As List(Of GridColumn)
            Get
                Return _colColumns.Where(Function(c) c.Visible).OrderBy(Function(c) c.VisibleIndex).ToList()
            End Get
        End Property

        Public ReadOnly Property FormatConditions As StyleFormatConditionCollection
            Get
                Return _colFormatConditions
            End Get
        End Property

        Public ReadOnly Property OptionsBehavior As GridOptionsBehavior
            Get
                Return _typOptionsBehavior
            End Get
        End Property

        Public ReadOnly Property OptionsView As GridOptionsView
            Get
                Return _typOptionsView
            End Get
        End Property

        Public ReadOnly Property OptionsSelection As GridOptionsSelection
            Get
                Return _typOptionsSelection
            End Get
        End Property

        Public ReadOnly Property OptionsCustomization As GridOptionsCustomization
            Get
                Return _typOptionsCustomization
            End Get
        End Property

        Public ReadOnly Property OptionsNavigation As GridOptionsNavigation
            Get
                Return _typOptionsNavigation
            End Get
        End Property

        ''' <summary>A filter (DataColumn expression syntax) on the rows shown, while ActiveFilterEnabled.</summary>
        Public Property ActiveFilterString As String
            Get
                Return _sActiveFilterString
            End Get
            Set(value As String)
                _sActiveFilterString = If(value, "")
                ApplyFilter()
            End Set
        End Property

        Public Property ActiveFilterEnabled As Boolean
            Get
                Return _bActiveFilterEnabled
            End Get
            Set(value As Boolean)
                _bActiveFilterEnabled = value
                ApplyFilter()
            End Set
        End Property

        Private Sub ApplyFilter()
            Dim blvList As IBindingListView = TryCast(GetList(), IBindingListView)
            If blvList Is Nothing OrElse Not blvList.SupportsFiltering Then Exit Sub
            Dim sFilter As String = If(_bActiveFilterEnabled, _sActiveFilterString, "")
            If sFilter = "" AndAlso String.IsNullOrEmpty(blvList.Filter) Then Exit Sub
            ' The filter is set on the bound list itself, so every other binding on the same
            ' DataView sees it too, and a list without filtering support keeps showing all rows.
            ' DevExpress filters inside the view and leaves the data source as it is. Its filter
            ' strings use DevExpress criteria syntax, which may not parse as a DataColumn
            ' expression here.
            If sFilter = "" Then blvList.RemoveFilter() Else blvList.Filter = sFilter
        End Sub

#End Region

#Region "Data access"

        ''' <summary>The list the grid shows (its CurrencyManager's list when it has a binding context).</summary>
        Friend Function GetList() As IList
            If Grid Is Nothing OrElse Grid.DataSource Is Nothing Then Return Nothing
            If Grid.BindingContext IsNot Nothing Then
                Dim cmManager As CurrencyManager = TryCast(Grid.BindingContext(Grid.DataSource, Grid.DataMember), CurrencyManager)
                If cmManager IsNot Nothing Then Return cmManager.List
            End If
            Return TryCast(ListBindingHelper.GetList(Grid.DataSource, Grid.DataMember), IList)
        End Function

        ''' <summary>The list the view is bound to (a DataView for table data).</summary>
        Public ReadOnly Property DataSource As Object
            Get
                Return GetList()
            End Get
        End Property

        Public ReadOnly Property RowCount As Integer
            Get
                Dim lstList As IList = GetList()
                Return If(lstList Is Nothing, 0, lstList.Count)
            End Get
        End Property

        Friend Function IsValidRowHandle(iRowHandle As Integer) As Boolean
            Return iRowHandle >= 0 AndAlso iRowHandle < RowCount
        End Function

        Public Function GetRow(iRowHandle As Integer) As Object
            If Not IsValidRowHandle(iRowHandle) Then Return Nothing
            Return GetList()(iRowHandle)
        End Function

        Public Function GetDataRow(iRowHandle As Integer) As DataRow
            Dim drvRow As DataRowView = TryCast(GetRow(iRowHandle), DataRowView)
            Return If(drvRow Is Nothing, Nothing, drvRow.Row)
        End Function

        Public Function GetFocusedDataRow() As DataRow
            Return GetDataRow(FocusedRowHandle)
        End Function

        ''' <summary>The row's index in the data source list (the grid sorts and filters that list itself).</summary>
        Public Function GetDataSourceRowIndex(iRowHandle As Integer) As Integer
            Return If(IsValidRowHandle(iRowHandle), iRowHandle, -1)
        End Function

        Public Function GetRowHandle(iDataSourceIndex As Integer) As Integer
            ' Like GetDataSourceRowIndex, an index in range comes back unchanged. In DevExpress,
            ' data source indexes and row handles differ once the view sorts or filters its rows.
            Return If(IsValidRowHandle(iDataSourceIndex), iDataSourceIndex, GridControl.InvalidRowHandle)
        End Function

        Private Function FindProperty(sFieldName As String) As PropertyDescriptor
            Dim lstList As IList = GetList()
            If lstList Is Nothing Then Return Nothing
            Return ListBindingHelper.GetListItemProperties(lstList).Find(sFieldName, True)
        End Function

        Public Function GetRowCellValue(iRowHandle As Integer, sFieldName As String) As Object
            Dim oRow As Object = GetRow(iRowHandle)
            If oRow Is Nothing OrElse String.IsNullOrEmpty(sFieldName) Then Return Nothing
            Dim drvRow As DataRowView = TryCast(oRow, DataRowView)
            If drvRow IsNot Nothing Then
                Return If(drvRow.Row.Table.Columns.Contains(sFieldName), drvRow(sFieldName), Nothing)
            End If
            Dim pdField As PropertyDescriptor = FindProperty(sFieldName)
            Return If(pdField Is Nothing, Nothing, pdField.GetValue(oRow))
        End Function

        Public Function GetRowCellValue(iRowHandle As Integer, colColumn As GridColumn) As Object
            Return If(colColumn Is Nothing, Nothing, GetRowCellValue(iRowHandle, colColumn.FieldName))
        End Function

        Public Function GetFocusedRowCellValue(sFieldName As String) As Object
            Return GetRowCellValue(FocusedRowHandle, sFieldName)
        End Function

        Public Function GetRowCellDisplayText(iRowHandle As Integer, colColumn As GridColumn) As String
            If colColumn Is Nothing Then Return ""
            Return colColumn.GetDisplayText(GetRowCellValue(iRowHandle, colColumn.FieldName))
        End Function

        Public Function GetRowCellDisplayText(iRowHandle As Integer, sFieldName As String) As String
            Dim colColumn As GridColumn = _colColumns(sFieldName)
            If colColumn Is Nothing Then Return Convert.ToString(GetRowCellValue(iRowHandle, sFieldName))
            Return GetRowCellDisplayText(iRowHandle, colColumn)
        End Function

        ''' <summary>Writes a value into the row's field and raises CellValueChanged, as an edit does.</summary>
        Public Sub SetRowCellValue(iRowHandle As Integer, sFieldName As String, oValue As Object)
            Dim oRow As Object = GetRow(iRowHandle)
            If oRow Is Nothing Then Exit Sub
            Dim drvRow As DataRowView = TryCast(oRow, DataRowView)
            If drvRow IsNot Nothing Then
                If Not drvRow.Row.Table.Columns.Contains(sFieldName) Then Exit Sub
                drvRow(sFieldName) = If(oValue, DBNull.Value)
            Else
                Dim pdField As PropertyDescriptor = FindProperty(sFieldName)
                If pdField Is Nothing Then Exit Sub
                pdField.SetValue(oRow, oValue)
            End If
            If Grid IsNot Nothing AndAlso iRowHandle < Grid.Rows.Count Then Grid.InvalidateRow(iRowHandle)
            RaiseEvent CellValueChanged(Me, New CellValueChangedEventArgs(iRowHandle, _colColumns(sFieldName), oValue))
        End Sub

        Public Sub SetRowCellValue(iRowHandle As Integer, colColumn As GridColumn, oValue As Object)
            If colColumn IsNot Nothing Then SetRowCellValue(iRowHandle, colColumn.FieldName, oValue)
        End Sub

#End Region

#Region "Focus and editing"

        ''' <summary>The focused row (the grid's current row); InvalidRowHandle when there are no rows.</summary>
        Public Property FocusedRowHandle As Integer
            Get
                If RowCount = 0 Then Return GridControl.InvalidRowHandle
                If Not _bFocusDeferred AndAlso Grid IsNot Nothing AndAlso Grid.CurrentCellAddress.Y >= 0 Then Return Grid.CurrentCellAddress.Y
                Return Math.Min(Math.Max(_iFocusedRow, 0), RowCount - 1)
            End Get
            Set(value As Integer)
                If Not IsValidRowHandle(value) Then Exit Property
                SetFocusedCell(value, _colFocusPending)
            End Set
        End Property

        ''' <summary>The column of the focused cell (the first shown column when no cell is focused).</summary>
        Public Property FocusedColumn As GridColumn
            Get
                If _colFocusPending IsNot Nothing Then Return _colFocusPending
                If Grid IsNot Nothing AndAlso Grid.CurrentCell IsNot Nothing Then Return TryCast(Grid.CurrentCell.OwningColumn.Tag, GridColumn)
                Return VisibleColumns.FirstOrDefault()
            End Get
            Set(value As GridColumn)
                If value Is Nothing OrElse Not value.Visible OrElse Grid Is Nothing Then Exit Property
                SetFocusedCell(FocusedRowHandle, value)
            End Set
        End Property

        ''' <summary>
        ''' Focuses a cell. Rows the grid has not made yet are focused once it has them; while the grid posts
        ''' a cell value (inside CellValueChanged) the move waits until the post is over, as the grid cannot
        ''' move its current cell then.
        ''' </summary>
        Private Sub SetFocusedCell(iRow As Integer, colColumn As GridColumn)
            _iFocusedRow = iRow
            _bFocusPending = Grid Is Nothing OrElse iRow < 0 OrElse iRow >= Grid.Rows.Count
            If Not _bFocusPending Then
                If _iPosting > 0 AndAlso Grid.IsHandleCreated Then
                    _colFocusPending = colColumn
                    If Not _bFocusDeferred Then Grid.BeginInvoke(New MethodInvoker(AddressOf ApplyDeferredFocus))
                    _bFocusDeferred = True
                    Exit Sub
                End If
                Dim iColumn As Integer = If(colColumn Is Nothing OrElse colColumn._dgcColumn Is Nothing OrElse colColumn._dgcColumn.DataGridView IsNot Grid, Grid.CurrentCellAddress.X, colColumn._dgcColumn.Index)
                If iColumn < 0 OrElse Not Grid.Columns(iColumn).Visible Then iColumn = FirstVisibleGridColumn()
                _colFocusPending = Nothing
                If iColumn >= 0 Then Grid.CurrentCell = Grid.Rows(iRow).Cells(iColumn)
            End If
            CheckFocusedRowChanged()
        End Sub

        Private Sub ApplyDeferredFocus()
            If Not _bFocusDeferred Then Exit Sub
            _bFocusDeferred = False
            If _iFocusedRow < RowCount Then SetFocusedCell(_iFocusedRow, _colFocusPending)
        End Sub

        Private Function FirstVisibleGridColumn() As Integer
            Dim dgcFirst As DataGridViewColumn = Grid.Columns.GetFirstColumn(DataGridViewElementStates.Visible)
            Return If(dgcFirst Is Nothing, -1, dgcFirst.Index)
        End Function

        ''' <summary>The grid has made its rows: a row focused before that gets the focus now.</summary>
        Friend Sub OnGridRowsBound()
            If _bFocusPending AndAlso _iFocusedRow < Grid.Rows.Count Then FocusedRowHandle = _iFocusedRow
        End Sub

        ''' <summary>Raises FocusedRowChanged when the focused row differs from the last one reported.</summary>
        Friend Sub CheckFocusedRowChanged()
            If _bSyncing Then Exit Sub
            Dim iRow As Integer = FocusedRowHandle
            If iRow = _iLastFocusedRow Then Exit Sub
            Dim iPrevious As Integer = _iLastFocusedRow
            _iLastFocusedRow = iRow
            RaiseEvent FocusedRowChanged(Me, New FocusedRowChangedEventArgs(iPrevious, iRow))
        End Sub

        ''' <summary>Marks the focused row's cell of a column (or the row, for Nothing) with an error text; "" clears it.</summary>
        Public Sub SetColumnError(colColumn As GridColumn, sErrorText As String)
            Dim iRow As Integer = FocusedRowHandle
            If Grid Is Nothing OrElse iRow < 0 OrElse iRow >= Grid.Rows.Count Then Exit Sub
            If colColumn Is Nothing OrElse colColumn._dgcColumn Is Nothing OrElse colColumn._dgcColumn.DataGridView IsNot Grid Then
                Grid.Rows(iRow).ErrorText = If(sErrorText, "")
            Else
                Grid.Rows(iRow).Cells(colColumn._dgcColumn.Index).ErrorText = If(sErrorText, "")
            End If
        End Sub

        ''' <summary>The first row shown at the top of the grid.</summary>
        Public Property TopRowIndex As Integer
            Get
                If Grid Is Nothing OrElse Grid.FirstDisplayedScrollingRowIndex < 0 Then Return 0
                Return Grid.FirstDisplayedScrollingRowIndex
            End Get
            Set(value As Integer)
                If Grid Is Nothing OrElse Grid.Rows.Count = 0 Then Exit Property
                Grid.FirstDisplayedScrollingRowIndex = Math.Min(Math.Max(value, 0), Grid.Rows.Count - 1)
            End Set
        End Property

        ''' <summary>The open in-place editor control, or Nothing.</summary>
        Public ReadOnly Property ActiveEditor As Control
            Get
                Return If(Grid Is Nothing, Nothing, Grid.EditingControl)
            End Get
        End Property

        ''' <summary>Opens the editor of the focused cell.</summary>
        Public Sub ShowEditor()
            If Grid Is Nothing Then Exit Sub
            If (_iPosting > 0 OrElse _bFocusDeferred) AndAlso Grid.IsHandleCreated Then
                Grid.BeginInvoke(New MethodInvoker(AddressOf ShowEditor))
                Exit Sub
            End If
            If Grid.CurrentCell Is Nothing Then Exit Sub
            Grid.BeginEdit(True)
            RaiseShownEditor()
        End Sub

        ''' <summary>Posts the editor's value to the row and closes the editor.</summary>
        Public Sub CloseEditor()
            If Grid IsNot Nothing AndAlso Grid.IsCurrentCellInEditMode Then
                Grid.EndEdit()
                RepairGridRows()
            End If
        End Sub

        ''' <summary>Closes the editor and ends the row's edit, so its values reach the data source.</summary>
        Public Sub UpdateCurrentRow()
            CloseEditor()
            Dim drvRow As DataRowView = TryCast(GetRow(FocusedRowHandle), DataRowView)
            If drvRow IsNot Nothing AndAlso (drvRow.IsEdit OrElse drvRow.IsNew) Then drvRow.EndEdit()
            If Grid IsNot Nothing AndAlso Grid.DataSource IsNot Nothing AndAlso Grid.BindingContext IsNot Nothing Then
                Grid.BindingContext(Grid.DataSource, Grid.DataMember).EndCurrentEdit()
            End If
        End Sub

        Friend Sub OnEditorShowing(ctlEditor As Control)
            _bShownPending = True
            RemoveHandler ctlEditor.TextChanged, AddressOf Editor_TextChanged
            AddHandler ctlEditor.TextChanged, AddressOf Editor_TextChanged
            ' The grid styles the editor after this point; ShownEditor follows once it is shown.
            If Grid.IsHandleCreated Then Grid.BeginInvoke(New MethodInvoker(AddressOf RaiseShownEditor))
        End Sub

        Private Sub RaiseShownEditor()
            If Not _bShownPending Then Exit Sub
            _bShownPending = False
            If ActiveEditor IsNot Nothing Then RaiseEvent ShownEditor(Me, EventArgs.Empty)
        End Sub

        Private Sub Editor_TextChanged(sender As Object, e As EventArgs)
            If Grid Is Nothing OrElse Grid.EditingControl IsNot sender OrElse Grid.CurrentCell Is Nothing Then Exit Sub
            ' The value passed is always the editor's Text, a string, whatever the column's type.
            ' DevExpress passes the editor's edit value instead.
            RaiseEvent CellValueChanging(Me, New CellValueChangedEventArgs(Grid.CurrentCell.RowIndex, TryCast(Grid.CurrentCell.OwningColumn.Tag, GridColumn), DirectCast(sender, Control).Text))
        End Sub

        ''' <summary>
        ''' A cell's value reached the row: a check column's editor first reports its new state through its
        ''' repository item's CheckedChanged (sender: a CheckEdit), then CellValueChanged is raised.
        ''' </summary>
        Friend Sub OnGridCellValueChanged(iRow As Integer, dgcColumn As DataGridViewColumn)
            Dim colColumn As GridColumn = TryCast(dgcColumn.Tag, GridColumn)
            If colColumn Is Nothing Then Exit Sub
            Dim oValue As Object = GetRowCellValue(iRow, colColumn)
            Dim riCheck As RepositoryItemCheckEdit = TryCast(colColumn.ColumnEdit, RepositoryItemCheckEdit)
            If riCheck IsNot Nothing Then
                ' This CheckEdit is made only to carry the state into CheckedChanged and is never
                ' the cell's in-place editor, so a handler that changes it has no effect on the
                ' grid. In DevExpress, the sender is the active editor.
                Dim chkEditor As New XtraEditors.CheckEdit
                chkEditor.Properties.AllowGrayed = riCheck.AllowGrayed
                chkEditor.CheckState = riCheck.GetCheckState(oValue)
                riCheck.RaiseCheckedChanged(chkEditor)
            End If
            _iPosting += 1
            Try
                RaiseEvent CellValueChanged(Me, New CellValueChangedEventArgs(iRow, colColumn, oValue))
            Finally
                _iPosting -= 1
            End Try
        End Sub

        ''' <summary>Draws a check editor's cell: the check box in the state its value stands for.</summary>
        Friend Sub PaintCell(e As DataGridViewCellPaintingEventArgs)
            Dim colColumn As GridColumn = TryCast(Grid.Columns(e.ColumnIndex).Tag, GridColumn)
            Dim riCheck As RepositoryItemCheckEdit = If(colColumn Is Nothing, Nothing, TryCast(colColumn.ColumnEdit, RepositoryItemCheckEdit))
            If riCheck Is Nothing Then Exit Sub
            Dim oValue As Object = e.Value
            Dim dgcCell As DataGridViewCell = Grid.Rows(e.RowIndex).Cells(e.ColumnIndex)
            If dgcCell.IsInEditMode Then oValue = riCheck.GetValue(If(CBool(dgcCell.EditedFormattedValue), CheckState.Checked, CheckState.Unchecked))
            Dim eState As CheckState = If(TypeOf oValue Is Boolean, If(CBool(oValue), CheckState.Checked, CheckState.Unchecked), riCheck.GetCheckState(oValue))
            e.PaintBackground(e.ClipBounds, (e.State And DataGridViewElementStates.Selected) <> 0)
            Dim rctBox As New Rectangle(e.CellBounds.X + (e.CellBounds.Width - 13) \ 2, e.CellBounds.Y + (e.CellBounds.Height - 13) \ 2, 13, 13)
            Dim eButton As ButtonState = If(eState = CheckState.Checked, ButtonState.Checked, ButtonState.Normal) Or ButtonState.Flat
            If eState = CheckState.Indeterminate Then eButton = ButtonState.Checked Or ButtonState.Inactive Or ButtonState.Flat
            ControlPaint.DrawCheckBox(e.Graphics, rctBox, eButton)
            e.Handled = True
        End Sub

        ''' <summary>A check box's state goes back to the data as the value it stands for.</summary>
        Friend Sub ParseCell(e As DataGridViewCellParsingEventArgs)
            Dim colColumn As GridColumn = TryCast(Grid.Columns(e.ColumnIndex).Tag, GridColumn)
            Dim riCheck As RepositoryItemCheckEdit = If(colColumn Is Nothing, Nothing, TryCast(colColumn.ColumnEdit, RepositoryItemCheckEdit))
            If riCheck Is Nothing OrElse Not TypeOf Grid.Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then Exit Sub
            Dim eState As CheckState = If(TypeOf e.Value Is CheckState, DirectCast(e.Value, CheckState), If(CBool(e.Value), CheckState.Checked, CheckState.Unchecked))
            Dim oValue As Object = riCheck.GetValue(eState)
            If oValue IsNot Nothing AndAlso e.DesiredType IsNot Nothing AndAlso e.DesiredType IsNot GetType(Object) Then
                oValue = Convert.ChangeType(oValue, If(Nullable.GetUnderlyingType(e.DesiredType), e.DesiredType))
            End If
            e.Value = If(oValue, DBNull.Value)
            e.ParsingApplied = True
        End Sub

        ''' <summary>A check cell was clicked: the new state is posted at once, as the suite's check editor does.</summary>
        Friend Sub OnCheckCellToggled(dgcCell As DataGridViewCell)
            Grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End Sub

        ''' <summary>Moves to the next shown column (the first of the next row after the last).</summary>
        Friend Function MoveNextCell() As Boolean
            If Grid Is Nothing OrElse Grid.CurrentCell Is Nothing Then Return False
            If Grid.IsCurrentCellInEditMode Then Grid.EndEdit()
            Dim dgcNext As DataGridViewColumn = Grid.Columns.GetNextColumn(Grid.CurrentCell.OwningColumn, DataGridViewElementStates.Visible, DataGridViewElementStates.None)
            Dim iRow As Integer = Grid.CurrentCell.RowIndex
            If dgcNext Is Nothing Then
                If iRow + 1 >= Grid.Rows.Count Then Return False
                iRow += 1
                dgcNext = Grid.Columns.GetFirstColumn(DataGridViewElementStates.Visible)
            End If
            Grid.CurrentCell = Grid.Rows(iRow).Cells(dgcNext.Index)
            Return True
        End Function

#End Region

#Region "Columns and data binding"

        ''' <summary>Makes one shown column per field of the data source, captions split at capitals ("ProductCode" = "Product Code").</summary>
        Friend Sub PopulateColumns()
            Dim lstList As IList = GetList()
            If lstList Is Nothing Then Exit Sub
            _bSyncing = True
            Try
                _colColumns.Clear()
                Dim iIndex As Integer = 0
                For Each pdField As PropertyDescriptor In ListBindingHelper.GetListItemProperties(lstList)
                    If Not pdField.IsBrowsable OrElse GetType(IList).IsAssignableFrom(pdField.PropertyType) Then Continue For
                    Dim sCaption As String = Text.RegularExpressions.Regex.Replace(pdField.Name, "(?<=[a-z0-9])(?=[A-Z])|_", " ").Trim()
                    Dim colColumn As New GridColumn With {.FieldName = pdField.Name, .Caption = sCaption}
                    colColumn.VisibleIndex = iIndex
                    _colColumns.Add(colColumn)
                    iIndex += 1
                Next
            Finally
                _bSyncing = False
            End Try
            _bAutoColumns = True
            SyncColumns()
        End Sub

        Protected Friend Overrides Sub OnGridChanged()
            If _iInit > 0 OrElse Grid Is Nothing Then Exit Sub
            OnDataSourceChanged()
        End Sub

        ''' <summary>New data: columns are made from it when the view has none (or none of its fields), then shown.</summary>
        Friend Sub OnDataSourceChanged()
            If _iInit > 0 OrElse Grid Is Nothing Then Exit Sub
            Dim lstList As IList = GetList()
            Dim blNew As IBindingList = TryCast(lstList, IBindingList)
            If blNew IsNot _blList Then
                If _blList IsNot Nothing Then RemoveHandler _blList.ListChanged, AddressOf List_ListChanged
                _blList = blNew
                If _blList IsNot Nothing Then AddHandler _blList.ListChanged, AddressOf List_ListChanged
            End If
            _iDataVersion += 1
            If lstList IsNot Nothing Then
                Dim pdcFields As PropertyDescriptorCollection = ListBindingHelper.GetListItemProperties(lstList)
                ' A DataSet without its DataMember yet lists tables, not fields: columns wait for the member.
                If TypeOf lstList Is DataViewManager Then Exit Sub
                If _colColumns.Count = 0 OrElse (_bAutoColumns AndAlso Not _colColumns.All(Function(c) pdcFields.Find(c.FieldName, True) IsNot Nothing)) Then
                    PopulateColumns()
                    Exit Sub
                End If
            End If
            SyncColumns()
            ApplyFilter()
        End Sub

        Friend Sub OnDataRefreshed()
            _iDataVersion += 1
            CheckFocusedRowChanged()
        End Sub

        Private Sub List_ListChanged(sender As Object, e As ListChangedEventArgs)
            _iDataVersion += 1
            If Not _bRepairQueued AndAlso Grid IsNot Nothing AndAlso Grid.IsHandleCreated Then
                _bRepairQueued = True
                Grid.BeginInvoke(New MethodInvoker(AddressOf RepairGridRows))
            End If
            If e.ListChangedType = ListChangedType.Reset OrElse e.ListChangedType = ListChangedType.ItemDeleted OrElse e.ListChangedType = ListChangedType.ItemAdded Then CheckFocusedRowChanged()
        End Sub

        ''' <summary>
        ''' Makes the grid show the list's rows again when its row count no longer matches the list (a row
        ''' added while a sorted field is being edited can leave some toolkits' grids with repeated rows).
        ''' </summary>
        Friend Sub RepairGridRows()
            _bRepairQueued = False
            If Grid Is Nothing OrElse Grid.DataSource Is Nothing OrElse Grid.BindingContext Is Nothing OrElse Grid.IsCurrentCellInEditMode Then Exit Sub
            Dim lstList As IList = GetList()
            If lstList Is Nothing Then Exit Sub
            Dim iShown As Integer = Grid.Rows.Count - If(Grid.AllowUserToAddRows AndAlso Grid.NewRowIndex >= 0, 1, 0)
            If iShown = lstList.Count Then Exit Sub
            Dim iRow As Integer = FocusedRowHandle
            TryCast(Grid.BindingContext(Grid.DataSource, Grid.DataMember), CurrencyManager)?.Refresh()
            If IsValidRowHandle(iRow) Then FocusedRowHandle = iRow
        End Sub

        ''' <summary>Makes the grid's columns anew from the view's columns.</summary>
        Friend Sub SyncColumns()
            If _bSyncing OrElse _iInit > 0 OrElse Grid Is Nothing Then Exit Sub
            _bSyncing = True
            Try
                Dim lstList As IList = GetList()
                Dim pdcFields As PropertyDescriptorCollection = If(lstList Is Nothing, Nothing, ListBindingHelper.GetListItemProperties(lstList))
                If Grid.IsCurrentCellInEditMode Then Grid.EndEdit()
                Grid.Columns.Clear()
                For Each colColumn As GridColumn In _colColumns
                    Dim pdField As PropertyDescriptor = If(pdcFields Is Nothing, Nothing, pdcFields.Find(colColumn.FieldName, True))
                    Grid.Columns.Add(colColumn.CreateGridColumn(If(pdField Is Nothing, Nothing, pdField.PropertyType)))
                Next
                ApplyOptions()
            Finally
                _bSyncing = False
            End Try
            ApplyDisplayOrder()
            CheckFocusedRowChanged()
        End Sub

        ''' <summary>Shows a column added to the view (or makes its grid column anew after its field or editor changed).</summary>
        Friend Sub RebuildColumn(colColumn As GridColumn)
            If _bSyncing Then Exit Sub
            _bAutoColumns = False
            If _iInit > 0 OrElse Grid Is Nothing Then Exit Sub
            If Grid.IsCurrentCellInEditMode Then Grid.EndEdit()
            If colColumn._dgcColumn IsNot Nothing AndAlso colColumn._dgcColumn.DataGridView Is Grid Then Grid.Columns.Remove(colColumn._dgcColumn)
            Dim pdField As PropertyDescriptor = FindProperty(colColumn.FieldName)
            Grid.Columns.Add(colColumn.CreateGridColumn(If(pdField Is Nothing, Nothing, pdField.PropertyType)))
            ApplyDisplayOrder()
        End Sub

        ''' <summary>Takes a column removed from the view off the grid.</summary>
        Friend Sub RemoveGridColumn(colColumn As GridColumn)
            If Grid Is Nothing OrElse colColumn._dgcColumn Is Nothing OrElse colColumn._dgcColumn.DataGridView IsNot Grid Then Exit Sub
            If Grid.IsCurrentCellInEditMode Then Grid.EndEdit()
            Grid.Columns.Remove(colColumn._dgcColumn)
            colColumn._dgcColumn = Nothing
        End Sub

        ''' <summary>
        ''' Puts the shown columns in their VisibleIndex order (hidden ones after them). The grid's columns are
        ''' laid out again in that order, since display indexes do not follow reliably on every toolkit.
        ''' </summary>
        Friend Sub ApplyDisplayOrder()
            If _bSyncing OrElse Grid Is Nothing Then Exit Sub
            Dim lstOrder As List(Of DataGridViewColumn) = VisibleColumns.Concat(_colColumns.Where(Function(c) Not c.Visible)).
                Select(Function(c) c._dgcColumn).Where(Function(d) d IsNot Nothing AndAlso d.DataGridView Is Grid).ToList()
            lstOrder.AddRange(Grid.Columns.Cast(Of DataGridViewColumn)().Where(Function(d) Not lstOrder.Contains(d)).ToList())
            Dim bInOrder As Boolean = True
            For iIndex As Integer = 0 To lstOrder.Count - 1
                If lstOrder(iIndex).Index <> iIndex OrElse lstOrder(iIndex).DisplayIndex <> iIndex Then bInOrder = False
            Next
            If bInOrder Then Exit Sub
            Dim iRow As Integer = If(Grid.CurrentCell Is Nothing, -1, Grid.CurrentCell.RowIndex)
            Dim dgcFocus As DataGridViewColumn = If(Grid.CurrentCell Is Nothing, Nothing, Grid.CurrentCell.OwningColumn)
            _bSyncing = True
            Try
                If Grid.IsCurrentCellInEditMode Then Grid.EndEdit()
                Grid.Columns.Clear()
                Grid.Columns.AddRange(lstOrder.ToArray())
                If iRow >= 0 AndAlso iRow < Grid.Rows.Count AndAlso dgcFocus IsNot Nothing AndAlso dgcFocus.Visible Then Grid.CurrentCell = Grid.Rows(iRow).Cells(dgcFocus.Index)
            Finally
                _bSyncing = False
            End Try
            CheckFocusedRowChanged()
        End Sub

        ''' <summary>Numbers the shown columns 0.. in order, colMoved taking its new place.</summary>
        Friend Sub RenumberVisibleColumns(colMoved As GridColumn)
            Dim lstVisible As List(Of GridColumn) = _colColumns.Where(Function(c) c.Visible AndAlso c IsNot colMoved).OrderBy(Function(c) c.VisibleIndex).ToList()
            If colMoved.Visible Then lstVisible.Insert(Math.Min(colMoved.VisibleIndex, lstVisible.Count), colMoved)
            For iIndex As Integer = 0 To lstVisible.Count - 1
                lstVisible(iIndex).SetVisibleIndexQuiet(iIndex)
            Next
        End Sub

        ''' <summary>Puts the view's options in force on the grid.</summary>
        Protected Friend Overridable Sub ApplyOptions()
            If Grid Is Nothing Then Exit Sub
            With Grid
                .ReadOnly = Not _typOptionsBehavior.Editable OrElse _typOptionsBehavior.ReadOnly
                .RowHeadersVisible = _typOptionsView.ShowIndicator
                .MultiSelect = _typOptionsSelection.MultiSelect
                .SelectionMode = If(_typOptionsSelection.MultiSelect AndAlso _typOptionsSelection.MultiSelectMode = GridMultiSelectMode.CellSelect, DataGridViewSelectionMode.CellSelect, DataGridViewSelectionMode.FullRowSelect)
                .AllowUserToOrderColumns = _typOptionsCustomization.AllowColumnMoving
                .AllowUserToResizeColumns = _typOptionsCustomization.AllowColumnResizing
                .AllowUserToResizeRows = _typOptionsCustomization.AllowRowSizing
                .StandardTab = Not _typOptionsNavigation.UseTabKey
                .Invalidate()
            End With
            ' Options leave the column order as it is (re-ordering rebuilds the grid's columns, which drops its
            ' rows when this runs while the grid binds a new data source, e.g. from a CurrentCellChanged handler).
            For Each colColumn As GridColumn In _colColumns
                If colColumn._dgcColumn IsNot Nothing Then colColumn.ApplyToGridColumn(colColumn._dgcColumn)
            Next
        End Sub

        Friend Sub InvalidateGrid()
            _iDataVersion += 1
            Grid?.Invalidate()
        End Sub

        ''' <summary>Gives a cell the look of its column and of the format conditions that hold for its row.</summary>
        Friend Overridable Sub FormatCell(e As DataGridViewCellFormattingEventArgs)
            Dim colColumn As GridColumn = TryCast(Grid.Columns(e.ColumnIndex).Tag, GridColumn)
            Dim riCheck As RepositoryItemCheckEdit = If(colColumn Is Nothing, Nothing, TryCast(colColumn.ColumnEdit, RepositoryItemCheckEdit))
            If riCheck IsNot Nothing AndAlso TypeOf Grid.Columns(e.ColumnIndex) Is DataGridViewCheckBoxColumn Then
                ' The check box shows the state the value stands for (ValueChecked / ValueUnchecked / ValueGrayed).
                Dim eState As CheckState = riCheck.GetCheckState(e.Value)
                e.Value = If(riCheck.AllowGrayed, CObj(eState), CObj(eState = CheckState.Checked))
                e.FormattingApplied = True
            End If
            If _colFormatConditions.Count = 0 Then Exit Sub
            Dim oRow As Object = GetRow(e.RowIndex)
            For Each sfcCondition As StyleFormatCondition In _colFormatConditions
                If (sfcCondition.ApplyToRow OrElse sfcCondition.Column Is Nothing OrElse sfcCondition.Column Is colColumn) AndAlso sfcCondition.Matches(oRow, _iDataVersion) Then
                    sfcCondition.Appearance.ApplyTo(e.CellStyle)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Without EnableAppearanceFocusedRow the focused row keeps its own look, all but the focused cell
        ''' (while EnableAppearanceFocusedCell); rows selected by multi-selection stay marked.
        ''' </summary>
        Friend Sub ApplyFocusLook(e As DataGridViewCellFormattingEventArgs)
            If _typOptionsSelection.EnableAppearanceFocusedRow OrElse _typOptionsSelection.MultiSelect Then Exit Sub
            If _typOptionsSelection.EnableAppearanceFocusedCell AndAlso Grid.CurrentCellAddress = New Point(e.ColumnIndex, e.RowIndex) Then Exit Sub
            e.CellStyle.SelectionBackColor = e.CellStyle.BackColor
            e.CellStyle.SelectionForeColor = e.CellStyle.ForeColor
        End Sub

        Friend ReadOnly Property DataVersion As Integer
            Get
                Return _iDataVersion
            End Get
        End Property

#End Region

    End Class

    ''' <summary>Base of the view option sets: a change is put in force on the view's grid.</summary>
    Partial Public Class ViewOptionsBase
        Friend _vwOwner As ColumnView

        Protected Sub OnChanged()
            _vwOwner?.ApplyOptions()
        End Sub
    End Class

End Namespace
