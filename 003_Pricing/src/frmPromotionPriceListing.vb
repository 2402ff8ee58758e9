' Lists promotion prices for the sales or the purchase side and filters them by customer or
' creditor, customer or creditor group, product, product group, effective date, end date and the
' active flag. Initialise hands the form itself to the base listing as QueryObject, and
' Generate_Where, the iQueryGeneration member, builds the filter text and refreshes the header
' from the current lookups and date pickers. _ePriceType is read when Mode is set and when the
' lookup boxes are first initialised, so PriceType has to be set before either of those. Changing
' a lookup clears the text of its paired box and then calls CriteriaChanged.
Namespace Pricing
Public Class frmPromotionPriceListing
    Inherits AdvancedSearch.Listing
    Implements ICSGrid.iQueryGeneration
    ''' <summary>
    ''' Defaults to sales. Only PurchaseOrder changes the layout, the lookup types, the SQL columns
    ''' and the menu names.
    ''' </summary>
    Private _ePriceType As ePromotionPriceType = ePromotionPriceType.SalesOrder
    ''' <summary>
    ''' Supplies the error handler, the SQL date formatter and the display date formatter used
    ''' throughout the form.
    ''' </summary>
    Private _typConnection As DBStructure.clsConnectionVars
    Public Sub New(ByVal typConnection As DBStructure.clsConnectionVars)
        Try
            ' The field is stored before InitializeComponent, so later handlers can reach the
            ' connection. This Catch uses the parameter directly.
            _typConnection = typConnection
            InitializeComponent()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The setter only changes the layout when switching to PurchaseOrder. Setting SalesOrder
    ''' afterwards does not move the creditor labels back.
    ''' </summary>
    Public Property PriceType() As ePromotionPriceType
        Get
            Return _ePriceType
        End Get
        Set(ByVal value As ePromotionPriceType)
            _ePriceType = value
            If value = ePromotionPriceType.PurchaseOrder Then
                ' The creditor labels take the customer labels' positions and replace them. The
                ' customer textboxes themselves are reused for creditors.
                Me.lblCreditor.Location = Me.lblCustomer.Location
                Me.lblCreditorGroup.Location = Me.lblCustomerGroup.Location
                Me.lblCreditor.Visible = True
                Me.lblCreditorGroup.Visible = True
                Me.lblCustomer.Visible = False
                Me.lblCustomerGroup.Visible = False

                ' The reused customer boxes are repointed at the creditor lookup menu and the
                ' creditor group parameter.
                Me.txtCustomer.MenuName = "mnuCreditor_Listbox"
                Me.txtCustomerGroup.ParamName = "CREDITOR_GROUP"
            End If
        End Set
    End Property


    ''' <summary>
    ''' The title prefix comes from _ePriceType at the moment Mode is set. For example,
    ''' PurchaseOrder with Listing gives "Purchase Promotion Price- Listing".
    ''' </summary>
    Public Overrides Property Mode() As ICS_Enums.enumFormOpeningMode
        Get
            Return MyBase.Mode
        End Get
        Set(ByVal value As ICS_Enums.enumFormOpeningMode)
            MyBase.Mode = value
            Dim strTitle As String = ""
            If _ePriceType = ePromotionPriceType.PurchaseOrder Then
                strTitle = "Purchase"
            Else
                strTitle = "Sales"
            End If
            Select Case value
                Case Is = ics_Enums.enumFormOpeningMode.Listbox
                    'self name
                    Me.Name = "frm" & strTitle & "PromotionPriceListbox"
                    'title
                    Me.Text = strTitle & " Promotion Price"
                    Exit Select
                Case Is = ics_Enums.enumFormOpeningMode.Listing
                    'set name
                    Me.Name = "frm" & strTitle & "PromotionPriceListing"
                    'set formt ext
                    Me.Text = strTitle & " Promotion Price" & "- Listing"
                    ' Only Listing mode adds the Edit and View grid menus. Listbox mode only
                    ' renames the form.
                    InitialiseMenus()
                    Exit Select

            End Select
        End Set
    End Property
    ''' <summary>
    ''' The setter first ensures the lookup boxes have a details object and handler, because
    ''' PopulateDetails runs straight after the ID is assigned.
    ''' </summary>
    Public Property CustomerID() As Long
        Get
            Return txtCustomer.ID
        End Get
        Set(ByVal Value As Long)
            If txtCustomer.DetailsObject Is Nothing Then
                InitialiseTextboxes()
            End If
            txtCustomer.ID = Value
            txtCustomer.PopulateDetails(0)
        End Set
    End Property

    Public Property CustomerGroupID() As Long
        Get
            Return txtCustomerGroup.ID
        End Get
        Set(ByVal Value As Long)
            ' The check is on txtCustomer because InitialiseTextboxes sets up all four boxes in a
            ' single block guarded by that same test.
            If txtCustomer.DetailsObject Is Nothing Then
                InitialiseTextboxes()
            End If
            txtCustomerGroup.ID = Value
            txtCustomerGroup.PopulateDetails(0)
        End Set
    End Property


    ''' <summary>
    ''' Setting a date also ticks the picker, because Generate_Where and SetHeaderText ignore an
    ''' unchecked picker.
    ''' </summary>
    Public Property EffectiveDate() As Date
        Get
            Return dtpEffectiveDate.Value
        End Get
        Set(ByVal Value As Date)
            dtpEffectiveDate.Value = Value
            dtpEffectiveDate.Checked = True

        End Set
    End Property

    Public Property ProductID() As Long
        Get
            Return txtProduct.ID
        End Get
        Set(ByVal Value As Long)
            If txtProduct.DetailsObject Is Nothing Then
                InitialiseTextboxes()
            End If
            txtProduct.ID = Value
            txtProduct.PopulateDetails(0)
        End Set
    End Property

    Public Property ProductGroupID() As Long
        Get
            Return txtProductGroup.ID
        End Get
        Set(ByVal Value As Long)
            ' The check uses txtProduct's details object. InitialiseTextboxes sets it in the same
            ' guarded block as txtCustomer's.
            If txtProduct.DetailsObject Is Nothing Then
                InitialiseTextboxes()
            End If
            txtProductGroup.ID = Value
            txtProductGroup.PopulateDetails(0)
        End Set
    End Property

    ''' <summary>
    ''' Both menus are keyed on the grid's ID column. Their names are the prefix plus "_Edit" or
    ''' "_View", so a purchase listing gets "mnuPurchasePromotionPrice_Edit" and
    ''' "mnuPurchasePromotionPrice_View".
    ''' </summary>
    Private Sub InitialiseMenus()
        Try
            Dim strMenuName As String = ""
            If _ePriceType = ePromotionPriceType.PurchaseOrder Then
                strMenuName = "mnuPurchasePromotionPrice"
            Else
                strMenuName = "mnuPromotionPricing"
            End If
            Me.dgListing.AddNewMenu("Edit Promotion Price", strMenuName & "_Edit", strMenuName & "_Edit", True, "ID", False, False, "", False)
            Me.dgListing.AddNewMenu("View Promotion Price", strMenuName & "_View", strMenuName & "_View", True, "ID", False, False, "", False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Loading the form starts the full initialisation. Errors are reported instead of being thrown
    ''' out of the Load event.
    ''' </summary>
    Private Sub frmPromotionPriceListing_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Call Initialise()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Overrides Sub Initialise()

        Try

            ' The lookup boxes are wired first, so the base initialisation runs with boxes that
            ' already have their handler and details objects.
            Call InitialiseTextboxes()
            Dim objPrint As New DBStructure.clsPrintObject
            Me.CentralHandler = _typConnection.chlHandler
            Me.PrintObject = objPrint
            Me.QueryObject = Me

            ' The base Initialise is called last, after CentralHandler, PrintObject and
            ' QueryObject are assigned.
            Call MyBase.Initialise()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The DetailsObject guard makes this safe to call more than once. The ID property setters may
    ''' call it before Load does.
    ''' </summary>
    Private Sub InitialiseTextboxes()
        Try
            If txtCustomer.DetailsObject Is Nothing Then
                txtCustomer.CentralHandler = _typConnection.chlHandler
                ' The customer box gets a debtor details object for sales and a creditor one for
                ' purchases. This is why PriceType must already be set.
                If _ePriceType = ePromotionPriceType.SalesOrder Then
                    txtCustomer.DetailsObject = New DBStructure.clsDebtor
                Else
                    txtCustomer.DetailsObject = New DBStructure.clsCreditor
                End If
                ' The two group boxes get only the handler. No details object is assigned to them
                ' here.
                txtCustomerGroup.CentralHandler = _typConnection.chlHandler

                txtProductGroup.CentralHandler = _typConnection.chlHandler

                txtProduct.CentralHandler = _typConnection.chlHandler
                txtProduct.DetailsObject = New DBStructure.clsProduct
                txtProduct.SearchField1Value = CStr(-1)

            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Each criterion is added only when its ID is above zero or its picker or checkbox is ticked,
    ''' and criteria are joined with " AND ". With nothing selected the result is an empty string.
    ''' If an exception occurs, the text built so far is returned.
    ''' </summary>
    Public Function Generate_Where() As String Implements ICSGrid.iQueryGeneration.Generate_Where
        Dim strSQL As String = ""

        Try
            ' For sales, a customer or customer group matches either the promotion's own column or
            ' a row in the PromotionPriceCustomer link table. For example, customer 42 adds "
            ' (CustomerID = 42 OR ID in (select PromotionPriceID from [PromotionPriceCustomer]
            ' where promotionpricecustomer.customerid = 42)) ".
            If _ePriceType = ePromotionPriceType.SalesOrder Then
                If txtCustomer.ID > 0 Then
                    If strSQL <> "" Then strSQL = strSQL & " AND "
                    strSQL = strSQL & " (CustomerID = " & txtCustomer.ID
                    strSQL = strSQL & " OR ID in (select PromotionPriceID from [PromotionPriceCustomer] where promotionpricecustomer.customerid = " & txtCustomer.ID & ")) "
                End If
                If txtCustomerGroup.ID > 0 Then
                    If strSQL <> "" Then strSQL = strSQL & " AND "
                    strSQL = strSQL & " (CustomerGroupID = " & txtCustomerGroup.ID
                    strSQL = strSQL & " OR ID in (select PromotionPriceID from [PromotionPriceCustomer] where promotionpricecustomer.customergroupid = " & txtCustomerGroup.ID & ")) "
                End If
            Else
                ' For purchases, only the promotion's own creditor columns are compared. No link
                ' table is consulted.
                If txtCustomer.ID > 0 Then
                    If strSQL <> "" Then strSQL = strSQL & " AND "
                    strSQL = strSQL & " CreditorID = " & txtCustomer.ID
                End If
                If txtCustomerGroup.ID > 0 Then
                    If strSQL <> "" Then strSQL = strSQL & " AND "
                    strSQL = strSQL & " CreditorGroupID = " & txtCustomerGroup.ID
                End If
            End If


            ' Product filters apply to both price types and also match through the
            ' PromotionPriceProduct link table.
            If txtProduct.ID > 0 Then
                If strSQL <> "" Then strSQL = strSQL & " AND "
                strSQL = strSQL & " (ProductID = " & txtProduct.ID
                strSQL = strSQL & " OR ID in (select PromotionPriceID from [PromotionPriceProduct] where promotionpriceProduct.Productid = " & txtProduct.ID & ")) "
            End If

            If txtProductGroup.ID > 0 Then
                If strSQL <> "" Then strSQL = strSQL & " AND "
                strSQL = strSQL & " (ProductGroupID = " & txtProductGroup.ID
                strSQL = strSQL & " OR ID in (select PromotionPriceID from [PromotionPriceProduct] where promotionpriceProduct.ProductGroupid = " & txtProductGroup.ID & ")) "
            End If

            ' A chosen date D keeps the promotions whose range covers D, inclusive at both ends:
            ' EffectiveDate <= D AND EndDate >= D.
            If dtpEffectiveDate.Checked = True Then
                If strSQL <> "" Then strSQL = strSQL & " AND "
                strSQL = strSQL & " EffectiveDate <= " & _typConnection.dbcConnector.Date2SQL(dtpEffectiveDate.Value.Date)
                strSQL = strSQL & " AND EndDate >= " & _typConnection.dbcConnector.Date2SQL(dtpEffectiveDate.Value.Date)
            End If

            ' The end date picker only sets an upper bound on EndDate, so promotions ending on or
            ' before that date remain.
            If dtpEndDate.Checked = True Then
                If strSQL <> "" Then strSQL = strSQL & " AND "
                strSQL = strSQL & " EndDate <= " & _typConnection.dbcConnector.Date2SQL(dtpEndDate.Value.Date)
            End If
            ' An unticked box adds no condition, so inactive and active rows both show. A ticked
            ' box adds "Active = 1".
            If Me.chkActive.Checked = True Then
                If strSQL <> "" Then
                    strSQL = strSQL & " AND "
                End If
                strSQL = strSQL & " Active = " & 1
            End If

            ' The header is rebuilt every time the filter is generated, so it always describes the
            ' criteria that were just applied.
            Call SetHeaderText()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function


    Private Sub chkActive_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkActive.CheckedChanged
        Try
            ' The list is refreshed only while the form is visible, which avoids querying during
            ' setup.
            If Me.Visible = True Then Call ListData()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' A customer and a customer group are treated as alternatives. Picking a customer blanks the
    ''' group box's text before CriteriaChanged runs.
    ''' </summary>
    Private Sub txtCustomer_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCustomer.ID_Changed
        Try
            If txtCustomer.ID > 0 Then
                txtCustomerGroup.Text = ""
            End If
            CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' This mirrors the customer handler: choosing a group blanks the customer box's text.
    ''' </summary>
    Private Sub txtCustomerGroup_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtCustomerGroup.ID_Changed
        Try
            If txtCustomerGroup.ID > 0 Then
                txtCustomer.Text = ""
            End If
            CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' A product and a product group are alternatives in the same way as customer and group.
    ''' </summary>
    Private Sub txtProduct_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProduct.ID_Changed
        Try
            If txtProduct.ID > 0 Then
                txtProductGroup.Text = ""
            End If
            CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub txtProductGroup_ID_Changed(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProductGroup.ID_Changed
        Try
            If txtProductGroup.ID > 0 Then
                txtProduct.Text = ""
            End If
            CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Date changes only call CriteriaChanged. The picker's Checked state is what decides whether
    ''' the date is used.
    ''' </summary>
    Private Sub dtpEffectiveDate_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpEffectiveDate.ValueChanged
        Try
            CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Private Sub dtpEndDate_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpEndDate.ValueChanged
        Try
            CriteriaChanged()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one line of text from the active criteria, with the parts separated by two tabs. The
    ''' label text for the customer and group parts switches between the customer and creditor
    ''' labels according to the price type.
    ''' </summary>
    Private Sub SetHeaderText()
        Try
            Dim strHeaderText As String = ""
            If txtCustomer.ID > 0 Then
                If strHeaderText <> "" Then strHeaderText = strHeaderText & vbTab & vbTab
                If _ePriceType = ePromotionPriceType.SalesOrder Then
                    ' Customer and group parts have no space after the closing bracket, whereas
                    ' product parts do. For example, product code P1 with description Widget gives
                    ' lblProduct.Text & ": [P1] Widget".
                    strHeaderText = strHeaderText & lblCustomer.Text & ": [" & txtCustomer.Code & "]" & txtCustomer.Description
                Else
                    strHeaderText = strHeaderText & lblCreditor.Text & ": [" & txtCustomer.Code & "]" & txtCustomer.Description
                End If
            End If
            If txtCustomerGroup.ID > 0 Then
                If strHeaderText <> "" Then strHeaderText = strHeaderText & vbTab & vbTab
                If _ePriceType = ePromotionPriceType.SalesOrder Then
                    strHeaderText = strHeaderText & lblCustomerGroup.Text & ": [" & txtCustomerGroup.Code & "]" & txtCustomerGroup.Description
                Else
                    strHeaderText = strHeaderText & lblCreditorGroup.Text & ": [" & txtCustomerGroup.Code & "]" & txtCustomerGroup.Description
                End If
            End If
            If txtProduct.ID > 0 Then
                If strHeaderText <> "" Then strHeaderText = strHeaderText & vbTab & vbTab
                strHeaderText = strHeaderText & lblProduct.Text & ": [" & txtProduct.Code & "] " & txtProduct.Description
            End If
            If txtProductGroup.ID > 0 Then
                If strHeaderText <> "" Then strHeaderText = strHeaderText & vbTab & vbTab
                strHeaderText = strHeaderText & lblProductGroup.Text & ": [" & txtProductGroup.Code & "] " & txtProductGroup.Description
            End If
            If dtpEffectiveDate.Checked Then
                If strHeaderText <> "" Then strHeaderText = strHeaderText & vbTab & vbTab
                ' The picker's Tag is passed as the format string to FormatDate.
                strHeaderText = strHeaderText & lblEffectiveDate.Text & ": " & _typConnection.mlpProcessor.FormatDate(dtpEffectiveDate.Value.Date, CStr(dtpEffectiveDate.Tag))
            End If
            If dtpEndDate.Checked Then
                If strHeaderText <> "" Then strHeaderText = strHeaderText & vbTab & vbTab
                strHeaderText = strHeaderText & lblEndDate.Text & ": " & _typConnection.mlpProcessor.FormatDate(dtpEndDate.Value.Date, CStr(dtpEndDate.Tag))
            End If
            ' The assembled header is stored on the base listing's HeaderText property.
            Me.HeaderText = strHeaderText
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
End Namespace
