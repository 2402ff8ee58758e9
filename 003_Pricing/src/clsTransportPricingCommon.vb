Imports DBStructure
Imports DBConnector
Imports ManageParameters

Namespace Pricing
''' <summary>
''' Steps shared by the transport pricing engines (general freight, value added cost, fuel delivery)
''' and the pricing code variables: calculation descriptions, range look-ups, debtor rules, the
''' consignment extra charge lines and the fuel levy. All members are Shared; errors go to Err_Handler.
''' </summary>
Public Class clsTransportPricingCommon

    ''' <summary>What GetPreviousProductValue adds up over the earlier lines of a commodity.</summary>
    Public Enum eGetPreviousType
        QtyAmount = 1
        PriceAmount = 2
    End Enum

    Private Shared _lstLoggedErrors As New List(Of String)

#Region "Descriptions"
    ''' <summary>
    ''' Clears every calculation description of the consignment and its lines before a new run.
    ''' </summary>
    Public Shared Sub InitialisePricingDescriptions(ByRef typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars)
        Try
            typConsignment.ConsignmentCalcDescription.Clear()
            typConsignment.ExtraChargeCalcDescription.Clear()
            For iLine As Integer = 0 To typConsignment.ConsignmentLines.Length - 1
                typConsignment.ConsignmentLines(iLine).CalcDescription.Clear()
                typConsignment.ConsignmentLines(iLine).CommodityDetailDesc.Clear()
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the description of one line with its number and commodity.
    ''' </summary>
    Public Shared Sub InitialisePricingLineDescriptions(ByRef typConsignment As cls_TMS_Consignment, ByVal iLine As Integer, ByVal typCommodityVar As clsCommodityVariables, ByVal typConnection As clsConnectionVars)
        Try
            With typConsignment.ConsignmentLines(iLine)
                .CalcDescription.Clear()
                .CommodityDetailDesc.Clear()
                .CalcDescription.AppendLine(String.Format("Line {0}: {1} {2}", iLine + 1,
                                                          typCommodityVar.GetCommodity(.CommodityID, ReturnTypes.Code),
                                                          typCommodityVar.GetCommodity(.CommodityID, ReturnTypes.Description)))
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Writes into the line's description whether its cubic weight (cubic x conversion) or its dead
    ''' weight is charged. Example: 0.2 m3 x 250 = 50 Kg.
    ''' </summary>
    Public Shared Sub DescribeCubicConversion(ByVal bChargingCubic As Boolean, ByRef typLine As cls_TMS_ConsignmentLine, ByVal decCubicConversion As Decimal,
                                              ByVal decCubic As Decimal, ByVal decChargedWeight As Decimal, ByVal sCubicUOM As String, ByVal typConnection As clsConnectionVars)
        Try
            Dim sCubicWeight As String = String.Format("{0} m3 x {1} = {2}", FormatNumber(decCubic, 3), FormatNumber(decCubicConversion, 2), FormatNumber(decCubic * decCubicConversion, 2))
            If bChargingCubic Then
                typLine.CalcDescription.AppendLine(String.Format("Cubic weight {0} {1} charged ({2})", FormatNumber(decChargedWeight, 2), sCubicUOM, sCubicWeight))
            Else
                typLine.CalcDescription.AppendLine(String.Format("Dead weight {0} {1} charged (cubic {2})", FormatNumber(decChargedWeight, 2), sCubicUOM, sCubicWeight))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Puts the route the consignment was priced on (sender area and zone to receiver area and zone)
    ''' at the top of its description; with several main codes the code is named as well.
    ''' </summary>
    Public Shared Sub InsertSummaryGeographyDescription(ByRef typConsignment As cls_TMS_Consignment, ByVal typPricingCode As clsNewPricingCodeVariables, ByVal typConnection As clsConnectionVars, ByVal bNameCode As Boolean)
        Try
            With typConsignment
                Dim sSummary As String = String.Format("From {0} ({1}) to {2} ({3})", ._SenderAreaDescription, ._FromDeliveryZoneDesc, ._ReceiverAreaDescription, ._ToDeliveryZoneDesc)
                If ._ChargeZoneCode <> "" Then sSummary &= ", charge zone " & ._ChargeZoneCode
                If bNameCode Then sSummary = typPricingCode.DescribePricingCode & ": " & sSummary
                .ConsignmentCalcDescription.Insert(0, sSummary & vbNewLine)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Explains a failed search (the criteria it used) in the consignment description and adds the
    ''' message to sErrorMessage once.
    ''' </summary>
    Public Shared Sub SetConsignmentSearchFailedMessages(ByVal typConnection As clsConnectionVars, ByVal typPricingCode As clsNewPricingCodeVariables, ByRef typConsignment As cls_TMS_Consignment,
                                                         ByRef typPricingSearch As cls_PricingSearch, ByRef sErrorMessage As String)
        Try
            Dim sMessage As String = String.Format("No price found in {0} for {1}", typPricingCode.DescribePricingCode, typPricingCode.ExplainSearchFailure(typConsignment, typPricingSearch))
            typConsignment.ConsignmentCalcDescription.AppendLine("* " & sMessage)
            If InStr(sErrorMessage, sMessage) = 0 Then sErrorMessage &= sMessage & vbNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Logs a warning (without a message box) the first time it is raised in this session.
    ''' </summary>
    Public Shared Sub LogErrorOnce(ByVal sSource As String, ByVal sMessage As String, ByVal typConnection As clsConnectionVars)
        SyncLock _lstLoggedErrors
            If _lstLoggedErrors.Contains(sSource & "|" & sMessage) Then Exit Sub
            _lstLoggedErrors.Add(sSource & "|" & sMessage)
        End SyncLock
        typConnection.chlHandler.LogError(sSource, sMessage)
    End Sub
#End Region

#Region "Consignment rules and look-ups"
    ''' <summary>
    ''' Reads the debtor's consignment pricing method (CON_OVERALL_PRICING_METHOD: NumField1 the
    ''' overall method, NumField2 the basic charge method) and describes it.
    ''' </summary>
    Public Shared Sub DetermineDebtorBasedRules(ByRef typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars, ByRef sDescription As String,
                                                ByRef eOverallMethod As enumConOverallPricingMethod, ByRef eBasicChargeMethod As enumWeightBasicChargeMethod,
                                                Optional ByRef typDebtor As cls_Debtor = Nothing)
        Try
            typDebtor = typConsignment.Customer
            Dim prmMethod As cls_Param = clsParamVar.GetClass(typConnection, "CON_OVERALL_PRICING_METHOD", typDebtor.ConsignmentPricingMethod, False)
            eOverallMethod = enumConOverallPricingMethod.Undefined
            eBasicChargeMethod = enumWeightBasicChargeMethod.Undefined
            If prmMethod IsNot Nothing AndAlso prmMethod.ID > 0 Then
                eOverallMethod = CType(CInt(prmMethod.NumField1), enumConOverallPricingMethod)
                eBasicChargeMethod = CType(CInt(prmMethod.NumField2), enumWeightBasicChargeMethod)
                sDescription = "Pricing method: " & prmMethod.Description
            End If
            ' A debtor without a method is priced line by line.
            If eOverallMethod = enumConOverallPricingMethod.Undefined Then
                eOverallMethod = enumConOverallPricingMethod.ByConsignmentLine
                sDescription = "Pricing method: " & eOverallMethod.ToString
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>The distinct chargeable commodities of the consignment's lines.</summary>
    Public Shared Function GetAllChargeableProducts(ByVal typConsignment As cls_TMS_Consignment, ByVal typCommodityVar As clsCommodityVariables, ByVal typConnection As clsConnectionVars) As List(Of Long)
        Dim lstProducts As New List(Of Long)
        Try
            For Each typLine As cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                Dim lID As Long = clsCommodityFunction.GetChargeableCommodity(typLine.CommodityID, typConnection, typCommodityVar)
                If lID > 0 AndAlso Not lstProducts.Contains(lID) Then lstProducts.Add(lID)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstProducts
    End Function

    ''' <summary>
    ''' Sum of the charge quantity (QtyAmount) or line total (PriceAmount) of the lines before
    ''' lConLineNo that have the same chargeable commodity.
    ''' </summary>
    Public Shared Function GetPreviousProductValue(ByVal typConsignment As cls_TMS_Consignment, ByVal lCommodityID As Long, ByVal lConLineNo As Long,
                                                   ByVal typCommodityVar As clsCommodityVariables, ByVal eType As eGetPreviousType, ByVal typConnection As clsConnectionVars) As Decimal
        Dim decTotal As Decimal = 0
        Try
            Dim lChargeable As Long = clsCommodityFunction.GetChargeableCommodity(lCommodityID, typConnection, typCommodityVar)
            For iLine As Integer = 0 To CInt(Math.Min(lConLineNo, typConsignment.ConsignmentLines.Length)) - 1
                With typConsignment.ConsignmentLines(iLine)
                    If clsCommodityFunction.GetChargeableCommodity(.CommodityID, typConnection, typCommodityVar) = lChargeable Then
                        decTotal += If(eType = eGetPreviousType.QtyAmount, .ChargeQuantity, .LineTotal)
                    End If
                End With
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return decTotal
    End Function

    ''' <summary>Whether a line from lFromLine on has the same chargeable commodity.</summary>
    Public Shared Function AnyOfSameProduct(ByVal typConsignment As cls_TMS_Consignment, ByVal lCommodityID As Long, ByVal lFromLine As Long,
                                            ByVal typCommodityVar As clsCommodityVariables, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim lChargeable As Long = clsCommodityFunction.GetChargeableCommodity(lCommodityID, typConnection, typCommodityVar)
            For iLine As Integer = CInt(lFromLine) To typConsignment.ConsignmentLines.Length - 1
                If clsCommodityFunction.GetChargeableCommodity(typConsignment.ConsignmentLines(iLine).CommodityID, typConnection, typCommodityVar) = lChargeable Then Return True
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The TOTAL_CUBIC_RANGE row the total cubic falls in (NumField1 from, NumField2 to, 0 = open),
    ''' the debtor's own rows (NumField10) before the general ones (NumField10 = 0). 0 when none.
    ''' </summary>
    Public Shared Function GetTotalCubicParamID(ByVal typConnection As clsConnectionVars, ByVal decTotalCubic As Decimal, ByVal lDebtorID As Long) As Long
        Return GetRangeParamID(typConnection, "TOTAL_CUBIC_RANGE", decTotalCubic, lDebtorID, 0)
    End Function

    ''' <summary>
    ''' As GetTotalCubicParamID for TOTAL_ITEM_RANGE; a row may also be limited to a charge type
    ''' (NumField9, 0 = any).
    ''' </summary>
    Public Shared Function GetTotalItemsParamID(ByVal typConnection As clsConnectionVars, ByVal decTotalItems As Decimal, ByVal lDebtorID As Long, ByVal lChargeTypeID As Long) As Long
        Return GetRangeParamID(typConnection, "TOTAL_ITEM_RANGE", decTotalItems, lDebtorID, lChargeTypeID)
    End Function

    Private Shared Function GetRangeParamID(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal decValue As Decimal, ByVal lDebtorID As Long, ByVal lChargeTypeID As Long) As Long
        Try
            Dim sSQL As String = "SELECT TOP 1 ID FROM Param WHERE Param = @p0 AND Active = 1" &
                                 " AND (NumField10 = 0 OR NumField10 = @p1) AND (ISNULL(NumField9, 0) = 0 OR NumField9 = @p2)" &
                                 " AND ISNULL(NumField1, 0) <= @p3 AND (ISNULL(NumField2, 0) = 0 OR NumField2 >= @p3)" &
                                 " ORDER BY NumField10 DESC, NumField9 DESC, NumField1 DESC"
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, sParam, lDebtorID, lChargeTypeID, decValue)
            If dstData IsNot Nothing AndAlso dstData.Tables.Count > 0 AndAlso dstData.Tables(0).Rows.Count > 0 Then Return CLng(dstData.Tables(0).Rows(0)("ID"))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' The unit type of the line's unit (pallet layouts among them); decPallets takes its pallets.
    ''' </summary>
    Public Shared Function GetPalletType(ByVal typConsignment As cls_TMS_Consignment, ByVal iIndex As Integer, ByRef decPallets As Decimal, ByVal typConnection As clsConnectionVars) As eUOMType
        Try
            With typConsignment.ConsignmentLines(iIndex)
                decPallets = .Metrics.Pallets
                Return clsCommonFunctions.GetUOMType(typConnection, clsProdAltUOM.GetProdAltUOM(.ProdAltUOMID, typConnection).UOMID)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eUOMType.Quantity
    End Function

    ''' <summary>
    ''' The PRICING_ITEM row charged for a unit type: pallets PAL, weight KGS, volume CUBIC, a line
    ''' MAN, anything else CART.
    ''' </summary>
    Public Shared Function GetPricingItemFromUOMType(ByVal eType As eUOMType, ByVal typConnection As clsConnectionVars) As Long
        Dim sCode As String
        Select Case eType
            Case eUOMType.PalletItems, eUOMType.Pallets_Blackwood_ASL, eUOMType.Pallets_EUR_Pricing_Layout : sCode = clsPricingCodeVariables.sCHARGE_ITEM_PALLETS
            Case eUOMType.Weight : sCode = clsPricingCodeVariables.sCHARGE_ITEM_KILOGRAMS
            Case eUOMType.Volume : sCode = clsPricingCodeVariables.sCHARGE_ITEM_CUBIC
            Case eUOMType.PerLine : sCode = clsPricingCodeVariables.sCHARGE_ITEM_MAN
            Case Else : sCode = clsPricingCodeVariables.sCHARGE_ITEM_CARTON
        End Select
        Return clsParamVar.GetID(typConnection, "PRICING_ITEM", sCode, ReturnTypes.Code)
    End Function

    ''' <summary>
    ''' The weight above which a pallet is charged as excess (PRICING preference
    ''' PALLET_EXCESS_WEIGHT_THRESHOLD); dDefault when it is not set.
    ''' </summary>
    Public Shared Function GetPalletExcessWeightThreshold(ByVal dDefault As Double, ByVal typConnection As clsConnectionVars) As Double
        Try
            Dim dValue As Double = Val(New clsDefaultValueVar(typConnection, "PRICING").GetValue("PALLET_EXCESS_WEIGHT_THRESHOLD", clsDefaultValueVar.EnumReturnValue.Value))
            If dValue > 0 Then Return dValue
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dDefault
    End Function

    ''' <summary>
    ''' With a sender/receiver default for the consignment, a line passes only when it carries a
    ''' price (priced or manual); without one every line passes.
    ''' </summary>
    Public Shared Function SenderReceiverDefaultsCheck(ByVal typSRDefaults As cls_SenderReceiverDefault, ByVal typLine As cls_TMS_ConsignmentLine, ByVal typConnection As clsConnectionVars) As Boolean
        If typSRDefaults Is Nothing OrElse typSRDefaults.ID = 0 Then Return True
        Return typLine.LineTotal <> 0 OrElse typLine.UseManualPrice <> 0
    End Function

    ''' <summary>
    ''' A consignment priced for the first time becomes uninvoiced; invoiced, paid and credited
    ''' ones keep their status.
    ''' </summary>
    Public Shared Sub SetConsignmentFinancialStatus(ByRef typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars)
        Try
            If clsParamVar.GetEnum(typConnection, "CONSIGN_FIN_STATUS", typConsignment.FinancialStatusID) = 0 Then
                typConsignment.FinancialStatusID = clsParamVar.GetID(typConnection, "CONSIGN_FIN_STATUS", CInt(eConsignFinStatus.Uninvoiced))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Extra charges"
    ''' <summary>
    ''' Index of the first extra charge line of the charge (by ID, or by code when the ID is 0); -1
    ''' when there is none.
    ''' </summary>
    Public Shared Function GetExtraChargeRowIndex(ByVal typLines() As cls_TMS_ConsignmentExtraCharges, ByVal lChargeID As Long, ByVal sCode As String, ByVal typConnection As clsConnectionVars) As Integer
        Try
            For iRow As Integer = 0 To typLines.Length - 1
                If (lChargeID > 0 AndAlso typLines(iRow).ChargeID = lChargeID) OrElse (lChargeID <= 0 AndAlso sCode <> "" AndAlso typLines(iRow)._ChargeCode = sCode) Then Return iRow
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return -1
    End Function

    ''' <summary>
    ''' Makes sure the consignment has a line for the extra charge of the pricing code (the active
    ''' charge whose PricingCodePID is the code), priced from the search (rate = variable value, fixed
    ''' amount = fixed value) unless overridden. iRowIndex takes its index. False when the code has no charge.
    ''' </summary>
    Public Shared Function EnsureExtraChargeAdded(ByVal typConnection As clsConnectionVars, ByRef typConsignment As cls_TMS_Consignment, ByVal typPricingCode As clsNewPricingCodeVariables,
                                                  ByVal typSearch As cls_PricingSearch, ByVal decQty As Decimal, ByRef iRowIndex As Integer, ByVal bAutoPopulated As Boolean) As Boolean
        Try
            Dim typCharge As cls_ExtraCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge(" PricingCodePID = " & typPricingCode.prmPricingCode.ID & " AND Active = 1", typConnection)
            If typCharge Is Nothing OrElse typCharge.ID <= 0 Then Return False

            iRowIndex = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, typCharge.ID, typCharge.Code, typConnection)
            If iRowIndex < 0 Then
                Dim typLine As New cls_TMS_ConsignmentExtraCharges
                typLine.ChargeID = typCharge.ID
                typLine._ChargeCode = typCharge.Code
                typLine.Description = typCharge.Description
                typLine.GLAccountID = typCharge.GLAccountID
                typLine._ApplyFuelLevy = typCharge.ApplyFuelLevy
                typLine.Override = YesNoType.No
                typLine.AutoPopulated = If(bAutoPopulated, YesNoType.Yes, YesNoType.No)
                Dim lstLines As List(Of cls_TMS_ConsignmentExtraCharges) = typConsignment.ExtraChargeLines.ToList
                lstLines.Add(typLine)
                typConsignment.ExtraChargeLines = lstLines.ToArray
                iRowIndex = typConsignment.ExtraChargeLines.Length - 1
            End If

            With typConsignment.ExtraChargeLines(iRowIndex)
                If .Override <> YesNoType.Yes Then
                    .Quantity = decQty
                    .Rate = CDec(typSearch.VariableValue)
                    .FixedAmount = CDec(typSearch.FixedValue)
                    .Total = .FixedAmount + .Quantity * .Rate
                End If
            End With
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Prices every extra-charge pricing code associated with the consignment (except the fuel levy,
    ''' which CalculateFuelLevy adds) against the consignment's chargeable weight, and adds the charge
    ''' line of each one found, marked required. Line by line consignments are searched per line and
    ''' the quantities added up.
    ''' </summary>
    Public Shared Sub GenerateAutomaticExtraCharges(ByRef typConsignment As cls_TMS_Consignment, ByVal typCalc As cls_TMSPricingCalculationVariables, ByVal typSRDefaults As cls_SenderReceiverDefault,
                                                    ByVal lstAssocPrcCodes As List(Of clsNewPricingCodeVariables), ByVal typFuelLevyCode As clsNewPricingCodeVariables,
                                                    ByVal dctCubicConversion As Dictionary(Of Long, Decimal), ByVal lstChargeableProducts As List(Of Long),
                                                    ByVal eOverallMethod As enumConOverallPricingMethod, ByVal typConnection As clsConnectionVars)
        Try
            If lstAssocPrcCodes Is Nothing Then Exit Sub
            For Each typCode As clsNewPricingCodeVariables In lstAssocPrcCodes
                If typFuelLevyCode IsNot Nothing AndAlso typCode.prmPricingCode.ID = typFuelLevyCode.prmPricingCode.ID Then Continue For

                ' One search for the whole consignment, or one per line.
                Dim lstLineGroups As New List(Of List(Of Integer))
                Dim lstAll As New List(Of Integer)
                For iLine As Integer = 0 To typConsignment.ConsignmentLines.Length - 1
                    If eOverallMethod = enumConOverallPricingMethod.ByConsignmentLine Then lstLineGroups.Add(New List(Of Integer)({iLine})) Else lstAll.Add(iLine)
                Next
                If lstAll.Count > 0 OrElse lstLineGroups.Count = 0 Then lstLineGroups.Add(lstAll)

                Dim decQtyTotal As Decimal = 0
                Dim decAmount As Decimal = 0
                Dim typFound As cls_PricingSearch = Nothing
                For Each lstLines As List(Of Integer) In lstLineGroups
                    Dim decQty As Decimal = 0
                    For Each iLine As Integer In lstLines
                        With typConsignment.ConsignmentLines(iLine)
                            Dim decConversion As Decimal = If(dctCubicConversion IsNot Nothing AndAlso dctCubicConversion.ContainsKey(iLine), dctCubicConversion(iLine), 0)
                            decQty += Math.Max(.Metrics.Weight, .Metrics.Cubic * decConversion)
                        End With
                    Next
                    Dim typSearch As cls_PricingSearch = typCode.AssignValuesToPricingCode(typConsignment, If(lstLines.Count = 1, lstLines(0), 0))
                    typCode.AssignToPricingSearch(typSearch, typConsignment.Consignment_Date)
                    typSearch.SearchQuantity = decQty
                    If typCode.SearchPricingValues(typSearch) = TrueFalseErrorType.True Then
                        decQtyTotal += decQty
                        decAmount += CDec(typSearch.FixedValue) + decQty * CDec(typSearch.VariableValue)
                        typFound = typSearch
                    End If
                Next

                Dim iRow As Integer = -1
                If typFound IsNot Nothing AndAlso EnsureExtraChargeAdded(typConnection, typConsignment, typCode, typFound, decQtyTotal, iRow, True) Then
                    With typConsignment.ExtraChargeLines(iRow)
                        ._ChargeRequired = True
                        If .Override <> YesNoType.Yes Then .Total = decAmount
                        ._PriceMessage.Append(typFound.PricingResultDescription)
                    End With
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Drops the automatic lines no longer required, describes every remaining line
    ''' (quantity x rate, or the overridden total) and totals them into ExtraCharges. A required
    ''' automatic line without a price marks the extra charges as not priced.
    ''' </summary>
    Public Shared Sub CalcAndDescribeExtraCharges(ByRef typConsignment As cls_TMS_Consignment, ByVal typCalc As cls_TMSPricingCalculationVariables, ByVal typCommodityVar As clsCommodityVariables,
                                                  ByVal lstAssocPrcCodes As List(Of clsNewPricingCodeVariables), ByVal typSRDefaults As cls_SenderReceiverDefault,
                                                  ByVal dctCubicConversion As Dictionary(Of Long, Decimal), ByVal lstChargeableProducts As List(Of Long), ByRef sErrorMessage As String,
                                                  ByVal eOverallMethod As enumConOverallPricingMethod, ByVal sCubicUOM As String, ByVal typConnection As clsConnectionVars)
        Try
            Dim decExtraCharges As Decimal = 0
            typConsignment.ExtraChargeLines = typConsignment.ExtraChargeLines.Where(Function(x) x.AutoPopulated <> YesNoType.Yes OrElse x._ChargeRequired OrElse x.Override = YesNoType.Yes).ToArray

            For Each typLine As cls_TMS_ConsignmentExtraCharges In typConsignment.ExtraChargeLines
                With typLine
                    Dim decCalculated As Decimal = .FixedAmount + .Quantity * .Rate
                    Dim sName As String = If(.Description <> "", .Description, ._ChargeCode)
                    If .Override = YesNoType.Yes AndAlso decCalculated <> .Total Then
                        typConsignment.ExtraChargeCalcDescription.AppendLine(String.Format("Qty {0} of {1} at {2} = {3} (Overridden with {4})", .Quantity, sName, FormatNumber(.Rate, 2), FormatNumber(decCalculated, 2), FormatNumber(.Total, 2)))
                    Else
                        typConsignment.ExtraChargeCalcDescription.AppendLine(String.Format("Qty {0} of {1} at {2} = {3}", .Quantity, sName, FormatNumber(.Rate, 2), FormatNumber(.Total, 2)))
                    End If
                    If .AutoPopulated = YesNoType.Yes AndAlso .Override <> YesNoType.Yes AndAlso .Total = 0 Then
                        typConsignment.ExtraChargesPricedOK = YesNoType.No
                        Dim sMessage As String = "No price found for extra charge " & sName
                        If InStr(sErrorMessage, sMessage) = 0 Then sErrorMessage &= sMessage & vbNewLine
                    End If
                    .Total = Mod_Common.gcmlFunction.RoundNumber(.Total, -1)
                    decExtraCharges += .Total
                End With
            Next
            typConsignment.ExtraCharges = decExtraCharges
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Adds the fuel levy: the percentage found in the fuel levy code (its variable value) of the
    ''' subtotal plus the extra charges that carry fuel levy. Without a rate the automatic levy line is
    ''' removed. ExtraCharges and Total are brought up to date.
    ''' </summary>
    Public Shared Sub CalculateFuelLevy(ByVal typConnection As clsConnectionVars, ByRef typConsignment As cls_TMS_Consignment, ByVal typFuelLevyCode As clsNewPricingCodeVariables, ByVal typCalc As cls_TMSPricingCalculationVariables)
        Try
            If typFuelLevyCode Is Nothing OrElse typFuelLevyCode.prmPricingCode Is Nothing Then Exit Sub
            Dim typCharge As cls_ExtraCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge(" PricingCodePID = " & typFuelLevyCode.prmPricingCode.ID & " AND Active = 1", typConnection)
            If typCharge Is Nothing OrElse typCharge.ID <= 0 Then Exit Sub

            With typConsignment
                Dim decBase As Decimal = .SubTotal
                For Each typLine As cls_TMS_ConsignmentExtraCharges In .ExtraChargeLines
                    If typLine.ChargeID <> typCharge.ID AndAlso typLine._ApplyFuelLevy = YesNoType.Yes Then decBase += typLine.Total
                Next

                Dim typSearch As cls_PricingSearch = typFuelLevyCode.AssignValuesToPricingCode(typConsignment)
                typFuelLevyCode.AssignToPricingSearch(typSearch, .Consignment_Date)
                typSearch.SearchQuantity = decBase
                Dim iRow As Integer = GetExtraChargeRowIndex(.ExtraChargeLines, typCharge.ID, typCharge.Code, typConnection)

                If typFuelLevyCode.SearchPricingValues(typSearch) = TrueFalseErrorType.True AndAlso EnsureExtraChargeAdded(typConnection, typConsignment, typFuelLevyCode, typSearch, 1, iRow, True) Then
                    Dim decLevy As Decimal = Mod_Common.gcmlFunction.RoundNumber(decBase * CDec(typSearch.VariableValue) / 100, -1)
                    With .ExtraChargeLines(iRow)
                        ._ChargeRequired = True
                        If .Override <> YesNoType.Yes Then
                            .Quantity = 1
                            .Rate = decLevy
                            .FixedAmount = 0
                            .Total = decLevy
                        End If
                    End With
                    .ExtraChargeCalcDescription.AppendLine(String.Format("Fuel levy {0}% of {1} = {2}", typSearch.VariableValue, FormatNumber(decBase, 2), FormatNumber(.ExtraChargeLines(iRow).Total, 2)))
                ElseIf iRow >= 0 AndAlso .ExtraChargeLines(iRow).Override <> YesNoType.Yes Then
                    .ExtraChargeLines = .ExtraChargeLines.Where(Function(x, i) i <> iRow).ToArray
                End If

                .ExtraCharges = .ExtraChargeLines.Sum(Function(x) x.Total)
                .Total = Mod_Common.gcmlFunction.RoundNumber(.SubTotal + .ExtraCharges, -1)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

End Class
End Namespace
