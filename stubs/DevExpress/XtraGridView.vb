' Stand-in for DevExpress.XtraGrid.Views.Grid (commercial WinForms suite, not to be had here): the grid
' view with its options, row styling and click events, selection and hit information.
Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo

Namespace DevExpress.XtraGrid.Views.Grid

    ''' <summary>
    ''' DevExpress also has a CheckBoxRowSelect mode, which this enum lacks.
    ''' </summary>
    Public Enum GridMultiSelectMode
        RowSelect
        CellSelect
    End Enum

#Region "Options"

    Partial Public Class GridOptionsBehavior
        Inherits ViewOptionsBase
        Private _bEditable As Boolean = True
        Private _bReadOnly As Boolean

        Public Property FocusLeaveOnTab As Boolean

        Public Property Editable As Boolean
            Get
                Return _bEditable
            End Get
            Set(value As Boolean)
                _bEditable = value : OnChanged()
            End Set
        End Property

        Public Property [ReadOnly] As Boolean
            Get
                Return _bReadOnly
            End Get
            Set(value As Boolean)
                _bReadOnly = value : OnChanged()
            End Set
        End Property
    End Class

    Partial Public Class GridOptionsView
        Inherits ViewOptionsBase
        Private _bShowIndicator As Boolean = True
        Private _bColumnAutoWidth As Boolean = True

        ''' <summary>Grouping is not offered, so the group panel is never shown; the setting is kept.</summary>
        Public Property ShowGroupPanel As Boolean = True
        ''' <summary>Filtering is by ActiveFilterString only (no filter panel); the setting is kept.</summary>
        Public Property ShowFilterPanelMode As ShowFilterPanelMode

        Public Property ShowIndicator As Boolean
            Get
                Return _bShowIndicator
            End Get
            Set(value As Boolean)
                _bShowIndicator = value : OnChanged()
            End Set
        End Property

        ''' <summary>Columns share out the grid's width in proportion to their Width.</summary>
        Public Property ColumnAutoWidth As Boolean
            Get
                Return _bColumnAutoWidth
            End Get
            Set(value As Boolean)
                _bColumnAutoWidth = value : OnChanged()
            End Set
        End Property
    End Class

    Partial Public Class GridOptionsSelection
        Inherits ViewOptionsBase
        Private _bMultiSelect As Boolean
        Private _eMultiSelectMode As GridMultiSelectMode
        Private _bEnableAppearanceFocusedCell As Boolean = True
        Private _bEnableAppearanceFocusedRow As Boolean = True

        Public Property MultiSelect As Boolean
            Get
                Return _bMultiSelect
            End Get
            Set(value As Boolean)
                _bMultiSelect = value : OnChanged()
            End Set
        End Property

        Public Property MultiSelectMode As GridMultiSelectMode
            Get
                Return _eMultiSelectMode
            End Get
            Set(value As GridMultiSelectMode)
                _eMultiSelectMode = value : OnChanged()
            End Set
        End Property

        Public Property EnableAppearanceFocusedCell As Boolean
            Get
                Return _bEnableAppearanceFocusedCell
            End Get
            Set(value As Boolean)
                _bEnableAppearanceFocusedCell = value : OnChanged()
            End Set
        End Property

        Public Property EnableAppearanceFocusedRow As Boolean
            Get
                Return _bEnableAppearanceFocusedRow
            End Get
            Set(value As Boolean)
                _bEnableAppearanceFocusedRow = value : OnChanged()
            End Set
        End Property
    End Class

    Partial Public Class GridOptionsCustomization
        Inherits ViewOptionsBase
        Private _bAllowColumnMoving As Boolean = True
        Private _bAllowColumnResizing As Boolean = True
        Private _bAllowSort As Boolean = True
        Private _bAllowRowSizing As Boolean

        ''' <summary>Grouping, the header filter menu and hiding by drag are not offered; the settings are kept.</summary>
        Public Property AllowGroup As Boolean = True
        Public Property AllowFilter As Boolean = True
        Public Property AllowQuickHideColumns As Boolean = True

        Public Property AllowColumnMoving As Boolean
            Get
                Return _bAllowColumnMoving
            End Get
            Set(value As Boolean)
                _bAllowColumnMoving = value : OnChanged()
            End Set
        End Property

        Public Property AllowColumnResizing As Boolean
            Get
                Return _bAllowColumnResizing
            End Get
            Set(value As Boolean)
                _bAllowColumnResizing = value : OnChanged()
            End Set
        End Property

        Public Property AllowSort As Boolean
            Get
                Return _bAllowSort
            End Get
            Set(value As Boolean)
                _bAllowSort = value : OnChanged()
            End Set
        End Property

        Public Property AllowRowSizing As Boolean
            Get
                Return _bAllowRowSizing
            End Get
            Set(value As Boolean)
                _bAllowRowSizing = value : OnChanged()
            End Set
        End Property
    End Class

    Partial Public Class GridOptionsNavigation
        Inherits ViewOptionsBase
        Private _bUseTabKey As Boolean = True

        ''' <summary>Enter moves to the next column (read by the grid as keys arrive).</summary>
        Public Property EnterMoveNextColumn As Boolean

        Public Property UseTabKey As Boolean
            Get
                Return _bUseTabKey
            End Get
            Set(value As Boolean)
                _bUseTabKey = value : OnChanged()
            End Set
        End Property
    End Class

#End Region

    Partial Public Class GridViewAppearances
        Public ReadOnly Property HeaderPanel As New AppearanceObject
    End Class

#Region "Event arguments"

    Partial Public Class RowStyleEventArgs
        Inherits EventArgs

        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Appearance As AppearanceObject

        Public Sub New(iRowHandle As Integer, apAppearance As AppearanceObject)
            RowHandle = iRowHandle
            Appearance = apAppearance
        End Sub
    End Class

    Public Delegate Sub RowStyleEventHandler(sender As Object, e As RowStyleEventArgs)

    Partial Public Class RowCellStyleEventArgs
        Inherits EventArgs

        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property CellValue As Object
        Public ReadOnly Property Appearance As AppearanceObject

        Public Sub New(iRowHandle As Integer, colColumn As GridColumn, oCellValue As Object, apAppearance As AppearanceObject)
            RowHandle = iRowHandle
            Column = colColumn
            CellValue = oCellValue
            Appearance = apAppearance
        End Sub
    End Class

    Public Delegate Sub RowCellStyleEventHandler(sender As Object, e As RowCellStyleEventArgs)

    Partial Public Class RowClickEventArgs
        Inherits MouseEventArgs

        Public ReadOnly Property RowHandle As Integer

        Public Sub New(e As MouseEventArgs, iRowHandle As Integer)
            MyBase.New(e.Button, e.Clicks, e.X, e.Y, e.Delta)
            RowHandle = iRowHandle
        End Sub
    End Class

    Public Delegate Sub RowClickEventHandler(sender As Object, e As RowClickEventArgs)

#End Region

    ''' <summary>The grid view: rows and columns on a GridControl, with row styling, clicks and selection.</summary>
    Partial Public Class GridView
        Inherits ColumnView

        Private _iColumnPanelRowHeight As Integer = -1
        Private ReadOnly _typAppearance As New GridViewAppearances

        ''' <summary>
        ''' FormatCell raises this once for every cell it formats, so a handler runs many times per
        ''' row and its Appearance changes reach only the one cell being formatted. DevExpress
        ''' raises RowStyle once per row, and the look applies to the whole row.
        ''' </summary>
        Public Event RowStyle As RowStyleEventHandler
        Public Event RowCellStyle As RowCellStyleEventHandler
        Public Event RowClick As RowClickEventHandler

        Public Sub New()
            AddHandler _typAppearance.HeaderPanel.Changed, Sub() ApplyOptions()
        End Sub

        ''' <summary>Height of the column header row; -1 leaves it to the font.</summary>
        Public Property ColumnPanelRowHeight As Integer
            Get
                Return _iColumnPanelRowHeight
            End Get
            Set(value As Integer)
                _iColumnPanelRowHeight = value
                ApplyOptions()
            End Set
        End Property

        ''' <summary>The looks of the view's elements (HeaderPanel: the column headers).</summary>
        Public ReadOnly Property Appearance As GridViewAppearances
            Get
                Return _typAppearance
            End Get
        End Property

        Protected Friend Overrides Sub ApplyOptions()
            MyBase.ApplyOptions()
            If GridControl Is Nothing Then Exit Sub
            With _typAppearance.HeaderPanel
                If .Options.UseForeColor OrElse .Options.UseBackColor OrElse .Options.UseFont Then
                    GridControl.EnableHeadersVisualStyles = False
                    .ApplyTo(GridControl.ColumnHeadersDefaultCellStyle)
                End If
            End With
            If _iColumnPanelRowHeight > 0 Then
                GridControl.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
                GridControl.ColumnHeadersHeight = _iColumnPanelRowHeight
            Else
                GridControl.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            End If
        End Sub

        ''' <summary>Format conditions first, then RowStyle and RowCellStyle handlers may change the look.</summary>
        Friend Overrides Sub FormatCell(e As DataGridViewCellFormattingEventArgs)
            MyBase.FormatCell(e)
            Dim colColumn As GridColumn = TryCast(GridControl.Columns(e.ColumnIndex).Tag, GridColumn)
            Dim apAppearance As New AppearanceObject
            apAppearance.LoadFrom(e.CellStyle)
            RaiseEvent RowStyle(Me, New RowStyleEventArgs(e.RowIndex, apAppearance))
            If colColumn IsNot Nothing Then RaiseEvent RowCellStyle(Me, New RowCellStyleEventArgs(e.RowIndex, colColumn, GetRowCellValue(e.RowIndex, colColumn), apAppearance))
            apAppearance.ApplyTo(e.CellStyle)
            ApplyFocusLook(e)
        End Sub

        Friend Sub OnRowClick(e As DataGridViewCellMouseEventArgs)
            Dim rctCell As Rectangle = GridControl.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False)
            Dim meArgs As New MouseEventArgs(e.Button, e.Clicks, rctCell.X + e.X, rctCell.Y + e.Y, e.Delta)
            RaiseEvent RowClick(Me, New RowClickEventArgs(meArgs, e.RowIndex))
        End Sub

#Region "Hit information"

        ''' <summary>What lies under a point of the grid control (row, cell, column header).</summary>
        Public Function CalcHitInfo(ptPoint As Point) As GridHitInfo
            ' Only RowHandle, Column, InRow and InRowCell are filled. DevExpress's hit info also
            ' reports column headers, the indicator and other areas through InColumn, HitTest and
            ' more, and this stub has none of these. A header hit here only sets Column, with
            ' InRow left False.
            Dim hiInfo As New GridHitInfo
            If GridControl Is Nothing Then Return hiInfo
            Dim htInfo As DataGridView.HitTestInfo = GridControl.HitTest(ptPoint.X, ptPoint.Y)
            If htInfo.ColumnIndex >= 0 Then hiInfo.Column = TryCast(GridControl.Columns(htInfo.ColumnIndex).Tag, GridColumn)
            Select Case htInfo.Type
                Case DataGridViewHitTestType.Cell
                    hiInfo.RowHandle = htInfo.RowIndex
                    hiInfo.InRow = True
                    hiInfo.InRowCell = True
                Case DataGridViewHitTestType.RowHeader
                    hiInfo.RowHandle = htInfo.RowIndex
                    hiInfo.InRow = True
            End Select
            Return hiInfo
        End Function

        Public Function CalcHitInfo(iX As Integer, iY As Integer) As GridHitInfo
            Return CalcHitInfo(New Point(iX, iY))
        End Function

        ''' <summary>The geometry of the shown cells.</summary>
        Public Function GetViewInfo() As GridViewInfo
            Return New GridViewInfo(Me)
        End Function

#End Region

#Region "Selection and rows"

        ''' <summary>
        ''' The result follows the DataGridView's own selection, sorted and without repeats, so it
        ''' can be empty after ClearSelection. When multi-selection is off, DevExpress always
        ''' returns the focused row.
        ''' </summary>
        Public Function GetSelectedRows() As Integer()
            If GridControl Is Nothing Then Return New Integer() {}
            Dim hsRows As New SortedSet(Of Integer)
            For Each dgcCell As DataGridViewCell In GridControl.SelectedCells
                hsRows.Add(dgcCell.RowIndex)
            Next
            For Each dgrRow As DataGridViewRow In GridControl.SelectedRows
                hsRows.Add(dgrRow.Index)
            Next
            Return hsRows.ToArray()
        End Function

        Public Function IsRowSelected(iRowHandle As Integer) As Boolean
            Return GetSelectedRows().Contains(iRowHandle)
        End Function

        Public Sub SelectRow(iRowHandle As Integer)
            If GridControl Is Nothing OrElse iRowHandle < 0 OrElse iRowHandle >= GridControl.Rows.Count Then Exit Sub
            GridControl.Rows(iRowHandle).Selected = True
        End Sub

        Public Sub ClearSelection()
            GridControl?.ClearSelection()
        End Sub

        ''' <summary>
        ''' Adds a new row to the data source and focuses it. Table data gets a committed blank row (the grid
        ''' shows it once); other lists take the list's own new item.
        ''' </summary>
        Public Sub AddNewRow()
            ' No InitNewRow event is raised here, unlike DevExpress. The new row also does not
            ' wait under DevExpress's new-item row handle until UpdateCurrentRow: it goes into the
            ' table or list at once and is focused by its ordinary index.
            If GridControl Is Nothing OrElse GridControl.DataSource Is Nothing Then Exit Sub
            CloseEditor()
            Dim dvRows As DataView = TryCast(GetList(), DataView)
            If dvRows IsNot Nothing Then
                Dim drNew As DataRow = dvRows.Table.NewRow()
                dvRows.Table.Rows.Add(drNew)
                For iRow As Integer = dvRows.Count - 1 To 0 Step -1
                    If dvRows(iRow).Row Is drNew Then FocusedRowHandle = iRow : Exit Sub
                Next
                Exit Sub
            End If
            Dim blList As System.ComponentModel.IBindingList = TryCast(GetList(), System.ComponentModel.IBindingList)
            If blList Is Nothing OrElse Not blList.AllowNew Then Exit Sub
            Dim oNew As Object = blList.AddNew()
            TryCast(blList, System.ComponentModel.ICancelAddNew)?.EndNew(blList.IndexOf(oNew))
            FocusedRowHandle = blList.IndexOf(oNew)
        End Sub

        ''' <summary>
        ''' Sets each shown column's width to fit its caption and values; with ColumnAutoWidth the columns
        ''' then share the grid's width in those proportions, unless bApplyAutoWidth is False (exact widths).
        ''' </summary>
        Public Sub BestFitColumns(Optional bApplyAutoWidth As Boolean = True)
            If Not bApplyAutoWidth Then OptionsView.ColumnAutoWidth = False
            For Each colColumn As GridColumn In VisibleColumns
                If colColumn._dgcColumn IsNot Nothing AndAlso colColumn._dgcColumn.DataGridView IsNot Nothing Then
                    colColumn.Width = colColumn._dgcColumn.GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, True)
                End If
            Next
        End Sub

#End Region

    End Class

End Namespace

Namespace DevExpress.XtraGrid.Views.Grid.ViewInfo

    Partial Public Class GridHitInfo
        Public Property RowHandle As Integer = GridControl.InvalidRowHandle
        Public Property Column As GridColumn
        Public Property InRow As Boolean
        Public Property InRowCell As Boolean
    End Class

    Partial Public Class GridCellInfo
        ''' <summary>The cell's rectangle in grid control coordinates.</summary>
        Public Property Bounds As Rectangle
    End Class

    Partial Public Class GridViewInfo
        Private ReadOnly _gdvView As GridView

        Public Sub New(gdvView As GridView)
            _gdvView = gdvView
        End Sub

        ''' <summary>The cell under a hit, or Nothing when the hit is not on a shown cell.</summary>
        Public Function GetGridCellInfo(hiInfo As GridHitInfo) As GridCellInfo
            If hiInfo Is Nothing OrElse Not hiInfo.InRowCell OrElse hiInfo.Column Is Nothing Then Return Nothing
            Return GetGridCellInfo(hiInfo.RowHandle, hiInfo.Column)
        End Function

        Public Function GetGridCellInfo(iRowHandle As Integer, colColumn As GridColumn) As GridCellInfo
            Dim grdControl As GridControl = _gdvView.GridControl
            If grdControl Is Nothing OrElse colColumn Is Nothing OrElse colColumn._dgcColumn Is Nothing OrElse iRowHandle < 0 OrElse iRowHandle >= grdControl.Rows.Count Then Return Nothing
            Return New GridCellInfo With {.Bounds = grdControl.GetCellDisplayRectangle(colColumn._dgcColumn.Index, iRowHandle, False)}
        End Function
    End Class

End Namespace
