' Works out a consignment's onforwarding and preforwarding costs. For each leg it builds a pricing
' search, asks a shared Pricing.Transport_Costing for the rate, and writes the result back into
' the consignment's cost record. The result is quantity times the variable rate, raised to the
' minimum value when it falls below it. The chargeable quantity is the larger of the actual weight
' and the leg's cubic weight. The costing object is created on the first call and reused by every
' later call.
Option Explicit On

Imports DBStructure.clsConnectionVars
Imports DBConnector.TrueFalseErrorType
Imports CentralHandlerLibrary.Handler
Imports System.Reflection
Imports DBConnector.YesNoType
Imports Pricing

Class clsConsignmentCosting

    ''' <summary>
    ''' This is shared across all calls and instances. It is built from the connection passed on the
    ''' first call, and later connections do not replace it.
    ''' </summary>
    Private Shared typCost As Transport_Costing
    Private Shared lPricingCodeID

#Region "Class Functions"

    ''' <summary>
    ''' Fills OnforwardCost and PreForwardCost on the passed consignment, skipping each one flagged
    ''' as overridden. A failed rate lookup sets that cost to 0, and exceptions go to the handler and
    ''' return False.
    ''' </summary>
    Friend Shared Function GetOnforwardingCost(ByRef typConsignment As DBStructure.cls_TMS_Consignment,
                                               ByVal decTotalWeight As Decimal,
                                               ByVal decCubicWeight_Preforwarding As Decimal,
                                               ByVal decCubicWeight_Onforwarding As Decimal,
                                               ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        ' Nothing for a Boolean is False, so the function returns False unless both legs finish
        ' without an exception.
        Dim blnReturn As Boolean = Nothing

        Try
            ' The costing object is created only once, so a later call with a different
            ' typConnection still prices through the first connection's object.
            If IsNothing(typCost) Then
                typCost = New Pricing.Transport_Costing(typConnection)
            End If

            Dim typSearch As cls_PricingSearch
            ' A cost flagged as overridden is left exactly as it is; only non-overridden costs are
            ' recalculated.
            If typConsignment.ConsignmentCosts.OverrideOnforwardCost = DBConnector.YesNoType.No Then
                typSearch = New cls_PricingSearch
                With typSearch
                    ' The onforwarding rate is looked up by onforwarder, transport mode, freight
                    ' type, receiver area and the weight unit of measure.
                    .PricingCodeID = typCost.OnforwardingCostID
                    .PricingTableID_1 = typConsignment.Forwarding_OnforwarderID
                    .PricingTableID_2 = typConsignment.TransportModeID
                    .PricingTableID_3 = typConsignment.FreightTypeID
                    .PricingTableID_4 = typConsignment.ReceiverAreaID
                    .PricingTableID_5 = DBStructure.clsUnitOfMeasure_Cached.
                        GetClass(DBStructure.eUOMType.Weight, typConnection).ID

                    ' A cubic weight of 0 falls back to the actual weight; otherwise the larger
                    ' figure is charged. Example: weight 120 and cubic 150 gives 150, while weight
                    ' 120 and cubic 90 gives 120.
                    If decCubicWeight_Onforwarding = 0 Then
                        .SearchQuantity = decTotalWeight
                    ElseIf decCubicWeight_Onforwarding > decTotalWeight Then
                        .SearchQuantity = decCubicWeight_Onforwarding
                    Else
                        .SearchQuantity = decTotalWeight
                    End If
                    ' Rebuilding the date from year, month and day drops any time of day, so the
                    ' rate search matches on the calendar date alone.
                    .SearchDate = New Date(typConsignment.Consignment_Date.Year,
                                           typConsignment.Consignment_Date.Month,
                                           typConsignment.Consignment_Date.Day)
                End With

                With typConsignment.ConsignmentCosts
                    ' A True result means the lookup filled VariableValue and MinimumValue on
                    ' typSearch. Example: quantity 150 at rate 0.8 gives 120, but a minimum of 140
                    ' raises the cost to 140. A False or Error result sets the cost to 0.
                    If typCost.GetOnforwardingCost(typSearch) = DBConnector.TrueFalseErrorType.True Then
                        .OnforwardCost = typSearch.SearchQuantity * typSearch.VariableValue
                        If .OnforwardCost < typSearch.MinimumValue Then
                            .OnforwardCost = typSearch.MinimumValue
                        End If
                    Else
                        typConsignment.ConsignmentCosts.OnforwardCost = 0
                    End If
                End With
            End If

            If typConsignment.ConsignmentCosts.OverridePreforwardCost = DBConnector.YesNoType.No Then
                typSearch = New cls_PricingSearch
                With typSearch
                    ' This leg uses the same pricing code as onforwarding. It differs only in
                    ' taking the preforwarder and the sender area as table keys 1 and 4.
                    .PricingCodeID = typCost.OnforwardingCostID
                    .PricingTableID_1 = typConsignment.Forwarding_PreforwarderID
                    .PricingTableID_2 = typConsignment.TransportModeID
                    .PricingTableID_3 = typConsignment.FreightTypeID
                    .PricingTableID_4 = typConsignment.SenderAreaID
                    .PricingTableID_5 = DBStructure.clsUnitOfMeasure_Cached.
                        GetClass(DBStructure.eUOMType.Weight, typConnection).ID

                    ' The same chargeable-quantity rule applies, using the preforwarding cubic
                    ' weight.
                    If decCubicWeight_Preforwarding = 0 Then
                        .SearchQuantity = decTotalWeight
                    ElseIf decCubicWeight_Preforwarding > decTotalWeight Then
                        .SearchQuantity = decCubicWeight_Preforwarding
                    Else
                        .SearchQuantity = decTotalWeight
                    End If
                    .SearchDate = New Date(typConsignment.Consignment_Date.Year,
                                           typConsignment.Consignment_Date.Month,
                                           typConsignment.Consignment_Date.Day)
                End With

                With typConsignment.ConsignmentCosts
                    If typCost.GetOnforwardingCost(typSearch) = DBConnector.TrueFalseErrorType.True Then
                        .PreForwardCost = typSearch.SearchQuantity * typSearch.VariableValue
                        If .PreForwardCost < typSearch.MinimumValue Then
                            .PreForwardCost = typSearch.MinimumValue
                        End If
                    Else
                        typConsignment.ConsignmentCosts.PreForwardCost = 0
                    End If
                End With
            End If
            ' When both costs are overridden, this is still reached and the function returns True
            ' without changing any cost.
            blnReturn = True
        Catch ex As Exception
            ' If the exception comes from the preforwarding leg, an onforwarding cost already
            ' written stays on the consignment, and the function returns False.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

#End Region

End Class
