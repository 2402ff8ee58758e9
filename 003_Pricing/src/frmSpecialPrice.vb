' Provides a Windows form for entering, editing and viewing special prices, which are prices keyed
' by product, unit of measure, customer and a start/end date range. On load it binds the lookup
' textboxes to the connection's handler, clears the form and, outside Entry mode, loads the record
' named by DocumentID. Changing the product, UOM or customer searches for a matching price and
' loads it into the form through LoadClassToForm. Saving validates the fields, copies them into
' _typSpecialPrice, rejects duplicates, then inserts or updates. The _bIsLoading flag is shared
' across these methods so that control changes made by code do not start new searches or loads.
Imports ICS_Enums

Namespace Pricing
Public Class frmSpecialPrice
    Inherits ICS_DX_Controls.ICS_DX_Form
    Implements CentralHandlerLibrary.IDocumentID
#Region "Enumeration and Variables"
    ''' <summary>
    ''' Defaults to View; the Mode setter also renames the form and, for View, locks it.
    ''' </summary>
    Private _eMode As ICS_Enums.enumFormOpeningMode = enumFormOpeningMode.View
    ''' <summary>
    ''' Holds the record being shown or built; ClearForm replaces it with a fresh instance and
    ''' searches or loads overwrite it.
    ''' </summary>
    Private _typSpecialPrice As New cls_SpecialPrice
    ''' <summary>
    ''' Record ID given through DocumentID; frmSpecialPrice_Load uses it only when it is above zero
    ''' and Mode is not Entry.
    ''' </summary>
    Private _lPriceID As Long
    ''' <summary>
    ''' While True, LoadSpecialPrice and SearchSpecialPrice return at once, so ID_Changed events
    ''' raised while code fills controls do not trigger more lookups.
    ''' </summary>
    Private _bIsLoading As Boolean
    Private _typConnection As DBStructure.clsConnectionVars
#End Region

    Public Sub New(ByVal typConnection As DBStructure.clsConnectionVars)
        _typConnection = typConnection
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub
#Region "Properties"
    ''' <summary>
    ''' Should be set before the form loads, because saving and loading both branch on _eMode;
    ''' setting View calls ChangeReadonly, which also disables btnSave.
    ''' </summary>
    Public Property Mode() As ICS_Enums.enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set(value As ICS_Enums.enumFormOpeningMode)
            _eMode = value
            Select Case _eMode
                Case enumFormOpeningMode.Entry
                    Me.Name = "frmSpecialPrice_Entry"
                    Me.Text = "Special Price - Entry"
                Case enumFormOpeningMode.Edit
                    Me.Name = "frmSpecialPrice_Edit"
                    Me.Text = "Special Price - Edit"
                Case enumFormOpeningMode.View
                    Me.Name = "frmSpecialPrice_View"
                    Me.Text = "Special Price - View"
                    ChangeReadonly(True)
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Set by the caller to open an existing special price; read only in frmSpecialPrice_Load.
    ''' </summary>
    Public Property DocumentID() As Long Implements CentralHandlerLibrary.IDocumentID.DocumentID
        Get
            Return _lPriceID
        End Get
        Set(value As Long)
            _lPriceID = value
        End Set
    End Property
#End Region
#Region "Private Functions"
    ''' <summary>
    ''' Each unchecked "Retain" box clears its field and moves focus to it, so the last one cleared
    ''' keeps focus: with all four unchecked focus ends on txtCustomer, with only the customer
    ''' retained it ends on txtProduct.
    ''' </summary>
    Private Sub ClearForm()
        Dim txtTextbox As ICS_DX_Controls.ICS_DX_Textbox_Advanced
        Dim dtpDate As ICS_DX_Controls.ICS_DX_DateEdit

        Try
            _bIsLoading = True
            txtSpecialPrice.Text = ""
            txtPrice.Text = ""

            If chkRetain_StartDate.Checked = False Then
                dtpDate = dtpStartDate
                dtpDate.Value = Now()
                If dtpDate.Enabled = True And dtpDate.Visible = True Then dtpDate.Focus()
            End If
            If chkRetain_UOM.Checked = False Then
                txtTextbox = txtUOM
                txtTextbox.Text = ""
                If txtTextbox.Enabled = True And txtTextbox.Visible = True Then txtTextbox.Focus()
            End If
            If chkRetain_Product.Checked = False Then
                txtTextbox = txtProduct
                txtTextbox.Text = ""
                If txtTextbox.Enabled = True And txtTextbox.Visible = True Then txtTextbox.Focus()
            End If
            If chkRetain_Customer.Checked = False Then
                txtTextbox = txtCustomer
                txtTextbox.Text = ""
                If txtTextbox.Enabled = True And txtTextbox.Visible = True Then txtTextbox.Focus()
            End If

            ' A new instance has no ID, so the next save is an insert unless a record is loaded
            ' first.
            _typSpecialPrice = New cls_SpecialPrice

            chkActive.Checked = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reset outside the Try so that a failure while clearing still re-enables searches.
        _bIsLoading = False
    End Sub
    Private Sub ChangeReadonly(ByVal bMakeReadonly As Boolean)
        Try
            ' Passes True to the shared helper in every case.
            DBStructure.clsCommonFunctions.ChangeReadonlyForm(Me, True, _typConnection)
            btnSave.Enabled = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Must run before any PopulateDetails or LookupCode call, since it gives each lookup box its
    ''' handler and, for product and customer, the details object used to resolve IDs.
    ''' </summary>
    Private Sub InitialiseTextboxes()
        Try
            With txtProduct
                .CentralHandler = _typConnection.chlHandler
                .DetailsObject = New DBStructure.clsProduct
                ' Limits product lookups to the principal returned for the Transaction system
                ' type.
                .SearchField1Value = DBStructure.WMS_CommonFunction.GetIMS_PrincipalID(DBStructure.WMS_CommonFunction.e_SystemType.Transaction, _typConnection)
            End With
            With txtUOM
                .CentralHandler = _typConnection.chlHandler
            End With
            With txtCustomer
                .CentralHandler = _typConnection.chlHandler
                .DetailsObject = New DBStructure.clsDebtor
            End With
            With txtSpecialPrice
                .CentralHandler = _typConnection.chlHandler
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region
#Region "Load Functions"
    ''' <summary>
    ''' Each ID is assigned before PopulateDetails(0) so the box can fill in its display text from
    ''' that ID; _bIsLoading stays True the whole time so the ID_Changed events raised here are
    ''' ignored.
    ''' </summary>
    Private Sub LoadClassToForm()
        Try
            With _typSpecialPrice
                _bIsLoading = True

                txtSpecialPrice.ID = .ID
                txtSpecialPrice.PopulateDetails(0)
                txtProduct.ID = .ProductID
                txtProduct.PopulateDetails(0)
                txtUOM.ID = .UOMID
                txtUOM.PopulateDetails(0)
                txtCustomer.ID = .CustomerID
                txtCustomer.PopulateDetails(0)
                txtPrice.Text = .Price

                ' Maps the stored YesNoType to the checkbox; any value other than Yes shows as
                ' unchecked.
                If (.Active = DBConnector.YesNoType.Yes) Then
                    chkActive.Checked = True
                Else
                    chkActive.Checked = False
                End If

                Call gcmlFunction.SetCalendarDate(dtpStartDate, .StartDate)
                Call gcmlFunction.SetCalendarDate(dtpEndDate, .EndDate)
                ' The label's Tag holds the date format passed to the multilingual formatter.
                lblLastUpdatedDate.Text = _typConnection.chlHandler.MultiLingualObject.FormatDate(.LastUpdated, CStr(lblLastUpdatedDate.Tag))
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        _bIsLoading = False
    End Sub

    ''' <summary>
    ''' The guard stops re-entry: when LoadClassToForm sets txtSpecialPrice.ID, the resulting
    ''' ID_Changed calls back here and returns at once.
    ''' </summary>
    Private Sub LoadSpecialPrice(ByVal lSpecialPriceID As Long)
        Try
            If _bIsLoading = True Then Exit Sub
            _bIsLoading = True
            _typSpecialPrice = clsSpecialPrice.GetSpecialPrice(lSpecialPriceID, _typConnection)
            LoadClassToForm()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        _bIsLoading = False
    End Sub

#End Region
#Region "Save Functions"
    ''' <summary>
    ''' Uses the ID to choose the operation: above zero updates, otherwise inserts. In Entry mode
    ''' SaveFormToClass forces the ID to 0, so every save there is an insert. After a successful
    ''' save the form is cleared for the next entry.
    ''' </summary>
    Private Sub SaveSpecialPrice()
        Dim bResult As Boolean
        Try
            bResult = SaveFormToClass()
            If bResult = False Then Exit Sub
            If _typSpecialPrice.ID > 0 Then
                bResult = clsSpecialPrice.UpdateSpecialPrice(_typSpecialPrice, _typConnection)
            Else
                bResult = clsSpecialPrice.InsertSpecialPrice(_typSpecialPrice, _typConnection)
            End If
            If bResult = True Then
                _typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
                ClearForm()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure, which shows its own message:
    ''' product, UOM, end date not before start date, then price as an amount. Customer is not
    ''' checked here, so a customer ID of zero passes through.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        Try

            If DBStructure.clsCommonFunctions.ValidateAdvText(txtProduct, lblProduct.Text, ICS_Enums.eValAdvText.cAVT_ID, _typConnection, False) = False Then Return False
            If DBStructure.clsCommonFunctions.ValidateAdvText(txtUOM, lblUOM.Text, ICS_Enums.eValAdvText.cAVT_ID, _typConnection, False) = False Then Return False

            With gcmlFunction
                ' Equal dates pass; only an end date earlier than the start date is rejected.
                If .GetCalendarDate(dtpEndDate) < .GetCalendarDate(dtpStartDate) Then
                    _typConnection.chlHandler.MLMsg_Handler("frmSpecialPrice_1", MsgBoxStyle.Exclamation)
                    Return False
                End If
            End With

            If DBStructure.clsCommonFunctions.ValidateStdText(txtPrice, lblPrice.Text, ICS_Enums.eValStdText.Amounts, _typConnection) = False Then Return False

            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False without changing _typSpecialPrice when validation fails; after that it fills
    ''' the object from the form, so a later duplicate rejection leaves the object holding the
    ''' form's values.
    ''' </summary>
    Private Function SaveFormToClass() As Boolean
        Try

            If ValidateForm() = False Then Return False

            With _typSpecialPrice
                If _eMode = enumFormOpeningMode.Entry Then
                    .ID = 0
                Else
                    .ID = txtSpecialPrice.ID
                End If
                .ProductID = txtProduct.ID
                .UOMID = txtUOM.ID
                .CustomerID = txtCustomer.ID
                ' The text is converted as a currency field and then to Double.
                .Price = CDbl(gcmlFunction.GetValue(txtPrice.Text, CommonLibrary.enumDataTypes.CurrencyField))
                .StartDate = gcmlFunction.GetCalendarDate(dtpStartDate)
                .EndDate = gcmlFunction.GetCalendarDate(dtpEndDate)

                If (chkActive.Checked = True) Then
                    .Active = DBConnector.YesNoType.Yes
                Else
                    .Active = DBConnector.YesNoType.No
                End If
            End With

            ' The record's own ID is passed in with the object; a match reported here blocks the
            ' save with message frmSpecialPrice_2.
            If clsSpecialPrice.IsExistSpecialPrice(_typSpecialPrice, _typSpecialPrice.ID, _typConnection) Then
                _typConnection.chlHandler.MLMsg_Handler("frmSpecialPrice_2", MsgBoxStyle.Exclamation)
                Return False
            End If

            Return True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Order matters: the lookup boxes need their handler before ClearForm and LoadSpecialPrice
    ''' fill them.
    ''' </summary>
    Private Sub frmSpecialPrice_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            InitialiseTextboxes()
            ClearForm()
            If _lPriceID > 0 And _eMode <> enumFormOpeningMode.Entry Then LoadSpecialPrice(_lPriceID)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            Call SaveSpecialPrice()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        Try
            Call ClearForm()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnBrowseProduct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseProduct.Click
        Try
            txtProduct.LookupCode(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnBrowseUOM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseUOM.Click
        Try
            txtUOM.LookupCode(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnBrowseCustomer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseCustomer.Click
        Try
            txtCustomer.LookupCode(True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' A new product first resets and restricts the UOM choices, then searches quietly (no browse
    ''' window) with the new product and UOM.
    ''' </summary>
    Private Sub txtProduct_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProduct.ID_Changed
        Try
            PopulateProductUOM()
            SearchSpecialPrice(False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#Region "New Code"
    ''' <summary>
    ''' Restricts the UOM lookup to the product's alternate UOMs and selects the product's sales
    ''' UOM.
    ''' </summary>
    Private Sub PopulateProductUOM()
        Dim strSQLClause As String = ""
        Dim typProduct As DBStructure.cls_Product
        Dim dtsProdAltUOM As DataSet
        Dim eTrueFalseError As DBConnector.TrueFalseErrorType

        Try
            With txtUOM
                ' The UOM is set once here from the product's sales UOM, and again further down
                ' after the search condition has been applied.
                .ID = DBStructure.clsProduct.GetProductSales_UOMID(txtProduct.ID, _typConnection)
                .PopulateDetails(0)
            End With

            typProduct = DBStructure.clsProduct.GetProduct(_typConnection, txtProduct.ID, False, True)

            'Only UOMs for this Product can be selected
            dtsProdAltUOM = DBStructure.clsProdAltUOM.GetProdAltUOM(_typConnection, -1, txtProduct.ID, True)

            With _typConnection.dbcConnector
                eTrueFalseError = .DatasetIsEmpty(dtsProdAltUOM)
            End With
            ' Only the False result (dataset has rows) builds a clause; an empty dataset leaves
            ' strSQLClause empty, so no ID filter is built.
            Select Case eTrueFalseError
                Case DBConnector.TrueFalseErrorType.Error
                    'Do nothing
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    With dtsProdAltUOM.Tables(0)
                        For x As Integer = 0 To .Rows.Count - 1
                            ' Each ID is prefixed with a comma; for UOMIDs 3 and 7 this gives
                            ' ",3,7".
                            strSQLClause = strSQLClause & "," & .Rows(x)!UOMID.ToString
                        Next x
                    End With

                    ' Mid from position 2 drops the leading comma, so ",3,7" becomes " [ID] IN
                    ' (3,7) ".
                    If strSQLClause <> "" Then strSQLClause = " [ID] IN (" & Mid(strSQLClause, 2) & ") "
                Case DBConnector.TrueFalseErrorType.Error
                    With _typConnection
                        .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End With
            End Select

            With txtUOM
                ' Replaces the INNERSQL condition each time, so an earlier product's filter does
                ' not carry over.
                .SearchCondition("INNERSQL") = strSQLClause
                .ID = typProduct.Sales_UOMID
                .PopulateDetails(0)
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' With bShowBrowse False (used by the ID_Changed handlers) it runs only when both product and
    ''' UOM IDs are above zero; with True (btnSearch) it always runs. The product, UOM and customer
    ''' IDs and the date range are sent as the lookup keys.
    ''' </summary>
    Private Sub SearchSpecialPrice(Optional ByVal bShowBrowse As Boolean = True)
        Dim typSpecialPriceDetail As cls_SpecialPriceDetail
        Try
            If _bIsLoading = True Then Exit Sub

            ' And here evaluates both sides; it is used only on already-read ID values.
            If (txtProduct.ID > 0 And txtUOM.ID > 0) Or bShowBrowse = True Then

                typSpecialPriceDetail = New cls_SpecialPriceDetail
                typSpecialPriceDetail.ProductID = txtProduct.ID
                typSpecialPriceDetail.UOMID = txtUOM.ID
                typSpecialPriceDetail.CustomerID = txtCustomer.ID
                typSpecialPriceDetail.StartDate = gcmlFunction.GetCalendarDate(dtpStartDate)
                typSpecialPriceDetail.EndDate = gcmlFunction.GetCalendarDate(dtpEndDate)
                ' The result replaces _typSpecialPrice, so a search with no match still drops any
                ' record loaded before it.
                _typSpecialPrice = clsSpecialPrice.GetSpecialPrice(typSpecialPriceDetail, _typConnection)

                ' Inside this block, a match loads the record into the form; no match with
                ' browsing allowed opens the special price lookup filtered by the current product,
                ' UOM and customer.
                With _typSpecialPrice
                    'Bring up a browse window, if the price does not exists for one of the assigned combination
                    'or it does not exists one of the assigned combination
                    If .ID < 1 And bShowBrowse = True Then

                        ' Search conditions narrow the lookup to prices for the current
                        ' combination, including the customer ID even when it is zero.
                        txtSpecialPrice.SearchCondition("ProductID") = txtProduct.ID
                        txtSpecialPrice.SearchCondition("UOMID") = txtUOM.ID
                        txtSpecialPrice.SearchCondition("CustomerID") = txtCustomer.ID

                        ' The text is cleared under the flag so any event it raises does not start
                        ' another search.
                        _bIsLoading = True
                        txtSpecialPrice.Text = ""
                        _bIsLoading = False

                        ' After the lookup closes, the chosen ID is fetched again so
                        ' _typSpecialPrice holds the full record.
                        txtSpecialPrice.LookupCode(True)
                        _typSpecialPrice = clsSpecialPrice.GetSpecialPrice(txtSpecialPrice.ID, _typConnection)
                    End If

                    'Load the object to form once a record is identified
                    If .ID > 0 Then LoadClassToForm()

                End With

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        Try
            SearchSpecialPrice()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Fires both when the user picks a price and when code sets the ID; LoadSpecialPrice ignores
    ''' the second case through _bIsLoading.
    ''' </summary>
    Private Sub txtSpecialPrice_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSpecialPrice.ID_Changed
        Try
            LoadSpecialPrice(txtSpecialPrice.ID)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs only a quiet search, so changing the customer alone never opens a browse window.
    ''' </summary>
    Private Sub txtCustomer_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCustomer.ID_Changed
        Try
            SearchSpecialPrice(False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Also raised when PopulateProductUOM sets the sales UOM, which can lead to a second search
    ''' right after a product change.
    ''' </summary>
    Private Sub txtUOM_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtUOM.ID_Changed
        Try
            SearchSpecialPrice(False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region
End Class
End Namespace
