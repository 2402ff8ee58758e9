' Prices the subcontractor cost of a customer order by rebuilding the order's automatic
' extra-charge lines from several internal pricing codes, then recalculating its subtotal, extra
' charges, tax and total. The constructor reads the tax rate and two sets of default values once.
' Calculate checks the document-pricing switch, adds charge-type service lines through
' AddAutoServiceChargesSubcontractor and AddRemoveOutwardsExtraCharge, and then hands over to
' CalculateCarrierCost. CalculateCarrierCost works on one shared list field: it filters the
' order's lines into it, then adds or replaces the linehaul, basic, minimum, fuel, value-add and
' total lines in that order, writes the list back and sums it. The minimum, fuel and value-add
' steps read the linehaul sum, so they must run after the linehaul lines are built, and every
' method reports errors through the connection's handler instead of throwing.
Option Compare Binary
Option Explicit On

Imports DBStructure
Imports DBConnector
Imports ManageParameters

Namespace Pricing
''' <summary>
''' Each instance is bound to one pricing code ID and one connection. The working list, the total
''' service code and the service charge fields are overwritten on each CalculateCarrierCost call, so
''' an instance holds the state of the last order it costed.
''' </summary>
Public Class clsWarehouseCosting_CustomerOrder
    Implements ICustomerOrderCostingInterface

    ''' <summary>
    ''' Zero means no pricing code was given. In that case Calculate returns False at once and
    ''' leaves the order untouched.
    ''' </summary>
    Private _lPricingCodeID As Int64 = 0
    ''' <summary>
    ''' Supplies the error handler, the parameter store and the number formatter that every method
    ''' here uses.
    ''' </summary>
    Private _typConnection As clsConnectionVars

    ''' <summary>
    ''' Holds a percentage, for example 10 for 10%, which is divided by 100 at the tax step. It
    ''' stays 0 if the constructor fails before reading it.
    ''' </summary>
    Private _decTaxRate As Decimal = 0.0

    ''' <summary>
    ''' Loaded under the "PRICING" key. It holds the WMS_APPLY_MIN_TO_DOC and
    ''' DISABLE_DOCUMENT_PRICING settings read by this class.
    ''' </summary>
    Private _typPricingDefaults As DBStructure.clsDefaultValueVar
    ''' <summary>
    ''' Loaded under the "CUSTOMER_ORDER" key. Only USE_BATCH_CHARGE is read from it.
    ''' </summary>
    Private _typCustomerOrderDefaults As DBStructure.clsDefaultValueVar

    ' These values define if they constrain the pricing to just the amount being passed in.  True = affect the passed amount,
    '  False = use pricing because they amount is fixed
    Private _bApplyMinToWhole As Boolean = False
    Private _bUseBatchCharging As Boolean = False

    ' values from the pricing code's table cost
    Private _eUsingSubcontractorMinimum As enumInternalPricingCode = enumInternalPricingCode.Warehouse_Cost_Subcontractor_Minimum
    ''' <summary>
    ''' Each of these enum values is passed to GetPricingCodeVars to load one internal pricing code
    ''' for CalculateCarrierCost. The rate code drives the weight-based test and the linehaul lines,
    ''' basic adds a fixed charge, minimum adds a top-up, fuel levy adds a percentage of linehaul,
    ''' and value add is priced by debtor.
    ''' </summary>
    Private _eUsingSubcontractorRate As enumInternalPricingCode = enumInternalPricingCode.Warehouse_Cost_Subcontractor_Rate
    Private _eUsingSubcontractorBasic As enumInternalPricingCode = enumInternalPricingCode.Warehouse_Cost_Subcontractor_Basic
    Private _eUsingSubcontractorFuelLevy As enumInternalPricingCode = enumInternalPricingCode.Warehouse_Cost_Subcontractor_Fuel_Levy
    Private _eUsingSubcontractorCubic As enumInternalPricingCode = enumInternalPricingCode.Warehouse_Cost_Subcontractor_Cubic_Conversion
    Private _eUsingSubcontractorValueAdd As enumInternalPricingCode = enumInternalPricingCode.Warehouse_Cost_Subcontractor_Value_Add

    ''' <summary>
    ''' The working copy of the order's extra-charge lines. It is rebuilt on each
    ''' CalculateCarrierCost call and written back to the order as an array before the totals are
    ''' summed.
    ''' </summary>
    Private _typCustomerOrderExtraCharges As List(Of DBStructure.cls_CustomerOrderExtraCharges)

    ''' <summary>
    ''' The service code ID of the freight Total line. It is read from the client preference
    ''' WMS_FREIGHT_CHARGE_TOTAL_SERVICE_CODE at the start of each CalculateCarrierCost call.
    ''' </summary>
    Private _lFreightCostTotalServiceCode As Int64
    ''' <summary>
    ''' Replaced with a freshly loaded service charge whenever the Total line is built.
    ''' </summary>
    Private _typServiceCharge As New DBStructure.cls_WMS_ServiceCharge

    ''' <summary>
    ''' The backing field for the CalculateOnforwardingCost property.
    ''' </summary>
    Private _calculateOnforwardingCost As DBConnector.TrueFalseErrorType

    ''' <summary>
    ''' Sets the connection and pricing code before anything else, so that later failures can still
    ''' be reported. If a lookup throws, the fields not yet assigned keep their initial values, for
    ''' example a tax rate of 0.
    ''' </summary>
    Public Sub New(lPricingCodeID As Int64, typConnection As DBStructure.clsConnectionVars)
        Try
            _typConnection = typConnection
            _lPricingCodeID = lPricingCodeID

            _decTaxRate = clsTax.GetDefaultTaxRate(_typConnection)
            _typPricingDefaults = New DBStructure.clsDefaultValueVar(typConnection, "PRICING")
            _typCustomerOrderDefaults = New DBStructure.clsDefaultValueVar(typConnection, "CUSTOMER_ORDER")

            ' The flag becomes True only when the stored default equals the connection's Yes
            ' value. Any other value, including an empty one, leaves it False.
            _bApplyMinToWhole = (_typPricingDefaults.GetValue_DefaultValue("WMS_APPLY_MIN_TO_DOC") = clsYesNoVar.Yes(typConnection))
            _bUseBatchCharging = (_typCustomerOrderDefaults.GetValue_DefaultValue("USE_BATCH_CHARGE") = clsYesNoVar.Yes(typConnection))

        Catch ex As Exception
            ' Uses the parameter rather than the field, because the catch can run no matter which
            ' assignment threw.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' The three parameters are ignored. Get and Set only read and write
    ''' _calculateOnforwardingCost.
    ''' </summary>
    Private Property CalculateOnforwardingCost(typCustomerOrder As Object, typManifest As cls_TMS_Manifest, decContractorOnforwardingCost As Decimal) As DBConnector.TrueFalseErrorType
        Get
            Return _calculateOnforwardingCost
        End Get
        Set(value As DBConnector.TrueFalseErrorType)
            _calculateOnforwardingCost = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False when there is no pricing code or no order. Returns True with no costing when
    ''' document pricing is disabled. Otherwise it needs the pricing code to load, and it succeeds
    ''' only when the carrier cost calculation reports True. The ByRef order is changed in place.
    ''' </summary>
    Public Function Calculate(ByRef typCustomerOrder As DBStructure.cls_CustomerOrder) As Boolean Implements ICustomerOrderCostingInterface.Calculate
        Dim bSuccess As Boolean = False
        Try
            If _lPricingCodeID = 0 Then Return bSuccess
            If typCustomerOrder Is Nothing Then Return bSuccess

            ' Val turns both sides into numbers before comparing, so the setting matches the Yes
            ' ID even if its text differs in format, for example "1" and "1.0" both give 1.
            If Val(_typPricingDefaults.GetValue("DISABLE_DOCUMENT_PRICING", DBStructure.clsDefaultValueVar.EnumReturnValue.Value)) = Val(clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID)) Then
                bSuccess = True
                Return bSuccess
            End If
            ' The pricing code must load for costing to run. Its charge-type service codes are added
            ' to the order as auto lines.
            Dim typPricing = clsPricingCode.GetPricingCodeVars(_lPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)
            If typPricing Is Nothing Then Return bSuccess
            ' This must run before CalculateCarrierCost, because that method keeps lines tagged
            ' AutoPopulatedChargeType when it filters the order's lines. The lines added here
            ' therefore survive the rebuild.
            AddAutoServiceChargesSubcontractor(typCustomerOrder, typPricing)

            ' Nothing becomes a zero temporary for the ByRef decimals. Only True is success.
            Return CalculateCarrierCost(typCustomerOrder, Nothing, Nothing, Nothing) = TrueFalseErrorType.True

        Catch ex As Exception
            ' The error is logged and False is returned. Any lines already added to the order stay
            ' there.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Only the add path does anything. When bAdd is False, nothing changes. The caller in this
    ''' file ignores the returned value.
    ''' </summary>
    Private Function AddRemoveOutwardsExtraCharge(ByRef typCustomerOrder As DBStructure.cls_CustomerOrder, ByVal bAdd As Boolean, ByVal lServiceCodeID As Int64, ByVal eContext As DBStructure.enumWMSExtraChargePopulatedByContext, ByVal lContextLinkID As Int64) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim bFound As Boolean = False

            ' The service code's FlagField3 must be set, or the charge is not added. A service
            ' code that is not flagged is skipped without any message.
            If Not DBStructure.clsParamVar.GetFlag(_typConnection, "SERVICE_CODE", ReturnTypes.ID, lServiceCodeID, ReturnTypes.FlagField3, False) Then Return bSuccess
            If bAdd Then
                ' Matching on ChargeID keeps repeated Calculate calls from adding the same service
                ' code twice. An existing manual or automatic line with that ID blocks the add.
                For Each typCustomerOrderExtraChargeSearch In typCustomerOrder.CustomerOrderExtraCharges
                    If typCustomerOrderExtraChargeSearch.ChargeID = lServiceCodeID Then
                        bFound = True
                        Exit For
                    End If
                Next
                If bFound = False Then
                    ' The new line has quantity 1 and no rate or total of its own. It is tagged as
                    ' auto-populated, with the context and link ID given by the caller, which here
                    ' are the charge-type context and the order's ChargeTypeID.
                    Dim typCustomerOrderExtraCharge As New DBStructure.cls_CustomerOrderExtraCharges
                    typCustomerOrderExtraCharge.ChargeID = lServiceCodeID
                    typCustomerOrderExtraCharge._ChargeCode = DBStructure.clsParamVar.GetValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, lServiceCodeID, ReturnTypes.Code, False, False)
                    typCustomerOrderExtraCharge._ChargeDesc = DBStructure.clsParamVar.GetValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, lServiceCodeID, ReturnTypes.Description, False, False)
                    typCustomerOrderExtraCharge.ChargeQuantity = Decimal.One
                    typCustomerOrderExtraCharge.AutoPopulated = YesNoType.Yes
                    typCustomerOrderExtraCharge.AutoPopulatedByContext = eContext
                    typCustomerOrderExtraCharge.AutoPopulatedLinkID = lContextLinkID

                    ' The order holds its lines as an array, so it is copied to a list, the new
                    ' line is appended, and a new array is assigned back to the property.
                    Dim arrCOEC As List(Of DBStructure.cls_CustomerOrderExtraCharges) = typCustomerOrder.CustomerOrderExtraCharges.ToList
                    arrCOEC.Add(typCustomerOrderExtraCharge)
                    typCustomerOrder.CustomerOrderExtraCharges = arrCOEC.ToArray
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Asks the pricing code for every ServiceCode value whose ChargeType criteria match the order,
    ''' and turns each into an automatic line. When GetAllMatchedCriteria returns False, nothing is
    ''' added.
    ''' </summary>
    Private Sub AddAutoServiceChargesSubcontractor(ByRef typCustomerOrder As DBStructure.cls_CustomerOrder, typPricing As clsNewPricingCodeVariables)
        Try
            Dim arrRequiredValues As New List(Of Int64)
            If typPricing.GetAllMatchedCriteria(typCustomerOrder, enumPricingTableType.ChargeType, enumPricingTableType.ServiceCode, arrRequiredValues) Then
                For Each lValue As Int64 In arrRequiredValues
                    AddRemoveOutwardsExtraCharge(typCustomerOrder, True, lValue, DBStructure.enumWMSExtraChargePopulatedByContext.AutoPopulatedChargeType, typCustomerOrder.ChargeTypeID)
                Next lValue
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True once any pricing search succeeds, and Error otherwise. The final result is
    ''' forced back to Error when the last search in the shipment-detail and basic steps did not
    ''' return True. Both ByRef cost values are reset to zero, then the delivery cost receives the
    ''' contractor cost total. Manifest is only checked for Nothing.
    ''' </summary>
    Public Function CalculateCarrierCost(ByRef typCustomerOrder As cls_CustomerOrder, ByRef typManifest As cls_TMS_Manifest, ByRef decContractorDeliveryCost As Decimal, ByRef decContractorOnforwardingCost As Decimal) As DBConnector.TrueFalseErrorType
        ' Starts as Error, so any early Return or failure before a pricing search succeeds reports
        ' Error.
        Dim eReturn As DBConnector.TrueFalseErrorType = TrueFalseErrorType.Error
        Try

            '----------------------------------'-
            '       GET THE SUBCONTRACTOR      '-
            '----------------------------------'-

            _lFreightCostTotalServiceCode = DBStructure.clsClientPreferences.GetClientPrefDefaultID("WMS_FREIGHT_CHARGE_TOTAL_SERVICE_CODE", _typConnection)
            ' typPricingSearch holds the rate code search, reused for detection and then for each
            ' linehaul line. typPricingSearchSubCon holds the basic code search, used only in the
            ' weight-based step.
            Dim typPricingSearch As cls_PricingSearch = Nothing
            Dim typPricingSearchSubCon As cls_PricingSearch = Nothing

            ' basic and rate comes from the subcontrator pricing
            ' min is from the sub con charge account
            ' fuel levy comes from the customer order
            Dim typPricingSubCon As clsNewPricingCodeVariables = Nothing
            Dim typPricingBasic As clsNewPricingCodeVariables = Nothing
            Dim typPricingMin As clsNewPricingCodeVariables = Nothing
            Dim typPricingCubic As clsNewPricingCodeVariables = Nothing
            Dim typPricingFuel As clsNewPricingCodeVariables = Nothing

            Dim typPricingValueAdd As clsNewPricingCodeVariables = Nothing

            ' Assigned only by the detection loop, the weight-based basic search and the linehaul
            ' loop. Its last value decides the Error override near the end of this method.
            Dim eFeedback As TrueFalseErrorType

            Dim typCommodity As New clsCommodityVariables(_typConnection)

            Dim eCalcMethod As ePricingCalculationMethod
            ' Chosen below from the delivery date, the entered date or today. Every pricing search
            ' in this method uses this date.
            Dim dtPricingDate As Date

            Dim arrProcessedOrders As New List(Of Int64)

            ' Set True only when the subcontractor's cost calculation method is the zone variant.
            ' Only then are per-detail linehaul lines rebuilt from the rate code.
            Dim bIgnoreSubcontractorRate As Boolean = False
            ' The calc account is preferred. The charge account is used only when the calc account
            ' ID is 0 or below.
            Dim lSubcontractorChargeAccountID As Int64 = 0
            ' Set when the subcontractor charge account exists and both its NumField2 and
            ' NumField3 are 0. In that case a freight Total line is appended near the end.
            Dim bIgnoreSubcontractorMinimum As Boolean = False

            ' Finds the ID of the service code type whose NumField1 equals the Linehaul enum
            ' value. Lines with this type make up the linehaul sum used by the minimum, fuel and
            ' value-add steps, and by SubTotal.
            Dim lServiceCodeLinehaul As Int64 = CType(DBStructure.clsParamVar.GetValue(_typConnection, "SERVICE_CODE_TYPE", ReturnTypes.NumField1, eServiceCodeType.Linehaul, ReturnTypes.ID, False, False), Int64)

            '======================
            ' Check the entry point

            '   If manifest is nothing, but the co is not, then we are tickering the subcontractor
            '   If manifest is not nothing, and co has the subcontractor, then we tickering at manifest.
            '     The subcontractor process occurs twice, once for the invoice, and once for the subcontractor
            '     costs.
            '   If manifest is not nothing, and co is nothing, then we are recalculating the subcontractor process
            '     only for the subcontractor costings.
            If typManifest Is Nothing And typCustomerOrder Is Nothing Then Return eReturn
            '======================

            ' Get relevant pricing codes
            typPricingBasic = clsPricingCode.GetPricingCodeVars(_eUsingSubcontractorBasic, _typConnection.chlHandler, _typConnection.prmParameters, False)
            typPricingMin = clsPricingCode.GetPricingCodeVars(_eUsingSubcontractorMinimum, _typConnection.chlHandler, _typConnection.prmParameters, False)
            typPricingCubic = clsPricingCode.GetPricingCodeVars(_eUsingSubcontractorCubic, _typConnection.chlHandler, _typConnection.prmParameters, False)
            typPricingFuel = clsPricingCode.GetPricingCodeVars(_eUsingSubcontractorFuelLevy, _typConnection.chlHandler, _typConnection.prmParameters, False)
            typPricingSubCon = clsPricingCode.GetPricingCodeVars(_eUsingSubcontractorRate, _typConnection.chlHandler, _typConnection.prmParameters, False)

            typPricingValueAdd = clsPricingCode.GetPricingCodeVars(_eUsingSubcontractorValueAdd, _typConnection.chlHandler, _typConnection.prmParameters, False)

            ' Attaches the subcontractor record, whose CostCalculationMethodPID chooses the
            ' linehaul mode below. The zone is found from the destination suburb and postcode.
            typCustomerOrder._Subcontractor = DBStructure.clsSubcontractor.GetSubcontractor(typCustomerOrder.SubcontractorID, _typConnection)
            typCustomerOrder._SubcontractorZoneID = DBStructure.clsTMS_SubcontractorZone.GetSubcontractorZone(typCustomerOrder.SubcontractorID, typCustomerOrder.DestinationAddress.Suburb, typCustomerOrder.DestinationAddress.Postcode, _typConnection).ID

            If Not typCustomerOrder Is Nothing Then
                ' Only lines with ManualOverride = Yes and the charge-type service lines added by
                ' Calculate are carried over. Every other auto line (linehaul, basic, minimum, fuel,
                ' value-add, total) is dropped here and must be rebuilt below, or it disappears from
                ' the order when the array is written back.
                _typCustomerOrderExtraCharges = typCustomerOrder.CustomerOrderExtraCharges.Where(Function(f) f.ManualOverride = YesNoType.Yes OrElse f.AutoPopulatedByContext = DBStructure.enumWMSExtraChargePopulatedByContext.AutoPopulatedChargeType).ToList

                ' Both searches start with quantity 0 and are set to 1 after this block.
                typPricingSearch = typPricingSubCon.AssignValuesToPricingCode(typCustomerOrder, 0)
                typPricingSearchSubCon = typPricingBasic.AssignValuesToPricingCode(typCustomerOrder, 0)

                ' Year 1 marks a Date that was never set. For example, if there is no delivery
                ' date but an entry date exists, the entry date is used, and if neither exists,
                ' today is used.
                If typCustomerOrder.DeliveryDate.Year > 1 Then
                    dtPricingDate = typCustomerOrder.DeliveryDate
                ElseIf typCustomerOrder.DateEntered.Year > 1 Then
                    dtPricingDate = typCustomerOrder.DateEntered
                Else
                    dtPricingDate = Today
                End If

                typCustomerOrder._Receiver = DBStructure.clsSenderReceiver.GetSenderReceiver(typCustomerOrder.DestinationID, _typConnection)

                ' The calc account ID is used for the account criteria in the linehaul, basic,
                ' minimum and fuel searches.
                If typCustomerOrder.SubcontractorCalcAccountID > 0 Then
                    lSubcontractorChargeAccountID = typCustomerOrder.SubcontractorCalcAccountID
                Else
                    lSubcontractorChargeAccountID = typCustomerOrder.SubcontractorChargeAccountID
                End If

                ' Returning here leaves the order's lines as they were, because the working list
                ' is written back only near the end. The subcontractor, zone and receiver fields
                ' set above remain on the order.
                If typCustomerOrder.SubcontractorID = 0 Then Return eReturn

                ' This lookup uses SubcontractorChargeAccountID directly, not the account chosen
                ' just above. ID 0 means no account was found, and then the minimum flag stays
                ' False.
                Dim typSubcontractorChargeAccount As ManageParameters.cls_Param = DBStructure.clsParamVar.GetClass(_typConnection, "SUBCONTRACTOR_CHARGE_ACCOUNTS", typCustomerOrder.SubcontractorChargeAccountID, False)
                If typSubcontractorChargeAccount.ID <> 0 AndAlso (typSubcontractorChargeAccount.NumField2 = 0 And typSubcontractorChargeAccount.NumField3 = 0) Then
                    bIgnoreSubcontractorMinimum = True
                End If
            Else
                Return TrueFalseErrorType.Error
            End If
            ' Quantity 1 is used for the weight-based detection search. The linehaul loop later
            ' sets the quantity per shipment detail.
            typPricingSearch.SearchQuantity = 1
            typPricingSearchSubCon.SearchQuantity = 1

            ' When called from Calculate, these are temporaries, and the values written to them
            ' are discarded.
            decContractorDeliveryCost = Decimal.Zero
            decContractorOnforwardingCost = Decimal.Zero

            Dim lCostCalcMethodPID As Int64 = 0
            lCostCalcMethodPID = typCustomerOrder._Subcontractor.CostCalculationMethodPID


            ' Each branch compares the subcontractor's method against the parameter ID looked up
            ' for one enum value. The inwards and tariff-class methods leave the rate flag False,
            ' and so does any ID that matches none of the three.
            If lCostCalcMethodPID = DBStructure.clsParamVar.GetValue(_typConnection, "SUBCON_COST_CALC_METHOD", ReturnTypes.NumField1, eSubcontractorCostCalculationMethod.CostVariantByInWardsCalcMethod, ReturnTypes.ID, False, False) Then
                ' Do nothing because in wards is set in the price code
            ElseIf lCostCalcMethodPID = DBStructure.clsParamVar.GetValue(_typConnection, "SUBCON_COST_CALC_METHOD", ReturnTypes.NumField1, eSubcontractorCostCalculationMethod.CostVariantByTariffClass, ReturnTypes.ID, False, False) Then
            ElseIf lCostCalcMethodPID = DBStructure.clsParamVar.GetValue(_typConnection, "SUBCON_COST_CALC_METHOD", ReturnTypes.NumField1, eSubcontractorCostCalculationMethod.CostVariantBySubcontractorZone, ReturnTypes.ID, False, False) Then
                bIgnoreSubcontractorRate = True
            End If

            ' Becomes the delivery cost output. The weight-based basic step adds its fixed value
            ' to it, and the minimum step replaces it with the top-up amount whenever a top-up
            ' applies.
            Dim decTotalContractorCost As Decimal = Decimal.Zero

            ' Shipment details are loaded only if the order has none, so details already supplied
            ' by the caller are used as they are.
            If typCustomerOrder.CustomerOrderShipmentDetails Is Nothing OrElse typCustomerOrder.CustomerOrderShipmentDetails.Count = 0 Then
                DBStructure.clsCustomerOrder.GetOrderShipmentDetails(typCustomerOrder, _typConnection)
            End If

            ' These criteria stay on the rate code for the detection loop. The linehaul loop sets
            ' them again for each detail.
            typPricingSubCon.SetPricingTableID(enumPricingTableType.TransportContractor, typCustomerOrder.SubcontractorID)
            typPricingSubCon.SetPricingTableID(enumPricingTableType.SubContractorZone, typCustomerOrder._SubcontractorZoneID)
            typPricingSubCon.SetPricingTableID(enumPricingTableType.SubcontractorChargeAccount, typCustomerOrder.SubcontractorChargeAccountID)

            ' Check if the subcontractor is set on the pricing code. if not then use the rate contained in the subcontractor
            Dim bRateSetOnPricing As Boolean = False
            ' Searches the rate code for each detail's chargeable commodity and stops at the first
            ' weight-based result. An undefined method counts as item based, so a code with only
            ' undefined or item-based results leaves bRateSetOnPricing False.
            For Each typShipmentDetail In typCustomerOrder.CustomerOrderShipmentDetails
                Dim typChargeableCommodity As cls_ConsignmentLineCommodityChargeDetail = clsCommodityFunction.GetChargeableCommodity(typShipmentDetail._CommodityID, typShipmentDetail._CommodityCode, _typConnection, typCommodity)

                ' Set the handling type to delivery and lookup the product id rate for the consignment destination address
                typPricingSubCon.SetPricingTableID(enumPricingTableType.Product, typChargeableCommodity.ChargeableCommodityID)
                typPricingSubCon.AssignToPricingSearch(typPricingSearch, dtPricingDate, enumPricingTableType.None)
                eFeedback = typPricingSubCon.SearchPricingValues(typPricingSearch, True, True, False)
                If eFeedback = TrueFalseErrorType.True Then
                    eReturn = TrueFalseErrorType.True
                    eCalcMethod = CType(typPricingSubCon.GetFeedBackEnum(enumPricingTableType.CalculationMethod), ePricingCalculationMethod)
                    If eCalcMethod = ePricingCalculationMethod.Undefined Then eCalcMethod = ePricingCalculationMethod.ItemBased
                    bRateSetOnPricing = (eCalcMethod = ePricingCalculationMethod.WeightBased)
                    If bRateSetOnPricing Then
                        Exit For
                    End If
                End If

            Next
            ' When the rate is weight based, the basic code's fixed value is added to the
            ' contractor cost. No line is created here; the basic line comes from the separate
            ' step below.
            If bRateSetOnPricing Then
                typPricingBasic.SetPricingTableID(enumPricingTableType.TransportContractor, typCustomerOrder.SubcontractorID)
                typPricingBasic.SetPricingTableID(enumPricingTableType.SubContractorZone, typCustomerOrder._SubcontractorZoneID)
                typPricingBasic.AssignToPricingSearch(typPricingSearchSubCon, dtPricingDate, enumPricingTableType.None)
                eFeedback = typPricingBasic.SearchPricingValues(typPricingSearchSubCon, True, True, False)
                If eFeedback = TrueFalseErrorType.True Then
                    eReturn = TrueFalseErrorType.True
                    decTotalContractorCost = CDec(decTotalContractorCost + typPricingSearchSubCon.FixedValue)
                End If
            End If

            ' Find the rate for each item in the cooc
            If bIgnoreSubcontractorRate Then
                ' The linehaul service code is the one whose NumField1 equals the pricing code ID
                ' returned by the rate search. Every existing line with that charge ID is removed
                ' first, including lines kept for ManualOverride, so the lines are rebuilt fresh
                ' for each detail.
                Dim typServiceCodeLinehaul As ManageParameters.cls_Param
                typServiceCodeLinehaul = DBStructure.clsParamVar.GetClass(_typConnection, "SERVICE_CODE", ReturnTypes.NumField1, typPricingSearch.PricingCodeID, True)
                _typCustomerOrderExtraCharges.RemoveAll(Function(f) f.ChargeID = typServiceCodeLinehaul.ID)

                ' Each shipment detail with a successful search adds its own linehaul line, so an
                ' order with three priced details ends up with three linehaul lines.
                For Each typShipmentDetail In typCustomerOrder.CustomerOrderShipmentDetails
                    Dim typChargeableCommodity As cls_ConsignmentLineCommodityChargeDetail = clsCommodityFunction.GetChargeableCommodity(typShipmentDetail._CommodityID, typShipmentDetail._CommodityCode, _typConnection, typCommodity)
                    typPricingSubCon.SetPricingTableID(enumPricingTableType.Product, typChargeableCommodity.ChargeableCommodityID)
                    typPricingSubCon.SetPricingTableID(enumPricingTableType.TransportContractor, typCustomerOrder.SubcontractorID)
                    typPricingSubCon.SetPricingTableID(enumPricingTableType.SubcontractorChargeAccount, lSubcontractorChargeAccountID)
                    ' The zone here is looked up from DestinationAddressID, not from the suburb
                    ' and postcode used for _SubcontractorZoneID.
                    typPricingSubCon.SetPricingTableID(enumPricingTableType.SubContractorZone, DBStructure.clsTMS_SubcontractorZone.GetSubcontractorZone(typCustomerOrder.SubcontractorID, typCustomerOrder.DestinationAddressID, _typConnection).ID)

                    typPricingSubCon.SetPricingTableID(enumPricingTableType.Product, typShipmentDetail._CommodityID)
                    ' The detail quantity becomes the search quantity, so quantity-banded rates
                    ' see this detail's count.
                    typPricingSearch.SearchQuantity = typShipmentDetail.Qty

                    typPricingSubCon.AssignToPricingSearch(typPricingSearch, dtPricingDate, enumPricingTableType.None)
                    eFeedback = typPricingSubCon.SearchPricingValues(typPricingSearch, True, True, False)

                    If eFeedback = TrueFalseErrorType.True Then
                        eReturn = TrueFalseErrorType.True

                        Dim typExtraCharge As New DBStructure.cls_CustomerOrderExtraCharges

                        typExtraCharge.ChargeID = typServiceCodeLinehaul.ID
                        typExtraCharge.ChargeRate = CType(typPricingSearch.VariableValue, Decimal)

                        eCalcMethod = CType(typPricingSubCon.GetFeedBackEnum(enumPricingTableType.CalculationMethod), ePricingCalculationMethod)
                        If eCalcMethod = ePricingCalculationMethod.Undefined Then eCalcMethod = ePricingCalculationMethod.ItemBased

                        ' For weight-based rates, the total is the fixed value plus the variable
                        ' value times the total weight. For example, 10 + 0.5 × 40 kg gives 30.
                        If eCalcMethod = ePricingCalculationMethod.WeightBased Then
                            typExtraCharge.ChargeTotal = CType(typPricingSearch.FixedValue + (typPricingSearch.VariableValue * typShipmentDetail.TotalWeight), Decimal)
                            '----------------------------------'-
                            '      SORT OUT DESCRIPTION        '-
                            '----------------------------------'-
                            typExtraCharge.Description = typServiceCodeLinehaul.Description & ". Charged as " & typShipmentDetail._CommodityCode & " " & FormatCurrency(typPricingSearch.FixedValue) & " + (" & typShipmentDetail.TotalWeight & "kg x " & FormatCurrency(typPricingSearch.VariableValue) & ")"
                            typExtraCharge._ChargeCode = typServiceCodeLinehaul.Code
                            typExtraCharge._ChargeDesc = typExtraCharge.Description
                            '----------------------------------'-
                            typExtraCharge.ChargeQuantity = typShipmentDetail.PackageWeight
                            typExtraCharge._ServiceCodeTypeID = CType(typServiceCodeLinehaul.NumField2, Long)
                        Else
                            ' For item-based rates, the total is the fixed value plus the variable
                            ' value times the quantity. For example, 5 + 2 × 3 gives 11.
                            typExtraCharge.ChargeTotal = CType(typPricingSearch.FixedValue + (typPricingSearch.VariableValue * typShipmentDetail.Qty), Decimal)
                            '----------------------------------'-
                            '      SORT OUT DESCRIPTION        '-
                            '----------------------------------'-
                            typExtraCharge.Description = typServiceCodeLinehaul.Description & ". Charged as " & typShipmentDetail._CommodityCode & " " & FormatCurrency(typPricingSearch.FixedValue) & " + (" & typShipmentDetail.Qty & " x " & FormatCurrency(typPricingSearch.VariableValue) & ")"
                            typExtraCharge._ChargeCode = typServiceCodeLinehaul.Code
                            typExtraCharge._ChargeDesc = typExtraCharge.Description
                            '----------------------------------'-
                            typExtraCharge.ChargeQuantity = CType(typShipmentDetail.Qty, Decimal)
                            typExtraCharge._ServiceCodeTypeID = CType(typServiceCodeLinehaul.NumField2, Long)
                        End If
                        ' Records which internal pricing code produced the line.
                        typExtraCharge._PricingCodeEnumValue = typPricingSubCon.eInternalPricingEnum

                        ' Lines are only appended here. Nothing else is removed, so the per-detail
                        ' lines accumulate.
                        _typCustomerOrderExtraCharges.Add(typExtraCharge)

                    End If
                Next
            End If

            Dim typPricingSearchContractorBasic As cls_PricingSearch
            Dim typExtraChargeContractorBasic As DBStructure.cls_CustomerOrderExtraCharges
            ' Adds one fixed charge at quantity 1, with the same value as both rate and total. Any
            ' earlier line for the same service code is replaced. A failed search leaves any
            ' existing line unchanged.
            If Not typPricingBasic Is Nothing Then
                typPricingSearchContractorBasic = New cls_PricingSearch
                typPricingSearchContractorBasic = typPricingBasic.AssignValuesToPricingCode(typCustomerOrder, 0)
                typPricingBasic.SetPricingTableID(enumPricingTableType.TransportContractor, typCustomerOrder.SubcontractorID)

                ' =============================================================
                '      RECHARGING THE SUBCONTRACTOR BASIC CUSTOMER
                typPricingBasic.SetPricingTableID(enumPricingTableType.SubContractorZone, DBStructure.clsTMS_SubcontractorZone.GetSubcontractorZone(typCustomerOrder.SubcontractorID, typCustomerOrder.DestinationAddressID, _typConnection).ID)
                typPricingBasic.SetPricingTableID(enumPricingTableType.SubcontractorChargeAccount, lSubcontractorChargeAccountID)
                typPricingBasic.AssignToPricingSearch(typPricingSearchContractorBasic, dtPricingDate, enumPricingTableType.None)
                typPricingSearchContractorBasic.SearchQuantity = 1
                If typPricingBasic.SearchPricingValues(typPricingSearchContractorBasic, True, True, False) = TrueFalseErrorType.True Then
                    Dim tem2 As ManageParameters.cls_Param
                    eReturn = TrueFalseErrorType.True

                    typExtraChargeContractorBasic = New DBStructure.cls_CustomerOrderExtraCharges
                    ' The service code is found by matching its NumField1 to the pricing code ID
                    ' from the search result. The same mapping is used in the minimum, fuel and
                    ' value-add steps.
                    tem2 = DBStructure.clsParamVar.GetClass(_typConnection, "SERVICE_CODE", ReturnTypes.NumField1, typPricingSearchContractorBasic.PricingCodeID, True)
                    typExtraChargeContractorBasic.ChargeID = tem2.ID
                    typExtraChargeContractorBasic.ChargeRate = CType(typPricingSearchContractorBasic.FixedValue, Decimal)
                    typExtraChargeContractorBasic.ChargeTotal = CType(typPricingSearchContractorBasic.FixedValue, Decimal)

                    typExtraChargeContractorBasic.Description = tem2.Description
                    typExtraChargeContractorBasic._ChargeCode = tem2.Code
                    typExtraChargeContractorBasic._ChargeDesc = tem2.Description
                    typExtraChargeContractorBasic.ChargeQuantity = Decimal.One

                    typExtraChargeContractorBasic._PricingCodeEnumValue = typPricingBasic.eInternalPricingEnum
                    typExtraChargeContractorBasic._ServiceCodeTypeID = CType(tem2.NumField2, Long)

                    ' Removing before adding keeps exactly one line for this service code after a
                    ' successful search.
                    _typCustomerOrderExtraCharges.RemoveAll(Function(f) f.ChargeID = tem2.ID)

                    _typCustomerOrderExtraCharges.Add(typExtraChargeContractorBasic)
                End If
                ' =============================================================

            End If

            Dim typPricingSearchContractorMin As cls_PricingSearch
            Dim typExtraChargeCM As DBStructure.cls_CustomerOrderExtraCharges
            ' Compares the minimum's fixed value with the linehaul sum. For example, a minimum of
            ' 100 with linehaul of 70 adds a 30 top-up line and sets the contractor cost to 30.
            ' When linehaul is at or above the minimum, any existing minimum line is removed.
            If Not typPricingMin Is Nothing Then
                typPricingSearchContractorMin = New cls_PricingSearch
                typPricingSearchContractorMin = typPricingMin.AssignValuesToPricingCode(typCustomerOrder, 0)
                typPricingMin.SetPricingTableID(enumPricingTableType.TransportContractor, typCustomerOrder.SubcontractorID)
                typPricingMin.SetPricingTableID(enumPricingTableType.SubcontractorChargeAccount, lSubcontractorChargeAccountID)
                typPricingMin.SetPricingTableID(enumPricingTableType.SubContractorZone, DBStructure.clsTMS_SubcontractorZone.GetSubcontractorZone(typCustomerOrder.SubcontractorID, typCustomerOrder.DestinationAddressID, _typConnection).ID)
                typPricingMin.AssignToPricingSearch(typPricingSearchContractorMin, dtPricingDate, enumPricingTableType.None)
                typPricingSearchContractorMin.SearchQuantity = 1
                If typPricingMin.SearchPricingValues(typPricingSearchContractorMin, True, True, False) = TrueFalseErrorType.True Then
                    Dim tem3 As ManageParameters.cls_Param
                    eReturn = TrueFalseErrorType.True

                    tem3 = DBStructure.clsParamVar.GetClass(_typConnection, "SERVICE_CODE", ReturnTypes.NumField1, typPricingSearchContractorMin.PricingCodeID, True)

                    ' If the linehaul total is less than the minimum, charge the difference only
                    If typPricingSearchContractorMin.FixedValue > _typCustomerOrderExtraCharges.Where(Function(f) f._ServiceCodeTypeID = lServiceCodeLinehaul).Sum(Function(f) f.ChargeTotal) Then
                        decTotalContractorCost = CDec(typPricingSearchContractorMin.FixedValue - _typCustomerOrderExtraCharges.Where(Function(f) f._ServiceCodeTypeID = lServiceCodeLinehaul).Sum(Function(f) f.ChargeTotal))
                        typExtraChargeCM = New DBStructure.cls_CustomerOrderExtraCharges
                        typExtraChargeCM.ChargeID = tem3.ID
                        typExtraChargeCM.ChargeRate = decTotalContractorCost
                        typExtraChargeCM.ChargeTotal = decTotalContractorCost

                        typExtraChargeCM.Description = tem3.Description
                        typExtraChargeCM._ChargeCode = tem3.Code
                        typExtraChargeCM._ChargeDesc = tem3.Description
                        typExtraChargeCM.ChargeQuantity = Decimal.One

                        typExtraChargeCM._PricingCodeEnumValue = typPricingMin.eInternalPricingEnum
                        typExtraChargeCM._ServiceCodeTypeID = CType(tem3.NumField2, Long)

                        _typCustomerOrderExtraCharges.RemoveAll(Function(f) f.ChargeID = tem3.ID)
                        _typCustomerOrderExtraCharges.Add(typExtraChargeCM)
                    Else
                        ' Now we need to remove the extra charge item
                        _typCustomerOrderExtraCharges.RemoveAll(Function(f) f.ChargeID = tem3.ID)
                    End If
                End If

            End If

            Dim typPricingSearchFL As cls_PricingSearch
            Dim typExtraChargeFL As DBStructure.cls_CustomerOrderExtraCharges
            ' The fuel levy is a percentage of the linehaul sum. For example, linehaul of 200 with
            ' a variable value of 12.5 gives 25, stored as both rate and total at quantity 1.
            If Not typPricingFuel Is Nothing Then
                typPricingSearchFL = New cls_PricingSearch
                typPricingSearchFL = typPricingFuel.AssignValuesToPricingCode(typCustomerOrder, 0)
                typPricingFuel.SetPricingTableID(enumPricingTableType.TransportContractor, typCustomerOrder.SubcontractorID)
                typPricingFuel.SetPricingTableID(enumPricingTableType.SubcontractorChargeAccount, lSubcontractorChargeAccountID)
                typPricingFuel.AssignToPricingSearch(typPricingSearchFL, dtPricingDate, enumPricingTableType.None)
                ' The search quantity is set after AssignToPricingSearch, so the search is banded
                ' on the linehaul money total rather than on an item count.
                typPricingSearchFL.SearchQuantity = _typCustomerOrderExtraCharges.Where(Function(f) f._ServiceCodeTypeID = lServiceCodeLinehaul).Sum(Function(f) f.ChargeTotal)

                If typPricingFuel.SearchPricingValues(typPricingSearchFL, True, True, False) = TrueFalseErrorType.True Then
                    Dim tem2FL As ManageParameters.cls_Param

                    eReturn = TrueFalseErrorType.True

                    typExtraChargeFL = New DBStructure.cls_CustomerOrderExtraCharges
                    tem2FL = DBStructure.clsParamVar.GetClass(_typConnection, "SERVICE_CODE", ReturnTypes.NumField1, typPricingSearchFL.PricingCodeID, True)
                    typExtraChargeFL.ChargeID = tem2FL.ID
                    typExtraChargeFL.ChargeRate = CType(typPricingSearchFL.SearchQuantity * (typPricingSearchFL.VariableValue / 100), Decimal)
                    typExtraChargeFL.ChargeTotal = CType(typPricingSearchFL.SearchQuantity * (typPricingSearchFL.VariableValue / 100), Decimal)

                    typExtraChargeFL.Description = tem2FL.Description
                    typExtraChargeFL._ChargeCode = tem2FL.Code
                    typExtraChargeFL._ChargeDesc = tem2FL.Description
                    typExtraChargeFL.ChargeQuantity = Decimal.One

                    typExtraChargeFL._PricingCodeEnumValue = typPricingFuel.eInternalPricingEnum
                    typExtraChargeFL._ServiceCodeTypeID = CType(tem2FL.NumField2, Long)

                    _typCustomerOrderExtraCharges.RemoveAll(Function(f) f.ChargeID = tem2FL.ID)

                    _typCustomerOrderExtraCharges.Add(typExtraChargeFL)
                End If

            End If


            Dim typPricingSearchValueAdd As cls_PricingSearch
            Dim typExtraChargeVA As DBStructure.cls_CustomerOrderExtraCharges
            ' Value add is searched by debtor, which is the order's CustomerID, against the
            ' linehaul sum. The service code is looked up before the result is checked, so a
            ' failed search can still remove an old value-add line.
            If Not typPricingValueAdd Is Nothing Then
                Dim typSCValueAdd As ManageParameters.cls_Param

                typPricingSearchValueAdd = New cls_PricingSearch
                typPricingSearchValueAdd = typPricingValueAdd.AssignValuesToPricingCode(typCustomerOrder, 0)
                typPricingValueAdd.SetPricingTableID(enumPricingTableType.Debtor, typCustomerOrder.CustomerID)

                typPricingValueAdd.AssignToPricingSearch(typPricingSearchValueAdd, dtPricingDate, enumPricingTableType.None)
                typPricingSearchValueAdd.SearchQuantity = _typCustomerOrderExtraCharges.Where(Function(f) f._ServiceCodeTypeID = lServiceCodeLinehaul).Sum(Function(f) f.ChargeTotal)
                Dim eFeedbackValueAdd As TrueFalseErrorType = typPricingValueAdd.SearchPricingValues(typPricingSearchValueAdd, True, True, False)

                typSCValueAdd = DBStructure.clsParamVar.GetClass(_typConnection, "SERVICE_CODE", ReturnTypes.NumField1, typPricingSearchValueAdd.PricingCodeID, True)

                If eFeedbackValueAdd = TrueFalseErrorType.True Then

                    eReturn = TrueFalseErrorType.True

                    typExtraChargeVA = New DBStructure.cls_CustomerOrderExtraCharges
                    typExtraChargeVA.ChargeID = typSCValueAdd.ID

                    Dim decVal As Decimal = CDec(typPricingSearchValueAdd.VariableValue)
                    Dim eValueAddCalcType As enumValueAddCalcType = CType(typPricingValueAdd.GetFeedBackEnum(enumPricingTableType.ValueAddingType), enumValueAddCalcType)
                    ' A flat rate uses VariableValue as the charge. A percentage uses FixedValue
                    ' as the percent of the linehaul sum, for example 300 × 5 / 100 = 15. For
                    ' Undefined, rate and total are not set, yet the line is still added.
                    Select Case eValueAddCalcType
                        Case enumValueAddCalcType.AddFlatRate
                            typExtraChargeVA.ChargeRate = CType(typPricingSearchValueAdd.VariableValue, Decimal)
                            typExtraChargeVA.ChargeTotal = CType(typPricingSearchValueAdd.VariableValue, Decimal)

                        Case enumValueAddCalcType.AddPercentage
                            typExtraChargeVA.ChargeRate = CType(typPricingSearchValueAdd.SearchQuantity * (typPricingSearchValueAdd.FixedValue / 100), Decimal)
                            typExtraChargeVA.ChargeTotal = CType(typPricingSearchValueAdd.SearchQuantity * (typPricingSearchValueAdd.FixedValue / 100), Decimal)

                        Case enumValueAddCalcType.Undefined

                    End Select

                    typExtraChargeVA.Description = typSCValueAdd.Description
                    typExtraChargeVA._ChargeCode = typSCValueAdd.Code
                    typExtraChargeVA._ChargeDesc = typSCValueAdd.Description
                    typExtraChargeVA.ChargeQuantity = Decimal.One

                    typExtraChargeVA._PricingCodeEnumValue = typPricingValueAdd.eInternalPricingEnum
                    typExtraChargeVA._ServiceCodeTypeID = CType(typSCValueAdd.NumField2, Long)

                    _typCustomerOrderExtraCharges.RemoveAll(Function(f) f.ChargeID = typSCValueAdd.ID)

                    _typCustomerOrderExtraCharges.Add(typExtraChargeVA)

                Else
                    ' If there is no customer value add, remove it from service charges
                    _typCustomerOrderExtraCharges.RemoveAll(Function(f) f.ChargeID = typSCValueAdd.ID)
                End If

            End If



            ' After this, the delivery cost output holds only decTotalContractorCost, since it was
            ' zeroed above.
            decContractorDeliveryCost = decContractorDeliveryCost + decTotalContractorCost

            Dim typExtraChargeTotal As DBStructure.cls_CustomerOrderExtraCharges
            ' The Total line is skipped when the working list already has a ManualOverride line
            ' for the total service code. This keeps a hand-entered total from being duplicated.
            If bIgnoreSubcontractorMinimum Then
                Dim typFreightTotalServiceCode As ManageParameters.cls_Param
                eReturn = TrueFalseErrorType.True
                typFreightTotalServiceCode = DBStructure.clsParamVar.GetClass(_typConnection, "SERVICE_CODE", _lFreightCostTotalServiceCode, True)
                If _typCustomerOrderExtraCharges IsNot Nothing AndAlso _typCustomerOrderExtraCharges.Where(Function(x) x.ChargeID = typFreightTotalServiceCode.ID And x.ManualOverride = YesNoType.Yes).Count = 0 Then
                    _typServiceCharge = DBStructure.clsServiceCharge.GetWMS_ServiceCharge(_lFreightCostTotalServiceCode, _typConnection, False)
                    typExtraChargeTotal = New DBStructure.cls_CustomerOrderExtraCharges
                    typExtraChargeTotal.ChargeID = typFreightTotalServiceCode.ID
                    ' Sums every line with a non-zero service code type, taken before the Total
                    ' line itself is added.
                    typExtraChargeTotal.ChargeRate = _typCustomerOrderExtraCharges.Where(Function(w) w._ServiceCodeTypeID <> 0).Sum(Function(f) f.ChargeTotal)
                    typExtraChargeTotal.Description = "Total"
                    ' An empty service code shows a placeholder code, and the description names
                    ' the unset preference so it is visible on the order.
                    typExtraChargeTotal._ChargeCode = If(typFreightTotalServiceCode.Code = "", "????", typFreightTotalServiceCode.Code)
                    typExtraChargeTotal._ChargeDesc = typExtraChargeTotal.Description & " " & If(typFreightTotalServiceCode.Code = "", "WMS_FREIGHT_CHARGE_TOTAL_SERVICE_CODE (Not Set)", "")
                    typExtraChargeTotal.ChargeQuantity = Decimal.One
                    typExtraChargeTotal.ChargeTotal = typExtraChargeTotal.ChargeRate
                    typExtraChargeTotal._PricingCodeEnumValue = 21008
                    _typCustomerOrderExtraCharges.Add(typExtraChargeTotal)
                End If
            End If

            ' Even when later steps succeeded, the result becomes Error if the last
            ' shipment-detail or weight-based basic search did not return True.
            If eFeedback <> TrueFalseErrorType.True Then
                eReturn = TrueFalseErrorType.Error
            End If

            ' The working list is written back even when the result is Error, so the order shows
            ' whatever lines were rebuilt.
            typCustomerOrder.CustomerOrderExtraCharges = _typCustomerOrderExtraCharges.ToArray

            ' ===================================
            ' RECALCULATE CO AMOUNTS
            arrProcessedOrders.Add(typCustomerOrder.ID)

            Dim decSubTotal As Decimal = 0
            Dim decTotalExtraCharges As Decimal = 0
            Dim decTax As Decimal = 0
            Dim decTotal As Decimal = 0
            ' Each line's service code type is re-read from the parameter store before summing.
            ' The order totals therefore follow the current service code setup rather than the
            ' type stored on the line.
            For Each typExtraCharge In _typCustomerOrderExtraCharges
                ' The type is re-read from Column5 of the service code, replacing the NumField2
                ' value set earlier. Linehaul lines make the SubTotal, the others TotalExtraCharges.
                typExtraCharge._ServiceCodeTypeID = CType(Val(clsParamVar.GetValue(_typConnection, "SERVICE_CODE", ReturnTypes.ID, typExtraCharge.ChargeID, ReturnTypes.NumField3, False, False)), Int64)
                If typExtraCharge._ServiceCodeTypeID = lServiceCodeLinehaul Then
                    decSubTotal = decSubTotal + typExtraCharge.ChargeTotal
                Else
                    decTotalExtraCharges = decTotalExtraCharges + typExtraCharge.ChargeTotal
                End If
            Next
            With typCustomerOrder
                ' Tax is on the linehaul and the extra charges. Example: 100 + 20 at 10%, tax 12,
                ' total 132.
                decTax = (decSubTotal + decTotalExtraCharges) * (_decTaxRate / 100)
                decTotal = decSubTotal + decTotalExtraCharges + decTax

                ' The amounts are computed as Decimal and stored as Double on the order.
                .SubTotal = CType(decSubTotal, Double)
                .TotalExtraCharges = CType(decTotalExtraCharges, Double)
                .Tax = CType(decTax, Double)
                .TotalAmount = CType(decTotal, Double)

                ' Each amount is formatted as currency and parsed back, so the stored values carry
                ' only the precision the currency format shows.
                .SubTotal = CDbl(Mod_Common.gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(.SubTotal, "Currency"), -1))
                .TotalExtraCharges = CDbl(Mod_Common.gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(.TotalExtraCharges, "Currency"), -1))
                .Tax = CDbl(Mod_Common.gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(.Tax, "Currency"), -1))
                .TotalAmount = CDbl(Mod_Common.gcmlFunction.GetValue(_typConnection.mlpProcessor.FormatNumber(.TotalAmount, "Currency"), -1))
            End With

        Catch ex As Exception
            ' The error is logged and Error is returned. Order fields changed before the exception
            ' stay changed.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            eReturn = TrueFalseErrorType.Error
        End Try
        ' Callers from Calculate treat only True as success.
        Return eReturn
    End Function


End Class
End Namespace
