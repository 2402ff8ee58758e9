Imports AdvancedTextBox

Namespace ICS_DX_Controls
    ''' <summary>
    ''' The look-up box: it stands for one record (ID, Code, Description). Typed text is looked up by code,
    ''' then by description, through the DetailsObject (or the Param rows of ParamName, or the rows of the
    ''' MenuName's listing); when nothing matches
    ''' exactly, or on browse, the listing of MenuName opens to pick the record. ID_Changed is raised when
    ''' the record changes.
    ''' </summary>
    Public Class ICS_DX_Textbox_Advanced
        Inherits ICS_DX_Textbox

        Public Event ID_Changed(ByVal sender As Object, ByVal e As EventArgs)

        Private _lID As Long
        Private _sCode As String = ""
        Private _sDescription As String = ""
        Private _eMode As DisplayMode = DisplayMode.Code
        Private _btnBrowse As ICS_DX_Button
        Private _bShowingRecord As Boolean
        Private _bLookingUp As Boolean
        Private _bShowButtonTooltip As Boolean
        Private _bShowTextBoxTooltip As Boolean
        Private ReadOnly _tipBox As New ToolTip
        Private ReadOnly _dicSearchCondition As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Finds the records of this box (a DBStructure class such as clsProduct).</summary>
        Public Property DetailsObject As iGetDetails
        Public Property CentralHandler As CentralHandlerLibrary.Handler
        ''' <summary>Menu key of the listing to pick a record from.</summary>
        Public Property MenuName As String = ""
        ''' <summary>Parameter name (Param.Param) of the records when there is no DetailsObject.</summary>
        Public Property ParamName As String = ""
        ''' <summary>First search value handed to the DetailsObject and the listing (e.g. the principal).</summary>
        Public Property SearchField1Value As String = ""
        Public Property SearchField2Value As String = ""
        ''' <summary>A number of the record (NumField1 of a Param row, the NumericValue column of a listing row).</summary>
        Public Property NumericValue As Double
        ''' <summary>Typed text is not looked up when the box is left.</summary>
        Public Property SuppressLookup As Boolean
        ''' <summary>Text that matches no record is kept as typed (a new code) instead of opening the listing.</summary>
        Public Property AlwaysExactMatch As Boolean
        ''' <summary>Enter in an empty box clears it instead of opening the listing.</summary>
        Public Property DoNotBrowseEmpty As Boolean

#Region " Record "
        Public Property ID As Long
            Get
                Return _lID
            End Get
            Set(ByVal lID As Long)
                If lID = _lID Then Exit Property
                _lID = lID
                RaiseEvent ID_Changed(Me, EventArgs.Empty)
            End Set
        End Property

        Public Property Code As String
            Get
                Return _sCode
            End Get
            Set(ByVal sCode As String)
                _sCode = If(sCode, "")
                ShowRecord()
            End Set
        End Property

        Public Property Description As String
            Get
                Return _sDescription
            End Get
            Set(ByVal sDescription As String)
                _sDescription = If(sDescription, "")
                ShowRecord()
            End Set
        End Property

        Public Property Mode As DisplayMode
            Get
                Return _eMode
            End Get
            Set(ByVal eMode As DisplayMode)
                ' NoUpdate locks the box; leaving NoUpdate unlocks it again.
                If eMode = DisplayMode.NoUpdate Then
                    [ReadOnly] = True
                ElseIf _eMode = DisplayMode.NoUpdate Then
                    [ReadOnly] = False
                End If
                _eMode = eMode
                ShowRecord()
            End Set
        End Property

        ''' <summary>Extra condition for the look-up and the listing; "INNERSQL" is a WHERE fragment on the records.</summary>
        Public Property SearchCondition(ByVal sKey As String) As Object
            Get
                Dim oValue As Object = Nothing
                Return If(_dicSearchCondition.TryGetValue(sKey, oValue), oValue, Nothing)
            End Get
            Set(ByVal oValue As Object)
                _dicSearchCondition(sKey) = oValue
            End Set
        End Property

        ''' <summary>Shows the record in the box (code or description by Mode) and its description as a tooltip.</summary>
        Private Sub ShowRecord()
            _bShowingRecord = True
            Text = If(_eMode = DisplayMode.Text, _sDescription, _sCode)
            _bShowingRecord = False
            _tipBox.SetToolTip(Me, If(_bShowTextBoxTooltip, _sDescription, ""))
        End Sub

        Private Sub SetRecord(ByVal lID As Long, ByVal sCode As String, ByVal sDescription As String)
            _sCode = If(sCode, "")
            _sDescription = If(sDescription, "")
            If lID = 0 Then NumericValue = 0
            ShowRecord()
            ID = lID
        End Sub

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            MyBase.OnTextChanged(e)
            If _eMode = DisplayMode.Numeric Then NumericValue = Val(Text)
            If Not _bShowingRecord AndAlso Text = "" AndAlso _lID <> 0 Then
                ' Clearing the text (by the user or by code) clears the record.
                SetRecord(0, "", "")
            End If
        End Sub

        ''' <summary>True when the box is empty or its text is the code or description of its record.</summary>
        Public Function IsExactMatch() As Boolean
            Dim sText As String = Text.Trim()
            If sText = "" Then Return True
            Return _lID <> 0 AndAlso (String.Equals(sText, _sCode, StringComparison.OrdinalIgnoreCase) OrElse
                                      String.Equals(sText, _sDescription, StringComparison.OrdinalIgnoreCase))
        End Function
#End Region

#Region " Look-up "
        ''' <summary>
        ''' Fills code and description of the record by ID (eSearch ID), or finds the record by the box's
        ''' code or description; a record that is not found clears the box.
        ''' </summary>
        Public Sub PopulateDetails(Optional ByVal eSearch As eSearchField = eSearchField.ID)
            Dim lID As Long = _lID
            Dim sCode As String = _sCode
            Dim sDescription As String = _sDescription
            If eSearch = eSearchField.ID AndAlso lID = 0 Then
                SetRecord(0, "", "")
            ElseIf FindRecord(lID, sCode, sDescription, eSearch) Then
                SetRecord(lID, sCode, sDescription)
            Else
                SetRecord(0, "", "")
            End If
        End Sub

        Private Function FindRecord(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal eSearch As eSearchField) As Boolean
            If DetailsObject IsNot Nothing Then
                Return DetailsObject.GetDetails(lID, sCode, sDescription, SearchField1Value, SearchField2Value, eSearch, CentralHandler)
            End If
            If CentralHandler Is Nothing Then Return False
            Dim dbcDatabase As DBConnector.iDatabaseInterface = CentralHandler.DatabaseObject
            If ParamName = "" Then Return FindListingRecord(dbcDatabase, lID, sCode, sDescription, eSearch)

            ' A Param record: by ID whatever its Active flag, by code or description only when active.
            Dim sSQL As String = "SELECT ID, Code, Description, NumField1 FROM Param WHERE Param = @p0"
            Dim oValue As Object
            Select Case eSearch
                Case eSearchField.Code : sSQL &= " AND Code = @p1 AND Active = 1" : oValue = sCode
                Case eSearchField.Description : sSQL &= " AND Description = @p1 AND Active = 1" : oValue = sDescription
                Case Else : sSQL &= " AND ID = @p1" : oValue = lID
            End Select
            ' INNERSQL is a WHERE fragment the screen writes (e.g. "Numfield10 = 0 OR Numfield10 = 3").
            If CStr(SearchCondition("INNERSQL") & "").Trim() <> "" Then sSQL &= " AND (" & CStr(SearchCondition("INNERSQL")) & ")"
            Dim dsParam As DataSet = dbcDatabase.GetDataSet(sSQL, ParamName, oValue)
            If dsParam Is Nothing OrElse dsParam.Tables.Count = 0 Then
                CentralHandler.Err_Handler("ICS_DX_Textbox_Advanced.FindRecord", dbcDatabase.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            End If
            If dsParam.Tables(0).Rows.Count <> 1 Then Return False
            Dim drParam As DataRow = dsParam.Tables(0).Rows(0)
            lID = CLng(drParam("ID"))
            sCode = drParam("Code").ToString()
            sDescription = drParam("Description").ToString()
            NumericValue = Val(drParam("NumField1").ToString())
            Return True
        End Function

        ''' <summary>The record among the rows of the MenuName's listing (its grid definition), by ID, Code or Description.</summary>
        Private Function FindListingRecord(ByVal dbcDatabase As DBConnector.iDatabaseInterface, ByRef lID As Long, ByRef sCode As String,
                                           ByRef sDescription As String, ByVal eSearch As eSearchField) As Boolean
            If MenuName = "" Then Return False
            Dim sSQL As String = ICSGrid.XtraDBGrid.GetDefinitionSQL(dbcDatabase, CentralHandler, MenuName)
            If sSQL = "" Then Return False
            Dim sInnerSQL As String = CStr(SearchCondition("INNERSQL") & "").Trim()
            Dim lstValues As New List(Of Object)
            sSQL = ICSGrid.XtraDBGrid.ApplyTokens(sSQL,
                New Dictionary(Of String, String) From {{"%InnerSQL%", If(sInnerSQL = "", "", " AND (" & sInnerSQL & ")")}, {"%GenerateWhere%", ""}},
                New Dictionary(Of String, Object) From {{"%SearchField1%", SearchField1Value}, {"%SearchField2%", SearchField2Value}}, lstValues)
            Select Case eSearch
                Case eSearchField.Code : sSQL = "SELECT * FROM (" & sSQL & ") AS tblLookup WHERE Code = @p" & lstValues.Count : lstValues.Add(sCode)
                Case eSearchField.Description : sSQL = "SELECT * FROM (" & sSQL & ") AS tblLookup WHERE Description = @p" & lstValues.Count : lstValues.Add(sDescription)
                Case Else : sSQL = "SELECT * FROM (" & sSQL & ") AS tblLookup WHERE ID = @p" & lstValues.Count : lstValues.Add(lID)
            End Select
            Dim dsFound As DataSet = dbcDatabase.GetDataSet(sSQL, lstValues.ToArray())
            If dsFound Is Nothing OrElse dsFound.Tables.Count = 0 Then
                CentralHandler.Err_Handler("ICS_DX_Textbox_Advanced.FindListingRecord", dbcDatabase.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            End If
            If dsFound.Tables(0).Rows.Count <> 1 Then Return False
            Dim drFound As DataRow = dsFound.Tables(0).Rows(0)
            lID = CLng(drFound("ID"))
            sCode = drFound("Code").ToString()
            sDescription = drFound("Description").ToString()
            If drFound.Table.Columns.Contains("NumericValue") Then NumericValue = Val(drFound("NumericValue").ToString())
            Return True
        End Function

        ''' <summary>
        ''' Looks the typed text up (by code, then by description). With bBrowse, or when the text matches
        ''' no record exactly, the listing opens to pick one.
        ''' </summary>
        Public Sub LookupCode(ByVal bBrowse As Boolean)
            If _bLookingUp OrElse [ReadOnly] OrElse Not Enabled OrElse _eMode = DisplayMode.NoUpdate Then Exit Sub
            _bLookingUp = True
            Try
                Dim sText As String = Text.Trim()
                If Not bBrowse Then
                    If sText = "" Then SetRecord(0, "", "") : Exit Sub
                    If IsExactMatch() Then ShowRecord() : Exit Sub
                    Dim lID As Long = 0
                    Dim sCode As String = sText
                    Dim sDescription As String = sText
                    If FindRecord(lID, sCode, sDescription, eSearchField.Code) Then SetRecord(lID, sCode, sDescription) : Exit Sub
                    lID = 0 : sCode = sText : sDescription = sText
                    If FindRecord(lID, sCode, sDescription, eSearchField.Description) Then SetRecord(lID, sCode, sDescription) : Exit Sub
                    ' Without a person to pick from the listing (SuppressMessages) it is no match either.
                    ' AlwaysExactMatch takes the typed text as it is (a new code), with no record and no listing.
                    If AlwaysExactMatch Then SetRecord(0, sText, "") : Exit Sub
                    If CentralHandler IsNot Nothing AndAlso CentralHandler.SuppressMessages Then SetRecord(0, "", "") : Exit Sub
                End If
                Browse(If(bBrowse AndAlso IsExactMatch(), "", sText))
            Finally
                _bLookingUp = False
            End Try
        End Sub

        ''' <summary>Opens the listing of MenuName (or of the Param rows) as a dialog and takes the picked record (not in runs without a person).</summary>
        Private Sub Browse(ByVal sSearchText As String)
            If CentralHandler Is Nothing OrElse CentralHandler.SuppressMessages Then Exit Sub
            Dim lstListing As AdvancedSearch.Listing = Nothing
            If MenuName <> "" AndAlso CentralHandler.ApplicationObject IsNot Nothing Then
                lstListing = TryCast(CentralHandler.ApplicationObject.GetMenuForm(MenuName, False), AdvancedSearch.Listing)
            End If
            If lstListing Is Nothing Then
                ' No screen of this module lists these records: a plain listing of the grid definition
                ' named after the menu key, or of the Param rows.
                If MenuName = "" AndAlso ParamName = "" Then Exit Sub
                lstListing = New AdvancedSearch.Listing With {.Name = If(MenuName <> "", MenuName, "lst" & ParamName)}
                lstListing.CentralHandler = CentralHandler
                If MenuName = "" Then lstListing.dgListing.ParamName = ParamName
            End If
            Try
                lstListing.MdiParent = Nothing
                lstListing.Mode = Global.ICS_Enums.enumFormOpeningMode.Listbox
                For Each kvpCondition As KeyValuePair(Of String, Object) In _dicSearchCondition
                    lstListing.SearchConditions(kvpCondition.Key) = kvpCondition.Value
                Next
                lstListing.SearchConditions("SearchField1") = SearchField1Value
                lstListing.SearchConditions("SearchField2") = SearchField2Value
                lstListing.txtSearch.Text = sSearchText
                If lstListing.ShowDialog(FindForm()) = DialogResult.OK AndAlso lstListing.ID > 0 Then
                    Dim drvPicked As DataRowView = lstListing.SelectedRow
                    If drvPicked IsNot Nothing AndAlso drvPicked.DataView.Table.Columns.Contains("NumericValue") Then NumericValue = Val(drvPicked("NumericValue").ToString())
                    Dim lID As Long = lstListing.ID
                    Dim sCode As String = ""
                    Dim sDescription As String = ""
                    If Not FindRecord(lID, sCode, sDescription, eSearchField.ID) AndAlso drvPicked IsNot Nothing Then
                        ' Without a DetailsObject the listing's row gives code and description.
                        sCode = ColumnText(drvPicked, "Code")
                        sDescription = ColumnText(drvPicked, "Description")
                    End If
                    SetRecord(lID, sCode, sDescription)
                Else
                    ShowRecord()
                End If
            Finally
                lstListing.Dispose()
            End Try
        End Sub

        Private Shared Function ColumnText(ByVal drvRow As DataRowView, ByVal sColumn As String) As String
            Return If(drvRow.DataView.Table.Columns.Contains(sColumn), drvRow(sColumn).ToString(), "")
        End Function

        Protected Overrides Sub OnEnterKey()
            If Text.Trim() = "" AndAlso Not DoNotBrowseEmpty AndAlso Not SuppressLookup Then
                LookupCode(True)
            ElseIf Not SuppressLookup Then
                LookupCode(False)
            End If
        End Sub

        Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
            MyBase.OnValidating(e)
            If Not SuppressLookup AndAlso Not IsExactMatch() Then LookupCode(False)
        End Sub
#End Region

#Region " Browse button "
        ''' <summary>The button beside the box that opens the listing.</summary>
        Public Property BrowseButton As ICS_DX_Button
            Get
                Return _btnBrowse
            End Get
            Set(ByVal btnBrowse As ICS_DX_Button)
                If _btnBrowse IsNot Nothing Then RemoveHandler _btnBrowse.Click, AddressOf OnBrowseClick
                _btnBrowse = btnBrowse
                If _btnBrowse IsNot Nothing Then
                    AddHandler _btnBrowse.Click, AddressOf OnBrowseClick
                    _tipBox.SetToolTip(_btnBrowse, If(_bShowButtonTooltip, "Browse", ""))
                End If
            End Set
        End Property

        Private Sub OnBrowseClick(ByVal sender As Object, ByVal e As EventArgs)
            LookupCode(True)
        End Sub

        ''' <summary>Whether the box has its browse button (shown) or not (hidden).</summary>
        Public Property BrowseButtonExist As Boolean
            Get
                Return _btnBrowse IsNot Nothing AndAlso _btnBrowse.Visible
            End Get
            Set(ByVal bExist As Boolean)
                If _btnBrowse IsNot Nothing Then _btnBrowse.Visible = bExist
            End Set
        End Property

        Public Property ImageBrowseButton As Image
            Get
                Return _btnBrowse?.Image
            End Get
            Set(ByVal imgBrowse As Image)
                If _btnBrowse IsNot Nothing AndAlso imgBrowse IsNot Nothing Then _btnBrowse.Image = imgBrowse
            End Set
        End Property

        Public Property ShowButtonTooltip As Boolean
            Get
                Return _bShowButtonTooltip
            End Get
            Set(ByVal bShow As Boolean)
                _bShowButtonTooltip = bShow
                If _btnBrowse IsNot Nothing Then _tipBox.SetToolTip(_btnBrowse, If(bShow, "Browse", ""))
            End Set
        End Property

        Public Property ShowTextBoxTooltip As Boolean
            Get
                Return _bShowTextBoxTooltip
            End Get
            Set(ByVal bShow As Boolean)
                _bShowTextBoxTooltip = bShow
                ShowRecord()
            End Set
        End Property
#End Region
    End Class
End Namespace
