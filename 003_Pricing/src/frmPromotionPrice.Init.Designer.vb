Namespace Pricing
Partial Class frmPromotionPrice
    Inherits ICS_DX_Controls.ICS_DX_Form
    Implements CentralHandlerLibrary.IDocumentID

    Friend WithEvents lblSupplyAltAmount As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents lblSupplyAltPerc As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents txtDiscountPer As ICS_DX_Controls.ICS_DX_Textbox
    Friend WithEvents Panel1 As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents rdoDiscountPerUOM As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoPricePerUOM As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents pnlSupplyAltDiscountPer As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents rdoSupplyAltPercentage As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoSupplyAltAmount As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoAnyProducts As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoAllProducts As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents tabDetails As ICS_DX_Controls.ICS_DX_Tab
    Friend WithEvents tabQualifying As ICS_DX_Controls.ICS_DX_TabPage
    Friend WithEvents tabDiscount As ICS_DX_Controls.ICS_DX_TabPage
    Friend WithEvents rdoProductStyle As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents txtProductStyle As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnBrowseProductStyle As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents rdoSupplyAltProductStyle As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents txtSupplyAltProductStyle As ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Friend WithEvents btnSupplyAltProductStyle As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents lblPercentage As ICS_DX_Controls.ICS_DX_Label
    Friend WithEvents pnlDiscountPer As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents rdoPercentage As ICS_DX_Controls.ICS_DX_RadioButton
    Friend WithEvents rdoAmount As ICS_DX_Controls.ICS_DX_RadioButton

    Private _typPromotionPrice As New cls_PromotionPrice
    Private _ePriceType As ePromotionPriceType = ePromotionPriceType.SalesOrder
    Private _ttpLastUpdated As New ToolTip
    Private _txtBrowseBox As New ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Private _sLastTooltipCol As String = ""

    Public Sub New(typConnection As DBStructure.clsConnectionVars)
        _typConnection = typConnection
        InitializeComponent()
    End Sub

    Public Property DocumentID As Long Implements CentralHandlerLibrary.IDocumentID.DocumentID
        Get
            Return _lPromotionPriceID
        End Get
        Set(value As Long)
            _lPromotionPriceID = value
        End Set
    End Property

    Public Property PriceType As ePromotionPriceType
        Get
            Return _ePriceType
        End Get
        Set(value As ePromotionPriceType)
            _ePriceType = value
            txtCode.SearchField1Value = CStr(CInt(value))
            If value = ePromotionPriceType.PurchaseOrder Then
                InitialisePurchaseMode()
            Else
                grpCustExclusions.Visible = True
            End If
        End Set
    End Property

    Public Property Mode As ICS_Enums.enumFormOpeningMode
        Get
            Return _eMode
        End Get
        Set(value As ICS_Enums.enumFormOpeningMode)
            _eMode = value
            Dim sType As String = ""
            If _ePriceType = ePromotionPriceType.PurchaseOrder Then
                sType = "Purchase"
            Else
                sType = "Sales"
            End If
            Select Case _eMode
                Case ICS_Enums.enumFormOpeningMode.Entry
                    Me.Name = "frm" & sType & "PromotionPriceEntry"
                    Me.Text = sType & " Promotion Price - Entry"
                    txtCode.AlwaysExactMatch = True
                Case ICS_Enums.enumFormOpeningMode.Edit
                    Me.Name = "frm" & sType & "PromotionPriceEdit"
                    Me.Text = sType & " Promotion Price - Edit"
                Case ICS_Enums.enumFormOpeningMode.View
                    Me.Name = "frm" & sType & "PromotionPriceView"
                    Me.Text = sType & " Promotion Price - View"
                    ChangeReadonly(True)
            End Select
        End Set
    End Property

    Private Sub InitialisePurchaseMode()
        Try
            pnlCreditorSelection.Location = pnlCustomerSelection.Location
            pnlCreditorSelection.Visible = True
            pnlCustomerSelection.Visible = False
            txtCode.MenuName = "mnuPurchasePromotionPrice_Listbox"
            chkSupplierInitiated.Visible = False
            txtSupplier.Visible = False
            lblSupplier.Visible = False
            btnBrowseSupplier.Visible = False
            lblCreditClaim.Visible = False
            txtCreditClaim.Visible = False
            btnViewCreditClaim.Visible = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub frmPromotionPrice_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            _typSalesOrderPriceDefaults = New DBStructure.clsDefaultValueVar(_typConnection, "SALES_ORDER_PRICING")
            If _eMode = ICS_Enums.enumFormOpeningMode.Edit Then
                _lLockTypeID = CLng(_typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.Code, CStr(204), ManageParameters.SearchParam_SortByTypes.SortByDefault))
            End If
            If _typSalesOrderPriceDefaults.GetValue_DefaultValue("SHOW_SUPPLIER_PROMOTION") = DBStructure.clsYesNoVar.Yes(_typConnection) Then
                chkSupplierInitiated.Visible = True
                lblSupplier.Visible = True
                txtSupplier.Visible = True
                btnBrowseSupplier.Visible = True
                lblCreditClaim.Visible = True
                txtCreditClaim.Visible = True
                btnViewCreditClaim.Visible = True
            End If
            InitialiseTextboxes()
            InitialiseGrids()
            If DBStructure.clsClientPreferences.GetClientPrefDefaultID("PRODUCT_ATTRIBUTES", _typConnection) <> DBStructure.clsYesNoVar.Yes(_typConnection) Then
                DBStructure.clsCommonFunctions.HideColumn(grdDiscountProducts, "ProductStyleCode", _typConnection)
                DBStructure.clsCommonFunctions.HideColumn(grdDiscountProducts, "ProductStyleDesc", _typConnection)
                DBStructure.clsCommonFunctions.HideColumn(grdProducts, "ProductStyleCode", _typConnection)
                DBStructure.clsCommonFunctions.HideColumn(grdProducts, "ProductStyleDesc", _typConnection)
                rdoProductStyle.Visible = False
                txtProductStyle.Visible = False
                btnBrowseProductStyle.Visible = False
                rdoSupplyAltProductStyle.Visible = False
                txtSupplyAltProductStyle.Visible = False
                btnSupplyAltProductStyle.Visible = False
            End If
            If _lPromotionPriceID > 0 Then
                LoadPromotionPrice(_lPromotionPriceID)
            End If
            _sMultiplierMessage = _typConnection.chlHandler.GetMLMessage("frmPromotionPrice_Muplier")
            _sMinOrderMessage = _typConnection.chlHandler.GetMLMessage("frmPromotionPrice_MinOrder")
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub InitialiseTextboxes()
        Try
            txtCode.CentralHandler = _typConnection.chlHandler
            txtCode.DetailsObject = New clsPromotionPrice
            txtCustomer.CentralHandler = _typConnection.chlHandler
            txtCustomer.DetailsObject = New DBStructure.clsDebtor
            txtCreditor.CentralHandler = _typConnection.chlHandler
            txtCreditor.DetailsObject = New DBStructure.clsCreditor
            txtCustomerGroup.CentralHandler = _typConnection.chlHandler
            txtCreditorGroup.CentralHandler = _typConnection.chlHandler
            txtProductGroup.CentralHandler = _typConnection.chlHandler
            txtSalesUOM.CentralHandler = _typConnection.chlHandler
            txtSupplyAltProdGroup.CentralHandler = _typConnection.chlHandler
            txtSupplyAltUOM.CentralHandler = _typConnection.chlHandler
            txtProduct.CentralHandler = _typConnection.chlHandler
            txtProduct.DetailsObject = New DBStructure.clsProduct
            txtProduct.SearchField1Value = CStr(-1)
            txtProductStyle.CentralHandler = _typConnection.chlHandler
            txtProductStyle.DetailsObject = New DBStructure.clsProductStyle
            txtWarehouse.CentralHandler = _typConnection.chlHandler
            txtWarehouse.DetailsObject = New DBStructure.clsWarehouse
            txtSupplyAltProduct.CentralHandler = _typConnection.chlHandler
            txtSupplyAltProduct.DetailsObject = New DBStructure.clsProduct
            txtSupplyAltProduct.SearchField1Value = CStr(-1)
            txtSupplyAltProductStyle.CentralHandler = _typConnection.chlHandler
            txtSupplyAltProductStyle.DetailsObject = New DBStructure.clsProductStyle
            txtSupplier.CentralHandler = _typConnection.chlHandler
            txtSupplier.DetailsObject = New DBStructure.clsCreditor
            txtCreditClaim.CentralHandler = _typConnection.chlHandler
            txtCreditClaim.DetailsObject = New DBStructure.clsCreditorInvoice(False, _typConnection)
            _txtBrowseBox.CentralHandler = _typConnection.chlHandler
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub InitialiseGrids()
        Try
            grdCustExclusions.InitialiseGrid("grdPromoPrice_ExcludeCust", _typConnection.dbcConnector, _typConnection.chlHandler)
            If _lPromotionPriceID = 0 Then
                grdCustExclusions.SQLVariables("%PromotionPriceID%") = CStr(-1)
                grdCustExclusions.RefreshData(False)
                If grdCustExclusions.DataSource IsNot Nothing Then
                    Mod_Common.gcmlFunction.SetDefault(CType(grdCustExclusions.DataSource, DataView).Table.DataSet, "")
                End If
                AddNewExcludeCustLine()
            End If
            grdProducts.InitialiseGrid("grdPromoPrice_Products", _typConnection.dbcConnector, _typConnection.chlHandler)
            If _lPromotionPriceID = 0 Then
                grdProducts.SQLVariables("%PromotionPriceID%") = CStr(-1)
                grdProducts.RefreshData(False)
                If grdProducts.DataSource IsNot Nothing Then
                    Mod_Common.gcmlFunction.SetDefault(CType(grdProducts.DataSource, DataView).Table.DataSet, "")
                End If
                AddNewProductLine()
            End If
            grdCustomers.InitialiseGrid("grdPromoPrice_Customers", _typConnection.dbcConnector, _typConnection.chlHandler)
            If _lPromotionPriceID = 0 Then
                grdCustomers.SQLVariables("%PromotionPriceID%") = CStr(-1)
                grdCustomers.RefreshData(False)
                If grdCustomers.DataSource IsNot Nothing Then
                    Mod_Common.gcmlFunction.SetDefault(CType(grdCustomers.DataSource, DataView).Table.DataSet, "")
                End If
                AddNewCustomerLine()
            End If
            grdDiscountProducts.InitialiseGrid("grdPromoPrice_DiscountProducts", _typConnection.dbcConnector, _typConnection.chlHandler)
            If _lPromotionPriceID = 0 Then
                grdDiscountProducts.SQLVariables("%PromotionPriceID%") = CStr(-1)
                grdDiscountProducts.RefreshData(False)
                If grdDiscountProducts.DataSource IsNot Nothing Then
                    Mod_Common.gcmlFunction.SetDefault(CType(grdDiscountProducts.DataSource, DataView).Table.DataSet, "")
                End If
                AddNewAltProductLine()
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub frmPromotionPrice_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            If _eMode = ICS_Enums.enumFormOpeningMode.Edit And _typPromotionPrice.ID > 0 Then
                DBStructure.clsRecordLock.UnLockRecord(_lLockTypeID, _typPromotionPrice.ID, _typConnection)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
End Namespace
