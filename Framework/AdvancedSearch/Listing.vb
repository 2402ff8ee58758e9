Imports ICS_DX_Controls

Namespace AdvancedSearch
    ''' <summary>Prints a screen's grid (a DBStructure print object).</summary>
    Public Interface iPrintInterface
        Sub Print(ByVal frmOwner As Form, ByVal grdGrid As ICSGrid.XtraDBGrid, ByVal ePaperLayout As Global.ICS_Enums.enumPaperLayoutType,
                  ByVal chlHandler As CentralHandlerLibrary.Handler, Optional ByVal sHeaderText As String = "", Optional ByVal oPrintOptions As Object = Nothing)
    End Interface

    ''' <summary>Saves a grid's rows to a file the user picks (CSV, Excel 97 or Excel).</summary>
    Public Class clsExportClass
        Public Shared Sub ExportFile(ByVal grdGrid As ICSGrid.XtraDBGrid, ByVal sTitle As String, Optional ByVal bOpenAfterExport As Boolean = True)
            Using dlgSave As New SaveFileDialog With {.Title = sTitle, .FileName = sTitle,
                                                      .Filter = "CSV file (*.csv)|*.csv|Excel 97-2003 (*.xls)|*.xls|Excel workbook (*.xlsx)|*.xlsx"}
                If dlgSave.ShowDialog(grdGrid.FindForm()) <> DialogResult.OK Then Exit Sub
                Select Case dlgSave.FilterIndex
                    Case 2 : grdGrid.ExportToXls(dlgSave.FileName)
                    Case 3 : grdGrid.ExportToXlsx(dlgSave.FileName)
                    Case Else : grdGrid.ExportToCsv(dlgSave.FileName)
                End Select
                If bOpenAfterExport Then Process.Start(dlgSave.FileName)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' The listing screen the *Listing forms inherit: a search box (GBoxSearch) the screen adds its
    ''' criteria to, a grid (dgListing) filled from the grid definition named after the form, filtered by
    ''' the QueryObject's Generate_Where and narrowed by the typed search text and the added conditions,
    ''' and the Select / Export / Report / Exit buttons. As a Listbox it is a dialog that returns the
    ''' picked row (ID); as a Listing it opens the picked row through the grid's menu.
    ''' </summary>
    Public Class Listing
        Inherits ICS_DX_Form

        Protected Friend WithEvents GBoxSearch As New ICS_DX_Groupbox With {.Text = "Search", .Location = New Point(8, 0), .Size = New Size(821, 96),
                                                                            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Protected Friend WithEvents txtSearch As New ICS_DX_Textbox With {.Location = New Point(8, 14), .Size = New Size(300, 20), .DisableMoveToNextField = True}
        Protected Friend WithEvents btnAdvSearch As New ICS_DX_Button With {.Text = "Add Condition", .Location = New Point(586, 14), .Size = New Size(110, 22),
                                                                             .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Protected Friend WithEvents btnClrAdvSearch As New ICS_DX_Button With {.Text = "Clear Conditions", .Location = New Point(702, 14), .Size = New Size(110, 22),
                                                                                .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Protected Friend WithEvents lstCondition As New ListBox With {.Location = New Point(586, 40), .Size = New Size(226, 50), .IntegralHeight = False,
                                                                      .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Protected Friend WithEvents dgListing As New ICSGrid.XtraDBGrid With {.Location = New Point(8, 96), .Size = New Size(821, 356), .ReadOnly = True,
                                                                              .SelectFullRow = True, .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Protected Friend WithEvents pnButtons As New ICS_DX_Panel With {.Size = New Size(837, 40), .Dock = DockStyle.Bottom}
        Protected Friend WithEvents btnSelect As New ICS_DX_Button With {.Text = "Select", .Location = New Point(527, 8), .Size = New Size(75, 25), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Protected Friend WithEvents btnExport As New ICS_DX_Button With {.Text = "Export", .Location = New Point(604, 8), .Size = New Size(75, 25), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Protected Friend WithEvents btnReport As New ICS_DX_Button With {.Text = "Report", .Location = New Point(681, 8), .Size = New Size(75, 25), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}
        Protected Friend WithEvents btnExit As New ICS_DX_Button With {.Text = "Exit", .Location = New Point(758, 8), .Size = New Size(75, 25), .Anchor = AnchorStyles.Top Or AnchorStyles.Right}

        Private _eMode As Global.ICS_Enums.enumFormOpeningMode = Global.ICS_Enums.enumFormOpeningMode.Listing
        Private _bInitialised As Boolean
        Private _lID As Long
        Private _drvSelected As DataRowView
        ''' <summary>Conditions handed in by the opener (a look-up box): INNERSQL, SearchField1, ProductID ...</summary>
        Friend ReadOnly SearchConditions As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Property CentralHandler As CentralHandlerLibrary.Handler
        ''' <summary>Builds the WHERE part of the listing's query (the inheriting screen).</summary>
        Public Property QueryObject As ICSGrid.iQueryGeneration
        Public Property PrintObject As iPrintInterface
        ''' <summary>Header of the printed listing (the criteria in use).</summary>
        Public Property HeaderText As String = ""

        Public Sub New()
            SuspendLayout()
            ClientSize = New Size(837, 492)
            Text = "Listing"
            GBoxSearch.Controls.AddRange(New Control() {txtSearch, btnAdvSearch, btnClrAdvSearch, lstCondition})
            pnButtons.Controls.AddRange(New Control() {btnSelect, btnExport, btnReport, btnExit})
            Controls.AddRange(New Control() {dgListing, GBoxSearch, pnButtons})
            AcceptButton = btnSelect
            CancelButton = btnExit
            ResumeLayout(False)
        End Sub

        Public Overridable Property Mode As Global.ICS_Enums.enumFormOpeningMode
            Get
                Return _eMode
            End Get
            Set(ByVal eMode As Global.ICS_Enums.enumFormOpeningMode)
                _eMode = eMode
                btnSelect.Text = If(eMode = Global.ICS_Enums.enumFormOpeningMode.Listbox, "Select", "Open")
            End Set
        End Property

        ''' <summary>ID of the row picked by SelectRow (0 = none).</summary>
        Public ReadOnly Property ID As Long
            Get
                Return _lID
            End Get
        End Property

        Friend ReadOnly Property SelectedRow As DataRowView
            Get
                Return _drvSelected
            End Get
        End Property

        ''' <summary>A condition handed in by the opener, Nothing when it gave none.</summary>
        Public Function SearchCondition(ByVal sKey As String) As Object
            Dim oValue As Object = Nothing
            Return If(SearchConditions.TryGetValue(sKey, oValue), oValue, Nothing)
        End Function

        ''' <summary>Reads the grid definition named after the form and lists the rows.</summary>
        Public Overridable Sub Initialise()
            If CentralHandler Is Nothing Then Exit Sub
            dgListing.QueryObject = QueryObject
            dgListing.InitialiseGrid(Name, CentralHandler.DatabaseObject, CentralHandler)
            _bInitialised = True
            ListData()
        End Sub

        ''' <summary>Runs the listing's query again.</summary>
        Public Sub ListData()
            If Not _bInitialised Then Exit Sub
            For Each sField As String In {"SearchField1", "SearchField2"}
                dgListing.SQLValues("%" & sField & "%") = CStr(SearchCondition(sField) & "")
            Next
            Dim sInnerSQL As String = CStr(SearchCondition("INNERSQL") & "").Trim()
            dgListing.SQLVariables("%InnerSQL%") = If(sInnerSQL = "", "", " AND (" & sInnerSQL & ")")
            dgListing.RefreshData(True)
            FilterRows()
        End Sub

        ''' <summary>The screen's criteria changed: list again (once the listing is initialised).</summary>
        Public Sub CriteriaChanged()
            ListData()
        End Sub

        ''' <summary>
        ''' Takes the focused row: ID is its ID column. A Listbox closes with OK; a Listing opens the row
        ''' through the grid's first menu action.
        ''' </summary>
        Public Overridable Sub SelectRow()
            _lID = 0
            _drvSelected = Nothing
            Dim iRow As Integer = dgListing.CurrentRowIndex
            If iRow < 0 Then Exit Sub
            _drvSelected = dgListing.DataRows(iRow)
            If _drvSelected.DataView.Table.Columns.Contains("ID") Then _lID = CLng(Val(_drvSelected("ID").ToString()))
            If _lID <= 0 Then Exit Sub
            If Modal Then
                DialogResult = DialogResult.OK
            Else
                dgListing.RunFirstMenu()
            End If
        End Sub

#Region " Search "
        ''' <summary>Narrows the rows to those containing the typed text in a text column and meeting every added condition.</summary>
        Private Sub FilterRows()
            Dim dvRows As DataView = dgListing.DataRows
            If dvRows Is Nothing Then Exit Sub
            Dim lstFilter As New List(Of String)
            Dim sText As String = EscapeLike(txtSearch.Text.Trim())
            If sText <> "" Then
                Dim lstText As List(Of String) = dvRows.Table.Columns.Cast(Of DataColumn).Where(Function(dc) dc.DataType Is GetType(String)).
                    Select(Function(dc) "[" & dc.ColumnName & "] LIKE '*" & sText & "*'").ToList()
                If lstText.Count > 0 Then lstFilter.Add("(" & String.Join(" OR ", lstText) & ")")
            End If
            lstFilter.AddRange(lstCondition.Items.Cast(Of SearchConditionItem).Select(Function(itm) itm.Filter))
            dvRows.RowFilter = String.Join(" AND ", lstFilter)
        End Sub

        Private Shared Function EscapeLike(ByVal sText As String) As String
            Dim sbText As New System.Text.StringBuilder
            For Each chText As Char In sText
                If "*%[]".Contains(chText) Then sbText.Append("[" & chText & "]") Else If chText = "'"c Then sbText.Append("''") Else sbText.Append(chText)
            Next
            Return sbText.ToString()
        End Function

        ''' <summary>A condition of the advanced search: the focused column contains (or equals) the typed text.</summary>
        Private Class SearchConditionItem
            Public Filter As String
            Public Caption As String
            Public Overrides Function ToString() As String
                Return Caption
            End Function
        End Class

        Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtSearch.TextChanged
            FilterRows()
        End Sub

        ''' <summary>Down from the search text goes into the rows; Enter takes the focused row.</summary>
        Private Sub txtSearch_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtSearch.KeyDown
            If e.KeyCode = Keys.Down AndAlso dgListing.Rows_Count > 0 Then dgListing.Focus() : e.Handled = True
            If e.KeyCode = Keys.Enter Then SelectRow() : e.Handled = True
        End Sub

        Private Sub btnAdvSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdvSearch.Click
            Dim colFocused As DevExpress.XtraGrid.Columns.GridColumn = dgListing.View.FocusedColumn
            Dim sText As String = txtSearch.Text.Trim()
            If colFocused Is Nothing OrElse sText = "" Then Exit Sub
            ' A column the grid's definition marks as an equality search is compared whole.
            Dim bEqual As Boolean = dgListing.GridColumnInfo IsNot Nothing AndAlso dgListing.GridColumnInfo.Any(
                Function(gci) gci.DBFieldName = colFocused.FieldName AndAlso gci.Search_Category = ICSGrid.Search_CategoryType.Criteria AndAlso
                              gci.Search_Type = ICSGrid.BuiltInConditionEnum.cbEqual)
            lstCondition.Items.Add(New SearchConditionItem With {
                .Caption = colFocused.Caption & If(bEqual, " = ", " contains ") & sText,
                .Filter = "CONVERT([" & colFocused.FieldName & "], 'System.String') " & If(bEqual, "= '" & sText.Replace("'", "''") & "'", "LIKE '*" & EscapeLike(sText) & "*'")})
            txtSearch.Text = ""
            FilterRows()
        End Sub

        Private Sub btnClrAdvSearch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClrAdvSearch.Click
            lstCondition.Items.Clear()
            FilterRows()
        End Sub
#End Region

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            ' A plain listing (no inheriting screen to call Initialise) lists at once.
            If Not _bInitialised Then Initialise()
            txtSearch.Select()
        End Sub

        Private Sub btnSelect_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSelect.Click
            SelectRow()
        End Sub

        Private Sub dgListing_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles dgListing.DoubleClick
            SelectRow()
        End Sub

        Private Sub dgListing_ProcessGridKey(ByVal sender As Object, ByVal e As KeyEventArgs) Handles dgListing.ProcessGridKey
            If e.KeyCode = Keys.Enter Then SelectRow() : e.Handled = True
        End Sub

        Private Sub btnExport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExport.Click
            clsExportClass.ExportFile(dgListing, Text)
        End Sub

        Private Sub btnReport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnReport.Click
            If PrintObject IsNot Nothing Then PrintObject.Print(Me, dgListing, Global.ICS_Enums.enumPaperLayoutType.Landscape, CentralHandler, If(HeaderText <> "", HeaderText, Text))
        End Sub

        Private Sub btnExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExit.Click
            DialogResult = DialogResult.Cancel
            Close()
        End Sub
    End Class
End Namespace
