' Calculates a consignment's onforwarding and preforwarding transport costs from pricing-table
' lookups and writes them onto the consignment, and declares plain data holders for calculation
' totals and per-line charge details. GetOnforwardingCost runs two independent blocks, each
' skipped when that cost is overridden. Each block builds a pricing search from consignment IDs, a
' chargeable quantity and the consignment date, and passes it to a shared Transport_Costing
' instance. It then turns the returned rate and minimum into a cost.
Imports DBConnector

Public Class clsConsignmentCosting
    ''' <summary>
    ''' Created on the first call using that call's connection, then reused by every later call,
    ''' even when a different connection is passed.
    ''' </summary>
    Private Shared typCost As Pricing.Transport_Costing
    Private Shared lPricingCodeID As Object


    ''' <summary>
    ''' Writes OnforwardCost and PreForwardCost into the consignment's ConsignmentCosts. A cost
    ''' flagged as overridden is left exactly as it was. False only when an exception was handled.
    ''' </summary>
    Public Shared Function GetOnforwardingCost(ByRef typConsignment As DBStructure.cls_TMS_Consignment, _
                                               ByVal decTotalWeight As Decimal, _
                                               ByVal decCubicWeight_Preforwarding As Decimal, _
                                               ByVal decCubicWeight_Onforwarding As Decimal, _
                                              ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Try
            If IsNothing(typCost) Then
                typCost = New Pricing.Transport_Costing(typConnection)
            End If

            Dim typPricing As Pricing.cls_PricingSearch

            If typConsignment.ConsignmentCosts.OverrideOnforwardCost = YesNoType.No Then
                typPricing = New Pricing.cls_PricingSearch()
                With typPricing
                    .PricingCodeID = typCost.OnforwardingCostID
                    ' The lookup key is the onforwarder, transport mode, freight type, receiver
                    ' area and the cached weight unit-of-measure ID.
                    .PricingTableID_1 = typConsignment.Forwarding_OnforwarderID
                    .PricingTableID_2 = typConsignment.TransportModeID
                    .PricingTableID_3 = typConsignment.FreightTypeID
                    .PricingTableID_4 = typConsignment.ReceiverAreaID
                    .PricingTableID_5 = DBStructure.clsUnitOfMeasure_Cached.GetClass(DBStructure.eUOMType.Weight, typConnection).ID

                    ' The chargeable quantity is the larger of actual and cubic weight, and a
                    ' cubic weight of zero means actual weight, e.g. weight 120 with cubic 150
                    ' searches on 150, while cubic 0 or 90 searches on 120.
                    If decCubicWeight_Onforwarding = 0.0 Then
                        .SearchQuantity = decTotalWeight
                    Else
                        If decCubicWeight_Onforwarding > decTotalWeight Then
                            .SearchQuantity = decCubicWeight_Onforwarding
                        Else
                            .SearchQuantity = decTotalWeight
                        End If
                    End If
                    ' Rebuilding the date from year, month and day drops any time of day, so the
                    ' search is by calendar date only.
                    .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                End With

                With typConsignment.ConsignmentCosts
                    ' The rate and minimum are read back from the same search object after the
                    ' lookup.
                    If typCost.GetOnforwardingCost(typPricing) = TrueFalseErrorType.True Then

                        ' Quantity times rate, floored at the minimum, e.g. 150 × 0.40 = 60 is
                        ' raised to 75 when MinimumValue is 75.
                        .OnforwardCost = typPricing.SearchQuantity * typPricing.VariableValue
                        If .OnforwardCost < typPricing.MinimumValue Then
                            .OnforwardCost = typPricing.MinimumValue
                        End If
                    Else
                        ' Any lookup result other than True, including an error result, leaves a
                        ' zero cost rather than the previous value.
                        typConsignment.ConsignmentCosts.OnforwardCost = 0.0
                    End If
                End With
            End If


            ' Mirrors the onforwarding block, but keys on the preforwarder and sender area and
            ' uses the preforwarding cubic weight; it still passes OnforwardingCostID and calls
            ' GetOnforwardingCost.
            If typConsignment.ConsignmentCosts.OverridePreforwardCost = YesNoType.No Then
                typPricing = New Pricing.cls_PricingSearch()
                With typPricing
                    .PricingCodeID = typCost.OnforwardingCostID
                    .PricingTableID_1 = typConsignment.Forwarding_PreforwarderID
                    .PricingTableID_2 = typConsignment.TransportModeID
                    .PricingTableID_3 = typConsignment.FreightTypeID
                    .PricingTableID_4 = typConsignment.SenderAreaID
                    .PricingTableID_5 = DBStructure.clsUnitOfMeasure_Cached.GetClass(DBStructure.eUOMType.Weight, typConnection).ID

                    If decCubicWeight_Preforwarding = 0.0 Then
                        .SearchQuantity = decTotalWeight
                    Else
                        If decCubicWeight_Preforwarding > decTotalWeight Then
                            .SearchQuantity = decCubicWeight_Preforwarding
                        Else
                            .SearchQuantity = decTotalWeight
                        End If
                    End If
                    .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                End With

                With typConsignment.ConsignmentCosts
                    If typCost.GetOnforwardingCost(typPricing) = TrueFalseErrorType.True Then

                        .PreForwardCost = typPricing.SearchQuantity * typPricing.VariableValue
                        If .PreForwardCost < typPricing.MinimumValue Then
                            .PreForwardCost = typPricing.MinimumValue
                        End If
                    Else
                        typConsignment.ConsignmentCosts.PreForwardCost = 0.0
                    End If
                End With
            End If
            ' Reached only when neither block threw; both override flags set to Yes still return
            ' True with no costs changed.
            Return True
        Catch ex As Exception
            ' After the error is reported, the function ends without a Return and so yields the
            ' default False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class

''' <summary>
''' Decimal totals, each starting at zero, paired as weight and cubic for overall, commodity,
''' onforwarding and dangerous goods, plus overlength and commodity-price sums.
''' </summary>
Public Class cls_CalculationVariables
    Public TotalWeight As Decimal = 0D
    Public TotalCubic As Decimal = 0D
    Public TotalWeight_Commodity As Decimal = 0D
    Public TotalCubic_Commodity As Decimal = 0D
    Public TotalWeight_Onforwarding As Decimal = 0D
    Public TotalCubic_Onforwarding As Decimal = 0D
    Public TotalOverlengthItems As Decimal = 0D
    Public TotalOverlengthCharges As Decimal = 0D
    Public TotalDangerousGoodsWeight As Decimal = 0D
    Public TotalDangerousGoodsCubic As Decimal = 0D
    Public TotalCommodityPrice_LineHaul As Decimal = 0D
    Public TotalCommodityPrice_Onforwarding As Decimal = 0D
End Class

Public Class cls_ConsignmentLineChargeDetail

    Public ChargeMethodID As Long
    Public ChargeRate As Decimal
    Public ChargeFixedAmt As Decimal
    Public MinChargeAmt As Decimal
    Public TaxID As Long

    ''' <summary>
    ''' Defaults to False, so a new detail charges by actual weight unless this is set.
    ''' </summary>
    Public _ChargingByCubicWeight As Boolean = False
    Public _CubicUnit As Decimal
    ''' <summary>
    ''' Each instance gets its own empty dictionary, so commodity details are never shared between
    ''' line charge details.
    ''' </summary>
    Public _CommodityDetail As New Dictionary(Of Integer, cls_ConsignmentLineCommodityChargeDetail)
End Class

Public Class cls_ConsignmentLineCommodityChargeDetail
    Public ChargeRate As Decimal
    Public ChargeFixedAmt As Decimal
    Public MinChargeAmt As Decimal
    Public ChargeQty As Decimal
    Public LineTotal As Decimal
End Class
