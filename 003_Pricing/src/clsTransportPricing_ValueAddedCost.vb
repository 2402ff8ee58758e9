Imports DBStructure
Imports DBConnector

Namespace Pricing
Public Class clsTransportPricing_ValueAddedCost
    Implements IConsignmentPricingInterface

    Private _eOverallMethod As enumConOverallPricingMethod
    Private _eBasicChargeMethod As enumWeightBasicChargeMethod
    Private _typMainPrcCode As clsNewPricingCodeVariables
    Private _typFuelLevyCode As clsNewPricingCodeVariables
    Private _glAssocPrcCodes As New List(Of clsNewPricingCodeVariables)
    Private _typCommodityVar As clsCommodityVariables
    Private _typCommodityChargeMethod As clsCommodityChargeMethodVariables
    Private _typSRDefaults As cls_SenderReceiverDefault
    Private _typPricingDefaultVar As clsDefaultValueVar
    ''' <summary>
    ''' 1000 is only the starting value handed to GetPalletExcessWeightThreshold in the constructor.
    ''' </summary>
    Private _dPalletExcessWeightThreshold As Double = 1000
    Private _bAnyWeightBasedItems As Boolean = False
    Private _glWeightBasedProducts As New List(Of Long)
    Private _glWeightBasedLines As New List(Of Long)
    ''' <summary>
    ''' Stays "Kg" unless the PRICING default USE_TONNES_FOR_WEIGHT_CALC is Yes.
    ''' </summary>
    Private _sCubicUOM As String = "Kg"
    Private _bAllowRackRateForCustomer As Boolean = True
    Private _typConnection As DBStructure.clsConnectionVars

    Public Sub New(lPricingCodeID As Long, typConnection As DBStructure.clsConnectionVars)
        Dim lFuelLevyCodeID As Long
        Try
            _typConnection = typConnection
            _typPricingDefaultVar = New clsDefaultValueVar(_typConnection, "PRICING")
            _typMainPrcCode = New clsNewPricingCodeVariables(lPricingCodeID, _typConnection)
            If lFuelLevyCodeID < 1 Then
                _typFuelLevyCode = New clsNewPricingCodeVariables(enumInternalPricingCode.Transport_Con_FuelLevy, _typConnection.chlHandler, _typConnection.prmParameters)
            Else
                _typFuelLevyCode = New clsNewPricingCodeVariables(lFuelLevyCodeID, _typConnection)
            End If
            _typCommodityChargeMethod = New clsCommodityChargeMethodVariables(typConnection)
            _typCommodityVar = New clsCommodityVariables(typConnection)
            _dPalletExcessWeightThreshold = clsTransportPricingCommon.GetPalletExcessWeightThreshold( _
                                                                            _dPalletExcessWeightThreshold, _typConnection)
            If _typPricingDefaultVar.GetValue_DefaultValue("USE_TONNES_FOR_WEIGHT_CALC") = clsYesNoVar.Yes(_typConnection) Then
                _sCubicUOM = "Tonne"
            End If
        Catch ex As Exception
            ' Errors are passed to the handler and not rethrown, so the object can be left partly
            ' set up.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sales orders are not priced by this class.
    ''' </summary>
    ''' <param name="typSalesOrder"></param>
    ''' <returns>Always False</returns>
    ''' <remarks></remarks>
    Public Overridable Overloads Function Calculate(ByRef typSalesOrder As cls_SalesOrder) As Boolean Implements IConsignmentPricingInterface.Calculate
        ' Sales orders are never priced here. The result is always False.
        Dim bCalculated As Boolean = False
        Return bCalculated
    End Function

    ''' <summary>
    ''' Calculate the cost and pricing of a consignment.
    ''' 2. Consignment values and fields are already completed and calculated.
    ''' </summary>
    ''' <param name="typConsignment">Struct (cls_TMS_Consignment)
    ''' 2. (by ref) Passes the cls_TMS_Consignment struct using reference
    ''' </param>
    ''' <returns>True if the code ran or false if there was an error or no consignment cost.</returns>
    ''' <remarks></remarks>
    Public Overloads Function Calculate(ByRef typConsignment As cls_TMS_Consignment) As Boolean Implements IConsignmentPricingInterface.Calculate
        Dim sCustomerPricingMethod As String = ""
        Dim typSearch As cls_PricingSearch
        Dim eValueAddCalcType As enumValueAddCalcType
        Dim typConCost As cls_TMS_ConsignmentCost, dQuoteCharge As Decimal = 0
        Dim ynPricedOK As YesNoType = YesNoType.No
        Dim typcalc As New cls_TMSPricingCalculationVariables
        Dim sErrorMessage As String = String.Empty
        ' The subtotal is captured before the reset so that a manual override can be restored
        ' after the new charge is worked out.
        Dim decOldSubTotal As Decimal = typConsignment.SubTotal

        Try
            'Initialise the Pricing variables
            typConsignment.PricedOK = YesNoType.No
            typConsignment.SubTotal = 0
            typConsignment.Tax = 0
            typConsignment.Total = 0
            typConsignment.ExtraCharges = 0

            'Reset the Consignment-Line SubTotals and Totals
            typConsignment.SetLineQuoteValues()

            ' Setup default values
            typcalc.PricingDefaultVar = _typPricingDefaultVar

            ' For storing the amount of different charges per line.
            ' This also helps track the different costs for the main pricing
            ' For each line it has an individual charge detail
            Dim typLineChargeDetail As New cls_TMSPricingLineChargeDetail(_typConnection)

            clsTransportPricingCommon.InitialisePricingDescriptions(typConsignment, _typConnection)
            clsTransportPricingCommon.DetermineDebtorBasedRules(typConsignment, _typConnection, sCustomerPricingMethod, Me._eOverallMethod, Me._eBasicChargeMethod, Nothing)

            Dim lstChargeableProducts As List(Of Long) = clsTransportPricingCommon.GetAllChargeableProducts(typConsignment, _typCommodityVar, _typConnection)

            ' Set up generic charges (e.g. Fuel Levy) to be used later for each pricing line
            _glAssocPrcCodes = _typMainPrcCode.LoadAllExtraChargePricingCodes(typConsignment, lstChargeableProducts, True)

            ' Set up cache of generic sender/receiver defaults to be used later for commodity pricing
            _typSRDefaults = clsSenderReceiverDefault.GetSenderReceiverDefault(typConsignment.SenderID, typConsignment.ReceiverID, typConsignment.DebtorID, _typConnection)

            'Set the customer specific pricing method for description purposes.
            typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Customer pricing method: {0}", sCustomerPricingMethod))

            typSearch = _typMainPrcCode.AssignValuesToPricingCode(typConsignment, 0)

            If _typMainPrcCode.SearchPricingValues(typSearch, True, True, False) <> TrueFalseErrorType.True Then
                ' When the search fails, percentage is still used with whatever VariableValue the
                ' search holds. The failure text is kept in sErrorMessage for the status bar.
                eValueAddCalcType = enumValueAddCalcType.AddPercentage

                clsTransportPricingCommon.SetConsignmentSearchFailedMessages(_typConnection, _typMainPrcCode, typConsignment, typSearch, sErrorMessage)
            Else
                ' A zero value-adding type from the pricing table is treated as a percentage.
                eValueAddCalcType = CType(_typMainPrcCode.GetFeedBackEnum(enumPricingTableType.ValueAddingType), enumValueAddCalcType)
                If eValueAddCalcType = enumValueAddCalcType.Undefined Then
                    eValueAddCalcType = enumValueAddCalcType.AddPercentage
                End If
            End If

            ' ****************************
            ' Get consignment total costs
            ' ****************************
            typConCost = clsConsignmentCost.GetTMS_ConsignmentCost(typConsignment.ID, typConsignment.IsQuote, _typConnection)
            ' With no cost record the function leaves here and returns False. The consignment
            ' keeps the zeroed totals and PricedOK = No set above.
            If typConCost IsNot Nothing AndAlso typConCost.ID <> 0 Then
                ' Cost has been found

                If typConCost.TotalCost > 0 Then
                    ' Lines are marked priced only when the recorded cost is above zero, even if a
                    ' cost record exists.
                    ynPricedOK = YesNoType.Yes
                End If

                ' ***********************
                ' Calculate sales charges
                ' ***********************
                Select Case eValueAddCalcType
                    Case enumValueAddCalcType.AddPercentage
                        ' Percentage mark-up on total cost. Example: VariableValue 15 and cost 200
                        ' give 230.
                        dQuoteCharge = (1 + typSearch.VariableValue / 100) * typConCost.TotalCost

                    Case enumValueAddCalcType.AddFlatRate
                        ' Flat amount added to total cost. Example: VariableValue 25 and cost 200
                        ' give 225.
                        dQuoteCharge = typSearch.VariableValue + typConCost.TotalCost
                End Select

                ' Calculate charges by line
                CalculateLineCharges(typConsignment, ynPricedOK)

                ' Subcontractor cost details are described only when a subcontractor is set.
                If typConsignment.SubcontractorID > 0 Then
                    Dim sName As String = clsSubcontractor.GetCreditor(typConsignment.SubcontractorID, _typConnection, False).Name

                    typConsignment.ConsignmentCalcDescription.AppendLine(String.Format("Subcontractor Costs for Subbie: {0} ", sName))
                    typConsignment.ConsignmentCalcDescription.Append(String.Format("Preforwarding: {0:n2}", typConCost.PreForwardCost))
                    typConsignment.ConsignmentCalcDescription.Append(String.Format(", Onforwarding: {0:n2}", typConCost.OnforwardCost))
                    typConsignment.ConsignmentCalcDescription.AppendLine(String.Format(", Subcontractor: {0:n2}", typConCost.SubContractorCost))
                    typConsignment.ConsignmentCalcDescription.Append(String.Format("Total Costs: {0:n2}", typConCost.TotalCost))

                    Select Case eValueAddCalcType
                        Case enumValueAddCalcType.AddPercentage
                            typConsignment.ConsignmentCalcDescription.AppendLine(String.Format(" with value adding of {0}%.", clsCommonFunctions.WholeOrFormat(typSearch.VariableValue, "Decimal", _typConnection)))

                        Case enumValueAddCalcType.AddFlatRate
                            typConsignment.ConsignmentCalcDescription.AppendLine(String.Format(" with value adding of {0} flat rate.", clsCommonFunctions.WholeOrFormat(typSearch.VariableValue, "Decimal", _typConnection)))
                    End Select
                End If
            Else
                Exit Function
            End If

            ' *************************
            ' * Now ready to save sales charges values to database.
            ' *************************
            typConsignment.SubTotal = dQuoteCharge

            ' An overridden subtotal replaces the calculated one before extra charges and the
            ' minimum are applied, so those work from the manual figure.
            If typConsignment.OverrideSubTotal = YesNoType.Yes Then
                typConsignment.SubTotal = decOldSubTotal
            End If

            'Extra Charges and Minimum Charges
            SetConsignmentExtraCharges(typConsignment, typcalc, typLineChargeDetail, sErrorMessage)

            'Mark the consignment as priced when there are costs and a subtotal
            If typConCost.TotalCost > 0 And typConsignment.SubTotal > 0 Then
                typConsignment.PricedOK = YesNoType.Yes
            End If

            'Run updates against the main consignment to set its status
            clsTransportPricingCommon.SetConsignmentFinancialStatus(typConsignment, _typConnection)

            'Write this to the user at the end of the process.
            If sErrorMessage <> "" Then
                ' The message is shown only when messages are not suppressed.
                If Not _typConnection.chlHandler.SuppressMessages Then
                    _typConnection.chlHandler.ShowMsgOnStatusBar(sErrorMessage)
                End If
            End If

            ' If subtotal manually entered and lines exist then set pricingOK to yes
            If typConsignment.OverrideSubTotal = YesNoType.Yes And typConsignment.ConsignmentLines.Count > 0 Then
                typConsignment.PricedOK = YesNoType.Yes
                typConsignment.ConsignmentCalcDescription.AppendLine("Subtotal overridden")
            End If

            ' True means the steps completed, not that the consignment was priced. PricedOK
            ' carries that.
            Calculate = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sets up the pricing helper variables for extra charges.
    ''' </summary>
    ''' <param name="typCalc"></param>
    ''' <remarks></remarks>
    Private Sub SetExtraChargeHelperValues(ByRef typCalc As cls_TMSPricingCalculationVariables)
        Try
            ' Set up various helper variables
            typCalc.dPalletExcessWeightThreshold = _dPalletExcessWeightThreshold
            typCalc.eBasicChargeMethod = _eBasicChargeMethod
            typCalc.bAnyWeightBasedItems = _bAnyWeightBasedItems
            typCalc.lstWeightBasedLines = _glWeightBasedLines
            typCalc.lstWeightBasedProducts = _glWeightBasedProducts
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Set up the extra charges for a consignment. This is charges that appear in the TMS extra charges grid (Consignment Tab)
    ''' such as Fuel Levy and any other manually entered charges. Uses Modal Structure
    ''' </summary>
    ''' <param name="typConsignment"></param>
    ''' <param name="sErrorMessage"></param>
    ''' <remarks></remarks>
    Private Sub SetConsignmentExtraCharges(ByRef typConsignment As cls_TMS_Consignment, _
                                           ByRef typCalc As cls_TMSPricingCalculationVariables, _
                                           ByVal typLineChargeDetail As cls_TMSPricingLineChargeDetail, _
                                           ByRef sErrorMessage As String)

        Dim lstChargeableProducts As List(Of Long)
        Dim lstLineCubicConversions As Dictionary(Of Long, Decimal)
        Try
            ' Set up various helper variables
            SetExtraChargeHelperValues(typCalc)

            lstLineCubicConversions = New Dictionary(Of Long, Decimal)
            lstChargeableProducts = New List(Of Long)

            For Each kvpLine As KeyValuePair(Of Integer, cls_ConsignmentLineCommodityChargeDetail) In typLineChargeDetail._CommodityDetail
                ' Keys come from a dictionary and are unique, so Add cannot fail on a duplicate.
                lstLineCubicConversions.Add(kvpLine.Key, kvpLine.Value.CubicConversionUnit)

                ' Only positive commodity IDs are kept, each once.
                If (Not lstChargeableProducts.Contains(kvpLine.Value.ChargeableCommodityID)) And kvpLine.Value.ChargeableCommodityID > 0 Then
                    lstChargeableProducts.Add(kvpLine.Value.ChargeableCommodityID)
                End If
            Next

            ' Initialise 'charge required' flag
            For Each typExtraCharge As cls_TMS_ConsignmentExtraCharges In typConsignment.ExtraChargeLines
                ' Manually entered lines start as required, and auto-populated ones start as not
                ' required before automatic generation runs.
                typExtraCharge._ChargeRequired = (typExtraCharge.AutoPopulated = YesNoType.No)
            Next

            ' This is set to Yes before the charge routines run, which may change it.
            typConsignment.ExtraChargesPricedOK = YesNoType.Yes

            ' Automatic extra charges creation
            clsTransportPricingCommon.GenerateAutomaticExtraCharges(typConsignment, _
                                                                    typCalc, _
                                                                    _typSRDefaults, _
                                                                    _glAssocPrcCodes, _
                                                                    _typFuelLevyCode, _
                                                                    lstLineCubicConversions, _
                                                                    lstChargeableProducts, _
                                                                    _eOverallMethod, _
                                                                    _typConnection)

            ' Main extra charging code
            clsTransportPricingCommon.CalcAndDescribeExtraCharges(typConsignment, _
                                                                  typCalc, _
                                                                  _typCommodityVar, _
                                                                  _glAssocPrcCodes, _
                                                                  _typSRDefaults, _
                                                                  lstLineCubicConversions, _
                                                                  lstChargeableProducts, _
                                                                  sErrorMessage, _
                                                                  _eOverallMethod, _
                                                                  _sCubicUOM, _
                                                                  _typConnection)

            'Now check to see if the calculation amount is less than the minimum.
            'If so, it is the minimum that needs to be applied.
            SetConsignmenMinimumCharges(typConsignment, sErrorMessage)
            'Now add fuel levy...
            clsTransportPricingCommon.CalculateFuelLevy(_typConnection, typConsignment, _typFuelLevyCode, typCalc)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the pricing line charges according to the pricing ok status.
    ''' </summary>
    ''' <param name="typConsignment">Consignment variable</param>
    ''' <param name="ynPricedOK">Pricing 'YES'/'NO' status.</param>
    ''' <remarks></remarks>
    Private Sub CalculateLineCharges(typConsignment As cls_TMS_Consignment, ynPricedOK As YesNoType)

        Try
            ' With no lines there is nothing to mark.
            If typConsignment.ConsignmentLines.Count = 0 Then Exit Sub

            For i As Integer = 0 To typConsignment.ConsignmentLines.Count - 1
                clsTransportPricingCommon.InitialisePricingLineDescriptions(typConsignment, i, _typCommodityVar, _typConnection)
                ' Every line gets the same status, taken from the consignment cost.
                typConsignment.ConsignmentLines(i).PricedOK = ynPricedOK
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sets up the minimum charges for Consignment Pricing
    ''' </summary>
    ''' <param name="typConsignment">Consignment variable</param>
    ''' <param name="sErrorMessage">Error Message that appears due to errors in processing.</param>
    ''' <remarks></remarks>
    Private Sub SetConsignmenMinimumCharges(ByRef typConsignment As cls_TMS_Consignment, ByRef sErrorMessage As String)
        Dim typSearch As New cls_PricingSearch()
        Dim typPricingCode As clsNewPricingCodeVariables
        Dim iRowIndex As Integer
        Dim bItemFound As Boolean
        Dim sMessage As String = ""
        Dim decOtherExtraCharges As Decimal
        Dim decNeededAmount As Decimal
        Dim iMinChargeIndex As Integer = -1
        Dim typExtraCharge As cls_ExtraCharge
        Dim eInternalPricingCode As enumInternalPricingCode
        Dim lstExtraCharges As List(Of cls_TMS_ConsignmentExtraCharges)

        Try
            lstExtraCharges = typConsignment.ExtraChargeLines.ToList

            ' The minimum pricing code is loaded fresh on each call.
            typPricingCode = clsPricingCode.GetPricingCodeVars(enumInternalPricingCode.Transport_Con_Minimum, _typConnection.chlHandler, _typConnection.prmParameters, False)

            'check to see if minimum charge should be applied.
            typSearch = typPricingCode.AssignValuesToPricingCode(typConsignment, 0)

            'Assign the pricing value parameters
            typPricingCode.SetPricingTableID(enumPricingTableType.TransportContractor, typConsignment.SubcontractorID)
            typPricingCode.SetPricingTableID(enumPricingTableType.SubContractorZone, typConsignment._SubcontractorZoneID)
            typPricingCode.SetPricingTableID(enumPricingTableType.Debtor, typConsignment.DebtorID)
            typPricingCode.SetPricingTableID(enumPricingTableType.TransportMode, typConsignment.TransportModeID)
            typPricingCode.SetPricingTableID(enumPricingTableType.ChargeZone, typConsignment.ChargeZoneID)
            typPricingCode.AssignToPricingSearch(typSearch, typConsignment.DeliveryDate, Nothing)

            'Quantity will always be one anyway for minimum charges - there is no unit of measure.
            typSearch.SearchQuantity = 1

            'search for charge.
            If typPricingCode.SearchPricingValues(typSearch, True, True, False) = TrueFalseErrorType.True Then

                ' We have to loop through the exiting extra charges to find out if there are
                ' any minimum charge they pay towards minimum charge. If so, then we  need to
                ' subtract them otherwise we will get to much minimum charge.
                If typSearch.FixedValue > typConsignment.SubTotal Then
                    ' Example: minimum 100 and SubTotal 70 give 30 before charges that count
                    ' towards the minimum are taken off.
                    decNeededAmount = CDec(typSearch.FixedValue - typConsignment.SubTotal)

                    ' We found that we need to add extra charge to the consigment. We need to determine how much 
                    ' it needs to be
                    For Each extraCharge As cls_TMS_ConsignmentExtraCharges In lstExtraCharges

                        ' The charge is looked up by ChargeID through the cache filter for each
                        ' line, on both passes.
                        typExtraCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge("ID = " & extraCharge.ChargeID, _typConnection)
                        eInternalPricingCode = clsPricingCode.GetPricingCodeInternalEnum(_typConnection, typExtraCharge.PricingCodePID)

                        Select Case eInternalPricingCode
                            ' if it is the minimum charge, then it is not going to have any effect on the 
                            ' minimum charge paid
                            Case enumInternalPricingCode.Transport_Con_Minimum, _
                                 enumInternalPricingCode.Transport_Consolidated_Con_Minimum

                            Case Else
                                ' Here we have extra charges either from value add or fuel levy.
                                ' if the extra charges allows to put the extra money towards minimum charge,
                                ' then we are going to deduct the amount and recalculate it.
                                ' still if these charges are the part of the main calculation loop, then their
                                ' value will be zero. Because we have extracted the amount they pay towards
                                ' the minimum charge and have removed it, this is going to add zero to the subtotal
                                ' but in the event we add more charge then we ar going to ensure that we add the top
                                ' the desired amount.
                                If typExtraCharge.ApplyToMinimum = YesNoType.Yes Then
                                    ' Only charges marked ApplyToMinimum reduce the amount still
                                    ' needed, and negative totals reduce it too. The description
                                    ' lists only those with a positive total.
                                    decNeededAmount -= extraCharge.Total
                                    decOtherExtraCharges += extraCharge.Total

                                    If extraCharge.Total > 0 Then
                                        If sMessage = String.Empty Then
                                            sMessage = " (including"
                                        Else
                                            sMessage = sMessage & ", "
                                        End If
                                        sMessage = sMessage & String.Format(" {0} {1}", extraCharge.Description, FormCurrency(extraCharge.Total))
                                    End If
                                End If
                        End Select


                    Next

                    If sMessage <> "" Then
                        sMessage = sMessage & ") "
                    End If
                    ' ExtraChargeLines is read again so the index found below lines up with the
                    ' current array.
                    lstExtraCharges = typConsignment.ExtraChargeLines.ToList

                    For Each extraCharge As cls_TMS_ConsignmentExtraCharges In lstExtraCharges
                        typExtraCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge("ID = " & extraCharge.ChargeID, _typConnection)
                        eInternalPricingCode = clsPricingCode.GetPricingCodeInternalEnum(_typConnection, typExtraCharge.PricingCodePID)

                        If eInternalPricingCode = enumInternalPricingCode.Transport_Con_Minimum Then
                            ' A normal consignment matches only Transport_Con_Minimum, and a
                            ' consolidated child matches only the consolidated minimum. If several
                            ' lines match, the last one wins.
                            If typConsignment.IsConsolidatedChild = YesNoType.No Then
                                iMinChargeIndex = lstExtraCharges.IndexOf(extraCharge)
                            End If
                        ElseIf eInternalPricingCode = enumInternalPricingCode.Transport_Consolidated_Con_Minimum Then
                            If typConsignment.IsConsolidatedChild = YesNoType.Yes Then
                                iMinChargeIndex = lstExtraCharges.IndexOf(extraCharge)
                            End If
                        End If
                    Next

                    If iMinChargeIndex < 0 Then
                        ' If min charge is not already present, ensure that minimum charge is added 
                        ' 'And' since it has not been added, then we know that there are no other extra charges.
                        ' (Reason: 
                        ' Pricing more than the Minimum charge will add a minimum charge in clsConsignmentPricing (cls_TMSPricingCalculationVariables):
                        ' as the pricing rules say concatenated charges are not allowed for this pricing type.
                        ' This means that once a minimum charge has been added, no other extra charges are allowed
                        ' So we should never ever come here)
                        clsTransportPricingCommon.EnsureExtraChargeAdded(_typConnection, typConsignment, typPricingCode, typSearch, 1, iMinChargeIndex, False)
                        ' ExtraChargeLines is replaced by the add, so the copy is taken again
                        ' before the purge at the end.
                        lstExtraCharges = typConsignment.ExtraChargeLines.ToList
                    End If

                    ' iMinChargeIndex must be a valid index into ExtraChargeLines at this point.
                    ' When no minimum line existed, it comes from EnsureExtraChargeAdded just
                    ' above.
                    With typConsignment.ExtraChargeLines(iMinChargeIndex)
                        bItemFound = True

                        ' This test is the same as decNeededAmount > 0. Example: minimum 100,
                        ' SubTotal 70, fuel levy 10 marked ApplyToMinimum gives a needed amount of
                        ' 20, so 70 + 10 < 100 and the minimum line gets 20. With 40 of such
                        ' charges the needed amount is -10 and the line is cleared instead.
                        If CDec(typConsignment.SubTotal + decOtherExtraCharges) < typSearch.FixedValue Then
                            ' The overall charge is less than the minimum charge
                            If .Override = YesNoType.No Then
                                ' A line with Override = Yes keeps its entered values, but the
                                ' description is still written.
                                .Quantity = 1
                                .Rate = CDbl(decNeededAmount)
                                .Total = CDbl(decNeededAmount)
                            End If

                            typConsignment.ExtraChargeCalcDescription.AppendLine(String.Format("Adding {0} to the Subtotal of {1}{2} to achieve Consignment minimum of {3}", _
                                                                                               FormCurrency(decNeededAmount), _
                                                                                               FormCurrency(typConsignment.SubTotal + decOtherExtraCharges), _
                                                                                               sMessage, _
                                                                                               FormCurrency(CDec(typSearch.FixedValue))))
                        Else
                            'If the amount is greater then remove the charges that may have been placed on the document already.
                            typConsignment.ExtraChargeCalcDescription.AppendLine(String.Format("(Consignment minimum of {0} exceeded)", FormCurrency(typSearch.FixedValue)))
                            ' Clearing ChargeID marks the line for the purge below. Overridden
                            ' lines are left as entered.
                            If .Override = YesNoType.No Then
                                .Quantity = 0
                                .Rate = 0
                                .Total = 0
                                .ChargeID = 0
                            End If
                        End If
                    End With

                    'removes purged items from the consignment itself.
                    typConsignment.ExtraChargeLines = lstExtraCharges.Where(Function(x) x.ChargeID > 0).ToArray()
                End If
            End If

            'Removes the minimum charge if the consignment total has surpassed it.
            If Not bItemFound Then
                typExtraCharge = clsTransportPricing_ExtraCharges_Cache.GetCharge(" PricingCodePID = " & typPricingCode.prmPricingCode.ID & " AND Active = " & 1, _typConnection)

                If typExtraCharge.ID > 0 Then
                    iRowIndex = clsTransportPricingCommon.GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, typExtraCharge.ID, typExtraCharge.Code, _typConnection)

                    If iRowIndex >= 0 Then
                        ' This removes from the list built at the start of the method, by finding
                        ' the element that matches the array entry.
                        lstExtraCharges.Remove(typConsignment.ExtraChargeLines(iRowIndex))
                        typConsignment.ExtraChargeLines = lstExtraCharges.ToArray
                    End If
                End If
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Forms a currency field to be sent to the extra charge description
    ''' </summary>
    ''' <param name="decValue">Decimal value to be converted to currency.</param>
    ''' <returns>Formatted currency numeric value as a string.</returns>
    ''' <remarks></remarks>
    Private Function FormCurrency(decValue As Decimal) As String

        Try
            ' Returns an empty string if formatting fails.
            FormCurrency = _typConnection.mlpProcessor.FormatNumber(decValue, "Currency")

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            FormCurrency = ""
        End Try
    End Function

End Class
End Namespace
