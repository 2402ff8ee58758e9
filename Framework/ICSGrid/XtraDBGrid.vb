Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Grid

Namespace ICSGrid
    ''' <summary>
    ''' The module's data grid: a grid control that loads its rows from a grid definition (SQL by grid
    ''' name, or SQL_Statement) through the database connection, offers the DataGrid-style access the
    ''' screens use (CurrentRowIndex, Item(row, column), TableStyles) and a right-click menu of actions
    ''' (AddNewMenu) that open the module's screens for the current row.
    ''' </summary>
    Public Class XtraDBGrid
        Inherits DevExpress.XtraGrid.GridControl

        ''' <summary>
        ''' Raised first by ProcessCmdKey for every command key; a handler that sets Handled stops
        ''' both the Tab moves to NextControl or PreviousControl and the grid's own key handling.
        ''' </summary>
        Public Event ProcessGridKey(ByVal sender As Object, ByVal e As KeyEventArgs)

        ''' <summary>
        ''' Set only by InitialiseGrid; RefreshData does nothing while it is Nothing, so a grid must
        ''' be initialised before it can load rows.
        ''' </summary>
        Private _dbcDatabase As DBConnector.iDatabaseInterface
        ''' <summary>
        ''' Also set by InitialiseGrid; while it is Nothing, named formats are not looked up, load
        ''' errors are not reported and every menu item passes its permission check.
        ''' </summary>
        Private _chlHandler As CentralHandlerLibrary.Handler
        ''' <summary>
        ''' These backing fields keep the grid's settings, so the MainView setter can apply them
        ''' again to a view assigned later.
        ''' </summary>
        Private _bReadOnly As Boolean
        Private _bSelectFullRow As Boolean
        Private _bAllowSorting As Boolean = True
        ''' <summary>
        ''' Made in New; the MainView setter removes it from the grid's views once a different view
        ''' is assigned.
        ''' </summary>
        Private _gdvDefault As XtraDBGridView
        ''' <summary>
        ''' Color.Empty means no header colour was chosen, and the header panel's appearance is then
        ''' left untouched.
        ''' </summary>
        Private _clrHeaderFore As Color = Color.Empty
        ''' <summary>
        ''' Case-insensitive, so a token set as %generatewhere% matches %GenerateWhere% in the SQL;
        ''' these values are pasted into the SQL text, unlike SQLValues, which become bound
        ''' parameters.
        ''' </summary>
        Private ReadOnly _dicSQLVariables As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>Values put in place of tokens of the grid's SQL as bound parameters (e.g. %SearchField1%).</summary>
        Friend ReadOnly SQLValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' This one instance is kept for the grid's life; the ColourCache setter copies entries
        ''' into it instead of replacing it, so a reference taken earlier sees the new colours.
        ''' </summary>
        Private ReadOnly _dicColourValues As New Dictionary(Of String, Color)
        ''' <summary>
        ''' Created by the first NewMenuItem call, which also makes it the grid's ContextMenuStrip.
        ''' </summary>
        Private _mnuGrid As ContextMenuStrip
        ''' <summary>
        ''' Maps each item that has an action to that action, so RunFirstMenu can run it without a
        ''' click; separators get no entry.
        ''' </summary>
        Private ReadOnly _dicMenuActions As New Dictionary(Of ToolStripItem, Action)

        ''' <summary>
        ''' Created in New for this grid; CurrentTableStyle picks the style whose MappingName
        ''' matches the bound table, else the first one.
        ''' </summary>
        Public ReadOnly Property TableStyles As GridTableStyleCollection
        ''' <summary>
        ''' When set and non-empty, ApplyColumnInfo builds the columns from it in Position order
        ''' instead of from the table styles or the data.
        ''' </summary>
        Public Property GridColumnInfo As TB_GridColumnInfoType()
        ''' <summary>Fill GridColumnInfo from the grid definition's columns when the grid is initialised.</summary>
        Public Property AutoFillGridColumnInfo As Boolean = True
        ''' <summary>
        ''' Left empty, InitialiseGrid fills it from ParamName or the grid definition; it may hold
        ''' %tokens% that are replaced on every RefreshData.
        ''' </summary>
        Public Property SQL_Statement As String = ""
        ''' <summary>Parameter name whose rows the grid lists when it has no SQL of its own.</summary>
        Public Property ParamName As String = ""
        ''' <summary>
        ''' When its Generate_Where result is not blank, RefreshData wraps the grid's SQL in a
        ''' subquery filtered by that condition.
        ''' </summary>
        Public Property QueryObject As iQueryGeneration
        ''' <summary>The object that works out the grid's calculated cells, for the screen that sets one.</summary>
        Public Property FieldCalculationObject As Object
        ''' <summary>Seconds the last load from the database took.</summary>
        Public Property GetDataTime As Decimal
        ''' <summary>
        ''' Tab from the last visible column moves focus here in ProcessCmdKey; PreviousControl
        ''' takes Shift+Tab from the first visible column.
        ''' </summary>
        Public Property NextControl As Control
        Public Property PreviousControl As Control
        ''' <summary>Colours by value of ColourField (used when ColourRows is set).</summary>
        Public Property ColourCache As Dictionary(Of String, Color)
            Get
                ' The live dictionary is returned, so changes made through it, or through
                ' SetColourValues, apply straight away.
                Return _dicColourValues
            End Get
            Set(ByVal dicColours As Dictionary(Of String, Color))
                ' Assigning Nothing just empties the cache.
                _dicColourValues.Clear()
                If dicColours IsNot Nothing Then
                    For Each kvpColour As KeyValuePair(Of String, Color) In dicColours
                        _dicColourValues(kvpColour.Key) = kvpColour.Value
                    Next
                End If
            End Set
        End Property
        Public Property ColourField As String = ""
        Public Property ColourRows As Boolean

        Public Sub New()
            ' The default view gets this grid as its control here; the MainView setter discards it
            ' as soon as another view is assigned.
            TableStyles = New GridTableStyleCollection(Me)
            _gdvDefault = New XtraDBGridView With {.GridControl = Me}
        End Sub

        ''' <summary>The grid's view; a view set here (by the designer) takes the grid's settings made before it.</summary>
        Public Shadows Property MainView As DevExpress.XtraGrid.Views.Base.BaseView
            Get
                Return MyBase.MainView
            End Get
            Set(ByVal vwMain As DevExpress.XtraGrid.Views.Base.BaseView)
                MyBase.MainView = vwMain
                ' The default view is removed and forgotten only once, so a later change of view
                ' does not try to remove it again.
                If _gdvDefault IsNot Nothing AndAlso vwMain IsNot _gdvDefault Then
                    ViewCollection.Remove(_gdvDefault)
                    _gdvDefault = Nothing
                End If
                ' The stored settings are written to the new view; SelectFullRow is applied only
                ' when True, and an empty header colour changes nothing.
                If TypeOf vwMain Is GridView Then
                    [ReadOnly] = _bReadOnly
                    If _bSelectFullRow Then SelectFullRow = True
                    AllowSorting = _bAllowSorting
                    HeaderForeColor = _clrHeaderFore
                End If
            End Set
        End Property

#Region " View and data "
        ''' <summary>The grid's view (the designer sets an XtraDBGridView as MainView).</summary>
        Friend ReadOnly Property View As GridView
            Get
                ' Every setting and row property below goes through this cast, so they need
                ' MainView to be a GridView.
                Return CType(MainView, GridView)
            End Get
        End Property

        ''' <summary>The rows of DataSource as a DataView (a DataView, a DataTable or a DataSet's DataMember table).</summary>
        Friend ReadOnly Property DataRows As DataView
            Get
                ' A DataView is used as it is; a DataTable gives its DefaultView; a DataSet gives
                ' the DataMember table when it exists, else its first table. Any other source, or
                ' a DataSet with no tables, gives Nothing, which Rows_Count reads as zero rows.
                If TypeOf DataSource Is DataView Then Return CType(DataSource, DataView)
                If TypeOf DataSource Is DataTable Then Return CType(DataSource, DataTable).DefaultView
                If TypeOf DataSource Is DataSet Then
                    Dim dsData As DataSet = CType(DataSource, DataSet)
                    If DataMember <> "" AndAlso dsData.Tables.Contains(DataMember) Then Return dsData.Tables(DataMember).DefaultView
                    If dsData.Tables.Count > 0 Then Return dsData.Tables(0).DefaultView
                End If
                Return Nothing
            End Get
        End Property

        Public Shadows Property [ReadOnly] As Boolean
            Get
                Return _bReadOnly
            End Get
            Set(ByVal bReadOnly As Boolean)
                _bReadOnly = bReadOnly
                ' Turning off Editable makes every cell read-only, whatever ReadOnly flag each
                ' column was built with.
                View.OptionsBehavior.Editable = Not bReadOnly
            End Set
        End Property

        ''' <summary>A click selects the whole row; no single cell is highlighted.</summary>
        Public Property SelectFullRow As Boolean
            Get
                Return _bSelectFullRow
            End Get
            Set(ByVal bFullRow As Boolean)
                _bSelectFullRow = bFullRow
                ' The focused row stays highlighted either way; full-row selection only turns off
                ' the extra highlight of the focused cell.
                View.OptionsSelection.EnableAppearanceFocusedCell = Not bFullRow
                View.OptionsSelection.EnableAppearanceFocusedRow = True
            End Set
        End Property

        Public Property AllowSorting As Boolean
            Get
                Return _bAllowSorting
            End Get
            Set(ByVal bAllow As Boolean)
                _bAllowSorting = bAllow
                ' ReApplyGridColumnStyles overwrites this with the table style's AllowSorting.
                View.OptionsCustomization.AllowSort = bAllow
            End Set
        End Property

        Public Property HeaderForeColor As Color
            Get
                Return _clrHeaderFore
            End Get
            Set(ByVal clrFore As Color)
                _clrHeaderFore = clrFore
                ' An empty colour is stored but keeps the header's current colour, so setting
                ' Color.Empty does not reset an earlier colour.
                If Not clrFore.IsEmpty Then
                    View.Appearance.HeaderPanel.ForeColor = clrFore
                    View.Appearance.HeaderPanel.Options.UseForeColor = True
                End If
            End Set
        End Property

        ''' <summary>The row shown at the top of the grid.</summary>
        Public Property ShowTopRow As Long
            Get
                Return View.TopRowIndex
            End Get
            Set(ByVal lRow As Long)
                ' The view indexes rows by Integer; CInt raises an overflow for a value outside
                ' that range.
                View.TopRowIndex = CInt(lRow)
            End Set
        End Property

        ''' <summary>Index (in DataSource) of the focused row, -1 when there is none.</summary>
        Public ReadOnly Property CurrentRowIndex As Integer
            Get
                ' Row handles follow the view's sort and grouping, and GetDataSourceRowIndex maps
                ' the focused handle back to the record's place in the data source; a negative
                ' handle, such as a group row, gives -1.
                If View.RowCount = 0 OrElse View.FocusedRowHandle < 0 Then Return -1
                Return View.GetDataSourceRowIndex(View.FocusedRowHandle)
            End Get
        End Property

        Public ReadOnly Property Rows_Count As Integer
            Get
                ' Counts the rows of DataRows, which is 0 when there is no data source.
                Dim dvRows As DataView = DataRows
                Return If(dvRows Is Nothing, 0, dvRows.Count)
            End Get
        End Property

        Public ReadOnly Property Columns_Count As Integer
            Get
                ' With a table style, its column styles are counted, hidden zero-width ones
                ' included; otherwise the data table's columns are counted.
                Dim tsStyle As DataGridTableStyle = CurrentTableStyle()
                If tsStyle IsNot Nothing Then Return tsStyle.GridColumnStyles.Count
                Dim dvRows As DataView = DataRows
                Return If(dvRows Is Nothing, 0, dvRows.Table.Columns.Count)
            End Get
        End Property

        ''' <summary>The row (index in DataSource) and column (index of ColIndex) of the focused cell.</summary>
        Public Shadows Property CurrentCell As DataGridCell
            Get
                ' A field unknown to ColIndex (-1) is clamped to column 0, and so is a view with
                ' no focused column.
                Dim iColumn As Integer = If(View.FocusedColumn Is Nothing, 0, Math.Max(ColIndex(View.FocusedColumn.FieldName), 0))
                Return New DataGridCell(CurrentRowIndex, iColumn)
            End Get
            Set(ByVal dgcCell As DataGridCell)
                ' GetRowHandle turns the data-source index into the view's handle under the
                ' current sort; if no view column matches the named field, only the row moves.
                View.FocusedRowHandle = View.GetRowHandle(dgcCell.RowNumber)
                Dim colFocus As GridColumn = View.Columns(ColumnName(dgcCell.ColumnNumber))
                If colFocus IsNot Nothing Then View.FocusedColumn = colFocus
            End Set
        End Property

        ''' <summary>The value in row iRow (index in DataSource) of column oColumn (index or name).</summary>
        Default Public Shadows Property Item(ByVal iRow As Integer, ByVal oColumn As Object) As Object
            Get
                ' The column is named through ColumnName, so a number counts by table-style
                ' position when a style exists, else by data position.
                Return DataRows(iRow)(ColumnName(oColumn))
            End Get
            Set(ByVal oValue As Object)
                ' Nothing is written as DBNull.Value.
                DataRows(iRow)(ColumnName(oColumn)) = If(oValue, DBNull.Value)
            End Set
        End Property

        Default Public Shadows Property Item(ByVal dgcCell As DataGridCell) As Object
            Get
                ' Forwards to Item(row, column) with the cell's column number.
                Return Item(dgcCell.RowNumber, dgcCell.ColumnNumber)
            End Get
            Set(ByVal oValue As Object)
                Item(dgcCell.RowNumber, dgcCell.ColumnNumber) = oValue
            End Set
        End Property

        ''' <summary>Index of a column: its place in the table style, else in the data; -1 when absent.</summary>
        Public Function ColIndex(ByVal sColumnName As String) As Integer
            ' With a table style, only its MappingNames count: styles [Code, Description] give
            ' ColIndex("Description") = 1 and ColIndex("ID") = -1, even when ID is in the data.
            Dim tsStyle As DataGridTableStyle = CurrentTableStyle()
            If tsStyle IsNot Nothing Then
                For iColumn As Integer = 0 To tsStyle.GridColumnStyles.Count - 1
                    If String.Equals(tsStyle.GridColumnStyles(iColumn).MappingName, sColumnName, StringComparison.OrdinalIgnoreCase) Then Return iColumn
                Next
                Return -1
            End If
            Dim dvRows As DataView = DataRows
            If dvRows Is Nothing Then Return -1
            ' DataColumnCollection.IndexOf gives the column's place in the data table, or -1 when
            ' absent.
            Return dvRows.Table.Columns.IndexOf(sColumnName)
        End Function

        Public Function get_ColIndex(ByVal sColumnName As String) As Integer
            ' Same result as ColIndex, under the get_ name.
            Return ColIndex(sColumnName)
        End Function

        Private Function ColumnName(ByVal oColumn As Object) As String
            ' A string is taken as the field name unchanged and a GridColumn gives its FieldName;
            ' anything else is converted with CInt and looked up by position, which raises an
            ' exception for a non-numeric value.
            If TypeOf oColumn Is String Then Return CStr(oColumn)
            If TypeOf oColumn Is GridColumn Then Return CType(oColumn, GridColumn).FieldName
            Dim iColumn As Integer = CInt(oColumn)
            Dim tsStyle As DataGridTableStyle = CurrentTableStyle()
            If tsStyle IsNot Nothing Then Return tsStyle.GridColumnStyles(iColumn).MappingName
            Return DataRows.Table.Columns(iColumn).ColumnName
        End Function

        ''' <summary>The table style for the bound table (by name, else the first one).</summary>
        Private Function CurrentTableStyle() As DataGridTableStyle
            ' Falls back to TableStyles(0) when no style matches the table's name or there is no
            ' data yet, so a single style serves any table.
            If TableStyles.Count = 0 Then Return Nothing
            Dim dvRows As DataView = DataRows
            If dvRows IsNot Nothing Then
                For Each tsStyle As DataGridTableStyle In TableStyles
                    If String.Equals(tsStyle.MappingName, dvRows.Table.TableName, StringComparison.OrdinalIgnoreCase) Then Return tsStyle
                Next
            End If
            Return TableStyles(0)
        End Function

        Public Sub SetColourValues(ByVal sValue As String, ByVal sColour As String)
            ' Keys use the dictionary's default case-sensitive comparer; a second call for the
            ' same value replaces its colour.
            _dicColourValues(sValue) = Color.FromName(sColour)
        End Sub

        ''' <summary>Focuses the row at index iRow of DataSource.</summary>
        Public Overloads Sub [Select](ByVal iRow As Integer)
            ' iRow is a data-source index; GetRowHandle turns it into the view's handle, so the
            ' same record is focused whatever the sort.
            View.FocusedRowHandle = View.GetRowHandle(iRow)
        End Sub
#End Region

#Region " Columns "
        ''' <summary>Rebuilds the view's columns from the table style of the bound table.</summary>
        Public Sub ReApplyGridColumnStyles()
            Dim tsStyle As DataGridTableStyle = CurrentTableStyle()
            If tsStyle Is Nothing Then Exit Sub
            ' Every existing column goes, including any a screen added or hid, and the columns are
            ' rebuilt only from the styles.
            View.Columns.Clear()
            For iColumn As Integer = 0 To tsStyle.GridColumnStyles.Count - 1
                Dim cstStyle As DataGridColumnStyle = tsStyle.GridColumnStyles(iColumn)
                Dim colGrid As New GridColumn With {.FieldName = cstStyle.MappingName, .Caption = cstStyle.HeaderText, .Width = cstStyle.Width}
                ' The select-row column style is always read-only, whatever its own ReadOnly says.
                colGrid.OptionsColumn.ReadOnly = cstStyle.ReadOnly OrElse TypeOf cstStyle Is DataGridNoActiveCellColumn_SelectRow
                colGrid.OptionsColumn.AllowEdit = Not colGrid.OptionsColumn.ReadOnly
                colGrid.AppearanceCell.TextOptions.HAlignment = ToHorzAlignment(cstStyle.Alignment)
                colGrid.AppearanceCell.Options.UseTextOptions = True
                ' A formatted text-box style gets a custom display format; a bool style gets a
                ' check editor that stores the style's own true, false and null values in the
                ' cell.
                If TypeOf cstStyle Is DataGridTextBoxColumn AndAlso CType(cstStyle, DataGridTextBoxColumn).Format <> "" Then
                    colGrid.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Custom
                    colGrid.DisplayFormat.FormatString = CType(cstStyle, DataGridTextBoxColumn).Format
                ElseIf TypeOf cstStyle Is DataGridBoolColumn Then
                    Dim bcStyle As DataGridBoolColumn = CType(cstStyle, DataGridBoolColumn)
                    colGrid.ColumnEdit = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit With {
                        .ValueChecked = bcStyle.TrueValue, .ValueUnchecked = bcStyle.FalseValue, .ValueGrayed = bcStyle.NullValue, .AllowGrayed = bcStyle.AllowNull}
                End If
                View.Columns.Add(colGrid)
                ' A zero-width style becomes a hidden column, which stays in View.Columns so its
                ' field can be shown again later.
                colGrid.Visible = cstStyle.Width > 0
            Next
            ' Sorting follows the style, and a full-row or select-row type as the first column
            ' style switches on full-row selection.
            AllowSorting = tsStyle.AllowSorting
            If TypeOf tsStyle.GridColumnStyles.Cast(Of Object).FirstOrDefault() Is DataGridSelectFullRow OrElse
               TypeOf tsStyle.GridColumnStyles.Cast(Of Object).FirstOrDefault() Is DataGridNoActiveCellColumn_SelectRow Then SelectFullRow = True
        End Sub

        Private _sAppliedLayout As String

        ''' <summary>The data's columns, the table style's and GridColumnInfo's, as one text.</summary>
        Private Function ColumnLayout(ByVal dtData As DataTable) As String
            Dim tsStyle As DataGridTableStyle = CurrentTableStyle()
            ' Columns ID and Code, one style Code of width 80 and no GridColumnInfo give
            ' "ID,Code|Code:80|"; any change of data columns, style widths or column info changes
            ' this text, so RefreshData rebuilds the columns.
            Return String.Join(",", dtData.Columns.Cast(Of DataColumn).Select(Function(dc) dc.ColumnName)) & "|" &
                If(tsStyle Is Nothing, "", String.Join(",", tsStyle.GridColumnStyles.Cast(Of DataGridColumnStyle).Select(Function(cs) cs.MappingName & ":" & cs.Width))) & "|" &
                If(GridColumnInfo Is Nothing, "", String.Join(",", GridColumnInfo.Select(Function(gci) gci.DBFieldName & ":" & gci.HeaderText & ":" & gci.ColWidth & ":" & gci.Visible & ":" & gci.Position)))
        End Function

        ''' <summary>Builds the view's columns from GridColumnInfo (by Position), or from the data.</summary>
        Private Sub ApplyColumnInfo()
            ' Without column info, table styles come first; only without them is every data column
            ' shown.
            If GridColumnInfo Is Nothing OrElse GridColumnInfo.Length = 0 Then
                If TableStyles.Count > 0 Then ReApplyGridColumnStyles() : Exit Sub
                View.Columns.Clear()
                Dim dvRows As DataView = DataRows
                If dvRows Is Nothing Then Exit Sub
                ' The caption gets a space at each lowercase-to-uppercase boundary:
                ' "CustomerRefNo" becomes "Customer Ref No", while "VATCode" stays whole. Any name
                ' ending in "id", such as "Paid", is hidden like a key column.
                For Each dcData As DataColumn In dvRows.Table.Columns
                    ' Key columns (ID, ...ID) and the look-up's NumericValue are carried in the rows but not shown.
                    Dim bKey As Boolean = dcData.ColumnName.EndsWith("ID", StringComparison.OrdinalIgnoreCase) OrElse
                                          String.Equals(dcData.ColumnName, "NumericValue", StringComparison.OrdinalIgnoreCase)
                    ' As the suite does, "EffectiveDate" is captioned "Effective Date".
                    Dim colGrid As New GridColumn With {.FieldName = dcData.ColumnName,
                                                        .Caption = System.Text.RegularExpressions.Regex.Replace(dcData.ColumnName, "(?<=[a-z])(?=[A-Z])", " ")}
                    View.Columns.Add(colGrid)
                    ' Hidden columns stay in View.Columns, so their values can still be read by
                    ' field name.
                    colGrid.Visible = Not bKey
                Next
                Exit Sub
            End If
            View.Columns.Clear()
            ' OrderBy is a stable sort, so entries with positions 3, 1, 2 are added as 1, 2, 3,
            ' and equal positions keep their array order.
            For Each gciInfo As TB_GridColumnInfoType In GridColumnInfo.OrderBy(Function(gci) gci.Position)
                Dim colGrid As New GridColumn With {.FieldName = gciInfo.DBFieldName, .Caption = gciInfo.HeaderText, .Width = gciInfo.ColWidth}
                ' Any flag other than No makes the column read-only.
                colGrid.OptionsColumn.ReadOnly = (gciInfo.ReadonlyFlag <> DBConnector.YesNoType.No)
                colGrid.OptionsColumn.AllowEdit = Not colGrid.OptionsColumn.ReadOnly
                colGrid.OptionsColumn.FixedWidth = (gciInfo.FixedWidth <> DBConnector.YesNoType.No)
                colGrid.AppearanceCell.TextOptions.HAlignment = ToHorzAlignment(gciInfo.Alignment)
                colGrid.AppearanceCell.Options.UseTextOptions = True
                If gciInfo.Format <> "" Then
                    ' Date and Number fields get DateTime and Numeric formatting; any other field
                    ' type uses a custom format.
                    colGrid.DisplayFormat.FormatType = If(gciInfo.FieldType = FieldTypeEnum.Date, DevExpress.Utils.FormatType.DateTime,
                                                          If(gciInfo.FieldType = FieldTypeEnum.Number, DevExpress.Utils.FormatType.Numeric, DevExpress.Utils.FormatType.Custom))
                    ' The format is a named display format of the user's language (Date_Short ...) or a format string.
                    Dim sFormat As String = If(_chlHandler Is Nothing, "", _chlHandler.Language.Formats(gciInfo.Format))
                    ' When the language lookup gives an empty text, the stored format itself is
                    ' used as the format string, for example "#,##0.00".
                    colGrid.DisplayFormat.FormatString = If(sFormat <> "", sFormat, gciInfo.Format)
                End If
                View.Columns.Add(colGrid)
                ' A column is shown only when it is marked visible and has a width above zero.
                colGrid.Visible = gciInfo.Visible AndAlso gciInfo.ColWidth > 0
            Next
            ' A wide column takes what the others leave of the grid's width.
            For Each gciInfo As TB_GridColumnInfoType In GridColumnInfo.Where(Function(gci) gci.IsWideColumn)
                ' With a client width of 800, other visible widths of 100 and 200 and a wide
                ' ColWidth of 150, the wide column gets 800 - 300 - 20 = 480; on a narrower grid
                ' its ColWidth is kept as the minimum.
                Dim iOthers As Integer = GridColumnInfo.Where(Function(gci) Not gci.IsWideColumn AndAlso gci.Visible).Sum(Function(gci) gci.ColWidth)
                View.Columns(gciInfo.DBFieldName).Width = Math.Max(gciInfo.ColWidth, ClientSize.Width - iOthers - 20)
            Next
        End Sub

        Private Shared Function ToHorzAlignment(ByVal eAlignment As HorizontalAlignment) As DevExpress.Utils.HorzAlignment
            ' Right maps to Far and Center to Center; Left and any other value map to Near.
            Select Case eAlignment
                Case HorizontalAlignment.Center : Return DevExpress.Utils.HorzAlignment.Center
                Case HorizontalAlignment.Right : Return DevExpress.Utils.HorzAlignment.Far
                Case Else : Return DevExpress.Utils.HorzAlignment.Near
            End Select
        End Function
#End Region

#Region " Loading from the database "
        ''' <summary>Value put in place of a token (such as %GenerateWhere%) of the grid's SQL.</summary>
        Public Property SQLVariables(ByVal sToken As String) As String
            Get
                Dim sValue As String = Nothing
                ' An unset token reads as "" and does not raise an error.
                Return If(_dicSQLVariables.TryGetValue(sToken, sValue), sValue, "")
            End Get
            Set(ByVal sValue As String)
                ' Nothing is stored as "", so ApplyTokens removes the token from the SQL.
                _dicSQLVariables(sToken) = If(sValue, "")
            End Set
        End Property

        ''' <summary>
        ''' Names the grid, gives it the connection and the handler, and reads its definition: the SQL
        ''' (unless SQL_Statement is set) and, with AutoFillGridColumnInfo, the columns.
        ''' </summary>
        Public Sub InitialiseGrid(ByVal sGridName As String, ByVal dbcDatabase As DBConnector.iDatabaseInterface, ByVal chlHandler As CentralHandlerLibrary.Handler)
            ' Stored first, because the instance ReadDefinition and later RefreshData calls read
            ' these fields.
            _dbcDatabase = dbcDatabase
            _chlHandler = chlHandler
            Dim dtDefinition As DataTable = Nothing
            ' In the parameter list query, %ParamName% is bound as a parameter through SQLValues,
            ' and %InnerSQL% is a text token set through SQLVariables.
            If SQL_Statement = "" AndAlso ParamName <> "" Then
                SQL_Statement = "SELECT ID, Code, Description, NumField1 AS NumericValue FROM Param WHERE Param = %ParamName% AND Active = 1 %InnerSQL%"
                SQLValues("%ParamName%") = ParamName
            ElseIf SQL_Statement = "" Then
                ' A grid with no definition gets "", which leaves RefreshData doing nothing.
                SQL_Statement = GetDefinitionSQL(dbcDatabase, chlHandler, sGridName)
            End If
            If AutoFillGridColumnInfo Then
                ' The columns are read even when SQL_Statement was already set; the grid name is
                ' bound to @p0.
                dtDefinition = ReadDefinition("SELECT FieldName, HeaderText, ColWidth, Position, Alignment, FieldType, Format, ReadOnlyFlag, Visible" &
                                              " FROM GridDefinitionColumn WHERE GridName = @p0 ORDER BY Position", sGridName)
                ' When the definition has no column rows, any GridColumnInfo already set is kept.
                If dtDefinition IsNot Nothing AndAlso dtDefinition.Rows.Count > 0 Then
                    ' Visible is true for any non-zero value; IsWideColumn and FixedWidth are not
                    ' read here, so they keep their defaults.
                    GridColumnInfo = dtDefinition.Rows.Cast(Of DataRow).Select(Function(drColumn) New TB_GridColumnInfoType With {
                        .DBFieldName = drColumn("FieldName").ToString(), .HeaderText = drColumn("HeaderText").ToString(),
                        .ColWidth = CInt(drColumn("ColWidth")), .Position = CInt(drColumn("Position")),
                        .Alignment = CType(CInt(drColumn("Alignment")), HorizontalAlignment), .FieldType = CType(CInt(drColumn("FieldType")), FieldTypeEnum),
                        .Format = drColumn("Format").ToString(), .ReadonlyFlag = CType(CInt(drColumn("ReadOnlyFlag")), DBConnector.YesNoType),
                        .Visible = CInt(drColumn("Visible")) <> 0}).ToArray()
                End If
            End If
        End Sub

        Private Function ReadDefinition(ByVal sSQL As String, ByVal sGridName As String) As DataTable
            ' Uses the connection and handler that InitialiseGrid stored.
            Return ReadDefinition(_dbcDatabase, _chlHandler, sSQL, sGridName)
        End Function

        Private Shared Function ReadDefinition(ByVal dbcDatabase As DBConnector.iDatabaseInterface, ByVal chlHandler As CentralHandlerLibrary.Handler,
                                               ByVal sSQL As String, ByVal sGridName As String) As DataTable
            ' The grid name is passed as the parameter value that @p0 in the SQL refers to.
            Dim dsDefinition As DataSet = dbcDatabase.GetDataSet(sSQL, sGridName)
            If dsDefinition Is Nothing OrElse dsDefinition.Tables.Count = 0 Then
                ' Failures are reported under the InitialiseGrid name even when GetDefinitionSQL
                ' made the call; without a handler Nothing is returned silently.
                chlHandler?.Err_Handler("XtraDBGrid.InitialiseGrid", dbcDatabase.GetErrorException(), MsgBoxStyle.Critical)
                Return Nothing
            End If
            Return dsDefinition.Tables(0)
        End Function

        ''' <summary>The SQL of the grid definition named sGridName, "" when there is none.</summary>
        Friend Shared Function GetDefinitionSQL(ByVal dbcDatabase As DBConnector.iDatabaseInterface, ByVal chlHandler As CentralHandlerLibrary.Handler,
                                                ByVal sGridName As String) As String
            ' Shared, so it can be used without a grid instance; only the first matching row's SQL
            ' is used.
            Dim dtDefinition As DataTable = ReadDefinition(dbcDatabase, chlHandler, "SELECT SQLStatement FROM GridDefinition WHERE GridName = @p0", sGridName)
            Return If(dtDefinition IsNot Nothing AndAlso dtDefinition.Rows.Count > 0, dtDefinition.Rows(0)("SQLStatement").ToString(), "")
        End Function

        ''' <summary>
        ''' Puts the SQL variables (text) and the SQL values (bound parameters @p0, @p1 ... appended to
        ''' lstValues) in place of their tokens.
        ''' </summary>
        Friend Shared Function ApplyTokens(ByVal sSQL As String, ByVal dicVariables As IDictionary(Of String, String),
                                           ByVal dicValues As IDictionary(Of String, Object), ByVal lstValues As List(Of Object)) As String
            ' Variables are replaced first, as text, so a variable may carry value tokens for the
            ' second loop: SQLVariables("%GenerateWhere%") = "AND Code = %SearchField1%" with
            ' SQLValues("%SearchField1%") = "A1" gives "... AND Code = @p0" and lstValues {"A1"}.
            For Each kvpToken As KeyValuePair(Of String, String) In dicVariables
                sSQL = Replace(sSQL, kvpToken.Key, kvpToken.Value, , , CompareMethod.Text)
            Next
            For Each kvpValue As KeyValuePair(Of String, Object) In dicValues
                ' A value whose token is absent adds no parameter, so the numbers stay in
                ' sequence.
                If sSQL.IndexOf(kvpValue.Key, StringComparison.OrdinalIgnoreCase) < 0 Then Continue For
                ' Numbering starts at lstValues.Count, so parameters already in the list keep
                ' their numbers; each place the token appears gets the same @pN.
                sSQL = Replace(sSQL, kvpValue.Key, "@p" & lstValues.Count, , , CompareMethod.Text)
                ' Nothing is bound as DBNull.Value.
                lstValues.Add(If(kvpValue.Value, DBNull.Value))
            Next
            Return sSQL
        End Function

        ''' <summary>
        ''' Runs the grid's SQL (tokens replaced by SQLVariables and bound SQLValues, filtered by the QueryObject's
        ''' Generate_Where) and shows the rows; with bKeepPosition the focused row stays on the same record.
        ''' </summary>
        Public Sub RefreshData(ByVal bKeepPosition As Boolean)
            ' Nothing happens before InitialiseGrid or while there is no SQL.
            If _dbcDatabase Is Nothing OrElse SQL_Statement = "" Then Exit Sub
            Dim oKey As Object = Nothing
            Dim iOldRow As Integer = CurrentRowIndex
            ' The focused record's ID is captured from the old data before DataSource changes;
            ' only data with an ID column keeps its position.
            If bKeepPosition AndAlso iOldRow >= 0 AndAlso DataRows.Table.Columns.Contains("ID") Then oKey = DataRows(iOldRow)("ID")

            Dim sWhere As String = If(QueryObject Is Nothing, "", QueryObject.Generate_Where())
            Dim lstValues As New List(Of Object)
            Dim sSQL As String = ApplyTokens(SQL_Statement, _dicSQLVariables, SQLValues, lstValues)
            ' "SELECT ID, Code FROM Param" with the condition "Code LIKE 'A%'" becomes "SELECT *
            ' FROM (SELECT ID, Code FROM Param) AS tblGrid WHERE Code LIKE 'A%'", so the condition
            ' must name the subquery's columns.
            If sWhere.Trim() <> "" Then sSQL = "SELECT * FROM (" & sSQL & ") AS tblGrid WHERE " & sWhere

            Dim swTimer As Stopwatch = Stopwatch.StartNew()
            Dim dsData As DataSet = _dbcDatabase.GetDataSet(sSQL, lstValues.ToArray())
            ' Only the database call is timed, so a call of 1.5 seconds gives 1.5.
            GetDataTime = CDec(swTimer.Elapsed.TotalSeconds)
            ' On failure the rows shown before stay in place.
            If dsData Is Nothing OrElse dsData.Tables.Count = 0 Then
                _chlHandler?.Err_Handler("XtraDBGrid.RefreshData", _dbcDatabase.GetErrorException(), MsgBoxStyle.Critical)
                Exit Sub
            End If
            ' Binding the table's DefaultView means DataRows returns this same view.
            DataSource = dsData.Tables(0).DefaultView
            ' The columns are built again only when their layout changed, so a column a screen hid stays hidden.
            Dim sLayout As String = ColumnLayout(dsData.Tables(0))
            ' The columns are also built when the view has none, as on the first load, when
            ' _sAppliedLayout is still Nothing.
            If sLayout <> _sAppliedLayout OrElse View.Columns.Count = 0 Then
                ApplyColumnInfo()
                _sAppliedLayout = sLayout
            End If
            Dim gdvView As XtraDBGridView = TryCast(MainView, XtraDBGridView)
            ' GridInit runs after each load, once the columns exist, so it can adjust them.
            If gdvView IsNot Nothing Then gdvView.GridInit?.Invoke(gdvView)

            If oKey IsNot Nothing Then
                ' DataRows is searched in its own order with Equals on the boxed ID; when the
                ' record has gone, the focus stays where the new data left it.
                Dim iRow As Integer = DataRows.Cast(Of DataRowView).ToList().FindIndex(Function(drvRow) oKey.Equals(drvRow("ID")))
                If iRow >= 0 Then View.FocusedRowHandle = View.GetRowHandle(iRow)
            End If
        End Sub
#End Region

#Region " Menus "
        ''' <summary>
        ''' Adds an action to the grid's right-click menu that runs hdlClick. Caption "-" adds a separator.
        ''' The item is enabled when the user has permission for sSecurityKey ("" = always).
        ''' </summary>
        Public Sub AddNewMenu(ByVal sCaption As String, ByVal sMenuName As String, ByVal sSecurityKey As String, ByVal bVisible As Boolean,
                              ByVal hdlClick As DevExpress.XtraBars.ItemClickEventHandler, ByVal bBeginGroup As Boolean,
                              ByVal sShortcutKeys As String, ByVal bCheckOnClick As Boolean)
            Dim itmMenu As ToolStripItem = NewMenuItem(sCaption, sMenuName, sSecurityKey, bVisible, bBeginGroup, sShortcutKeys, bCheckOnClick)
            ' Wrapping the handler as an Action lets both a click and RunFirstMenu run it.
            If hdlClick IsNot Nothing Then SetMenuAction(itmMenu, Sub() hdlClick.Invoke(itmMenu, New DevExpress.XtraBars.ItemClickEventArgs(itmMenu, Nothing)))
        End Sub

        ''' <summary>
        ''' Adds an action to the grid's right-click menu that opens the module's screen registered under
        ''' sMenuName for the current row: the value of column sKeyField becomes the screen's DocumentID.
        ''' With bRefreshAfter the grid reloads when that screen closes.
        ''' </summary>
        Public Sub AddNewMenu(ByVal sCaption As String, ByVal sMenuName As String, ByVal sSecurityKey As String, ByVal bVisible As Boolean,
                              ByVal sKeyField As String, ByVal bRefreshAfter As Boolean, ByVal bBeginGroup As Boolean,
                              ByVal sShortcutKeys As String, ByVal bCheckOnClick As Boolean)
            Dim itmMenu As ToolStripItem = NewMenuItem(sCaption, sMenuName, sSecurityKey, bVisible, bBeginGroup, sShortcutKeys, bCheckOnClick)
            ' A separator gets no action, so RunFirstMenu never picks it.
            If sCaption <> "-" Then SetMenuAction(itmMenu, Sub() OpenMenuForm(sMenuName, sKeyField, bRefreshAfter))
        End Sub

        Private Sub SetMenuAction(ByVal itmMenu As ToolStripItem, ByVal actClick As Action)
            ' The stored action and the Click handler run the same code, so clicking and
            ' RunFirstMenu behave alike.
            _dicMenuActions(itmMenu) = actClick
            AddHandler itmMenu.Click, Sub() actClick()
        End Sub

        Private Function NewMenuItem(ByVal sCaption As String, ByVal sMenuName As String, ByVal sSecurityKey As String, ByVal bVisible As Boolean,
                                     ByVal bBeginGroup As Boolean, ByVal sShortcutKeys As String, ByVal bCheckOnClick As Boolean) As ToolStripItem
            ' The menu and its Opening handler are set up once, on the first item added.
            If _mnuGrid Is Nothing Then
                _mnuGrid = New ContextMenuStrip
                AddHandler _mnuGrid.Opening, AddressOf OnMenuOpening
                ContextMenuStrip = _mnuGrid
            End If
            ' A new group gets a separator only when items already exist, so the menu never starts
            ' with a line.
            If bBeginGroup AndAlso _mnuGrid.Items.Count > 0 Then _mnuGrid.Items.Add(New ToolStripSeparator)
            Dim itmMenu As ToolStripItem
            If sCaption = "-" Then
                itmMenu = New ToolStripSeparator
            Else
                Dim mnuItem As New ToolStripMenuItem(sCaption) With {.CheckOnClick = bCheckOnClick}
                ' KeysConverter parses text such as "Ctrl+D"; text it cannot parse raises an
                ' exception.
                If sShortcutKeys <> "" Then mnuItem.ShortcutKeys = CType(New KeysConverter().ConvertFromString(sShortcutKeys), Keys)
                itmMenu = mnuItem
            End If
            itmMenu.Name = sMenuName
            ' Tag carries the security key for OnMenuOpening, and Name is what SetMenuVisible
            ' searches for.
            itmMenu.Tag = sSecurityKey
            itmMenu.Visible = bVisible
            _mnuGrid.Items.Add(itmMenu)
            Return itmMenu
        End Function

        ''' <summary>Shows or hides the menu item named sMenuName.</summary>
        Public Sub SetMenuVisible(ByVal sMenuName As String, ByVal bVisible As Boolean)
            If _mnuGrid Is Nothing Then Exit Sub
            ' Only top-level items are searched, and every item with that name changes, duplicates
            ' included.
            For Each itmMenu As ToolStripItem In _mnuGrid.Items.Find(sMenuName, False)
                itmMenu.Visible = bVisible
            Next
        End Sub

        ''' <summary>Enables each item for the user's permission on its key; an empty grid offers nothing.</summary>
        Private Sub OnMenuOpening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
            ' No item is enabled unless a data row has focus.
            Dim bHasRow As Boolean = CurrentRowIndex >= 0
            For Each itmMenu As ToolStripItem In _mnuGrid.Items
                Dim sKey As String = CStr(itmMenu.Tag)
                ' An item with no key is allowed, and so is every item when there is no handler or
                ' no security object.
                itmMenu.Enabled = bHasRow AndAlso (sKey = "" OrElse _chlHandler Is Nothing OrElse _chlHandler.SecurityObject Is Nothing OrElse
                                                   _chlHandler.SecurityObject.Permission(sKey))
            Next
            ' Available is false for hidden items, so the menu opens only when at least one item
            ' is visible; disabled items still count, and then show greyed.
            e.Cancel = Not _mnuGrid.Items.Cast(Of ToolStripItem).Any(Function(itm) itm.Available)
        End Sub

        ''' <summary>Runs the first visible, enabled action of the menu (the default action of a row).</summary>
        Friend Function RunFirstMenu() As Boolean
            If _mnuGrid Is Nothing OrElse CurrentRowIndex < 0 Then Return False
            ' Called directly to refresh each item's Enabled state for the current row and
            ' permissions; its Cancel result is ignored.
            OnMenuOpening(_mnuGrid, New System.ComponentModel.CancelEventArgs)
            ' The first item in menu order wins: with a hidden "Open" followed by a visible,
            ' enabled "Edit", Edit runs.
            Dim itmFirst As ToolStripItem = _mnuGrid.Items.Cast(Of ToolStripItem).FirstOrDefault(
                Function(itm) itm.Available AndAlso itm.Enabled AndAlso _dicMenuActions.ContainsKey(itm))
            If itmFirst Is Nothing Then Return False
            _dicMenuActions(itmFirst).Invoke()
            Return True
        End Function

        Private Sub OpenMenuForm(ByVal sMenuName As String, ByVal sKeyField As String, ByVal bRefreshAfter As Boolean)
            ' Nothing happens without a handler, an application object or a focused row.
            If _chlHandler Is Nothing OrElse _chlHandler.ApplicationObject Is Nothing OrElse CurrentRowIndex < 0 Then Exit Sub
            Dim frmScreen As Form = _chlHandler.ApplicationObject.GetMenuForm(sMenuName, False)
            If frmScreen Is Nothing Then Exit Sub
            ' Val reads the leading number of the cell's text: "1234" gives 1234, "12AB" gives 12,
            ' and an empty text gives 0.
            If TypeOf frmScreen Is CentralHandlerLibrary.IDocumentID AndAlso sKeyField <> "" Then
                CType(frmScreen, CentralHandlerLibrary.IDocumentID).DocumentID = CLng(Val(Item(CurrentRowIndex, sKeyField).ToString()))
            End If
            ' Each opening adds one handler to that form, which reloads the grid and keeps the
            ' focused record when the form closes.
            If bRefreshAfter Then AddHandler frmScreen.FormClosed, Sub() RefreshData(True)
            frmScreen.Show()
        End Sub
#End Region

        ''' <summary>Raises ProcessGridKey; Tab past the last column moves to NextControl (Shift+Tab: PreviousControl).</summary>
        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
            ' The event comes before any other handling, for every command key.
            Dim keArgs As New KeyEventArgs(keyData)
            RaiseEvent ProcessGridKey(Me, keArgs)
            If keArgs.Handled Then Return True
            ' Tab leaves the grid only from the last visible column; elsewhere the base handling
            ' moves between cells.
            If keyData = Keys.Tab AndAlso NextControl IsNot Nothing AndAlso View.FocusedColumn IsNot Nothing AndAlso
               View.FocusedColumn.VisibleIndex = View.VisibleColumns.Count - 1 Then NextControl.Focus() : Return True
            If keyData = (Keys.Tab Or Keys.Shift) AndAlso PreviousControl IsNot Nothing AndAlso View.FocusedColumn IsNot Nothing AndAlso
               View.FocusedColumn.VisibleIndex = 0 Then PreviousControl.Focus() : Return True
            ' Keys not handled above get the grid's normal handling.
            Return MyBase.ProcessCmdKey(msg, keyData)
        End Function
    End Class
End Namespace
