' Stand-in for DevExpress.XtraGrid (commercial WinForms suite, not to be had here): GridControl is a
' DataGridView bound to the DataSource; its view (GridView) holds the columns, options, format
' conditions and events, and reads and writes the rows through the list the grid shows.
' Sorting and filtering act on that list itself (the DataView), so a row handle is the row's index in it.
Imports System.ComponentModel
Imports System.IO
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Namespace DevExpress.XtraGrid

    Public Enum FormatConditionEnum
        None
        Equal
        NotEqual
        Between
        NotBetween
        Less
        Greater
        GreaterOrEqual
        LessOrEqual
        Expression
    End Enum

    ''' <summary>
    ''' A look given to the cells (or whole rows) of a column where the condition holds. Expression uses
    ''' the DataColumn expression syntax ("[Price] > 0 AND [Selected] = 1") over the row's table.
    ''' </summary>
    Partial Public Class StyleFormatCondition
        Private ReadOnly _apAppearance As New Utils.AppearanceObject
        Private _sExpression As String = ""
        Private _dtCache As DataTable
        Private _iCacheVersion As Integer = -1
        Private _hsMatches As HashSet(Of DataRow)

        Public Property Condition As FormatConditionEnum
        Public Property Column As GridColumn
        Public Property ApplyToRow As Boolean

        Public Sub New()
        End Sub

        Public Sub New(eCondition As FormatConditionEnum)
            Condition = eCondition
        End Sub

        Public Property Expression As String
            Get
                Return _sExpression
            End Get
            Set(value As String)
                _sExpression = If(value, "")
                _iCacheVersion = -1
            End Set
        End Property

        Public ReadOnly Property Appearance As Utils.AppearanceObject
            Get
                Return _apAppearance
            End Get
        End Property

        ''' <summary>Whether the condition holds for a row (iVersion: the view's data version, for the cache).</summary>
        Friend Function Matches(oRow As Object, iVersion As Integer) As Boolean
            If Condition = FormatConditionEnum.None Then Return True
            ' Equal, Between, Greater and the other comparison kinds never match here. The suite
            ' tests the Column's cell value against the condition's values; only Expression is
            ' evaluated in this stub.
            If Condition <> FormatConditionEnum.Expression OrElse _sExpression.Trim = "" Then Return False
            Dim drvRow As DataRowView = TryCast(oRow, DataRowView)
            ' Rows that are not a DataRowView never match. The suite evaluates its expressions
            ' over any data source and in its own criteria language, not DataColumn syntax.
            If drvRow Is Nothing Then Return False
            If _dtCache IsNot drvRow.Row.Table OrElse _iCacheVersion <> iVersion Then
                _dtCache = drvRow.Row.Table
                _iCacheVersion = iVersion
                Try
                    _hsMatches = New HashSet(Of DataRow)(_dtCache.Select(_sExpression))
                Catch ex As Exception
                    ' An expression the table cannot evaluate (unknown field, bad syntax) matches no row.
                    _hsMatches = New HashSet(Of DataRow)
                End Try
            End If
            Return _hsMatches.Contains(drvRow.Row)
        End Function
    End Class

    Partial Public Class StyleFormatConditionCollection
        Inherits System.Collections.ObjectModel.Collection(Of StyleFormatCondition)
        Friend _vwOwner As ColumnView

        Protected Overrides Sub InsertItem(iIndex As Integer, sfcItem As StyleFormatCondition)
            MyBase.InsertItem(iIndex, sfcItem)
            _vwOwner?.InvalidateGrid()
        End Sub

        Protected Overrides Sub RemoveItem(iIndex As Integer)
            MyBase.RemoveItem(iIndex)
            _vwOwner?.InvalidateGrid()
        End Sub

        Protected Overrides Sub ClearItems()
            MyBase.ClearItems()
            _vwOwner?.InvalidateGrid()
        End Sub
    End Class

    ''' <summary>The views a grid holds (its MainView among them).</summary>
    Partial Public Class ViewRepositoryCollection
        Inherits System.Collections.ObjectModel.Collection(Of BaseView)
        Private ReadOnly _grdOwner As GridControl

        Friend Sub New(grdOwner As GridControl)
            _grdOwner = grdOwner
        End Sub

        Public Sub AddRange(aViews() As BaseView)
            For Each vwView As BaseView In aViews
                If Not Contains(vwView) Then Add(vwView)
            Next
        End Sub

        Protected Overrides Sub InsertItem(iIndex As Integer, vwItem As BaseView)
            MyBase.InsertItem(iIndex, vwItem)
            If vwItem.GridControl Is Nothing Then vwItem.GridControl = _grdOwner
        End Sub
    End Class

    ''' <summary>
    ''' The grid control: a DataGridView bound to DataSource/DataMember, shown and edited through its
    ''' MainView, which receives the grid's events.
    ''' </summary>
    Partial Public Class GridControl
        Inherits DataGridView

        Public Const InvalidRowHandle As Integer = Integer.MinValue

        Private _vwMain As BaseView
        Private ReadOnly _colViews As ViewRepositoryCollection
        Private ReadOnly _colRepositoryItems As New RepositoryItemCollection

        Public Sub New()
            _colViews = New ViewRepositoryCollection(Me)
            AutoGenerateColumns = False
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            AllowUserToResizeRows = False
            SelectionMode = DataGridViewSelectionMode.FullRowSelect
            MultiSelect = False
            EditMode = DataGridViewEditMode.EditOnKeystrokeOrF2
            BackgroundColor = SystemColors.Window
            RowHeadersWidth = 24
        End Sub

        Public Property MainView As BaseView
            Get
                Return _vwMain
            End Get
            Set(value As BaseView)
                If value Is _vwMain Then Exit Property
                _vwMain = value
                If value Is Nothing Then Exit Property
                If Not _colViews.Contains(value) Then _colViews.Add(value)
                value.AttachGrid(Me)
            End Set
        End Property

        Public ReadOnly Property DefaultView As BaseView
            Get
                Return _vwMain
            End Get
        End Property

        Public ReadOnly Property ViewCollection As ViewRepositoryCollection
            Get
                Return _colViews
            End Get
        End Property

        Public ReadOnly Property RepositoryItems As RepositoryItemCollection
            Get
                Return _colRepositoryItems
            End Get
        End Property

        Friend ReadOnly Property View As ColumnView
            Get
                Return TryCast(_vwMain, ColumnView)
            End Get
        End Property

        ''' <summary>Re-reads the data source (for lists that do not report their changes).</summary>
        Public Sub RefreshDataSource()
            If DataSource IsNot Nothing AndAlso BindingContext IsNot Nothing Then
                TryCast(BindingContext(DataSource, DataMember), CurrencyManager)?.Refresh()
            End If
            View?.OnDataRefreshed()
            Invalidate()
        End Sub

        ''' <summary>Makes the view take its columns and options now, before the grid is shown.</summary>
        Public Sub ForceInitialize()
            View?.OnDataSourceChanged()
        End Sub

#Region "Export"

        ''' <summary>The visible columns' captions and display texts, row by row.</summary>
        Private Function GetExportRows(ByRef lstColumns As List(Of GridColumn)) As List(Of Object())
            Dim lstRows As New List(Of Object())
            lstColumns = New List(Of GridColumn)
            If View Is Nothing Then Return lstRows
            lstColumns.AddRange(View.VisibleColumns)
            For iRow As Integer = 0 To View.RowCount - 1
                Dim aValues(lstColumns.Count - 1) As Object
                For iCol As Integer = 0 To lstColumns.Count - 1
                    Dim oValue As Object = View.GetRowCellValue(iRow, lstColumns(iCol))
                    If oValue Is Nothing OrElse TypeOf oValue Is DBNull Then
                        aValues(iCol) = ""
                    ElseIf TypeOf oValue Is Date OrElse TypeOf oValue Is String OrElse TypeOf oValue Is Boolean Then
                        aValues(iCol) = View.GetRowCellDisplayText(iRow, lstColumns(iCol))
                    Else
                        aValues(iCol) = oValue
                    End If
                Next
                lstRows.Add(aValues)
            Next
            Return lstRows
        End Function

        Public Sub ExportToCsv(sFilePath As String)
            Dim lstColumns As List(Of GridColumn) = Nothing
            Dim lstRows As List(Of Object()) = GetExportRows(lstColumns)
            Dim fnQuote As Func(Of Object, String) = Function(o) """" & Convert.ToString(o, Globalization.CultureInfo.InvariantCulture).Replace("""", """""") & """"
            Using swWriter As New StreamWriter(sFilePath, False, System.Text.Encoding.UTF8)
                swWriter.WriteLine(String.Join(",", lstColumns.Select(Function(c) fnQuote(c.Caption))))
                For Each aValues As Object() In lstRows
                    swWriter.WriteLine(String.Join(",", aValues.Select(Function(o) If(IsNumeric(o) AndAlso Not TypeOf o Is String, Convert.ToString(o, Globalization.CultureInfo.InvariantCulture), fnQuote(o)))))
                Next
            End Using
        End Sub

        ''' <summary>Writes an Excel workbook in the XML spreadsheet format (one sheet).</summary>
        Public Sub ExportToXls(sFilePath As String)
            ' The suite writes a binary BIFF workbook here; this writes XML spreadsheet text under
            ' whatever file name is given.
            Dim lstColumns As List(Of GridColumn) = Nothing
            Dim lstRows As List(Of Object()) = GetExportRows(lstColumns)
            Dim sbXml As New System.Text.StringBuilder
            sbXml.AppendLine("<?xml version=""1.0""?><?mso-application progid=""Excel.Sheet""?>")
            sbXml.AppendLine("<Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet""><Worksheet ss:Name=""Sheet1""><Table>")
            sbXml.Append("<Row>")
            For Each colColumn As GridColumn In lstColumns
                sbXml.Append("<Cell><Data ss:Type=""String"">" & Security.SecurityElement.Escape(colColumn.Caption) & "</Data></Cell>")
            Next
            sbXml.AppendLine("</Row>")
            For Each aValues As Object() In lstRows
                sbXml.Append("<Row>")
                For Each oValue As Object In aValues
                    If IsNumeric(oValue) AndAlso Not TypeOf oValue Is String Then
                        sbXml.Append("<Cell><Data ss:Type=""Number"">" & Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture) & "</Data></Cell>")
                    Else
                        sbXml.Append("<Cell><Data ss:Type=""String"">" & Security.SecurityElement.Escape(Convert.ToString(oValue)) & "</Data></Cell>")
                    End If
                Next
                sbXml.AppendLine("</Row>")
            Next
            sbXml.AppendLine("</Table></Worksheet></Workbook>")
            File.WriteAllText(sFilePath, sbXml.ToString, System.Text.Encoding.UTF8)
        End Sub

        ''' <summary>Writes an Office Open XML workbook (one sheet, inline strings).</summary>
        Public Sub ExportToXlsx(sFilePath As String)
            Dim lstColumns As List(Of GridColumn) = Nothing
            Dim lstRows As List(Of Object()) = GetExportRows(lstColumns)
            Dim fnCol As Func(Of Integer, String) = Function(i)
                                                         Dim sName As String = ""
                                                         i += 1
                                                         Do While i > 0
                                                             sName = Chr(65 + (i - 1) Mod 26) & sName
                                                             i = (i - 1) \ 26
                                                         Loop
                                                         Return sName
                                                     End Function
            Dim sbSheet As New System.Text.StringBuilder
            sbSheet.Append("<?xml version=""1.0"" encoding=""UTF-8""?><worksheet xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main""><sheetData>")
            Dim lstAll As New List(Of Object()) From {lstColumns.Select(Function(c) CObj(c.Caption)).ToArray()}
            lstAll.AddRange(lstRows)
            For iRow As Integer = 0 To lstAll.Count - 1
                sbSheet.Append("<row r=""" & (iRow + 1) & """>")
                For iCol As Integer = 0 To lstAll(iRow).Length - 1
                    Dim oValue As Object = lstAll(iRow)(iCol)
                    Dim sRef As String = fnCol(iCol) & (iRow + 1)
                    If IsNumeric(oValue) AndAlso Not TypeOf oValue Is String Then
                        sbSheet.Append("<c r=""" & sRef & """><v>" & Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture) & "</v></c>")
                    Else
                        sbSheet.Append("<c r=""" & sRef & """ t=""inlineStr""><is><t>" & Security.SecurityElement.Escape(Convert.ToString(oValue)) & "</t></is></c>")
                    End If
                Next
                sbSheet.Append("</row>")
            Next
            sbSheet.Append("</sheetData></worksheet>")
            Dim dicParts As New Dictionary(Of String, String) From {
                {"[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/><Override PartName=""/xl/worksheets/sheet1.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/></Types>"},
                {"_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""xl/workbook.xml""/></Relationships>"},
                {"xl/workbook.xml", "<?xml version=""1.0"" encoding=""UTF-8""?><workbook xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships""><sheets><sheet name=""Sheet1"" sheetId=""1"" r:id=""rId1""/></sheets></workbook>"},
                {"xl/_rels/workbook.xml.rels", "<?xml version=""1.0"" encoding=""UTF-8""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/sheet1.xml""/></Relationships>"},
                {"xl/worksheets/sheet1.xml", sbSheet.ToString}}
            Using fsFile As New FileStream(sFilePath, FileMode.Create)
                Using zipArchive As New Compression.ZipArchive(fsFile, Compression.ZipArchiveMode.Create)
                    For Each kvpPart As KeyValuePair(Of String, String) In dicParts
                        Using swPart As New StreamWriter(zipArchive.CreateEntry(kvpPart.Key).Open(), New System.Text.UTF8Encoding(False))
                            swPart.Write(kvpPart.Value)
                        End Using
                    Next
                End Using
            End Using
        End Sub

#End Region

#Region "Grid events passed to the view"

        Protected Overrides Sub OnDataSourceChanged(e As EventArgs)
            MyBase.OnDataSourceChanged(e)
            View?.OnDataSourceChanged()
        End Sub

        Protected Overrides Sub OnDataMemberChanged(e As EventArgs)
            MyBase.OnDataMemberChanged(e)
            View?.OnDataSourceChanged()
        End Sub

        Protected Overrides Sub OnBindingContextChanged(e As EventArgs)
            MyBase.OnBindingContextChanged(e)
            View?.OnDataRefreshed()
        End Sub

        Protected Overrides Sub OnDataBindingComplete(e As DataGridViewBindingCompleteEventArgs)
            MyBase.OnDataBindingComplete(e)
            View?.OnGridRowsBound()
        End Sub

        Protected Overrides Sub OnCellFormatting(e As DataGridViewCellFormattingEventArgs)
            MyBase.OnCellFormatting(e)
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then View?.FormatCell(e)
        End Sub

        Protected Overrides Sub OnCellPainting(e As DataGridViewCellPaintingEventArgs)
            MyBase.OnCellPainting(e)
            If Not e.Handled AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then View?.PaintCell(e)
        End Sub

        Protected Overrides Sub OnCellParsing(e As DataGridViewCellParsingEventArgs)
            MyBase.OnCellParsing(e)
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso Not e.ParsingApplied Then View?.ParseCell(e)
        End Sub

        ''' <summary>The cell and value last posted in the current edit: one edit raises one CellValueChanged.</summary>
        Private _oLastPosted As Tuple(Of Integer, Integer, Object)

        ''' <summary>The row put into edit for the open cell editor (ended when the editor closes).</summary>
        Private _drvEditing As DataRowView

        ''' <summary>
        ''' The edited row is held in edit while its cell editor is open, so a sorted list does not move it
        ''' under the editor before the value is posted (some toolkits' grids then write it to other rows).
        ''' </summary>
        Protected Overrides Sub OnCellBeginEdit(e As DataGridViewCellCancelEventArgs)
            _oLastPosted = Nothing
            MyBase.OnCellBeginEdit(e)
            If e.Cancel OrElse e.RowIndex < 0 Then Exit Sub
            Dim drvRow As DataRowView = TryCast(Rows(e.RowIndex).DataBoundItem, DataRowView)
            If drvRow IsNot Nothing AndAlso Not drvRow.IsEdit AndAlso Not drvRow.IsNew Then
                drvRow.BeginEdit()
                _drvEditing = drvRow
            End If
        End Sub

        Protected Overrides Sub OnCellEndEdit(e As DataGridViewCellEventArgs)
            MyBase.OnCellEndEdit(e)
            Dim drvRow As DataRowView = _drvEditing
            _drvEditing = Nothing
            If drvRow Is Nothing OrElse Not drvRow.IsEdit Then Exit Sub
            Try
                drvRow.EndEdit()
            Catch ex As Exception
                ' A value the table refuses (constraint) is taken back and the row is marked.
                drvRow.CancelEdit()
                If e.RowIndex >= 0 AndAlso e.RowIndex < Rows.Count Then Rows(e.RowIndex).ErrorText = ex.Message
            End Try
        End Sub

        ''' <summary>Leaving the grid posts the focused row's edit to the data (as leaving the row does).</summary>
        Protected Overrides Sub OnLeave(e As EventArgs)
            MyBase.OnLeave(e)
            If IsCurrentCellInEditMode Then EndEdit()
            If DataSource IsNot Nothing AndAlso BindingContext IsNot Nothing Then BindingContext(DataSource, DataMember).EndCurrentEdit()
        End Sub

        Protected Overrides Sub OnCellValueChanged(e As DataGridViewCellEventArgs)
            MyBase.OnCellValueChanged(e)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
            Dim oValue As Object = Rows(e.RowIndex).Cells(e.ColumnIndex).Value
            ' Some toolkits post an edited cell again when the edit ends later; that is the same edit.
            If _oLastPosted IsNot Nothing AndAlso _oLastPosted.Item1 = e.RowIndex AndAlso _oLastPosted.Item2 = e.ColumnIndex AndAlso Object.Equals(_oLastPosted.Item3, oValue) Then Exit Sub
            _oLastPosted = Tuple.Create(e.RowIndex, e.ColumnIndex, oValue)
            Rows(e.RowIndex).Cells(e.ColumnIndex).ErrorText = ""
            View?.OnGridCellValueChanged(e.RowIndex, Columns(e.ColumnIndex))
        End Sub

        Protected Overrides Sub OnCurrentCellChanged(e As EventArgs)
            _oLastPosted = Nothing
            MyBase.OnCurrentCellChanged(e)
            View?.CheckFocusedRowChanged()
        End Sub

        Protected Overrides Sub OnCurrentCellDirtyStateChanged(e As EventArgs)
            MyBase.OnCurrentCellDirtyStateChanged(e)
            If IsCurrentCellDirty AndAlso TypeOf CurrentCell Is DataGridViewCheckBoxCell Then View?.OnCheckCellToggled(CurrentCell)
        End Sub

        Protected Overrides Sub OnEditingControlShowing(e As DataGridViewEditingControlShowingEventArgs)
            MyBase.OnEditingControlShowing(e)
            View?.OnEditorShowing(e.Control)
        End Sub

        ''' <summary>A bad value keeps the editor open and marks the cell, instead of a message box.</summary>
        Protected Overrides Sub OnDataError(displayErrorDialogIfNoHandler As Boolean, e As DataGridViewDataErrorEventArgs)
            MyBase.OnDataError(False, e)
            e.ThrowException = False
            If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso e.Exception IsNot Nothing Then
                Rows(e.RowIndex).Cells(e.ColumnIndex).ErrorText = e.Exception.Message
            End If
        End Sub

        ''' <summary>A click on an editable cell of the focused row opens its editor, as the suite does.</summary>
        Protected Overrides Sub OnCellMouseClick(e As DataGridViewCellMouseEventArgs)
            MyBase.OnCellMouseClick(e)
            If e.RowIndex < 0 Then Exit Sub
            TryCast(View, GridView)?.OnRowClick(e)
            If e.Button = MouseButtons.Left AndAlso e.ColumnIndex >= 0 AndAlso CurrentCell IsNot Nothing AndAlso
               CurrentCell.RowIndex = e.RowIndex AndAlso CurrentCell.ColumnIndex = e.ColumnIndex AndAlso Not IsCurrentCellInEditMode AndAlso
               Not CurrentCell.ReadOnly AndAlso Not TypeOf CurrentCell Is DataGridViewCheckBoxCell Then
                BeginEdit(True)
            End If
        End Sub

        Protected Overrides Sub OnClick(e As EventArgs)
            MyBase.OnClick(e)
            View?.RaiseViewEvent(BaseView.ViewEvent.Click, e)
        End Sub

        Protected Overrides Sub OnDoubleClick(e As EventArgs)
            MyBase.OnDoubleClick(e)
            View?.RaiseViewEvent(BaseView.ViewEvent.DoubleClick, e)
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            View?.RaiseViewEvent(BaseView.ViewEvent.MouseDown, e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            View?.RaiseViewEvent(BaseView.ViewEvent.MouseUp, e)
        End Sub

        Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            View?.RaiseViewEvent(BaseView.ViewEvent.MouseMove, e)
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            View?.RaiseViewEvent(BaseView.ViewEvent.KeyDown, e)
            If Not e.Handled Then MyBase.OnKeyDown(e)
        End Sub

        ''' <summary>Enter moves to the next column when the view's OptionsNavigation.EnterMoveNextColumn is set.</summary>
        Protected Overrides Function ProcessDialogKey(keyData As Keys) As Boolean
            If keyData = Keys.Enter AndAlso View IsNot Nothing AndAlso View.OptionsNavigation.EnterMoveNextColumn AndAlso View.MoveNextCell() Then Return True
            Return MyBase.ProcessDialogKey(keyData)
        End Function

        Protected Overrides Function ProcessDataGridViewKey(e As KeyEventArgs) As Boolean
            If e.KeyData = Keys.Enter AndAlso View IsNot Nothing AndAlso View.OptionsNavigation.EnterMoveNextColumn AndAlso View.MoveNextCell() Then Return True
            Return MyBase.ProcessDataGridViewKey(e)
        End Function

#End Region

    End Class

End Namespace
