' Works out what a subcontracted carrier is owed, either for one consignment, for every
' consignment on a manifest, or for a sales order. The consignment and manifest path builds a list
' of consignments (a manifest's consignments are loaded with SQL) and prices each one through
' pricing-code lookups keyed by contractor, zone, debtor, transport mode and product. The
' subcontractor's cost calculation method decides whether a zone percentage or per-line rates are
' added. Each consignment total is then raised to the contractor minimum and saved as a carrier
' cost, and a second pass over the same consignments prices and saves on-forwarding costs. The
' sales-order path does one lookup keyed by total weight and posts the result to the order as a
' freight charge. All paths read the connection, piece-rate pricing code and freight extra-charge
' ID that the constructor stores.
Imports DBStructure
Imports DBConnector

Namespace Pricing
''' <summary>
''' Each instance is bound to one piece-rate pricing code and one connection for its lifetime, while
''' the save flag can be changed between calls.
''' </summary>
Public Class clsTransportCosting_GeneralFreight

    ''' <summary>
    ''' Pricing code for contractor per-product rates: the consignment path uses it for the per-line
    ''' searches, and the sales-order overload uses it as its only lookup.
    ''' </summary>
    Private _lPieceRatePricingCode As Long

    ''' <summary>
    ''' Internal pricing code for the basic charge, which is added once per consignment whenever a
    ''' line's piece rate is weight based.
    ''' </summary>
    Private _eUsingBasicCharge As enumInternalPricingCode
    ''' <summary>
    ''' Internal pricing code for the commission percentage that is applied on top of the
    ''' charge-zone amount in weight-based subcontractor mode.
    ''' </summary>
    Private _eUsingCommissionPerc As enumInternalPricingCode
    ''' <summary>
    ''' Internal pricing code for the charge-zone proportion, a percentage of the consignment total,
    ''' used in weight-based subcontractor mode.
    ''' </summary>
    Private _eUsingContractorProportion As enumInternalPricingCode
    ''' <summary>
    ''' Internal pricing code for the per-consignment minimum, which only ever raises a
    ''' consignment's carrier cost.
    ''' </summary>
    Private _eUsingContractorMinimum As enumInternalPricingCode

    ''' <summary>
    ''' Passed to SaveCostingResult for every saved cost record; SaveCostsPerConsignment and
    ''' Something both read and write this one field.
    ''' </summary>
    Private _bSaveCosts As Boolean = True

    ''' <summary>
    ''' Supplies the error handler, parameters and database connector that every method here relies
    ''' on.
    ''' </summary>
    Private _typConnection As DBStructure.clsConnectionVars

    ''' <summary>
    ''' Extra-charge ID needed by the sales-order overload; while it stays 0 that overload returns
    ''' Error instead of posting a charge.
    ''' </summary>
    Private _lSalesOrderFreightChargeID As Long = 0


    ''' <summary>
    ''' Stores the shared state first, so that later failures still leave the connection and pricing
    ''' code usable by the calculation methods.
    ''' </summary>
    Public Sub New(lPricingCodeID As Long, typConnection As DBStructure.clsConnectionVars)

        Try
            _typConnection = typConnection

            _lPieceRatePricingCode = lPricingCodeID

            ' The four internal codes are fixed here and are turned into pricing variables on each
            ' call to the consignment overload.
            Me._eUsingBasicCharge = enumInternalPricingCode.Transport_Contractor_Basic_Charge
            Me._eUsingCommissionPerc = enumInternalPricingCode.Transport_Contractor_Commission_Percentage
            Me._eUsingContractorProportion = enumInternalPricingCode.Transport_ChargeZone_Contractor_Proportion
            Me._eUsingContractorMinimum = enumInternalPricingCode.Transport_Contractor_ConMinimum_Charge

            ' If this lookup throws, the catch below logs it and the ID stays 0.
            _lSalesOrderFreightChargeID = clsTransportCostingCommon.GetExtraChargeForFreightCosts(typConnection)

        Catch ex As Exception
            ' Uses the parameter rather than the field, which is already set by this point, and
            ' the object is still constructed after the error is logged.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub


    ''' <summary>
    ''' Controls whether SaveCostingResult keeps the costs it is given per consignment; it is read
    ''' on every save in both passes.
    ''' </summary>
    Public Property SaveCostsPerConsignment As Boolean
        Get
            Return _bSaveCosts
        End Get
        Set(value As Boolean)
            _bSaveCosts = value
        End Set
    End Property

    ''' <summary>
    ''' Pass a manifest to price all its consignments, or only a consignment to price that one. Both
    ''' ByRef totals are zeroed and then summed over every consignment priced. The result is True
    ''' when any lookup matched and False when none did. A failed save sets Error. The on-forwarding
    ''' pass and the exception handler set Error after all other updates, so in those two cases
    ''' Error is always what is returned.
    ''' </summary>
    Public Function CalculateCarrierCost(ByRef typConsignment As cls_TMS_Consignment,
                                         ByRef typManifest As cls_TMS_Manifest,
                                         ByRef decContractorDeliveryCost As Decimal,
                                         ByRef decContractorOnforwardingCost As Decimal) _
                                            As TrueFalseErrorType

        ' Starts as False, so a run where no lookup matches returns False even though zero-value
        ' costs are still saved.
        Dim bFoundPriceValue As TrueFalseErrorType = TrueFalseErrorType.False

        Try
            ' These initial instances are replaced by the objects that AssignValuesToPricingCode
            ' returns below.
            Dim objPricingSearchManifoldLegCategoriesByShipCode As New cls_PricingSearch
            Dim objPricingSearchContractorSpecificPriceCode As New cls_PricingSearch
            Dim objPricingSearchContractorSpecificProductPricingCode As New cls_PricingSearch
            Dim objPricingSearchContractorBasicCharge As New cls_PricingSearch

            Dim decLineAmount As Decimal

            Dim dtUsedDate As Date

            Dim typPricingCodeVarsManifoldLegCategoriesByShipCode As clsNewPricingCodeVariables
            Dim typPricingCodeVarsContractorSpecificPriceCode As clsNewPricingCodeVariables
            ' Unlike the other four pricing variables, this one is loaded before the null check
            ' below.
            Dim typPricingCodeVarsContractorSpecificProductPricingCode As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(_lPieceRatePricingCode, _typConnection.chlHandler, _typConnection.prmParameters, False)
            Dim typPricingCodeVarsContractorBasicCharge As clsNewPricingCodeVariables
            Dim typPricingCodeVarsContractorMinimumCharge As clsNewPricingCodeVariables

            Dim bWasABreak As Boolean

            Dim bUseChargeZoneBasedPricing As Boolean = False
            Dim bUseComission As Boolean = False

            Dim eCalculationMethod As ePricingCalculationMethod

            Dim typCommodityVariables As New clsCommodityVariables(_typConnection)   'move these outside the loop as  lists are created in here

            ' IDs already priced in this call; the manifest query can return one consignment more
            ' than once.
            Dim arrCalculatedConsignments As New List(Of Long)

            ' An Exit Function inside Try returns the function's default value rather than
            ' bFoundPriceValue, and leaves the ByRef totals untouched.
            If typManifest Is Nothing And typConsignment Is Nothing Then Exit Function

            typPricingCodeVarsManifoldLegCategoriesByShipCode = clsPricingCode.GetPricingCodeVars(Me._eUsingContractorProportion, _typConnection.chlHandler, _typConnection.prmParameters, False)
            typPricingCodeVarsContractorSpecificPriceCode = clsPricingCode.GetPricingCodeVars(Me._eUsingCommissionPerc, _typConnection.chlHandler, _typConnection.prmParameters, False)
            typPricingCodeVarsContractorBasicCharge = clsPricingCode.GetPricingCodeVars(Me._eUsingBasicCharge, _typConnection.chlHandler, _typConnection.prmParameters, False)
            typPricingCodeVarsContractorMinimumCharge = clsPricingCode.GetPricingCodeVars(Me._eUsingContractorMinimum, _typConnection.chlHandler, _typConnection.prmParameters, False)

            ' When both arguments are given, the consignment block runs second and overwrites
            ' these search objects and the date, while the list of consignments still comes from
            ' the manifest.
            If typManifest IsNot Nothing Then
                objPricingSearchManifoldLegCategoriesByShipCode = typPricingCodeVarsManifoldLegCategoriesByShipCode.AssignValuesToPricingCode(typManifest)
                objPricingSearchContractorSpecificPriceCode = typPricingCodeVarsContractorSpecificPriceCode.AssignValuesToPricingCode(typManifest)
                objPricingSearchContractorSpecificProductPricingCode = typPricingCodeVarsContractorSpecificProductPricingCode.AssignValuesToPricingCode(typManifest)
                objPricingSearchContractorBasicCharge = typPricingCodeVarsContractorBasicCharge.AssignValuesToPricingCode(typManifest)
                dtUsedDate = typManifest.DateEntered
            End If
            If typConsignment IsNot Nothing Then
                objPricingSearchManifoldLegCategoriesByShipCode = typPricingCodeVarsManifoldLegCategoriesByShipCode.AssignValuesToPricingCode(typConsignment, 0)
                objPricingSearchContractorSpecificPriceCode = typPricingCodeVarsContractorSpecificPriceCode.AssignValuesToPricingCode(typConsignment, 0)
                objPricingSearchContractorSpecificProductPricingCode = typPricingCodeVarsContractorSpecificProductPricingCode.AssignValuesToPricingCode(typConsignment, 0)
                objPricingSearchContractorBasicCharge = typPricingCodeVarsContractorBasicCharge.AssignValuesToPricingCode(typConsignment, 0)
                dtUsedDate = typConsignment.DateEntered

                ' A consignment with no subcontractor returns here; consignments loaded from a
                ' manifest are not checked for this.
                If typConsignment.SubcontractorID = 0 Then Exit Function
            End If

            ' Quantity 1 makes the probe searches pick the first break. The commission path later
            ' sets item and weight quantities per line.
            objPricingSearchManifoldLegCategoriesByShipCode.SearchQuantity = 1
            objPricingSearchContractorSpecificPriceCode.SearchQuantity = 1
            objPricingSearchContractorSpecificProductPricingCode.SearchQuantity = 1
            objPricingSearchContractorBasicCharge.SearchQuantity = 1

            ' Nothing is 0 for Decimal, so both totals hold only what this call adds.
            decContractorDeliveryCost = Nothing
            decContractorOnforwardingCost = Nothing

            'Receiver is always the control point when looking up standard contractor prices

            Dim arrConsignments As List(Of cls_TMS_Consignment)
            If typManifest IsNot Nothing Then
                arrConsignments = LoadConsignmentsForManifest(typManifest.ID)
            Else
                arrConsignments = New List(Of cls_TMS_Consignment)
                arrConsignments.Add(typConsignment)
            End If

            Dim lCalcMethodPID As Long = 0
            ' The method comes from the first consignment only. In the manifest query
            ' CostCalculationMethodPID is joined from the manifest's subcontractor, so every row
            ' carries the same value. In the single-consignment path it is whatever the caller set
            ' on the object.
            If arrConsignments.Count > 0 Then lCalcMethodPID = arrConsignments.First._CostCalculationMethodPID

            'we no longer get this indivually per line but per subcontractor
            If lCalcMethodPID <> CDbl(DBStructure.clsParamVar.GetValue(_typConnection, "SUBCON_COST_CALC_METHOD", ManageParameters.ReturnTypes.NumField1, eSubcontractorCostCalculationMethod.FlatRate, , False, False)) Then
                If lCalcMethodPID = CDbl(DBStructure.clsParamVar.GetValue(_typConnection, "SUBCON_COST_CALC_METHOD", ManageParameters.ReturnTypes.NumField1, eSubcontractorCostCalculationMethod.Weightbased, , False, False)) Then
                    bUseChargeZoneBasedPricing = True
                ElseIf lCalcMethodPID = CDbl(DBStructure.clsParamVar.GetValue(_typConnection, "SUBCON_COST_CALC_METHOD", ManageParameters.ReturnTypes.NumField1, eSubcontractorCostCalculationMethod.ProportionOfCost, , False, False)) Then
                    bUseComission = True
                End If
            End If

            'Run though the consignments and calculate line costs
            For Each oConsignment In arrConsignments

                ' dont add same consignment again if on multiple manifests
                If arrCalculatedConsignments.Contains(oConsignment.ID) = False Then

                    ' The sender and receiver areas must be filled before their IDs are used as
                    ' lookup keys a few lines below.
                    clsConsignment.PopulateReceiverArea(oConsignment, _typConnection) 'these need populating to get the zone rates
                    clsConsignment.PopulateSenderArea(oConsignment, _typConnection) 'these need populating to get the zone rates

                    ' Reset per consignment, so each saved cost holds only that consignment's
                    ' amount.
                    decLineAmount = Nothing

                    ' Lines are fetched only when missing, because consignments loaded from a
                    ' manifest already carry their contractor lines.
                    If oConsignment.ConsignmentLines Is Nothing OrElse oConsignment.ConsignmentLines.Count = 0 Then
                        oConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(oConsignment.ID, _typConnection, clsConsignmentLine.EnumConsignmentLineTable.ContractorLine, False)
                    End If

                    ' These keys are set before each AssignToPricingSearch call below; the Product
                    ' key is changed per line inside the loops.
                    typPricingCodeVarsContractorSpecificProductPricingCode.SetPricingTableID(enumPricingTableType.TransportContractor, oConsignment.SubcontractorID)
                    typPricingCodeVarsContractorSpecificProductPricingCode.SetPricingTableID(enumPricingTableType.SubContractorZone, oConsignment._SubcontractorZoneID)
                    typPricingCodeVarsContractorSpecificProductPricingCode.SetPricingTableID(enumPricingTableType.Debtor, oConsignment.DebtorID)
                    typPricingCodeVarsContractorSpecificProductPricingCode.SetPricingTableID(enumPricingTableType.TransportMode, oConsignment.TransportModeID)
                    typPricingCodeVarsContractorSpecificProductPricingCode.SetPricingTableID(enumPricingTableType.FromZone, oConsignment._FromDeliveryZoneID)
                    typPricingCodeVarsContractorSpecificProductPricingCode.SetPricingTableID(enumPricingTableType.ToZone, oConsignment._ToDeliveryZoneID)

                    typPricingCodeVarsContractorSpecificProductPricingCode.SetPricingTableID(enumPricingTableType.SenderArea, oConsignment.SenderAreaID)
                    typPricingCodeVarsContractorSpecificProductPricingCode.SetPricingTableID(enumPricingTableType.ReceiverArea, oConsignment.ReceiverAreaID)


                    ' The probe loop below only decides whether any line's rate is weight based.
                    ' Its amounts are not added to the total.
                    bWasABreak = False

                    oConsignment.SetLineQuoteValues()

                    objPricingSearchContractorSpecificProductPricingCode.SearchQuantity = 1

                    'for weight based subcontractors, we get the cost per item, then multiplied them by their consolidted weight/volume
                    For Each oConsLine In oConsignment.ConsignmentLines
                        Dim oCommodity = clsCommodityFunction.GetChargeableCommodity(oConsLine.CommodityID, oConsLine._CommodityCode, _typConnection, typCommodityVariables)

                        typPricingCodeVarsContractorSpecificProductPricingCode.SetPricingTableID(enumPricingTableType.Product, oCommodity.ChargeableCommodityID)

                        typPricingCodeVarsContractorSpecificProductPricingCode.AssignToPricingSearch(objPricingSearchContractorSpecificProductPricingCode, dtUsedDate)
                        ' Any match marks the call as priced, even when the line turns out not to
                        ' be weight based.
                        If typPricingCodeVarsContractorSpecificProductPricingCode.SearchPricingValues(objPricingSearchContractorSpecificProductPricingCode, True, True, False) = TrueFalseErrorType.True Then
                            bFoundPriceValue = TrueFalseErrorType.True
                            eCalculationMethod = typPricingCodeVarsContractorSpecificProductPricingCode.GetFeedBackEnum(enumPricingTableType.CalculationMethod)
                            ' A calculation method of 0 (Nothing) is treated as item based.
                            If eCalculationMethod = Nothing Then eCalculationMethod = ePricingCalculationMethod.ItemBased

                            bWasABreak = (eCalculationMethod = ePricingCalculationMethod.WeightBased)

                            ' The first weight-based line is enough, because the flag only
                            ' triggers a single basic charge per consignment.
                            If bWasABreak Then Exit For


                        End If
                    Next

                    ' The basic charge is keyed only by contractor, zone, debtor and mode, with no
                    ' product or areas, and only its FixedValue is added.
                    If bWasABreak Then
                        typPricingCodeVarsContractorBasicCharge.SetPricingTableID(enumPricingTableType.TransportContractor, oConsignment.SubcontractorID)
                        typPricingCodeVarsContractorBasicCharge.SetPricingTableID(enumPricingTableType.SubContractorZone, oConsignment._SubcontractorZoneID)
                        typPricingCodeVarsContractorBasicCharge.SetPricingTableID(enumPricingTableType.Debtor, oConsignment.DebtorID)
                        typPricingCodeVarsContractorBasicCharge.SetPricingTableID(enumPricingTableType.TransportMode, oConsignment.TransportModeID)

                        typPricingCodeVarsContractorBasicCharge.AssignToPricingSearch(objPricingSearchContractorBasicCharge, dtUsedDate)
                        If typPricingCodeVarsContractorBasicCharge.SearchPricingValues(objPricingSearchContractorBasicCharge, True, True, False) = TrueFalseErrorType.True Then
                            bFoundPriceValue = TrueFalseErrorType.True
                            decLineAmount += objPricingSearchContractorBasicCharge.FixedValue
                        End If
                    End If


                    '-------------------- zone based pricing ---------------------

                    If bUseChargeZoneBasedPricing Then

                        ' Worked example: a zone proportion of 40 on a consignment Total of 500
                        ' gives 0.40 × 500 = 200.
                        Dim nUsedPriceZone As Decimal = 0


                        ' The charge zone is the only key set per consignment for this lookup.
                        typPricingCodeVarsManifoldLegCategoriesByShipCode.SetPricingTableID(enumPricingTableType.ChargeZone, oConsignment.ChargeZoneID)
                        typPricingCodeVarsManifoldLegCategoriesByShipCode.AssignToPricingSearch(objPricingSearchManifoldLegCategoriesByShipCode, dtUsedDate)

                        If typPricingCodeVarsManifoldLegCategoriesByShipCode.SearchPricingValues(objPricingSearchManifoldLegCategoriesByShipCode, True, True, False) = TrueFalseErrorType.True Then
                            bFoundPriceValue = TrueFalseErrorType.True
                            nUsedPriceZone = (objPricingSearchManifoldLegCategoriesByShipCode.FixedValue / 100) * oConsignment.Total

                        End If

                        ' No keys are set on the commission variables in this loop, so its search
                        ' uses only what the initial AssignValuesToPricingCode call supplied.
                        typPricingCodeVarsContractorSpecificPriceCode.AssignToPricingSearch(objPricingSearchContractorSpecificPriceCode, dtUsedDate)

                        If typPricingCodeVarsContractorSpecificPriceCode.SearchPricingValues(objPricingSearchContractorSpecificPriceCode, True, True, False) = TrueFalseErrorType.True Then
                            bFoundPriceValue = TrueFalseErrorType.True
                            ' Continuing the example: a commission FixedValue of 10 adds 0.10 ×
                            ' 200 = 20 to the consignment amount.
                            decLineAmount = decLineAmount + (objPricingSearchContractorSpecificPriceCode.FixedValue / 100) * nUsedPriceZone

                        End If
                    End If

                    '-------------------- volume/weight mixed pricing -----------------

                    If bUseComission Then
                        ' Price per item
                        '  - only required for customer specific items
                        Dim nDeliveryComponent As Decimal = 0

                        ' In commission mode every line is priced and summed. nDeliveryComponent
                        ' is reset first so a line with no match adds 0.
                        For Each oConsLine In oConsignment.ConsignmentLines
                            nDeliveryComponent = 0

                            Dim oCommodity = clsCommodityFunction.GetChargeableCommodity(oConsLine.CommodityID, oConsLine._CommodityCode, _typConnection, typCommodityVariables)

                            typPricingCodeVarsContractorSpecificProductPricingCode.SetPricingTableID(enumPricingTableType.Product, oCommodity.ChargeableCommodityID)
                            ' The item count is used first, so the first search picks its break by
                            ' items.
                            objPricingSearchContractorSpecificProductPricingCode.SearchQuantity = oConsLine.Metrics.Items


                            typPricingCodeVarsContractorSpecificProductPricingCode.AssignToPricingSearch(objPricingSearchContractorSpecificProductPricingCode, dtUsedDate)
                            If typPricingCodeVarsContractorSpecificProductPricingCode.SearchPricingValues(objPricingSearchContractorSpecificProductPricingCode, True, True, False) = TrueFalseErrorType.True Then
                                bFoundPriceValue = TrueFalseErrorType.True
                                eCalculationMethod = typPricingCodeVarsContractorSpecificProductPricingCode.GetFeedBackEnum(enumPricingTableType.CalculationMethod)
                                If eCalculationMethod = Nothing Then eCalculationMethod = ePricingCalculationMethod.ItemBased

                                'so: if weight or volume based, then we multiply our line weight / volume by the price rate for those and go on our way
                                If eCalculationMethod = ePricingCalculationMethod.WeightBased Then
                                    ' For weight-based rates, the search is run again with the
                                    ' weight as quantity, so the break is chosen by weight.
                                    objPricingSearchContractorSpecificProductPricingCode.SearchQuantity = oConsLine.Metrics.Weight
                                    typPricingCodeVarsContractorSpecificProductPricingCode.SearchPricingValues(objPricingSearchContractorSpecificProductPricingCode, True, True, False)
                                ElseIf eCalculationMethod = ePricingCalculationMethod.ItemWeightBreak Then
                                    ' ItemWeightBreak also re-searches by weight, but the rate
                                    ' found is multiplied by items further down.
                                    objPricingSearchContractorSpecificProductPricingCode.SearchQuantity = oConsLine.Metrics.Weight
                                    typPricingCodeVarsContractorSpecificProductPricingCode.SearchPricingValues(objPricingSearchContractorSpecificProductPricingCode, True, True, False)
                                End If


                                ' Worked example: FixedValue 5, VariableValue 0.5 and weight 120
                                ' give 5 + 60 = 65.
                                If eCalculationMethod = ePricingCalculationMethod.WeightBased Then
                                    ' recalculate totals for a weight based rate
                                    nDeliveryComponent = objPricingSearchContractorSpecificProductPricingCode.FixedValue + (objPricingSearchContractorSpecificProductPricingCode.VariableValue * oConsLine.Metrics.Weight)
                                ElseIf eCalculationMethod = ePricingCalculationMethod.ItemWeightBreak Then
                                    ' Worked example: with the break chosen by weight,
                                    ' VariableValue 3 times 4 items plus FixedValue 2 gives 14.
                                    nDeliveryComponent = objPricingSearchContractorSpecificProductPricingCode.FixedValue + (objPricingSearchContractorSpecificProductPricingCode.VariableValue * oConsLine.Metrics.Items)

                                    clsCommonFunctions.DebugWriteline("TransCost352, con_ref:" & oConsignment.Consignment_Reference & " ItemWeightBreak, Rate " & objPricingSearchContractorSpecificProductPricingCode.VariableValue & " * Items" & oConsLine.Metrics.Items & " (wgt:" & oConsLine.Metrics.Weight & ")")
                                Else
                                    ' Item-based example: FixedValue 5 plus VariableValue 2 times
                                    ' 10 items gives 25.
                                    nDeliveryComponent = objPricingSearchContractorSpecificProductPricingCode.FixedValue + (objPricingSearchContractorSpecificProductPricingCode.VariableValue * oConsLine.Metrics.Items) '- this shows ON FORWARDING costs only
                                End If

                                ' The line minimum applies only when a rate matched. With
                                ' MinimumValue 30, the 25 above becomes 30.
                                If nDeliveryComponent < objPricingSearchContractorSpecificProductPricingCode.MinimumValue Then nDeliveryComponent = objPricingSearchContractorSpecificProductPricingCode.MinimumValue

                            End If

                            decLineAmount += nDeliveryComponent

                        Next

                    End If

                    '-------------------- Contractor minimum charge ---------------------

                    If typPricingCodeVarsContractorMinimumCharge IsNot Nothing Then

                        ' Built fresh for each consignment from that consignment's own values. It
                        ' is searched by DeliveryDate, whereas the other lookups use DateEntered.
                        Dim objPricingSearchContractorMinimum As New cls_PricingSearch

                        objPricingSearchContractorMinimum = typPricingCodeVarsContractorMinimumCharge.AssignValuesToPricingCode(oConsignment, 0)


                        typPricingCodeVarsContractorMinimumCharge.SetPricingTableID(enumPricingTableType.TransportContractor, oConsignment.SubcontractorID)
                        typPricingCodeVarsContractorMinimumCharge.SetPricingTableID(enumPricingTableType.SubContractorZone, oConsignment._SubcontractorZoneID)
                        typPricingCodeVarsContractorMinimumCharge.SetPricingTableID(enumPricingTableType.Debtor, oConsignment.DebtorID)
                        typPricingCodeVarsContractorMinimumCharge.SetPricingTableID(enumPricingTableType.TransportMode, oConsignment.TransportModeID)

                        typPricingCodeVarsContractorMinimumCharge.AssignToPricingSearch(objPricingSearchContractorMinimum, oConsignment.DeliveryDate)
                        ' Quantity 1 is set after AssignToPricingSearch, just before the search.
                        objPricingSearchContractorMinimum.SearchQuantity = 1
                        If typPricingCodeVarsContractorMinimumCharge.SearchPricingValues(objPricingSearchContractorMinimum, True, True, False) = TrueFalseErrorType.True Then
                            'Make SURE we get the MINIMUM delivery for the zone.... e.g. COST BREAK is ZERO!
                            If objPricingSearchContractorMinimum.FixedValue > decLineAmount Then
                                ' Worked example: an amount of 35 against a minimum of 50 becomes
                                ' 50, while an amount of 60 stays 60.
                                decLineAmount = objPricingSearchContractorMinimum.FixedValue
                            End If
                        End If

                    End If
                    '--------------------------------------------------------------------------------------
                    ' if freight charge
                    decContractorDeliveryCost += decLineAmount    ' we need to take a % of this
                    '---------------------------------------------------------------------------------------
                    Dim typCostType As clsConsignmentCost.CostDetail = clsConsignmentCost.CostDetail.Carrier_Cost
                    ' Starts as Nothing; the caller's consignment is given a record only if
                    ' SaveCostingResult returns one through this ByRef argument.
                    Dim typCostRecord As cls_TMS_ConsignmentCost = Nothing

                    ' Save Cost against Consignment for carrier payments
                    If (clsTransportCostingCommon.SaveCostingResult(oConsignment, decLineAmount, typCostType, SaveCostsPerConsignment, _typConnection, typCostRecord) <> TrueFalseErrorType.True) Then
                        ' A failed save marks the call as Error, but the remaining consignments
                        ' are still priced.
                        bFoundPriceValue = TrueFalseErrorType.Error
                    End If

                    If typConsignment IsNot Nothing AndAlso typCostRecord IsNot Nothing Then
                        ' Gives the caller's consignment the Clone of the record just saved. In
                        ' manifest mode this is overwritten by each consignment in turn.
                        typConsignment.ConsignmentCosts = CType(typCostRecord.Clone, cls_TMS_ConsignmentCost)
                    End If


                    ' Recorded after saving, so a repeated row for the same consignment is skipped
                    ' without saving a second cost.
                    arrCalculatedConsignments.Add(oConsignment.ID)

                End If
            Next

            ' Runs the on-forwarding pass with the same arguments. Only an Error from it changes
            ' this call's result.
            If CalculateOnforwardingCost(typConsignment, typManifest, decContractorOnforwardingCost) = TrueFalseErrorType.Error Then bFoundPriceValue = TrueFalseErrorType.Error

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            ' Any exception turns the result into Error after logging; totals already accumulated
            ' stay in the ByRef arguments.
            bFoundPriceValue = TrueFalseErrorType.Error
        End Try

        Return bFoundPriceValue
    End Function


    ''' <summary>
    ''' Prices on-forwarding for the same consignments, summing into the ByRef total and saving one
    ''' Contractor_On_Forwarding_Cost per consignment. The result follows the same True, False and
    ''' Error scheme as the caller.
    ''' </summary>
    Private Function CalculateOnforwardingCost(ByRef typConsignment As cls_TMS_Consignment,
                                               ByRef typManifest As cls_TMS_Manifest,
                                               ByRef decContractorOnforwardingCost As Decimal) _
                                                    As TrueFalseErrorType

        ' Stays False when nothing matches, which the caller ignores; only Error is passed back
        ' up.
        Dim bFoundPriceValue As TrueFalseErrorType = TrueFalseErrorType.False

        Try
            Dim objPricingSearchManifoldLegCategoriesByShipCode As New cls_PricingSearch
            Dim objPricingSearchContractorSpecificProductPricingCode As New cls_PricingSearch

            Dim decLineAmount As Decimal

            Dim dtUsedDate As Date

            Dim typPricingCodeVarsManifoldLegCategoriesByShipCode As clsNewPricingCodeVariables
            Dim typPricingCodeVarsZoneProductPricingCode As clsNewPricingCodeVariables

            Dim bWasABreak As Boolean

            Dim eCalculationMethod As ePricingCalculationMethod

            Dim typCommodityVariables As New clsCommodityVariables(_typConnection)   'move these outside the loop as  lists are created in here

            Dim arrConsignments As List(Of cls_TMS_Consignment)

            Dim arrCalculatedConsignments As New List(Of Long)

            ' The early exit returns the function's default value and leaves the output untouched.
            If typManifest Is Nothing And typConsignment Is Nothing Then Exit Function

            ' The general code prices each line, and the basic code supplies a fixed charge when a
            ' line's rate is weight based.
            typPricingCodeVarsManifoldLegCategoriesByShipCode = clsPricingCode.GetPricingCodeVars(enumInternalPricingCode.Transport_Costing_Onforwarding_General, _typConnection.chlHandler, _typConnection.prmParameters, False)
            typPricingCodeVarsZoneProductPricingCode = clsPricingCode.GetPricingCodeVars(enumInternalPricingCode.Transport_Costing_Onforwarding_Basic, _typConnection.chlHandler, _typConnection.prmParameters, False)

            If typManifest IsNot Nothing Then
                objPricingSearchManifoldLegCategoriesByShipCode = typPricingCodeVarsManifoldLegCategoriesByShipCode.AssignValuesToPricingCode(typManifest)
                objPricingSearchContractorSpecificProductPricingCode = typPricingCodeVarsZoneProductPricingCode.AssignValuesToPricingCode(typManifest)
                dtUsedDate = typManifest.DateEntered
            End If

            ' When both arguments are given, the consignment's search objects and date replace the
            ' manifest's.
            If typConsignment IsNot Nothing Then
                objPricingSearchManifoldLegCategoriesByShipCode = typPricingCodeVarsManifoldLegCategoriesByShipCode.AssignValuesToPricingCode(typConsignment, 0)
                objPricingSearchContractorSpecificProductPricingCode = typPricingCodeVarsZoneProductPricingCode.AssignValuesToPricingCode(typConsignment, 0)
                dtUsedDate = typConsignment.DateEntered
            End If

            objPricingSearchManifoldLegCategoriesByShipCode.SearchQuantity = 1
            objPricingSearchContractorSpecificProductPricingCode.SearchQuantity = 1
            ' Zeroes the output so it sums only this pass.
            decContractorOnforwardingCost = Nothing

            '-------------------------------------------------------------------------------
            'Receiver is always the control point when looking up standard contractor prices

            If typManifest IsNot Nothing Then
                ' The manifest path reloads the consignments instead of reusing the caller's list.
                arrConsignments = LoadConsignmentsForManifest(typManifest.ID)
            Else
                arrConsignments = New List(Of cls_TMS_Consignment)
                arrConsignments.Add(typConsignment)
            End If

            If arrConsignments.Count > 0 Then
                Dim lCostCalcMethod As Long = arrConsignments.First._CostCalculationMethodPID
            End If

            'Run though the consignments and calculate line costs
            For Each oConsignment In arrConsignments
                ' Reset on every iteration, including those skipped as repeats below.
                decLineAmount = Nothing

                ' dont add same consignment again if on multiple manifests
                If arrCalculatedConsignments.Contains(oConsignment.ID) = False Then

                    ' Lines are loaded only when missing, as in the carrier pass.
                    If oConsignment.ConsignmentLines Is Nothing OrElse oConsignment.ConsignmentLines.Count = 0 Then
                        oConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(oConsignment.ID, _typConnection, clsConsignmentLine.EnumConsignmentLineTable.ContractorLine, False)
                    End If

                    ' Contractor, zone, debtor and mode keys for the general code; the Product key
                    ' is set per line below.
                    typPricingCodeVarsManifoldLegCategoriesByShipCode.SetPricingTableID(enumPricingTableType.TransportContractor, oConsignment.SubcontractorID)
                    typPricingCodeVarsManifoldLegCategoriesByShipCode.SetPricingTableID(enumPricingTableType.SubContractorZone, oConsignment._SubcontractorZoneID)
                    typPricingCodeVarsManifoldLegCategoriesByShipCode.SetPricingTableID(enumPricingTableType.Debtor, oConsignment.DebtorID)
                    typPricingCodeVarsManifoldLegCategoriesByShipCode.SetPricingTableID(enumPricingTableType.TransportMode, oConsignment.TransportModeID)


                    bWasABreak = False
                    ' Quantity 1 makes the probe pick the first break.
                    objPricingSearchManifoldLegCategoriesByShipCode.SearchQuantity = 1

                    For Each oConsLine In oConsignment.ConsignmentLines
                        ' Look for Quantity break pricing for item based, weight based or cubic meter based "OR" Weight and cubic meter based together
                        'so: If (1) weight and/or cube based...
                        Dim oCommodity = clsCommodityFunction.GetChargeableCommodity(oConsLine.CommodityID, oConsLine._CommodityCode, _typConnection, typCommodityVariables)

                        typPricingCodeVarsManifoldLegCategoriesByShipCode.SetPricingTableID(enumPricingTableType.Product, oCommodity.ChargeableCommodityID)


                        typPricingCodeVarsManifoldLegCategoriesByShipCode.AssignToPricingSearch(objPricingSearchManifoldLegCategoriesByShipCode, dtUsedDate)

                        ' This probe passes False as the first search argument, unlike every other
                        ' search in this class.
                        If typPricingCodeVarsManifoldLegCategoriesByShipCode.SearchPricingValues(objPricingSearchManifoldLegCategoriesByShipCode, False, True, False) = TrueFalseErrorType.True Then
                            bFoundPriceValue = TrueFalseErrorType.True
                            eCalculationMethod = typPricingCodeVarsManifoldLegCategoriesByShipCode.GetFeedBackEnum(enumPricingTableType.CalculationMethod)
                            If eCalculationMethod = Nothing Then eCalculationMethod = ePricingCalculationMethod.ItemBased

                            'so: if weight or volume based, then we multiply our line weight / volume by the price rate for those and go on our way
                            bWasABreak = (eCalculationMethod = ePricingCalculationMethod.WeightBased)

                            ' The first weight-based line is enough to trigger the single basic
                            ' charge.
                            If bWasABreak Then Exit For

                        End If
                    Next

                    ' The basic charge uses only contractor, zone, debtor and mode keys, and only
                    ' its FixedValue is added.
                    If bWasABreak Then
                        typPricingCodeVarsZoneProductPricingCode.SetPricingTableID(enumPricingTableType.TransportContractor, oConsignment.SubcontractorID)
                        typPricingCodeVarsZoneProductPricingCode.SetPricingTableID(enumPricingTableType.SubContractorZone, oConsignment._SubcontractorZoneID)
                        typPricingCodeVarsZoneProductPricingCode.SetPricingTableID(enumPricingTableType.Debtor, oConsignment.DebtorID)
                        typPricingCodeVarsZoneProductPricingCode.SetPricingTableID(enumPricingTableType.TransportMode, oConsignment.TransportModeID)

                        typPricingCodeVarsZoneProductPricingCode.AssignToPricingSearch(objPricingSearchContractorSpecificProductPricingCode, dtUsedDate)
                        If typPricingCodeVarsZoneProductPricingCode.SearchPricingValues(objPricingSearchContractorSpecificProductPricingCode, True, True, False) = TrueFalseErrorType.True Then
                            bFoundPriceValue = TrueFalseErrorType.True
                            decLineAmount += objPricingSearchContractorSpecificProductPricingCode.FixedValue

                        End If
                    End If

                    ' Second pass: every line's on-forwarding amount is added on top of any basic
                    ' charge.
                    For Each oConsLine In oConsignment.ConsignmentLines

                        Dim oCommodity = clsCommodityFunction.GetChargeableCommodity(oConsLine.CommodityID, oConsLine._CommodityCode, _typConnection, typCommodityVariables)

                        typPricingCodeVarsManifoldLegCategoriesByShipCode.SetPricingTableID(enumPricingTableType.Product, oCommodity.ChargeableCommodityID)
                        ' The break is chosen by item count for every method, even when the amount
                        ' below is weight based.
                        objPricingSearchManifoldLegCategoriesByShipCode.SearchQuantity = oConsLine.Metrics.Items

                        typPricingCodeVarsManifoldLegCategoriesByShipCode.AssignToPricingSearch(objPricingSearchManifoldLegCategoriesByShipCode, dtUsedDate)

                        If typPricingCodeVarsManifoldLegCategoriesByShipCode.SearchPricingValues(objPricingSearchManifoldLegCategoriesByShipCode, True, True, False) = TrueFalseErrorType.True Then
                            bFoundPriceValue = TrueFalseErrorType.True
                            eCalculationMethod = typPricingCodeVarsManifoldLegCategoriesByShipCode.GetFeedBackEnum(enumPricingTableType.CalculationMethod)
                            If eCalculationMethod = Nothing Then eCalculationMethod = ePricingCalculationMethod.ItemBased

                            If eCalculationMethod = ePricingCalculationMethod.WeightBased Then
                                ' Worked example: FixedValue 8, VariableValue 0.2 and weight 50
                                ' add 8 + 10 = 18.
                                decLineAmount += (objPricingSearchManifoldLegCategoriesByShipCode.FixedValue + (objPricingSearchManifoldLegCategoriesByShipCode.VariableValue * oConsLine.Metrics.Weight))
                            Else
                                ' Worked example: FixedValue 8, VariableValue 1.5 and 4 items add
                                ' 8 + 6 = 14. No minimum is applied in this pass.
                                decLineAmount += (objPricingSearchManifoldLegCategoriesByShipCode.FixedValue + (objPricingSearchManifoldLegCategoriesByShipCode.VariableValue * oConsLine.Metrics.Items))
                            End If

                        End If
                    Next


                    '----------------------------------------------------------------------------------------
                    ' if onforwarding cost only

                    decContractorOnforwardingCost += decLineAmount    ' there can be several from various consignments attached to the manifest pased on it's manifestlines.
                    ' The saved record uses the on-forwarding cost type, which keeps it apart from
                    ' the Carrier_Cost saved in the first pass.
                    Dim typCostType As clsConsignmentCost.CostDetail = clsConsignmentCost.CostDetail.Contractor_On_Forwarding_Cost
                    Dim typCostRecord As cls_TMS_ConsignmentCost = Nothing

                    ' Save Cost against Consignment for carrier payments

                    If (clsTransportCostingCommon.SaveCostingResult(oConsignment, decLineAmount, typCostType, SaveCostsPerConsignment, _typConnection, typCostRecord) <> TrueFalseErrorType.True) Then
                        ' A failed save sets Error; a later successful lookup for another
                        ' consignment sets True again.
                        bFoundPriceValue = TrueFalseErrorType.Error
                    End If

                    If typConsignment IsNot Nothing AndAlso typCostRecord IsNot Nothing Then
                        ' Gives the caller's consignment the Clone of the on-forwarding record,
                        ' replacing the carrier record attached in the first pass.
                        typConsignment.ConsignmentCosts = CType(typCostRecord.Clone, cls_TMS_ConsignmentCost)
                    End If


                    ' Marked only after saving, so a repeated row is skipped.
                    arrCalculatedConsignments.Add(oConsignment.ID)
                End If

            Next


        Catch ex As Exception
            ' Logs the exception and returns Error, which makes the caller's result Error too.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            bFoundPriceValue = TrueFalseErrorType.Error
        End Try

        Return bFoundPriceValue
    End Function

    ''' <summary>
    ''' Builds one consignment object per row of the manifest query, each with its zone, cost
    ''' calculation method and contractor lines filled in.
    ''' </summary>
    Private Function LoadConsignmentsForManifest(lManifestID As Long) As List(Of cls_TMS_Consignment)

        Dim arrConsignments As New List(Of cls_TMS_Consignment)

        Try
            Dim strSQL As String = ""
            Dim dsData As DataSet

            strSQL = GetSQLConsignmentsOnManifest(lManifestID)

            dsData = _typConnection.dbcConnector.GetDataSet(strSQL)

            ' When the check returns True or Error, the method leaves Try with an empty list.
            If _typConnection.dbcConnector.DatasetIsEmpty(dsData) <> TrueFalseErrorType.False Then Exit Try
            '--------------------------------------------------------------------------------------
            For iCount As Integer = 0 To dsData.Tables(0).Rows.Count - 1
                ' The same consignment ID can appear in several rows; the callers skip the
                ' repeats.
                Dim oConsignment As cls_TMS_Consignment = clsConsignment.Populate_TMS_Consignment(dsData, _typConnection, iCount)

                ' Val on the string form turns a DBNull from the left-joined zone into 0.
                oConsignment._SubcontractorZoneID = Val(dsData.Tables(0).Rows(iCount).Item("SubcontractorZoneID").ToString)
                oConsignment._CostCalculationMethodPID = Val(dsData.Tables(0).Rows(iCount).Item("CostCalculationMethodPID").ToString)

                ' Lines come from the contractor-line table, keyed by the row's ID column.
                oConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(CType(dsData.Tables(0).Rows(iCount).Item("ID"), Long), _typConnection, clsConsignmentLine.EnumConsignmentLineTable.ContractorLine, False)

                arrConsignments.Add(oConsignment)

            Next iCount


        Catch ex As Exception
            ' The list returned holds whatever rows were added before the failure.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return arrConsignments

    End Function

    ''' <summary>
    ''' Builds the query for every consignment on the manifest, with postcode IDs, the subcontractor
    ''' zone, the cost calculation method and the address strings.
    ''' </summary>
    Private Function GetSQLConsignmentsOnManifest(lManifestID As Long) As String

        Dim strSQL As String = String.Empty
        Try
            ' need to extend this to work off a manifest group when a customer requests
            ' a selection of related consignments on the same manifest

            strSQL = "SELECT " & vbNewLine
            strSQL += "   SPC.ID AS SenderPostcodeID " & vbNewLine
            strSQL += "   ,RPC.ID AS ReceiverPostcodeID " & vbNewLine
            strSQL += "   ,SZL.SubcontractorZoneID " & vbNewLine
            strSQL += "   ,MAN.SubcontractorID " & vbNewLine
            strSQL += "   ,MAN.ID AS ManifestID " & vbNewLine
            strSQL += "   ,SUBBIE.CostCalculationMethodPID " & vbNewLine
            strSQL += "   ,C.* " & vbNewLine
            strSQL += "   ,CAST(SA.Address AS NVARCHAR(MAX)) +' '+ SA.Suburb +' '+SA.Postcode  AS SenderAddress " & vbNewLine
            strSQL += "   ,CAST(RA.Address AS NVARCHAR(MAX)) +' '+ RA.Suburb +' '+RA.Postcode  AS ReceiverAddress " & vbNewLine

            strSQL += "FROM TMS_Manifest MAN " & vbNewLine


            ' Combines consignments placed directly on manifest lines with those reached through
            ' transport packages. UNION ALL keeps a consignment that arrives both ways twice.
            strSQL += "INNER JOIN (SELECT DISTINCT ManifestLine.ConsignmentID, ManifestLine.ManifestID " & vbNewLine
            strSQL += "			FROM TMS_ManifestLine AS ManifestLine" & vbNewLine
            ' No newline is appended here, but the next piece begins with spaces, so the SQL stays
            ' separated.
            strSQL += "           WHERE ManifestID = " & lManifestID
            ' Manifest lines that carry a transport package rather than a consignment are left to
            ' the second half of the union.
            strSQL += "           AND ManifestLine.ConsignmentID > 0 " & vbNewLine
            strSQL += "           UNION ALL " & vbNewLine
            strSQL += "           SELECT DISTINCT TMS_TransportPackageLine.ConsignmentID, ManifestLine.ManifestID " & vbNewLine
            strSQL += "			FROM TMS_ManifestLine AS ManifestLine" & vbNewLine
            strSQL += "           INNER JOIN TMS_TransportPackageLine ON TMS_TransportPackageLine.TransportPAckageID = ManifestLine.TransportPackageID "
            strSQL += "           WHERE ManifestID = " & lManifestID
            strSQL += "           AND ManifestLine.TransportPackageID > 0) AS ManifestLine ON ManifestLine.ManifestID = MAN.ID " & vbNewLine

            ' LEFT JOIN, so a manifest line whose consignment is missing still yields a row with
            ' null consignment columns.
            strSQL += "LEFT JOIN TMS_Consignment C ON C.ID = ManifestLine.ConsignmentID " & vbNewLine

            strSQL += "LEFT JOIN Address SA ON SA.ID = C.SenderAddressID " & vbNewLine
            strSQL += "LEFT JOIN Address RA ON RA.ID = C.ReceiverAddressID " & vbNewLine

            ' A postcode ID requires both the postcode and the suburb text to match; otherwise it
            ' is null.
            strSQL += "LEFT JOIN Postcode SPC ON SPC.Postcode = SA.Postcode " & vbNewLine
            strSQL += "   AND SPC.Suburb = SA.Suburb  " & vbNewLine

            strSQL += "LEFT JOIN Postcode RPC ON RPC.Postcode = RA.Postcode " & vbNewLine
            strSQL += "   AND RPC.Suburb = RA.Suburb  " & vbNewLine

            ' Finds the active zone of the manifest's subcontractor that contains the receiver
            ' postcode. A postcode in several active zones yields one row per zone.
            strSQL += "LEFT JOIN  " & vbNewLine
            strSQL += "(SELECT SZ.*,SZL.PostCodeID,SZL.SubcontractorZoneID  " & vbNewLine
            strSQL += "	FROM TMS_SubcontractorZoneLine SZL  " & vbNewLine
            strSQL += "	LEFT JOIN TMS_SubcontractorZone SZ ON SZ.ID = SZL.SubcontractorZoneID  " & vbNewLine
            strSQL += "	WHERE  SZ.Active = 1  " & vbNewLine
            strSQL += ") AS SZL ON SZL.SubcontractorID   = MAN.SubcontractorID AND SZL.PostCodeID  = RPC.ID " & vbNewLine

            ' Supplies CostCalculationMethodPID from the manifest's subcontractor, so it is the
            ' same on every row.
            strSQL += "LEFT JOIN TMS_Subcontractor SUBBIE ON SUBBIE.ID = MAN.SubcontractorID " & vbNewLine

            ' The numeric ID is concatenated directly into the filter.
            strSQL += " WHERE MAN.ID = " & lManifestID & vbNewLine

        Catch ex As Exception
            ' After an error, the string built so far is returned.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL

    End Function


    ''' <summary>
    ''' Same shape for a single consignment, joining the zone and calculation method through the
    ''' consignment's own SubcontractorID and returning no ManifestID column.
    ''' </summary>
    Private Function GetSQLConsignmentsSubcontractorExtras(lConsignmentID As Long) As String

        Dim strSQL As String = String.Empty
        Try
            ' need to extend this to work off a manifest group when a customer requests
            ' a selection of related consignments on the same manifest

            strSQL = "SELECT " & vbNewLine
            strSQL += "   SPC.ID AS SenderPostcodeID " & vbNewLine
            strSQL += "   ,RPC.ID AS ReceiverPostcodeID " & vbNewLine
            strSQL += "   ,SZL.SubcontractorZoneID " & vbNewLine
            strSQL += "   ,C.SubcontractorID " & vbNewLine
            strSQL += "   ,SUBBIE.CostCalculationMethodPID " & vbNewLine
            strSQL += "   ,C.* " & vbNewLine
            strSQL += "   ,CAST(SA.Address AS NVARCHAR(MAX)) +' '+ SA.Suburb +' '+SA.Postcode  AS SenderAddress " & vbNewLine
            strSQL += "   ,CAST(RA.Address AS NVARCHAR(MAX)) +' '+ RA.Suburb +' '+RA.Postcode  AS ReceiverAddress " & vbNewLine

            strSQL += "FROM TMS_Consignment C  " & vbNewLine

            strSQL += "LEFT JOIN Address SA ON SA.ID = C.SenderAddressID " & vbNewLine
            strSQL += "LEFT JOIN Address RA ON RA.ID = C.ReceiverAddressID " & vbNewLine

            strSQL += "LEFT JOIN Postcode SPC ON SPC.Postcode = SA.Postcode " & vbNewLine
            strSQL += "   AND SPC.Suburb = SA.Suburb  " & vbNewLine

            strSQL += "LEFT JOIN Postcode RPC ON RPC.Postcode = RA.Postcode " & vbNewLine
            strSQL += "   AND RPC.Suburb = RA.Suburb  " & vbNewLine

            strSQL += "LEFT JOIN  " & vbNewLine
            strSQL += "(SELECT SZ.*,SZL.PostCodeID,SZL.SubcontractorZoneID  " & vbNewLine
            strSQL += "	FROM TMS_SubcontractorZoneLine SZL  " & vbNewLine
            strSQL += "	LEFT JOIN TMS_SubcontractorZone SZ ON SZ.ID = SZL.SubcontractorZoneID  " & vbNewLine
            strSQL += "	WHERE  SZ.Active = 1  " & vbNewLine
            strSQL += ") AS SZL ON SZL.SubcontractorID   = C.SubcontractorID AND SZL.PostCodeID  = RPC.ID " & vbNewLine

            strSQL += "LEFT JOIN TMS_Subcontractor SUBBIE ON SUBBIE.ID = C.SubcontractorID " & vbNewLine

            ' The consignment ID is concatenated directly into the filter.
            strSQL += " WHERE C.ID = " & lConsignmentID & vbNewLine

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Reads and writes the same field as SaveCostsPerConsignment.
    ''' </summary>
    Public Property Something As Boolean
        Get
            Return _bSaveCosts
        End Get
        Set(value As Boolean)
            _bSaveCosts = value
        End Set
    End Property

    ''' <summary>
    ''' Sales-order overload: one piece-rate lookup for the whole order, a quantity-break amount,
    ''' then a freight charge posted to the order. The on-forwarding output is only zeroed here.
    ''' </summary>
    Public Function CalculateCarrierCost(ByRef typSalesOrder As cls_SalesOrder,
                                         ByRef decContractorDeliveryCost As Decimal,
                                         ByRef decContractorOnforwardingCost As Decimal) _
                                                As TrueFalseErrorType

        ' Holds the search result directly, so it returns True, False or Error exactly as the
        ' search did.
        Dim bFoundPriceValue As TrueFalseErrorType = TrueFalseErrorType.False

        Try


            ' need to get the freight rate linked to the pricing code

            Dim objPricingSearchContractorSpecificProductPricingCode As cls_PricingSearch

            Dim decLineAmount As Decimal

            Dim dtUsedDate As Date

            Dim typPricingCodeVarsContractorSpecificProductPricingCode As clsNewPricingCodeVariables

            Dim bUsingQtyBreaks As Boolean


            Dim typCommodityVariables As New clsCommodityVariables(_typConnection)

            ' Loaded before the null check, so this runs even for a null order.
            typPricingCodeVarsContractorSpecificProductPricingCode = clsPricingCode.GetPricingCodeVars(_lPieceRatePricingCode, _typConnection.chlHandler, _typConnection.prmParameters, False)

            ' These early exits return the function's default value and leave both outputs
            ' untouched.
            If typSalesOrder Is Nothing Then Exit Function

            objPricingSearchContractorSpecificProductPricingCode = typPricingCodeVarsContractorSpecificProductPricingCode.AssignValuesToPricingCode(typSalesOrder, 0)


            dtUsedDate = typSalesOrder.DateEntered

            If typSalesOrder.SubcontractorID = 0 Then Exit Function

            objPricingSearchContractorSpecificProductPricingCode.SearchQuantity = 1

            ' Both outputs are zeroed; no on-forwarding cost is computed in this overload.
            decContractorDeliveryCost = Nothing
            decContractorOnforwardingCost = Nothing

            'Receiver is always the control point when looking up standard contractor prices

            decLineAmount = Nothing

            typPricingCodeVarsContractorSpecificProductPricingCode.SetPricingTableID(enumPricingTableType.TransportContractor, typSalesOrder.SubcontractorID)
            typPricingCodeVarsContractorSpecificProductPricingCode.SetPricingTableID(enumPricingTableType.TransportMode, typSalesOrder.TransportModeID)
            ' The zone comes from the order's own lookup, unlike the consignment path, which reads
            ' it from the manifest query.
            typPricingCodeVarsContractorSpecificProductPricingCode.SetPricingTableID(enumPricingTableType.SubContractorZone, typSalesOrder.GetSubcontractorZone(_typConnection).ID)
            typPricingCodeVarsContractorSpecificProductPricingCode.SetPricingTableID(enumPricingTableType.Debtor, typSalesOrder.CustomerID)


            ' The total weight is the search quantity, so the break is chosen by weight.
            objPricingSearchContractorSpecificProductPricingCode.SearchQuantity = typSalesOrder.GetTotalWeight(_typConnection)

            typPricingCodeVarsContractorSpecificProductPricingCode.AssignToPricingSearch(objPricingSearchContractorSpecificProductPricingCode, dtUsedDate)
            bFoundPriceValue = typPricingCodeVarsContractorSpecificProductPricingCode.SearchPricingValues(objPricingSearchContractorSpecificProductPricingCode, True, True, False)
            If bFoundPriceValue = TrueFalseErrorType.True Then

                Dim eCalculationMethod As ePricingCalculationMethod = typPricingCodeVarsContractorSpecificProductPricingCode.GetFeedBackEnum(enumPricingTableType.CalculationMethod)
                ' A method of 0 (Nothing) is treated as item based.
                If eCalculationMethod = Nothing Then eCalculationMethod = ePricingCalculationMethod.ItemBased

                ' Item-based and unlisted methods keep the weight quantity. CubicBased switches to
                ' volume, and since the search has already run, that change only affects the break
                ' scan below.
                Select Case eCalculationMethod
                    Case ePricingCalculationMethod.WeightBased
                        decLineAmount = Nothing   'for now, we will add weigth based later, 
                        objPricingSearchContractorSpecificProductPricingCode.SearchQuantity = typSalesOrder.GetTotalWeight(_typConnection)
                    Case ePricingCalculationMethod.CubicBased
                        decLineAmount = Nothing   'for now
                        objPricingSearchContractorSpecificProductPricingCode.SearchQuantity = typSalesOrder.GetTotalVolume(_typConnection)
                End Select

                ' Takes the first break with QtyFrom ≤ quantity < QtyTo. For example, 250 in a
                ' 200–500 break with FixedValue 10 and ValuePerUnit 0.2 gives 10 + 50 = 60, while
                ' 500 falls to the next break. If no break matches, the amount stays 0.
                For Each oQtyBreak In objPricingSearchContractorSpecificProductPricingCode.QtyBreaks.ToList
                    If oQtyBreak.QtyFrom <= objPricingSearchContractorSpecificProductPricingCode.SearchQuantity And objPricingSearchContractorSpecificProductPricingCode.SearchQuantity < oQtyBreak.QtyTo Then
                        decLineAmount = oQtyBreak.FixedValue + (objPricingSearchContractorSpecificProductPricingCode.SearchQuantity * oQtyBreak.ValuePerUnit)
                        Exit For
                    End If

                Next
                ' Set whenever a price was found, even if no break matched.
                bUsingQtyBreaks = True

            End If

            ' The amount is added to the freshly zeroed total, so the output equals this order's
            ' amount.
            decContractorDeliveryCost = decContractorDeliveryCost + decLineAmount    ' we need to take a % of this

            ' The charge is posted only when the constructor found a freight extra-charge ID.
            If _lSalesOrderFreightChargeID > 0 Then
                ' for debugging the costs
                clsTransportCostingCommon.AddChargeToSalesOrder(typSalesOrder, _lSalesOrderFreightChargeID, bUsingQtyBreaks, decContractorDeliveryCost, _typConnection)
            Else
                ' The delivery cost has already been written to the ByRef output even though Error
                ' is returned.
                Return TrueFalseErrorType.Error
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            ' Returns Error after logging; outputs hold whatever had been set before the
            ' exception.
            Return TrueFalseErrorType.Error
        End Try

        ' Only reached when the charge was posted, so this returns the search outcome.
        Return bFoundPriceValue
    End Function

End Class
End Namespace
