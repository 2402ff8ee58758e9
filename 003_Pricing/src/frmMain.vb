Namespace Pricing
    ''' <summary>
    ''' The main window: its menu lists each screen of the module under its menu key, and it opens the
    ''' screen registered under a key for the screens that open one another.
    ''' </summary>
    Public Class frmMain
        Inherits Form
        Implements CentralHandlerLibrary.IApplicationObject

        Public ReadOnly Property Handler As CentralHandlerLibrary.Handler
        Private ReadOnly _cmlFunction As CommonLibrary.CommonFunctions
        Private ReadOnly _prmParameters As ManageParameters.clsManageParameters
        Private ReadOnly _typConnection As DBStructure.clsConnectionVars
        Private ReadOnly _mnuPricing As New ToolStripMenuItem("&Pricing")

        ''' <summary>
        ''' Menu key and caption of each screen a user opens directly, in menu order. The _Edit and _View
        ''' screens open from their listings, which set the document first.
        ''' </summary>
        Public Shared ReadOnly MenuScreens As String(,) = {
            {"mnuPricing_Entry", "TMS pricing rate entry"}, {"mnuPricing_Listing", "TMS pricing rate listing"},
            {"mnuCosting_Entry", "TMS costing rate entry"}, {"mnuCosting_Listing", "TMS costing rate listing"},
            {"mnuWMSPricing_Entry", "WMS pricing rate entry"}, {"mnuWMSPricing_Listing", "WMS pricing rate listing"},
            {"mnuWMSCosting_Entry", "WMS costing rate entry"}, {"mnuWMSCosting_Listing", "WMS costing rate listing"},
            {"mnuIMSCustomerPricing_Entry", "IMS customer pricing rate entry"}, {"mnuIMSCustomerPricing_Listing", "IMS customer pricing rate listing"},
            {"mnuIMSVolumePricing_Entry", "IMS volume pricing rate entry"}, {"mnuIMSVolumePricing_Listing", "IMS volume pricing rate listing"},
            {"mnuIMSCostPlusPricing_Entry", "IMS cost plus pricing rate entry"}, {"mnuIMSCostPlusPricing_Listing", "IMS cost plus pricing rate listing"},
            {"mnuSupplierProductPricing_Entry", "Supplier product pricing rate entry"}, {"mnuSupplierProductPricing_Listing", "Supplier product pricing rate listing"},
            {"mnuBasicProductPricing_Entry", "Basic product pricing rate entry"}, {"mnuBasicProductPricing_Listing", "Basic product pricing rate listing"},
            {"mnuMicroLabTestPricing_Entry", "Micro lab test pricing rate entry"}, {"mnuMicroLabTestPricing_Listing", "Micro lab test pricing rate listing"},
            {"mnuPriceLevel", "Price levels"}, {"mnuPricingMethodPriority", "Pricing method priority"}, {"mnuRounding", "Rounding"},
            {"mnuProductPriceLevels_Entry", "Product price level entry"}, {"mnuProductPriceLevels_Listbox", "Product price level listing"},
            {"mnuProductGroupPriceLevels", "Product group price levels"},
            {"mnuProductCost_Entry", "Product cost entry"}, {"mnuProductCost_Enquiry", "Product cost enquiry"}, {"mnuProductCost_Listbox", "Product cost listing"},
            {"mnuCustomerProductCost_Entry", "Customer product cost entry"}, {"mnuCustomerProductCost_Enquiry", "Customer product cost enquiry"},
            {"mnuPromotionPricing_Entry", "Sales promotion price entry"}, {"mnuPromotionPricing_Listbox", "Sales promotion price listing"},
            {"mnuPurchasePromotionPrice_Entry", "Purchase promotion price entry"}, {"mnuPurchasePromotionPrice_Listbox", "Purchase promotion price listing"},
            {"mnuSpecialPrice_Entry", "Special price entry"}, {"mnuSpecialPrice_Listbox", "Special price listing"},
            {"mnuCustomerPriceList", "Customer price list"}}

        Public Sub New(ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal cmlFunction As CommonLibrary.CommonFunctions, ByVal prmParameters As ManageParameters.clsManageParameters)
            Handler = chlHandler
            _cmlFunction = cmlFunction
            _prmParameters = prmParameters
            _typConnection = DBStructure.clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameters)

            Text = "Pricing"
            Size = New Size(1024, 720)
            WindowState = FormWindowState.Maximized
            Dim mnsMain As New MenuStrip
            mnsMain.Items.Add(_mnuPricing)
            For iScreen As Integer = 0 To MenuScreens.GetUpperBound(0)
                Dim sKey As String = MenuScreens(iScreen, 0)
                Dim mnuItem As New ToolStripMenuItem(MenuScreens(iScreen, 1)) With {.Name = sKey}
                AddHandler mnuItem.Click, Sub() OpenMenuEntry(sKey)
                _mnuPricing.DropDownItems.Add(mnuItem)
            Next
            MainMenuStrip = mnsMain
            Controls.Add(mnsMain)
            ' Handler.ShowMsgOnStatusBar shows its texts in the first item of the status bar.
            Dim stsMain As New StatusStrip
            stsMain.Items.Add(New ToolStripStatusLabel)
            Controls.Add(stsMain)
        End Sub

        ''' <summary>A menu entry chosen: the customer price list asks for its options and prints; any other entry opens its screen.</summary>
        Private Sub OpenMenuEntry(ByVal sMenuKey As String)
            If sMenuKey = "mnuCustomerPriceList" Then
                Call New CustomerPricingPrinting(_typConnection).PrintPriceList()
            Else
                GetMenuForm(sMenuKey, True)
            End If
        End Sub

        Public Property CursorOfApplication As Cursor Implements CentralHandlerLibrary.IApplicationObject.Cursor
            Get
                Return Cursor
            End Get
            Set(ByVal value As Cursor)
                Cursor = value
            End Set
        End Property

        ''' <summary>
        ''' A new form for the menu key, or Nothing for a key that opens no screen of this module.
        ''' With bShow the form opens at once.
        ''' </summary>
        Public Function GetMenuForm(ByVal sMenuKey As String, ByVal bShow As Boolean) As Form Implements CentralHandlerLibrary.IApplicationObject.GetMenuForm
            Dim frmScreen As Form = CreateForm(sMenuKey)
            If frmScreen IsNot Nothing Then
                ' A screen opens at the top left of the working area; one larger than it scrolls within it, so its buttons stay in reach.
                Dim recArea As Rectangle = Screen.FromControl(Me).WorkingArea
                frmScreen.StartPosition = FormStartPosition.Manual
                frmScreen.Location = recArea.Location
                AddHandler frmScreen.Shown, Sub() FitWorkingArea(frmScreen, recArea)
                If bShow Then frmScreen.Show()
            End If
            Return frmScreen
        End Function

        ''' <summary>
        ''' A shown screen larger than the working area (as laid out, scaled to its font) is clamped to the area
        ''' and scrolls over the size it was laid out in.
        ''' </summary>
        Private Shared Sub FitWorkingArea(ByVal frmScreen As Form, ByVal recArea As Rectangle)
            If frmScreen.Width <= recArea.Width AndAlso frmScreen.Height <= recArea.Height Then Return
            Dim sizLaidOut As Size = frmScreen.ClientSize
            frmScreen.MinimumSize = Size.Empty
            frmScreen.Bounds = New Rectangle(recArea.Location, New Size(Math.Min(frmScreen.Width, recArea.Width), Math.Min(frmScreen.Height, recArea.Height)))
            frmScreen.AutoScrollMinSize = sizLaidOut
            frmScreen.AutoScroll = True
        End Sub

        Public Function GetForm(ByVal sMenuKey As String) As Form Implements CentralHandlerLibrary.IApplicationObject.GetForm
            Return GetMenuForm(sMenuKey, False)
        End Function

        '''<summary>A new screen for the menu key; the _Entry, _Edit and _View keys open it in that mode.</summary>
        Private Function CreateForm(ByVal sMenuKey As String) As Form
            Dim sKey As String = sMenuKey.ToLowerInvariant()
            Dim eMode As ICS_Enums.enumFormOpeningMode = ICS_Enums.enumFormOpeningMode.Entry
            If sKey.EndsWith("_edit") Then eMode = ICS_Enums.enumFormOpeningMode.Edit
            If sKey.EndsWith("_view") Then eMode = ICS_Enums.enumFormOpeningMode.View
            Dim sScreen As String = If(sKey.Contains("_"), sKey.Substring(0, sKey.LastIndexOf("_")), sKey)

            If RatePricingTypes.ContainsKey(sScreen) Then
                If sKey.EndsWith("_listing") Then Return New frmPricing_Listing(_typConnection) With {.PricingType = RatePricingTypes(sScreen)}
                ' The type is set before the mode (the mode's title reads it); in Edit mode the caller sets the
                ' PricingHeader to load before it shows the screen.
                Return New frmPricing(Handler, _cmlFunction, _prmParameters) With {.PricingType = RatePricingTypes(sScreen), .Mode = eMode}
            End If

            Select Case sScreen
                Case "mnupricelevel"
                    Dim frmLevels As New frmPriceLevel(_typConnection)
                    frmLevels.Initialise()
                    Return frmLevels
                Case "mnupricingmethodpriority"
                    ' The priorities are changeable in Security mode; the mode is set before Initialise.
                    Dim frmPriority As New frmPricingMethodPriority(_typConnection) With {.Mode = ICS_Enums.enumFormOpeningMode.Security}
                    frmPriority.Initialise()
                    Return frmPriority
                Case "mnurounding"
                    Return New frmRounding(_typConnection)
                Case "mnuproductpricelevels"
                    If sKey.EndsWith("_listbox") Then Return New frmProductPriceLevelsListing(_typConnection) With {.Mode = ICS_Enums.enumFormOpeningMode.Listing}
                    Return New frmProductPriceLevels(_typConnection) With {.Mode = eMode, .ProductID = 0}
                Case "mnuproductgrouppricelevels"
                    Return New frmProductGroupPriceLevels(_typConnection)
                Case "mnuproductcost"
                    If sKey.EndsWith("_listbox") Then Return New frmProductCostListing(_typConnection) With {.Mode = ICS_Enums.enumFormOpeningMode.Listing}
                    Return New frmProductCost(_typConnection) With {.EnquiryMode = sKey.EndsWith("_enquiry")}
                Case "mnucustomerproductcost"
                    Return New frmCustomerProductCost(_typConnection) With {.EnquiryMode = sKey.EndsWith("_enquiry")}
                Case "mnuproductlistpricedate"
                    Return New frmProductListPriceDateListing(_typConnection) With {.Mode = ICS_Enums.enumFormOpeningMode.Listbox}
                Case "mnupromotionpricing", "mnupurchasepromotionprice"
                    Dim ePriceType As ePromotionPriceType = If(sScreen = "mnupromotionpricing", ePromotionPriceType.SalesOrder, ePromotionPriceType.PurchaseOrder)
                    If sKey.EndsWith("_listbox") Then Return New frmPromotionPriceListing(_typConnection) With {.PriceType = ePriceType, .Mode = ICS_Enums.enumFormOpeningMode.Listing}
                    Return New frmPromotionPrice(_typConnection) With {.PriceType = ePriceType, .Mode = eMode}
                Case "mnuspecialprice"
                    If sKey.EndsWith("_listbox") Then Return New frmSpecialPriceListing(_typConnection) With {.Mode = ICS_Enums.enumFormOpeningMode.Listing}
                    Return New frmSpecialPrice(_typConnection) With {.Mode = eMode}
            End Select
            Return Nothing
        End Function

        '''<summary>The pricing type of each rate screen's menu key.</summary>
        Private Shared ReadOnly RatePricingTypes As New Dictionary(Of String, enumPricingType) From {
            {"mnupricing", enumPricingType.TMS_Pricing}, {"mnucosting", enumPricingType.TMS_Costing},
            {"mnuwmspricing", enumPricingType.WMS_Pricing}, {"mnuwmscosting", enumPricingType.WMS_Costing},
            {"mnuimscustomerpricing", enumPricingType.IMS_Customer_Pricing}, {"mnuimsvolumepricing", enumPricingType.IMS_Volume_Pricing},
            {"mnuimscostpluspricing", enumPricingType.IMS_CostPlus_Pricing}, {"mnusupplierproductpricing", enumPricingType.SupplierProductPricing},
            {"mnubasicproductpricing", enumPricingType.BasicProductPricing}, {"mnumicrolabtestpricing", enumPricingType.MicroLabTestPricing}}

    End Class
End Namespace
