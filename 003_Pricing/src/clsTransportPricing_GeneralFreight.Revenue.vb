' Builds the revenue lines for a general freight consignment from its priced consignment lines.
' GetConsignmentRevenueList either keeps manually adjusted revenue lines or starts from one blank
' line per revenue type, built by CreateAllRevenueLines with the database IDs of existing rows
' carried over. It then turns each consignment line into a revenue line with
' GetConsignmentRevenue, which uses the type, depot and classification helpers. Each line's amount
' is added into the blank line of the same type. Every method sends exceptions to the connection's
' error handler and returns an empty list, blank object or zero.
Imports DBConnector
Imports DBStructure
Imports Pricing.Enums
Imports Pricing.clsShared
Imports Pricing.clsPricingUtil
Imports ManageParameters
Imports System.Windows.Forms


Namespace Pricing

    Partial Public Class clsTransportPricing_GeneralFreight
        Implements IConsignmentPricingInterface



        ''' <summary>
        ''' dicResults maps each pricing code key to the consignment lines priced under it. The key
        ''' is looked up as a PRICING_CODE code to get its ID, and the lines' LineTotal values
        ''' become revenue amounts. The result is ordered by revenue type number.
        ''' </summary>
        Private Function GetConsignmentRevenueList(ByVal typConsignment As cls_TMS_Consignment, dicResults As Dictionary(Of Long, List(Of cls_TMS_ConsignmentLine))) As List(Of cls_TMS_ConsignmentRevenue)

            Dim arrRevenue As New List(Of cls_TMS_ConsignmentRevenue)
            Try

                ' Because all three conditions must hold, the manual check is skipped when
                ' messages are suppressed, and manual lines are then rebuilt without asking.
                If typConsignment.RevenueManuallyAdjusted = YesNoType.Yes And typConsignment.RevenueLines.Count > 0 And _typConnection.chlHandler.SuppressMessages = False Then
                    Dim decTotalAmount = CDec(typConsignment.RevenueLines.Sum(Function(x) x.Amount))

                    'Check that the SubTotal is equal to the manually added revenue values
                    Dim decSubTotal = typConsignment.SubTotal + CDec(typConsignment.ExtraChargeLines.Where(Function(x) x._ChargeCode <> "FUEL LEVY" And x._ChargeCode <> "FL").Sum(Function(x) x.Total))

                    ' Manual lines are kept when their sum matches the subtotal plus non-fuel-levy
                    ' extra charges, or when the subtotal did not change during calculation.
                    ' Example: a SubTotal of 100 with extra charges of 20 (other) and 5 (FL) gives
                    ' 120, so manual lines summing to 120 are returned unchanged.
                    If decTotalAmount = decSubTotal Or typConsignment._SubTotalBeforeCalc = typConsignment.SubTotal Then
                        Return typConsignment.RevenueLines
                    Else
                        ' Asks the user a yes/no question through the message handler. Yes falls
                        ' through and rebuilds the lines from the pricing results.
                        Dim intResponse As MsgBoxResult = CType(_typConnection.chlHandler.MLMsg_Handler("clsTransportPricing_GeneralFreight_3", MsgBoxStyle.Question + MsgBoxStyle.YesNo), MsgBoxResult)

                        If intResponse = MsgBoxResult.No Then
                            ' Declining keeps the manual lines but marks revenue as incomplete on
                            ' the consignment.
                            typConsignment.RevenueIncompleteFlag = YesNoType.Yes
                            Return typConsignment.RevenueLines
                        End If
                    End If

                End If

                ' Starts from one zero-amount line per revenue type, so every type is always
                ' present in the result even if no consignment line maps to it.
                arrRevenue = CreateAllRevenueLines(typConsignment.ID, _typConnection)

                For Each key As Long In dicResults.Keys

                    Dim lPricingCodeID = 0L

                    ' Converts the pricing code key, as a string code, into the PRICING_CODE
                    ' parameter ID that GetConsignmentRevenue expects.
                    lPricingCodeID = Convert.ToInt64(clsParamVar.GetNumericValue(_typConnection, "PRICING_CODE", ReturnTypes.Code, key.ToString, ReturnTypes.ID, False, False))


                    'Process revenue using line totals (NOT from rated results)
                    For Each cnLine In dicResults(key)

                        Dim decAmount As Decimal = cnLine.LineTotal

                        ' Pricing codes other than pickup, line haul or delivery fee give a blank
                        ' revenue object, which usually matches no baseline line and is then
                        ' ignored.
                        Dim typConsignmentRevenue = GetConsignmentRevenue(typConsignment, lPricingCodeID, decAmount)

                        'Try and find an existing revenue line...
                        Dim typRev = arrRevenue.Where(Function(x) x.LineTypeID = typConsignmentRevenue.LineTypeID).FirstOrDefault

                        ' The new line replaces the baseline line of the same type. It keeps that
                        ' line's database ID and adds its running amount. Example: two line haul
                        ' lines of 50 and 30 turn the baseline 0 into 50 and then 80. Depot,
                        ' classification and date come from the last line that was matched.
                        If typRev IsNot Nothing Then

                            typConsignmentRevenue.ID = typRev.ID
                            typConsignmentRevenue.Amount += typRev.Amount

                            arrRevenue.Remove(typRev)
                            arrRevenue.Add(typConsignmentRevenue)

                        End If

                    Next


                Next

                ' Sorting by the type number restores a stable order after the remove/add steps
                ' have moved replaced lines to the end.
                arrRevenue = arrRevenue.OrderBy(Function(x) x._LineTypeEnum).ToList
                Return arrRevenue

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                ' Any failure discards partial work and returns an empty list.
                Return New List(Of cls_TMS_ConsignmentRevenue)
            End Try


        End Function

        ''' <summary>
        ''' Creates one line for each revenue type numbered 1 to 3 in the REVENUE_TYPE parameter's
        ''' NumField1. Each line reuses the ID of an existing database row of the same type, so
        ''' saving updates that row instead of inserting a duplicate.
        ''' </summary>
        Private Function CreateAllRevenueLines(lConsignmentID As Long, typConnection As clsConnectionVars) As List(Of cls_TMS_ConsignmentRevenue)

            Dim arrRevenue As New List(Of cls_TMS_ConsignmentRevenue)

            Try

                Dim arrExistingRevenue = clsConsignmentRevenue.GetTMS_ConsignmentRevenueList_AllInfo($"WHERE ConsignmentID = {lConsignmentID}", typConnection)

                For i = 1 To 3

                    Dim typConsignmentRevenue As New cls_TMS_ConsignmentRevenue
                    With typConsignmentRevenue

                        ' When no existing row has this type, FirstOrDefault leaves the ID at its
                        ' type's default value.
                        .ID = arrExistingRevenue.Where(Function(x) x._LineTypeEnum = i).Select(Function(x) x.ID).FirstOrDefault

                        .ConsignmentID = lConsignmentID

                        ' The loop counter is used as the NumField1 value to find the matching
                        ' REVENUE_TYPE ID and description.
                        .LineTypeID = CLng(clsParamVar.GetValue(_typConnection, "REVENUE_TYPE", ReturnTypes.NumField1, i, ReturnTypes.ID, False, False))
                        ._LineTypeEnum = i
                        ._LineTypeDesc = clsParamVar.GetValue(_typConnection, "REVENUE_TYPE", ReturnTypes.NumField1, i, ReturnTypes.Description, False, False)

                        .DepotID = 0
                        ._DepotDesc = ""

                        .RevenueClassificationID = 0
                        ._RevenueClassificationDesc = ""

                        .Amount = 0

                        ' Today is only a placeholder. A baseline line replaced in
                        ' GetConsignmentRevenueList takes its date from the consignment instead.
                        .RevenueDate = Today

                    End With

                    arrRevenue.Add(typConsignmentRevenue)

                Next


            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                ' An empty list here means GetConsignmentRevenueList finds no baseline lines to
                ' match, so it also returns an empty list.
                Return New List(Of cls_TMS_ConsignmentRevenue)
            End Try

            Return arrRevenue

        End Function

        ''' <summary>
        ''' Fills a revenue line only for the pickup fee, line haul and delivery fee internal codes.
        ''' Any other code returns the freshly constructed object unchanged.
        ''' </summary>
        Private Function GetConsignmentRevenue(ByVal typConsignment As cls_TMS_Consignment, lInternalPricingCodeID As Long, decAmount As Decimal) As cls_TMS_ConsignmentRevenue

            Dim typConsignmentRevenue As New cls_TMS_ConsignmentRevenue

            Try

                ' Reads the INTERNAL_PRICING_CODE parameter row by ID and converts its NumField1
                ' value to the enum.
                Dim eInternalPricingCode = CType(clsParamVar.GetEnum(_typConnection, "INTERNAL_PRICING_CODE", lInternalPricingCodeID, ReturnTypes.NumField1, False), enumInternalPricingCode)

                Select Case eInternalPricingCode

                    Case enumInternalPricingCode.Transport_Con_PickupFee, enumInternalPricingCode.Transport_Con_LineHaul, enumInternalPricingCode.Transport_Con_DeliveryFee

                        With typConsignmentRevenue

                            .ConsignmentID = typConsignment.ID

                            .LineTypeID = GetConsignmentRevenueTypeID(eInternalPricingCode)
                            ' The type number is read back from the looked-up type ID. It must
                            ' match the loop number used in CreateAllRevenueLines for sorting and
                            ' labels to agree.
                            ._LineTypeEnum = CLng(clsParamVar.GetValue(_typConnection, "REVENUE_TYPE", ReturnTypes.ID, .LineTypeID, ReturnTypes.NumField1, False, False))
                            ._LineTypeDesc = clsParamVar.GetValue(_typConnection, "REVENUE_TYPE", ReturnTypes.ID, .LineTypeID, ReturnTypes.Description, False, False)

                            .DepotID = GetConsignmentRevenueDepotID(typConsignment, eInternalPricingCode)
                            ' The depot name is looked up even when DepotID is 0.
                            ._DepotDesc = clsTMS_Depot.GetTMS_Depot(.DepotID, _typConnection, True).Name

                            .RevenueClassificationID = GetConsignmentRevenueClassificationID(typConsignment, eInternalPricingCode)
                            ._RevenueClassificationDesc = clsParamVar.GetValue(_typConnection, "REVENUE_CLASSIFICATION", ReturnTypes.ID, .RevenueClassificationID, ReturnTypes.Description, False, False)

                            .Amount = decAmount

                            ' Delivery fee revenue is dated on the delivery date. Pickup fee and
                            ' line haul revenue are dated on the pickup date.
                            .RevenueDate = If(eInternalPricingCode = enumInternalPricingCode.Transport_Con_DeliveryFee, typConsignment.DeliveryDate, typConsignment.PickupDate)

                        End With

                End Select


            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                Return New cls_TMS_ConsignmentRevenue
            End Try

            Return typConsignmentRevenue

        End Function

        ''' <summary>
        ''' Line haul is always classed as interstate. Pickup and delivery fees are classed by the
        ''' metro flag of the sender or receiver area: regional when that area is not metro, local
        ''' otherwise. Any other code stays Unknown. The enum's number is then mapped to a
        ''' REVENUE_CLASSIFICATION ID through NumField1.
        ''' </summary>
        Private Function GetConsignmentRevenueClassificationID(ByVal typConsignment As cls_TMS_Consignment, eInternalPricingCode As enumInternalPricingCode) As Long

            Try

                Dim eRevenueClassification As enumRevenueClassification = enumRevenueClassification.Unknown

                Select Case eInternalPricingCode

                    Case enumInternalPricingCode.Transport_Con_LineHaul

                        eRevenueClassification = enumRevenueClassification.Interstate

                    Case enumInternalPricingCode.Transport_Con_PickupFee

                        Dim typPickupArea = clsPickupDeliveryArea.GetPickupDeliveryArea(typConsignment.SenderAreaID, _typConnection)

                        If typPickupArea.MetroLocationFlag = False Then
                            eRevenueClassification = enumRevenueClassification.Regional
                        Else
                            eRevenueClassification = enumRevenueClassification.Local
                        End If

                    Case enumInternalPricingCode.Transport_Con_DeliveryFee

                        Dim typDeliveryArea = clsPickupDeliveryArea.GetPickupDeliveryArea(typConsignment.ReceiverAreaID, _typConnection)

                        If typDeliveryArea.MetroLocationFlag = False Then
                            eRevenueClassification = enumRevenueClassification.Regional
                        Else
                            eRevenueClassification = enumRevenueClassification.Local
                        End If


                End Select

                Dim lRevenueClassification = Convert.ToInt64(clsParamVar.GetNumericValue(_typConnection, "REVENUE_CLASSIFICATION", ReturnTypes.NumField1, CStr(eRevenueClassification), ReturnTypes.ID, False, False))
                Return lRevenueClassification


            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                Return 0
            End Try

        End Function

        ''' <summary>
        ''' Pickup fee and line haul revenue belong to the pickup depot, and delivery fee revenue to
        ''' the delivery depot. Other codes give depot 0.
        ''' </summary>
        Private Function GetConsignmentRevenueDepotID(ByVal typConsignment As cls_TMS_Consignment, eInternalPricingCode As enumInternalPricingCode) As Long

            Dim lDepotID As Long = 0

            Try

                Select Case eInternalPricingCode

                    Case enumInternalPricingCode.Transport_Con_PickupFee, enumInternalPricingCode.Transport_Con_LineHaul
                        lDepotID = typConsignment.PickupDepotID
                    Case enumInternalPricingCode.Transport_Con_DeliveryFee
                        lDepotID = typConsignment.DeliveryDepotID


                End Select

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                Return 0
            End Try

            Return lDepotID

        End Function

        ''' <summary>
        ''' Maps each of the three transport internal codes to the REVENUE_TYPE ID whose NumField1
        ''' equals the matching revenue type number. Other codes return 0.
        ''' </summary>
        Private Function GetConsignmentRevenueTypeID(eInternalPricingCode As enumInternalPricingCode) As Long

            Dim lRevenueType As Long = 0

            Try

                Select Case eInternalPricingCode

                    Case enumInternalPricingCode.Transport_Con_PickupFee
                        lRevenueType = Convert.ToInt64(clsParamVar.GetNumericValue(_typConnection, "REVENUE_TYPE", ReturnTypes.NumField1, CStr(enumRevenueType.Pickup), ReturnTypes.ID, False, False))
                    Case enumInternalPricingCode.Transport_Con_DeliveryFee
                        lRevenueType = Convert.ToInt64(clsParamVar.GetNumericValue(_typConnection, "REVENUE_TYPE", ReturnTypes.NumField1, CStr(enumRevenueType.Delivery), ReturnTypes.ID, False, False))
                    Case enumInternalPricingCode.Transport_Con_LineHaul
                        lRevenueType = Convert.ToInt64(clsParamVar.GetNumericValue(_typConnection, "REVENUE_TYPE", ReturnTypes.NumField1, CStr(enumRevenueType.LineHaul), ReturnTypes.ID, False, False))

                End Select


            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                Return 0
            End Try

            Return lRevenueType

        End Function


        Public Class cls_Dimension
            Public Description As String
            Public Value As Double
        End Class


        Public Overridable Function Calculate(ByRef typSalesOrder As cls_SalesOrder) As Boolean Implements IConsignmentPricingInterface.Calculate

            Dim blnSuccess As Boolean = False

            Return blnSuccess

        End Function


    End Class


End Namespace
