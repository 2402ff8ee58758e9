Imports RETAIL_Pricing.Mod_Common

Public Class Consignment
    Inherits DBStructure.clsConsignmentPricing
#Region "Variables"

    ''' <summary>
    ''' Written to FinancialStatusID at the start of every Calculate run, so a priced consignment
    ''' always carries this status.
    ''' </summary>
    Private _lConsignFinancialStatusID_Price As Long '*** Read from CONSIGN_FIN_STATUS parameter.
    ''' <summary>
    ''' Compared with Customer.DebtorPricingMethod in GetCommodityPrice and SetSubTotal; when equal,
    ''' the price is summed over quantity-break bands instead of rate times quantity plus fixed
    ''' amount.
    ''' </summary>
    Private _lDebtorPricingMethod_Cumulative As Long '*** Read from DEBTOR_PRICING_METHOD parameter.
    ''' <summary>
    ''' Compared with the customer's insurance and dangerous goods charge types; when equal, those
    ''' charges are a percentage of the subtotal instead of a fixed amount.
    ''' </summary>
    Private _lPricingCalcType_Percentage As Long '*** Read from PRICE_CALC_TYPE parameter.

    ''' <summary>
    ''' Supplies the cubic, weight and length charge-method IDs that GetCommodityChargeQty matches
    ''' against each commodity's own charge method.
    ''' </summary>
    Private _typCommodityChargeMethod As DBStructure.clsCommodityChargeMethodVariables
    ''' <summary>
    ''' Looks up a commodity's charge method by ID for GetCommodityChargeQty.
    ''' </summary>
    Private _typCommodityVar As DBStructure.clsCommodityVariables
    ''' <summary>
    ''' Shared connection bundle holding the central handler and parameter manager; every pricing
    ''' lookup, message and error report in the class goes through it, so it must be built before
    ''' anything else in the constructor.
    ''' </summary>
    Private _typConnection As DBStructure.clsConnectionVars

    ''' <summary>
    ''' Pricing code and extra charge parameters (IDs, codes, descriptions, quantity-break flags)
    ''' read by every lookup; Friend, so other code in the same assembly can read the same set.
    ''' </summary>
    Friend typPrcCodeVar As clsPricingCodeVariables

    ''' <summary>
    ''' Client preferences for the "CONSIGNMENT" group; the constructor reads PRICING_ADVICE_TYPE
    ''' from it once.
    ''' </summary>
    Private typConsignmentClientPref As DBStructure.clsDefaultValueVar
    ''' <summary>
    ''' Decides whether Calculate shows the collected missing-rate message as a dialog when saving,
    ''' when the consignment changes, or both.
    ''' </summary>
    Private _ePricingAlertType As ICS.Enums.enumConsignmentPricingAdviceType

#End Region

    ''' <summary>
    ''' Builds the connection first because client preferences, pricing codes, commodity variables
    ''' and all parameter lookups below take it as input. The parameter IDs are read once here and
    ''' cached, so a parameter change is seen only by a newly created instance.
    ''' </summary>
    Public Sub New(chlHandler As CentralHandlerLibrary.Handler)
        MyBase.New(chlHandler)

        ' The parameter manager gets the central handler before it is handed to
        ' InitialiseConnectionVar, which returns it inside _typConnection.prmParameters.
        Dim prmParam As New ManageParameters.clsManageParameters

        prmParam.CentralHandler = chlHandler
        '*** Initialise connection variables.
        _typConnection = DBStructure.clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParam)
        '*** Initialise client preferences.
        typConsignmentClientPref = New DBStructure.clsDefaultValueVar(_typConnection, "CONSIGNMENT")
        '*** Initialise pricing codes.
        typPrcCodeVar = New clsPricingCodeVariables
        ' Loads the pricing code parameters every lookup in this class reads; without it the
        ' pricing searches would have no pricing code IDs.
        typPrcCodeVar.Initialise(_typConnection)

        '*** Initialise charge method.
        _typCommodityChargeMethod = New DBStructure.clsCommodityChargeMethodVariables(_typConnection)

        ' Needed by GetCommodityChargeQty to find how each commodity is charged.
        _typCommodityVar = New DBStructure.clsCommodityVariables(_typConnection)

        ' Finds the ID of the parameter with class name "CUMULATIVE" in DEBTOR_PRICING_METHOD,
        ' sorted by process sequence.
        _lDebtorPricingMethod_Cumulative = _typConnection.prmParameters.GetParamID("DEBTOR_PRICING_METHOD", ICS.Enums.SearchParam_Types.ClassName, "CUMULATIVE", ICS.Enums.SearchParam_SortByTypes.ProcessSeq)
        ' Finds the ID of the "%" class in PRICE_CALC_TYPE, which marks a charge as a percentage.
        _lPricingCalcType_Percentage = _typConnection.prmParameters.GetParamID("PRICE_CALC_TYPE", ICS.Enums.SearchParam_Types.ClassName, "%", ICS.Enums.SearchParam_SortByTypes.ProcessSeq)

        ' Finds the CONSIGN_FIN_STATUS parameter whose integer value is 1; Val turns the result
        ' into a number for the Long field.
        _lConsignFinancialStatusID_Price = Val(_typConnection.prmParameters.GetParamID("CONSIGN_FIN_STATUS", ICS.Enums.SearchParam_Types.ParameterInteger, 1, ICS.Enums.SearchParam_SortByTypes.ProcessSeq))

        With typConsignmentClientPref
            ' The stored preference is a key, not the advice type itself: it selects a
            ' CONSIGNMENT_PRICE_ADVICE_TYPE parameter, and that parameter's NumField1 holds the
            ' enum value.
            Dim alertMessage As Long = Val(.GetValue("PRICING_ADVICE_TYPE", ICS.Enums.EnumReturnValue.KeyInteger))
            _ePricingAlertType = _typConnection.prmParameters.GetParamClass("CONSIGNMENT_PRICE_ADVICE_TYPE", alertMessage).NumField1
        End With



    End Sub

    ''' <summary>
    ''' Copies the per-line charge breakdown onto each consignment line after pricing. It runs last
    ''' in Calculate so rates, fixed amounts and minimums are final. Returns True when every line is
    ''' done and False if an exception was reported.
    ''' </summary>
    Private Function SetLineChargeDetail(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, typChargeDetail As cls_ConsignmentLineChargeDetail) As Boolean

        Dim bSetConsignChargeDetail As Boolean = False

        Try
            With typConsignment
                Dim iLine As Integer

                ' Every line, commodity or not, gets the consignment's default tax ID.
                For iLine = 0 To .ConsignmentLines.Length - 1
                    With .ConsignmentLines(iLine)
                        .TaxID = typChargeDetail.TaxID

                        ' Commodity lines keep the figures SetLinesInfo worked out for them,
                        ' stored in _CommodityDetail at the same index as the line. When no detail
                        ' exists for that index, only the charging method and tax change and the
                        ' line's other charge fields stay as they were.
                        If .CommodityID > 0 Then
                            .ChargingMethodID = typPrcCodeVar.lChargeItem_Commodity

                            If Not IsNothing(typChargeDetail._CommodityDetail(iLine)) Then
                                .ChargeQuantity = typChargeDetail._CommodityDetail(iLine).ChargeQty
                                .ChargeRate = typChargeDetail._CommodityDetail(iLine).ChargeRate
                                .ChargeFixedAmt = typChargeDetail._CommodityDetail(iLine).ChargeFixedAmt
                                .MinChargeAmt = typChargeDetail._CommodityDetail(iLine).MinChargeAmt
                                .LineTotal = typChargeDetail._CommodityDetail(iLine).LineTotal
                            End If
                        Else
                            ' Non-commodity lines use the basis Calculate chose for the whole
                            ' consignment: cubic times the cubic conversion unit, or plain weight.
                            ' For example, cubic 1.2 with unit 250 gives a charge quantity of 300.
                            ' Quotes read the Qt fields instead of the actual measurements.
                            If typChargeDetail._ChargingByCubicWeight Then
                                If typConsignment._IsQuote Then
                                    .ChargeQuantity = .QtCubic * typChargeDetail._CubicUnit
                                Else
                                    .ChargeQuantity = .Cubic * typChargeDetail._CubicUnit
                                End If
                            Else
                                If typConsignment._IsQuote Then
                                    .ChargeQuantity = .QtWeight
                                Else
                                    .ChargeQuantity = .Weight
                                End If
                            End If

                            ' All non-commodity lines share the consignment-level rate, fixed
                            ' amount and minimum. LineTotal is only quantity times rate (300 at
                            ' 0.5 gives 150), so the fixed amount and minimum show in their fields
                            ' but are not part of the line total.
                            .ChargeRate = typChargeDetail.ChargeRate
                            .ChargeFixedAmt = typChargeDetail.ChargeFixedAmt
                            .MinChargeAmt = typChargeDetail.MinChargeAmt
                            .ChargingMethodID = typChargeDetail.ChargeMethodID
                            .LineTotal = .ChargeQuantity * .ChargeRate
                        End If

                        ' Tax per line is the default tax rate taken as a percentage, not rounded
                        ' here: a rate of 10 on a line total of 150 gives 15.
                        .LineTax = .LineTotal * (DBStructure.clsTax.GetDefaultTaxRate(_typConnection) * 0.01)
                    End With
                Next
            End With

            bSetConsignChargeDetail = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSetConsignChargeDetail

    End Function
    ''' <summary>
    ''' Runs the full pricing pass and returns the result of CalcExtraCharges, or False if an
    ''' exception was reported. The order of steps matters: line totals feed the cubic conversion,
    ''' freight must be in SubTotal before extra charges that are a percentage of it, and the extra
    ''' charges must be pruned before the header total and tax are taken.
    ''' </summary>
    Public Function Calculate(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment) As Boolean

        Dim bCalculate As Boolean = False
        Try

            ' Replaced by a fresh instance inside SetLinesInfo (ByRef), which fills all the
            ' weight, cubic and commodity totals used below.
            Dim typCalc As New cls_CalculationVariables
            Dim decCubic_preforwarding_preforward As Decimal
            Dim decCubic_preforwarding As Decimal
            Dim decCubic_onforwarding As Decimal
            Dim decCubic_preforwarding_commodity As Decimal

            Dim decCubicUnit As Decimal

            ' Set by CalcExtraCharges to the fuel levy and onforwarding pallet rate rows and
            ' passed on to RemoveDeletedExtraCharges; -1 means that row does not exist.
            Dim iFuelLevyLineNo As Integer = -1
            Dim iOnforwardingPalletRateRowIndex As Integer = -1

            ' Every pricing step appends missing-rate text here, one message per line; the text is
            ' shown once at the end of Calculate.
            Dim sErrorMessage As String = ""

            '*** Added 23/03/2011.
            Dim typChargeDetail As New cls_ConsignmentLineChargeDetail         '*** There is only one charge detail in every consignment.
            ' Starts as a weight-based charge with the default tax; the cubic branch below
            ' switches the method and sets the cubic unit.
            With typChargeDetail
                .TaxID = DBStructure.clsTax.GetDefaultTaxID(_typConnection)
                .ChargeMethodID = typPrcCodeVar.lChargeItem_Kgs
            End With
            '***

            With typConsignment
                ' The status is set first, so even a pass that later fails reports the consignment
                ' as priced.
                .FinancialStatusID = _lConsignFinancialStatusID_Price        'financial status
                '*** Get cubic conversion unit for average weighting.

                decCubicUnit = Me.GetCubicConversionUnit(.DebtorID, .Consignment_Date, typConsignment.ChargeZoneID, False)

                '*** Set quantities for each line.
                Me.SetLinesInfo(typChargeDetail, typConsignment, typCalc, decCubicUnit, sErrorMessage)
            End With


            '*** Get total cubic value of consignment.
            decCubic_preforwarding = Me.GetCubicConversion(typConsignment.DebtorID, typConsignment.Consignment_Date, CDbl(typCalc.TotalCubic), typConsignment.ChargeZoneID, False)
            ' Commodity cubic is converted on the same charge zone rule as the main freight cubic.
            decCubic_preforwarding_commodity = Me.GetCubicConversion(typConsignment.DebtorID, typConsignment.Consignment_Date, CDbl(typCalc.TotalCubic_Commodity), typConsignment.ChargeZoneID, False)

            '*** Get cubic value of onforwarded lines.
            decCubic_preforwarding_preforward = Me.GetCubicConversion(typConsignment.DebtorID, typConsignment.Consignment_Date, CDbl(typCalc.TotalCubic_Onforwarding), typConsignment.SenderAreaID, True)
            ' Onforwarded cubic is converted twice with the onforwarding cubic pricing code, once
            ' for the sender area and once for the receiver area, and the two results are summed
            ' below.
            decCubic_onforwarding = Me.GetCubicConversion(typConsignment.DebtorID, typConsignment.Consignment_Date, CDbl(typCalc.TotalCubic_Onforwarding), typConsignment.ReceiverAreaID, True)

            '*** Get total cubic weight value of consignment.
            With typConsignment
                ' Both onforwarding conversions used the same onforwarded cubic total, so each
                ' area's own factor gives its share.
                .CubicOnForwardWeight = decCubic_preforwarding_preforward + decCubic_onforwarding      'convert cubic onforward to weight
            End With

            Dim decCubic_dg As Decimal              'convert dangerous goods cubic to cubic weight
            ' Dangerous goods cubic is converted like the main freight cubic; the result is used
            ' only if cubic weight wins below.
            decCubic_dg = Me.GetCubicConversion(typConsignment.DebtorID, typConsignment.Consignment_Date, CDbl(typCalc.TotalDangerousGoodsCubic), typConsignment.ChargeZoneID, False)
            ' CubicWeight records the converted freight cubic even when plain weight ends up being
            ' charged.
            typConsignment.CubicWeight = decCubic_preforwarding

            With typConsignment
                ' SubTotal is kept only when the user overrode it; OrgSubTotal and the
                ' onforwarding subtotal are always priced again from zero.
                If .OverrideSubTotal = ICS.Enums.YesNoType.No Then .SubTotal = 0
                '*** Added 18/11/09. - Store the original pricing charge separately and prior to any calulation done to the original charge.
                .OrgSubTotal = 0
                ._OnforwardingSubTotal = 0

                ' Freight is priced only when there is some weight or cubic and the transport mode
                ' does not ignore lines. Otherwise ChargeWeight is just the raw weight and
                ' SubTotal holds only the commodity line-haul added below.
                If (typCalc.TotalWeight > 0 OrElse decCubic_preforwarding > 0 OrElse typCalc.TotalWeight_Onforwarding > 0 OrElse .CubicOnForwardWeight > 0) AndAlso Not ._TransportMode_IgnoreLinesForPricing Then

                    '*** Calculate pricing charge. (Include onforwarded lines.)
                    If typCalc.TotalWeight > 0 Or decCubic_preforwarding > 0 Then

                        '*** Is total cubic weight bigger than total weight in KGs?
                        If decCubic_preforwarding > typCalc.TotalWeight Then


                            '*** Charge calculation by cubic weight.
                            typChargeDetail._ChargingByCubicWeight = True
                            ' SetLineChargeDetail multiplies each line's cubic by this unit to
                            ' give its charge quantity.
                            typChargeDetail._CubicUnit = decCubicUnit
                            ' Marks the consignment charge as cubic-based so the line detail
                            ' reports the cubic charge item.
                            typChargeDetail.ChargeMethodID = typPrcCodeVar.lChargeItem_Cubic


                            ' Cubic weight wins only when strictly greater: weight 400 and cubic 2
                            ' at factor 250 gives 500 > 400, so 500 is priced. A tie (500 and 500)
                            ' goes to the weight branch.
                            Call Charge_ByWeight(typConsignment, decCubic_preforwarding, decCubic_preforwarding_preforward, decCubic_onforwarding, sErrorMessage, typChargeDetail)
                            ' _PricedWeight is the denominator of the dangerous goods proportion
                            ' in ExtraCharge_DangerousGoods.
                            typConsignment._PricedWeight = decCubic_preforwarding

                            typConsignment.ChargeWeight = decCubic_preforwarding
                            ' The onforwarded charge weight is the sum of the two area conversions
                            ' worked out above.
                            typConsignment.ChargeOnForwardWeight = (decCubic_preforwarding_preforward + decCubic_onforwarding)  '*** added 08/06/2011.

                            ' Raw dangerous goods weight is replaced by converted dangerous goods
                            ' cubic, so the proportion in ExtraCharge_DangerousGoods compares
                            ' cubic weight with cubic weight. The same value decides whether
                            ' GenerateAutomaticExtraCharges adds a DG row.
                            typCalc.TotalDangerousGoodsWeight = decCubic_dg

                        Else
                            '*** Charge calculation by weight in KGs.
                            Charge_ByWeight(typConsignment, typCalc.TotalWeight, typCalc.TotalWeight_Onforwarding, typCalc.TotalWeight_Onforwarding, sErrorMessage, typChargeDetail)
                            ' With weight charged, the priced weight is the plain weight of the
                            ' non-commodity lines.
                            typConsignment._PricedWeight = typCalc.TotalWeight

                            ' ChargeWeight is stored as a Double.
                            .ChargeWeight = CDbl(typCalc.TotalWeight)
                            ' An onforwarded charge weight is reported only when the onforwarding
                            ' subtotal is not zero at this point; otherwise it is 0.
                            If ._OnforwardingSubTotal = 0 Then
                                .ChargeOnForwardWeight = 0
                            Else
                                .ChargeOnForwardWeight = decCubic_preforwarding_preforward + decCubic_onforwarding
                            End If

                        End If
                    End If
                    '****

                Else
                    ' No freight was priced, so ChargeWeight is the raw non-commodity weight,
                    ' possibly 0.
                    .ChargeWeight = typCalc.TotalWeight
                End If

                ' Commodity line-haul is added after freight, so the debtor minimum applied in
                ' SetSubTotal covers freight alone. For example, freight 30 with minimum 50
                ' becomes 50, and commodity 40 then gives 90.
                If .OverrideSubTotal = ICS.Enums.YesNoType.No Then .SubTotal += typCalc.TotalCommodityPrice_LineHaul
                '*** Added 18/11/09. - Store the original pricing charge separately and prior to any calulation done to the original charge.
                .OrgSubTotal += typCalc.TotalCommodityPrice_LineHaul
                '***
                ._OnforwardingSubTotal += typCalc.TotalCommodityPrice_Onforwarding

                '*** Generate automatic extra charges.
                Call GenerateAutomaticExtraCharges(typConsignment, typCalc)
                '*** Calculate extra charges.
                bCalculate = CalcExtraCharges(typConsignment, False, typCalc, iFuelLevyLineNo, iOnforwardingPalletRateRowIndex, sErrorMessage)
                '*** Remove deleted extra charges.
                Call RemoveDeletedExtraCharges(typConsignment, iFuelLevyLineNo, iOnforwardingPalletRateRowIndex)
                ' SubTotal is rounded (precision 2) only after the extra charges ran, because the
                ' minimum invoice value row may have raised it.
                .SubTotal = gcmlFunction.RoundNumber(.SubTotal, 2)
                ' The extra charge total set inside CalcExtraCharges is replaced by the sum of the
                ' rows RemoveDeletedExtraCharges kept, so dropped rows stop counting. The minimum
                ' invoice row is left out because it works by raising SubTotal.
                .ExtraCharges = Me.GetConsignmentHeaderExtraCharges(typConsignment)

                ' Tax is taken on subtotal plus extra charges: 100 plus 20 at a rate of 10 gives
                ' 12, and the Total below is 132.
                .Tax = gcmlFunction.RoundNumber((CDec(.SubTotal) + .ExtraCharges) * (CDec(DBStructure.clsTax.GetDefaultTaxRate(_typConnection) / 100)), -1)
                .Total = CDec(.SubTotal) + .ExtraCharges + .Tax
            End With

            ' Onforwarding cost is worked out after pricing from the raw non-commodity weight and
            ' the two converted onforwarding cubic weights.
            Call clsConsignmentCosting.GetOnforwardingCost(typConsignment, CDec(typCalc.TotalWeight), decCubic_preforwarding_preforward, decCubic_onforwarding, _typConnection)

            '*** Added 23/03/2011.
            Call SetLineChargeDetail(typConsignment, typChargeDetail)

            ' Messages are raised only when something was missing, and never when the handler
            ' suppresses messages.
            If sErrorMessage <> "" Then
                If Not _typConnection.chlHandler.SuppressMessages Then
                    With typConsignment
                        ' OnSave shows the dialog only while saving and OnConsignmentChange only
                        ' while editing; Both always shows it. Any other value shows no dialog,
                        ' but the status bar line below still shows the text.
                        Select Case _ePricingAlertType
                            Case ICS.Enums.enumConsignmentPricingAdviceType.OnSave
                                If ._IsFromSaving Then
                                    _typConnection.chlHandler.Msg_Handler(sErrorMessage, MsgBoxStyle.Exclamation)
                                End If
                            Case ICS.Enums.enumConsignmentPricingAdviceType.OnConsignmentChange
                                If Not ._IsFromSaving Then
                                    _typConnection.chlHandler.Msg_Handler(sErrorMessage, MsgBoxStyle.Exclamation)
                                End If
                            Case ICS.Enums.enumConsignmentPricingAdviceType.Both
                                _typConnection.chlHandler.Msg_Handler(sErrorMessage, MsgBoxStyle.Exclamation)
                        End Select
                    End With
                    ' The status bar gets the text whatever the advice type is.
                    _typConnection.chlHandler.ShowMsgOnStatusBar(sErrorMessage)
                End If

            End If

        Catch ex As Exception
            ' Any exception is reported, and the pass returns False because bCalculate is still at
            ' its default.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bCalculate

    End Function



    ''' <summary>
    ''' Makes sure one row carries the code sCode. If a row already has it, nothing changes;
    ''' otherwise the first row with an empty code is replaced with a fresh row, or a new row is
    ''' appended. Rows blanked by RemoveExtraCharge or reset by CalculateExtraChargeLine are reused
    ''' this way.
    ''' </summary>
    Private Function AddExtraCharge(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, sCode As String)
        Try
            ' Looks for an existing row first, so calling this twice with the same code never
            ' makes a duplicate.
            Dim iRowIndex As Integer = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, sCode)

            With typConsignment
                If iRowIndex < 0 Then
                    ' Try to locate an available blank row
                    iRowIndex = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "")

                    ' If no blank line exists add an extra line to the end
                    ' otherwise replace the available blank line
                    If iRowIndex < 0 Then
                        ' ReDim Preserve takes an upper bound, so passing the current Length adds
                        ' exactly one slot: three rows (0 to 2) become four (0 to 3).
                        ReDim Preserve .ExtraChargeLines(.ExtraChargeLines.Length)
                        iRowIndex = .ExtraChargeLines.Length - 1
                        .ExtraChargeLines(iRowIndex) = New ICS.Entities.cls_TMS_ConsignmentExtraCharges
                        .ExtraChargeLines(iRowIndex)._ChargeCode = sCode
                    Else
                        ' A reused blank row gets a new object instead of only a new code, so no
                        ' amounts or flags from the old row carry over.
                        .ExtraChargeLines(iRowIndex) = New ICS.Entities.cls_TMS_ConsignmentExtraCharges
                        .ExtraChargeLines(iRowIndex)._ChargeCode = sCode
                    End If
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns the index of the first row whose code equals sChargeCode, or -1 when there is none
    ''' or the array is empty. An empty sChargeCode finds the first blank row. An exception in the
    ''' loop is reported and returns -1, because the result changes only on a match.
    ''' </summary>
    Private Function GetExtraChargeRowIndex(typExtraChargeLines() As ICS.Entities.cls_TMS_ConsignmentExtraCharges, sChargeCode As String) As Integer

        GetExtraChargeRowIndex = -1
        Try
            Dim iLine As Integer
            For iLine = 0 To typExtraChargeLines.Length - 1
                If typExtraChargeLines(iLine)._ChargeCode = sChargeCode Then
                    GetExtraChargeRowIndex = iLine
                    Exit For
                End If
            Next iLine
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Rebuilds the extra charge rows from scratch on every pricing pass. Rows worth keeping are
    ''' copied into a new array, and then the standard charges are added if missing. Runs before
    ''' CalcExtraCharges, which prices whatever rows this leaves.
    ''' </summary>
    Private Function GenerateAutomaticExtraCharges(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, typCalc As cls_CalculationVariables)
        'Keep overridden and preserved extra charges, then add the automatic extra charges.
        Try

            With typConsignment

                ' A -1 upper bound makes an empty array that rows are appended to.
                Dim typExtraCharges(-1) As ICS.Entities.cls_TMS_ConsignmentExtraCharges
                For Each typExtraCharge As ICS.Entities.cls_TMS_ConsignmentExtraCharges In typConsignment.ExtraChargeLines
                    ' A row survives if the user overrode it, if it is home delivery, the
                    ' transport mode's own extra charge or demurrage. When the sender area is
                    ' preforwarding or the receiver area is onforwarding, every row survives. All
                    ' other rows are dropped and only come back through the additions below.
                    If typExtraCharge.Override = ICS.Enums.YesNoType.Yes _
                            OrElse typConsignment._SenderAreaIsPreforwarding _
                            OrElse typConsignment._ReceiverAreaIsOnforwarding OrElse typExtraCharge._ChargeCode = "HD" _
                            OrElse ((._TransportMode_ExtraChargeID > 0) AndAlso (typExtraCharge.ChargeID = ._TransportMode_ExtraChargeID)) _
                            OrElse typExtraCharge._ChargeCode = typPrcCodeVar.prmDemurrage.Code _
                            Then
                        ReDim Preserve typExtraCharges(typExtraCharges.Length)
                        ' Rows are cloned rather than shared between the old array and the new
                        ' one.
                        typExtraCharges(typExtraCharges.Length - 1) = typExtraCharge.Clone()
                    End If
                Next typExtraCharge

                ' The consignment now holds only the kept rows; old row indexes no longer apply.
                .ExtraChargeLines = typExtraCharges
            End With

            ' A DG row is added only when dangerous goods weight is non-zero. After the cubic
            ' branch in Calculate this is the converted dangerous goods cubic, not the raw weight.
            If typCalc.TotalDangerousGoodsWeight <> 0 Then AddExtraCharge(typConsignment, "DG")
            ' The consignment fee, express, fuel levy and AQIS rows are always present after this,
            ' each added once.
            If GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "BC") < 0 Then AddExtraCharge(typConsignment, "BC")
            If GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "EXP") < 0 Then AddExtraCharge(typConsignment, "EXP")
            If GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "FL") < 0 Then AddExtraCharge(typConsignment, "FL") 'Fuel Levy
            If GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "AQIS") < 0 Then AddExtraCharge(typConsignment, "AQIS") 'AQIS
            ' The minimum invoice row is skipped when the transport mode ignores lines for
            ' pricing; AddExtraCharge's own lookup keeps it from being added twice.
            If Not typConsignment._TransportMode_IgnoreLinesForPricing Then  '*** Added 29/06/2011.
                AddExtraCharge(typConsignment, "MIN")
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Runs after CalcExtraCharges and keeps only the rows that still carry something. Kept rows
    ''' have their totals rounded. The fuel levy row is moved to the end of the array;
    ''' iFuelLevyLineNo must be the index CalcExtraCharges found, before any rebuild.
    ''' </summary>
    Private Sub RemoveDeletedExtraCharges(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, ByRef iFuelLevyLineNo As Integer, iOnforwardingPalletRateRowIndex As Integer)
        'This function removes all the extra charges that are not to be kept.
        Try
            'Rebuild cls_TMS_Consignment.ExtraChargeLines() array.

            Dim typExtraCharges(-1) As ICS.Entities.cls_TMS_ConsignmentExtraCharges

            With typConsignment

                Dim iLine As Integer
                Dim blnSave As Boolean

                ' The tests are taken in order and the first one that matches decides.
                For iLine = 0 To .ExtraChargeLines.Length - 1
                    blnSave = False
                    '*** Keep No-Transport Fee.
                    If ._TransportMode_ExtraChargeID > 0 AndAlso .ExtraChargeLines(iLine).ChargeID = ._TransportMode_ExtraChargeID Then
                        ' The transport mode's own extra charge is kept whatever its total.
                        blnSave = True
                        '*** Keep charged lines other than Fuel Levy.
                    ElseIf .ExtraChargeLines(iLine).ChargeID > 0 AndAlso iLine <> iFuelLevyLineNo AndAlso .ExtraChargeLines(iLine).Total <> 0 Then
                        ' A priced row with a non-zero total is kept, except the fuel levy row,
                        ' which is handled after the loop.
                        blnSave = True
                        '*** Keep lines overridden by user other than Fuel Levy.
                    ElseIf .ExtraChargeLines(iLine).Override = ICS.Enums.YesNoType.Yes AndAlso iLine <> iFuelLevyLineNo Then
                        ' User-overridden rows are kept even with a zero total, again except fuel
                        ' levy.
                        blnSave = True
                        '*** Insert 09/07/2009 (Add condition for Onforwarding Pallet Rate.)
                    ElseIf (typConsignment._SenderAreaIsPreforwarding OrElse typConsignment._ReceiverAreaIsOnforwarding) _
                            AndAlso iLine = iOnforwardingPalletRateRowIndex Then
                        ' The pallet rate row is kept when the consignment has a preforwarding or
                        ' onforwarding area, even if its total is zero.
                        blnSave = True
                    ' Of the rows left, only those coded home delivery or demurrage (by their
                    ' configured codes) are kept. Rows with an empty code and every other code are
                    ' dropped.
                    ElseIf .ExtraChargeLines(iLine)._ChargeCode <> typPrcCodeVar.prmHomeDelivery.Code _
                            OrElse .ExtraChargeLines(iLine)._ChargeCode = "" Then
                        If .ExtraChargeLines(iLine)._ChargeCode <> typPrcCodeVar.prmDemurrage.Code OrElse .ExtraChargeLines(iLine)._ChargeCode = "" Then
                            blnSave = False
                        Else
                            blnSave = True
                        End If
                    Else
                        blnSave = True
                    End If


                    If blnSave Then
                        ReDim Preserve typExtraCharges(typExtraCharges.Length)
                        typExtraCharges(typExtraCharges.Length - 1) = .ExtraChargeLines(iLine)
                        With typExtraCharges(typExtraCharges.Length - 1)
                            ' Kept rows are rounded here; the fuel levy row appended below is not
                            ' rounded again.
                            .Total = gcmlFunction.RoundNumber(.Total, -1)
                        End With
                    End If

                Next
                '*** Added 10/05/2011 - Fix re-calculation of Fuel Levy. (Reference LRQAPP00000981).
                If iFuelLevyLineNo > -1 AndAlso iFuelLevyLineNo < .ExtraChargeLines.Length AndAlso .ExtraChargeLines(iFuelLevyLineNo).ChargeID > 0 Then
                    ' The fuel levy row goes last, but only if it was priced (ChargeID above 0)
                    ' and its index is still inside the array.
                    ReDim Preserve typExtraCharges(typExtraCharges.Length)
                    typExtraCharges(typExtraCharges.Length - 1) = .ExtraChargeLines(iFuelLevyLineNo)
                End If

                ' The consignment takes the pruned array, so indexes found before this call are
                ' out of date.
                .ExtraChargeLines = typExtraCharges
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Sums the totals of all priced rows (ChargeID above 0) except the first "MIN" row, because
    ''' the minimum invoice value raises SubTotal instead of adding a charge. Calculate uses the
    ''' result as the header extra charge figure.
    ''' </summary>
    Private Function GetConsignmentHeaderExtraCharges(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment) As Decimal
        'Returns header total extra charge amount.
        '*** - Does not include Min Inv line value.

        GetConsignmentHeaderExtraCharges = 0

        Try
            With typConsignment

                ' Only the first "MIN" row is left out; -1 means none, and then every priced row
                ' counts.
                Dim iMinInvValueRow As Integer = GetExtraChargeRowIndex(.ExtraChargeLines, "MIN")  '*** Get Min Invoice Line.

                Dim iLine As Integer
                For iLine = 0 To .ExtraChargeLines.Length - 1
                    ' Rows with ChargeID 0, such as a minimum invoice row that was not applied,
                    ' add nothing.
                    If .ExtraChargeLines(iLine).ChargeID > 0 And iLine <> iMinInvValueRow Then
                        GetConsignmentHeaderExtraCharges += .ExtraChargeLines(iLine).Total
                    End If
                Next iLine
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The sum is rounded with RoundNumber before it is returned; after an exception the
        ' partial sum is still rounded and returned.
        Return gcmlFunction.RoundNumber(GetConsignmentHeaderExtraCharges, -1)
    End Function
#Region "     Calculation Functions - Charge Lines    "
    ''' <summary>
    ''' Fills typCalc with fresh totals from the consignment lines and prices each commodity line on
    ''' its own. Non-commodity lines add to TotalWeight and TotalCubic, which become the freight
    ''' basis. Commodity lines add to the commodity totals and get a per-line price in
    ''' typLineChargeDetail._CommodityDetail. Both kinds add to the onforwarding totals. Quotes read
    ''' the Qt measurements, processed consignments the actual ones.
    ''' </summary>
    Private Function SetLinesInfo(ByRef typLineChargeDetail As cls_ConsignmentLineChargeDetail, ByVal typConsignment As ICS.Entities.cls_TMS_Consignment, ByRef typCalc As cls_CalculationVariables, decCubicUnit As Decimal, ByRef sErrorMessage As String) As Boolean
        Dim bSetLinesInfo As Boolean = False

        Try
            '*** Get common commodity detail.
            Dim typCommodityConditions As ICS.Entities.cls_PricingSearch = New ICS.Entities.cls_PricingSearch()
            ' Holds the charge quantity of the current commodity line, worked out by
            ' GetCommodityChargeQty.
            Dim dblSpecificCommodityQty As Decimal = Nothing
            Dim typCommodityPricingCriteria As ICS.Entities.cls_PricingSearch = Nothing
            Dim typCommodityChargeDetail As cls_ConsignmentLineCommodityChargeDetail = Nothing
            Dim bMinCommodityChargeApplied As Boolean
            Dim decTotalWithCommodityApplied As Decimal

            '*** Used for all commodity lines.
            With typCommodityConditions     '*** Insert 20/08/09. (Needed for displaying total commodity price line.)
                ' The common criteria use the commodity area-to-area direct pricing code; per
                ' line, the area and commodity IDs are set on them and then cloned.
                Dim typPrcCode_CommAtoAD As ICS.Entities.cls_Param = typPrcCodeVar.prmCommodityAreaToAreaDirect
                .PricingCodeID = typPrcCode_CommAtoAD.ID
                .PricingTableID_1 = typConsignment.DebtorID
                .IsQuantityBreak = typPrcCode_CommAtoAD.FlagField1
                .SearchDate = typConsignment.Consignment_Date.Date
            End With
            '***

            typCalc = New cls_CalculationVariables

            With typConsignment
                ' The quote branch and the processed branch below are the same except for which
                ' measurement fields they read.
                If ._IsQuote Then
                    Dim iLine As Integer
                    For iLine = 0 To .ConsignmentLines.Length - 1
                        With .ConsignmentLines(iLine)
                            ' Dangerous goods lines add to the DG totals whether or not they are
                            ' commodity lines.
                            If .DGFreightFlag = ICS.Enums.YesNoType.Yes Then        '*** Gets cubic weight of dangerous goods.
                                typCalc.TotalDangerousGoodsWeight += .QtWeight
                                typCalc.TotalDangerousGoodsCubic += .QtCubic
                            End If
                            If .CommodityID > 0 Then
                                ' The quantity depends on the commodity's charge method (cubic,
                                ' weight, length or items), with decCubicUnit used for
                                ' weight-method commodities.
                                dblSpecificCommodityQty = Me.GetCommodityChargeQty(typConsignment, iLine, .CommodityID, decCubicUnit)
                                With typCommodityConditions
                                    .PricingTableID_1 = typConsignment.DebtorID
                                    .PricingTableID_2 = typConsignment.SenderAreaID
                                    .PricingTableID_3 = typConsignment.ReceiverAreaID
                                    .PricingTableID_4 = typConsignment.ConsignmentLines(iLine).CommodityID
                                End With

                                typCommodityChargeDetail = New cls_ConsignmentLineCommodityChargeDetail

                                ' Each line prices a clone, so lookups that change the criteria
                                ' cannot affect the next line. Because GetCommodityPrice takes the
                                ' criteria ByRef and may swap in a fallback clone, the rate and
                                ' amounts read below come from whichever search succeeded.
                                typCommodityPricingCriteria = typCommodityConditions.Clone
                                bMinCommodityChargeApplied = False

                                ' A zero quantity is not looked up and gives a zero line total.
                                If dblSpecificCommodityQty <> 0 Then
                                    typCommodityChargeDetail.LineTotal = GetCommodityPrice(iLine, typConsignment, typCommodityPricingCriteria, dblSpecificCommodityQty, sErrorMessage, ._CommodityCode, bMinCommodityChargeApplied)
                                Else
                                    typCommodityChargeDetail.LineTotal = 0
                                End If

                                ' The rate and fixed amount are recorded whether or not the
                                ' minimum replaced the computed price.
                                typCommodityChargeDetail.ChargeRate = typCommodityPricingCriteria.VariableValue
                                typCommodityChargeDetail.ChargeFixedAmt = typCommodityPricingCriteria.FixedValue

                                ' The minimum is recorded only when it actually set the price, so
                                ' a non-zero MinChargeAmt tells the line detail that the minimum
                                ' applied.
                                If bMinCommodityChargeApplied Then
                                    typCommodityChargeDetail.MinChargeAmt = typCommodityPricingCriteria.MinimumValue
                                Else
                                    typCommodityChargeDetail.MinChargeAmt = 0
                                End If

                                typCommodityChargeDetail.ChargeQty = dblSpecificCommodityQty
                                typCalc.TotalCommodityPrice_LineHaul += typCommodityChargeDetail.LineTotal
                                ' Stored at the same index as the line; SetLineChargeDetail reads
                                ' it back by that index.
                                typLineChargeDetail._CommodityDetail(iLine) = typCommodityChargeDetail

                                ' Commodity lines add to the onforwarding and commodity totals but
                                ' not to TotalWeight or TotalCubic, so they are not charged
                                ' freight a second time.
                                typCalc.TotalWeight_Onforwarding += .QtWeight
                                typCalc.TotalCubic_Onforwarding += .QtCubic

                                typCalc.TotalWeight_Commodity += .QtWeight
                                typCalc.TotalCubic_Commodity += .QtCubic

                            Else
                                ' Only non-commodity lines make up the freight basis that
                                ' Calculate compares and prices.
                                typCalc.TotalWeight += .QtWeight
                                typCalc.TotalCubic += .QtCubic
                                typCalc.TotalWeight_Onforwarding += .QtWeight
                                typCalc.TotalCubic_Onforwarding += .QtCubic
                            End If

                        End With

                    Next
                Else
                    '*** Processed consignment.
                    Dim iLine As Integer

                    ' Same as the quote loop above, but it reads Weight, Cubic and the other
                    ' actual measurements.
                    For iLine = 0 To .ConsignmentLines.Length - 1
                        With .ConsignmentLines(iLine)
                            If .DGFreightFlag = ICS.Enums.YesNoType.Yes Then    '*** Gets cubic weight of dangerous goods.
                                typCalc.TotalDangerousGoodsWeight += .Weight
                                typCalc.TotalDangerousGoodsCubic += .Cubic
                            End If

                            If .CommodityID > 0 Then
                                dblSpecificCommodityQty = Me.GetCommodityChargeQty(typConsignment, iLine, .CommodityID, decCubicUnit)
                                With typCommodityConditions
                                    .PricingTableID_1 = typConsignment.DebtorID
                                    .PricingTableID_2 = typConsignment.SenderAreaID
                                    .PricingTableID_3 = typConsignment.ReceiverAreaID
                                    .PricingTableID_4 = typConsignment.ConsignmentLines(iLine).CommodityID
                                End With

                                typCommodityChargeDetail = New cls_ConsignmentLineCommodityChargeDetail

                                typCommodityPricingCriteria = typCommodityConditions.Clone
                                bMinCommodityChargeApplied = False

                                If dblSpecificCommodityQty <> 0 Then
                                    typCommodityChargeDetail.LineTotal = GetCommodityPrice(iLine, typConsignment, typCommodityPricingCriteria, dblSpecificCommodityQty, sErrorMessage, ._CommodityCode, bMinCommodityChargeApplied)
                                Else
                                    typCommodityChargeDetail.LineTotal = 0
                                End If

                                typCommodityChargeDetail.ChargeRate = typCommodityPricingCriteria.VariableValue
                                typCommodityChargeDetail.ChargeFixedAmt = typCommodityPricingCriteria.FixedValue

                                If bMinCommodityChargeApplied Then
                                    typCommodityChargeDetail.MinChargeAmt = typCommodityPricingCriteria.MinimumValue
                                Else
                                    typCommodityChargeDetail.MinChargeAmt = 0
                                End If

                                typCommodityChargeDetail.ChargeQty = dblSpecificCommodityQty

                                typCalc.TotalCommodityPrice_LineHaul += typCommodityChargeDetail.LineTotal
                                typLineChargeDetail._CommodityDetail(iLine) = typCommodityChargeDetail

                                typCalc.TotalWeight_Onforwarding += .Weight
                                typCalc.TotalCubic_Onforwarding += .Cubic

                                typCalc.TotalWeight_Commodity += .Weight
                                typCalc.TotalCubic_Commodity += .Cubic
                            Else
                                typCalc.TotalWeight += .Weight
                                typCalc.TotalCubic += .Cubic

                                typCalc.TotalWeight_Onforwarding += .Weight
                                typCalc.TotalCubic_Onforwarding += .Cubic
                            End If

                        End With

                    Next
                End If
            End With

            bSetLinesInfo = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSetLinesInfo

    End Function
#End Region
#Region "     Calculation Functions - Commodity    "
    ''' <summary>
    ''' Builds commodity area-to-area criteria for one commodity (debtor, sender area, receiver
    ''' area, commodity, consignment date) and fills them with one debtor pricing lookup, with no
    ''' fallback search.
    ''' </summary>
    Private Function GetCommodityPricingCondition(typConsignment As ICS.Entities.cls_TMS_Consignment, ByVal lCommodityID As Long) As ICS.Entities.cls_PricingSearch
        Dim typPricingSearch As New ICS.Entities.cls_PricingSearch

        Try
            ' Commodity 0 returns the empty criteria without any lookup, so callers get zero rate,
            ' fixed amount and minimum.
            If lCommodityID = 0 Then Return typPricingSearch  '*** Added 11/06/2009. Commodity = 0 => Does not find commodity pricing.
            Dim typPrcCode As ICS.Entities.cls_Param = typPrcCodeVar.prmCommodityAreaToAreaDirect
            With typPricingSearch
                .PricingCodeID = typPrcCode.ID
                .IsQuantityBreak = typPrcCode.FlagField1

                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.SenderAreaID
                .PricingTableID_3 = typConsignment.ReceiverAreaID
                .PricingTableID_4 = lCommodityID
                .SearchDate = typConsignment.Consignment_Date.Date
            End With

            ' The lookup writes its rate, fixed amount and minimum into the same criteria object
            ' that is returned.
            DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPricingSearch

    End Function
    ''' <summary>
    ''' Returns the price of one commodity line. Cumulative debtors are priced over quantity-break
    ''' bands, all others at rate times quantity plus fixed amount. The commodity minimum acts as a
    ''' floor, and bMinimumApplied reports whether it was used. A missing rate adds a message naming
    ''' the commodity unless the subtotal is overridden.
    ''' </summary>
    Private Function GetCommodityPrice(lConLineNo As Long, typConsignment As ICS.Entities.cls_TMS_Consignment, ByRef typPricingSearch As ICS.Entities.cls_PricingSearch, decQty As Decimal, ByRef sErrorMessage As String, sCommodityCode As String, ByRef bMinimumApplied As Boolean) As Decimal

        GetCommodityPrice = 0
        Dim bFound As ICS.Enums.TrueFalseErrorType

        Try
            With typPricingSearch
                ' Rate and fixed amount start at zero before the lookup fills them.
                .VariableValue = 0
                .FixedValue = 0
            End With

            '*** Check if debtor pricing is cumulative for cumulative quantity pricing.
            With typConsignment
                Dim typQtyBreaks() As ICS.Entities.cls_PricingQuantityBreak
                ' The cumulative choice comes from the customer record, so each debtor is priced
                ' one way for all its commodity lines.
                If .Customer.DebtorPricingMethod = _lDebtorPricingMethod_Cumulative Then
                    bFound = Me.GetDebtorPricingValues_QtyBreak_AreaToArea(typPricingSearch, typQtyBreaks)

                    Dim decStorageValue As Decimal = Nothing
                    Dim iLine As Integer = Nothing
                    ' Bands are read in order and summed until the band holding the quantity is
                    ' reached. For bands 1–10 at 5 and 11–50 at 4, a quantity of 20 gives (10−1)×5
                    ' = 45 for the full first band, then (20−11+1)×4 = 40 plus that band's fixed
                    ' amount.
                    For iLine = 0 To typQtyBreaks.Length - 1
                        With typQtyBreaks(iLine)
                            ' A band that ends at or below the quantity counts in full and adds no
                            ' fixed amount. A quantity equal to QtyTo takes the whole band and
                            ' moves on to the next one.
                            If .QtyTo <= decQty Then
                                decStorageValue += (.QtyTo - .QtyFrom) * .ValuePerUnit
                            Else
                                If .QtyFrom <= decQty Then
                                    ' A band starting at 1 charges the whole quantity; other bands
                                    ' count from QtyFrom inclusive, which is why 1 is added. If
                                    ' the quantity is below the band's start, nothing is added and
                                    ' the loop still stops.
                                    If .QtyFrom = 1 Then
                                        decStorageValue += (decQty * .ValuePerUnit) + .FixedValue
                                    Else
                                        decStorageValue += (((decQty - .QtyFrom) + 1) * .ValuePerUnit) + .FixedValue
                                    End If
                                End If
                                Exit For
                            End If
                        End With
                    Next iLine
                    ' A quantity above every band sums all bands in full with no fixed amount.
                    GetCommodityPrice = gcmlFunction.RoundNumber(decStorageValue, -1)
                Else
                    ' The search quantity is set so a quantity-break lookup can pick the right
                    ' band rate.
                    typPricingSearch.SearchQuantity = decQty
                    bFound = Me.GetDebtorPricing_AreaToArea(typPricingSearch)
                    ' Non-cumulative example: quantity 12 at rate 3 plus fixed 5 gives 41 before
                    ' rounding.
                    GetCommodityPrice = gcmlFunction.RoundNumber((decQty * typPricingSearch.VariableValue) + typPricingSearch.FixedValue, -1)
                End If
            End With


            '*** Use commodity's minimum charge if greater than storage charge.
            If GetCommodityPrice < typPricingSearch.MinimumValue Then
                ' Example: a computed 41 against a minimum of 60 gives 60, with the flag set so
                ' SetLinesInfo records the minimum.
                GetCommodityPrice = typPricingSearch.MinimumValue
                bMinimumApplied = True
            Else
                bMinimumApplied = False
            End If
            With typConsignment
                ' The message is added for any result other than Yes, so an error result from the
                ' lookup is reported the same way as not found.
                If bFound <> ICS.Enums.TrueFalseErrorType.Yes And .OverrideSubTotal = ICS.Enums.YesNoType.No Then
                    sErrorMessage += _typConnection.chlHandler.GetMLMessage("frmConsignment_46", New String() {sCommodityCode}) + vbCrLf
                End If
            End With


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Returns only the quantity a commodity line is charged on; pricing is done elsewhere.
    ''' Exceptions are reported and leave 0.
    ''' </summary>
    Private Function GetCommodityChargeQty(typConsignment As ICS.Entities.cls_TMS_Consignment, lConLineNo As Long, lCommodityID As Long, decCubicUnit As Decimal) As Decimal
        'Gets commodity quantity to charge according to charge method in the commodity code table.
        'This function only gets the commodity quantity. It does not do the pricing calculation.

        GetCommodityChargeQty = 0
        Try
            Dim dblChargeMethodID As Double

            With typConsignment
                ' The commodity's charge method ID comes back as text, so Val turns it into a
                ' number before it is compared with the Long method IDs.
                dblChargeMethodID = Val(_typCommodityVar.GetCommodity(lCommodityID, ICS.Enums.ReturnTypes.ChargeMethodID))
                Select Case dblChargeMethodID
                    ' Cubic-method commodities are charged on the line's cubic as it stands, with
                    ' no conversion.
                    Case _typCommodityChargeMethod.lChargeMethodID_Cubic
                        '*** Get cubic quantity for commodity.
                        If ._IsQuote Then
                            GetCommodityChargeQty = .ConsignmentLines(lConLineNo).QtCubic
                        Else
                            GetCommodityChargeQty = .ConsignmentLines(lConLineNo).Cubic
                        End If
                    ' Weight-method commodities take the larger of weight and converted cubic
                    ' weight. For example, weight 80 and cubic 0.4 with unit 250 gives a cubic
                    ' weight of 100, so 100 is charged; on a tie the weight is used.
                    Case _typCommodityChargeMethod.lChargeMethodID_Weight
                        '*** Compare weight to cubic weight and get bigger one.
                        Dim decWeight As Decimal
                        Dim decCubicWeight As Decimal
                        If ._IsQuote Then
                            decWeight = .ConsignmentLines(lConLineNo).QtWeight
                            decCubicWeight = decCubicUnit * .ConsignmentLines(lConLineNo).QtCubic '*** Calculated cubic weight = cubic unit * line cubic quantity.
                        Else
                            decWeight = .ConsignmentLines(lConLineNo).Weight
                            decCubicWeight = decCubicUnit * .ConsignmentLines(lConLineNo).Cubic
                        End If

                        If decCubicWeight > decWeight Then
                            GetCommodityChargeQty = decCubicWeight
                        Else
                            GetCommodityChargeQty = decWeight
                        End If
                    ' Length-method commodities are charged on the line length divided by 100, so
                    ' a length of 250 gives 2.5.
                    Case _typCommodityChargeMethod.lChargeMethodID_Length
                        If ._IsQuote Then
                            GetCommodityChargeQty = .ConsignmentLines(lConLineNo).QtLength
                        Else
                            GetCommodityChargeQty = .ConsignmentLines(lConLineNo).Length
                        End If
                        GetCommodityChargeQty = GetCommodityChargeQty / 100
                    ' Any other method counts items, and counts pallets when items is 0; if both
                    ' are 0 the quantity is 0 and SetLinesInfo skips the price lookup.
                    Case Else
                        If ._IsQuote Then
                            If .ConsignmentLines(lConLineNo).QtItems = 0 Then
                                GetCommodityChargeQty = .ConsignmentLines(lConLineNo).QtPallets
                            Else
                                GetCommodityChargeQty = .ConsignmentLines(lConLineNo).QtItems
                            End If
                        Else
                            If .ConsignmentLines(lConLineNo).Items = 0 Then
                                GetCommodityChargeQty = .ConsignmentLines(lConLineNo).Pallets
                            Else
                                GetCommodityChargeQty = .ConsignmentLines(lConLineNo).Items
                            End If
                        End If
                End Select
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
#Region "    Calculation Function By Weight  "

    ''' <summary>
    ''' Prices freight for one weight (plain or cubic) using freight area-to-area direct pricing
    ''' between the consignment's sender and receiver areas. It clears the running subtotals first
    ''' so the amounts SetSubTotal adds start from zero. Returns True unless an exception was
    ''' reported.
    ''' </summary>
    Private Function Charge_ByWeight(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, ByVal decWeight As Decimal, decPreforwardingWeight As Decimal, decOnforwardingWeight As Decimal, ByRef sErrorMessage As String, ByRef typLineChargeDetail As cls_ConsignmentLineChargeDetail) As Boolean

        Dim bLogChargeType As Boolean = False
        Try
            Dim typPricingSearch As ICS.Entities.cls_PricingSearch
            With typConsignment
                ' SetSubTotal adds to these fields, so they are cleared first; an overridden
                ' SubTotal is kept, while OrgSubTotal and the onforwarding subtotal are always
                ' cleared.
                If .OverrideSubTotal = ICS.Enums.YesNoType.No Then .SubTotal = 0 '*** Replace '= .SubTotal +' but '=' 10/08/09.
                '*** Added 17/11/09. - Store the original pricing charge separately and prior to any calulation done to the original charge.
                .OrgSubTotal = 0
                ._OnforwardingSubTotal = 0
            End With

            typPricingSearch = New ICS.Entities.cls_PricingSearch
            With typPricingSearch
                ' The freight pricing code ID is a shared member of clsPricingCodeVariables, while
                ' its quantity-break flag comes from the instance loaded in the constructor.
                .PricingCodeID = clsPricingCodeVariables.lPricingCodeID_FreightAreaToAreaDirect
                .IsQuantityBreak = typPrcCodeVar.prmFreightAreaToAreaDirect.FlagField1

                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.SenderAreaID
                .PricingTableID_3 = typConsignment.ReceiverAreaID
                ' Tables 4 and 5 are cleared so the search matches only on debtor and the two
                ' areas.
                .PricingTableID_4 = 0
                .PricingTableID_5 = 0
                ' The time of day is dropped so rates are matched on the consignment's calendar
                ' date.
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                .SearchQuantity = decWeight
            End With
            '*** Do not set subtotal if weight is 0.
            If decWeight <> 0 Then Call SetSubTotal(typConsignment, typPricingSearch, decWeight, sErrorMessage, typLineChargeDetail)

            ' Success is returned even when weight was 0 and no price was set.
            bLogChargeType = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bLogChargeType

    End Function

    ''' <summary>
    ''' Adds the freight price for decWeight to SubTotal (unless overridden) and OrgSubTotal.
    ''' Cumulative debtors are priced over quantity-break bands, all others at weight times rate
    ''' plus fixed. The debtor minimum is then used as a floor on both subtotals, and a missing rate
    ''' adds a message naming the two areas.
    ''' </summary>
    Private Function SetSubTotal(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, typPricingSearch As ICS.Entities.cls_PricingSearch, decWeight As Decimal, ByRef sErrorMessage As String, ByRef typLineChargeDetail As cls_ConsignmentLineChargeDetail) As Boolean

        Dim bSubTotal As Boolean = False
        Dim bFound As ICS.Enums.TrueFalseErrorType
        Try
            With typConsignment
                '*** Check if debtor pricing is cumulative for cumulative quantity pricing.
                If .Customer.DebtorPricingMethod = _lDebtorPricingMethod_Cumulative Then
                    Dim typQtyBreaks() As ICS.Entities.cls_PricingQuantityBreak
                    ' The band search tries narrower criteria first, then drops the second table
                    ' ID and then the debtor, as GetDebtorPricingValues_QtyBreak_AreaToArea does.
                    bFound = Me.GetDebtorPricingValues_QtyBreak_AreaToArea(typPricingSearch, typQtyBreaks)

                    Dim decStorageValue As Decimal = 0
                    Dim iLine As Integer = Nothing
                    For iLine = 0 To typQtyBreaks.Length - 1
                        With typQtyBreaks(iLine)
                            ' Full bands add (QtyTo − QtyFrom) × rate with no fixed amount, and
                            ' the band holding the weight adds (weight − QtyFrom) × rate plus its
                            ' fixed amount. For bands 0–100 at 2 and 100–500 at 1.5 with fixed 10,
                            ' weight 250 gives 200 + 235 = 435.
                            If .QtyTo <= decWeight Then
                                decStorageValue += (.QtyTo - .QtyFrom) * .ValuePerUnit
                            Else
                                If .QtyFrom <= decWeight Then
                                    decStorageValue += ((decWeight - .QtyFrom) * .ValuePerUnit) + .FixedValue
                                End If
                                Exit For
                            End If
                        End With
                    Next iLine
                    ' The band sum is rounded once and added to both subtotals; on this path no
                    ' rate or fixed amount is recorded in the line detail.
                    If .OverrideSubTotal = ICS.Enums.YesNoType.No Then .SubTotal += gcmlFunction.RoundNumber(decStorageValue, -1)   '*** Replace '= .SubTotal +' but '=' 10/08/09.
                    '*** Added 18/11/09. - Store the original pricing charge separately and prior to any calulation done to the original charge.
                    .OrgSubTotal += gcmlFunction.RoundNumber(decStorageValue, -1)
                    '***
                Else
                    ' The lookup can fall back to a search with a field cleared or without the
                    ' debtor, and the rate found is written back into typPricingSearch.
                    bFound = Me.GetDebtorPricing_AreaToArea(typPricingSearch)
                    ' Example: weight 500 at rate 0.8 plus fixed 20 gives 420, added to SubTotal
                    ' and OrgSubTotal.
                    If .OverrideSubTotal = ICS.Enums.YesNoType.No Then .SubTotal += gcmlFunction.RoundNumber((decWeight * typPricingSearch.VariableValue) + typPricingSearch.FixedValue, -1)   '*** Replace '= .SubTotal +' but '=' 10/08/09.
                    '*** Added 18/11/09. - Store the original pricing charge separately and prior to any calulation done to the original charge.
                    .OrgSubTotal += gcmlFunction.RoundNumber((decWeight * typPricingSearch.VariableValue) + typPricingSearch.FixedValue, -1)
                    ' On this path the rate and fixed amount are kept for the line detail that
                    ' SetLineChargeDetail writes later.
                    typLineChargeDetail.ChargeRate = typPricingSearch.VariableValue
                    typLineChargeDetail.ChargeFixedAmt = typPricingSearch.FixedValue
                    '***
                End If

                '*** Use Debtor's minimum charge if greater than storage charge.
                '*** Override will be affected by minimum charge.
                If .OverrideSubTotal = ICS.Enums.YesNoType.No Then
                    ' With a minimum of 450, the 420 above becomes 450 and the line detail records
                    ' the minimum; an overridden SubTotal is never raised.
                    If .SubTotal < typPricingSearch.MinimumValue Then
                        .SubTotal = typPricingSearch.MinimumValue
                        typLineChargeDetail.MinChargeAmt = typPricingSearch.MinimumValue
                    End If
                End If
                ' OrgSubTotal is always raised to the minimum, even when the user overrode
                ' SubTotal.
                If .OrgSubTotal < typPricingSearch.MinimumValue Then .OrgSubTotal = typPricingSearch.MinimumValue

                '*** Insert 09/07/2009 (Stop calculating (deleting charges) but add error message if pricing rates are not entered.)
                If bFound <> ICS.Enums.TrueFalseErrorType.Yes And .OverrideSubTotal = ICS.Enums.YesNoType.No Then
                    ' Any result other than Yes adds the message, but it is skipped when the
                    ' subtotal is overridden because the user's figure stands anyway.
                    sErrorMessage += _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_3", New String() {._SenderAreaCode, ._ReceiverAreaCode}) + vbCrLf  '*** 'No pricing rates have been entered for this pricing type, area (from area = " & .SenderAreaCode & ", to area " & .ReceiverAreaCode & ").'
                End If
                '***

                bSubTotal = True
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSubTotal

    End Function

#End Region
#Region "    Calculation Function - Extra Charges    "

    ''' <summary>
    ''' Prices one extra charge row by its code and writes the result into that row. An index past
    ''' the end is treated as nothing to do and returns True. Friend, so other code in the assembly
    ''' can price one row on its own. ExtraCharge_DangerousGoods reads typCalc when the priced
    ''' weight is non-zero, so a caller pricing a DG row should pass it.
    ''' </summary>
    Friend Function CalculateExtraChargeLine(ByRef sErrorMessage As String, typConsignment As ICS.Entities.cls_TMS_Consignment, iExtraChargeLine As Integer, Optional ByVal typCalc As cls_CalculationVariables = Nothing) As Boolean

        Try

            ' UBound is the last valid index, so any iExtraChargeLine above it is ignored.
            If iExtraChargeLine > UBound(typConsignment.ExtraChargeLines, 1) Then Return True

            With typConsignment.ExtraChargeLines(iExtraChargeLine)
                ' A non-overridden row with quantity 0 gets 1, so charges worked out as quantity
                ' times rate do not come out as zero.
                If .Override = ICS.Enums.YesNoType.No Then
                    If .Quantity = 0 Then .Quantity = 1
                End If
            End With

            ' Rows are matched by their literal code; the routines called then set each row's code
            ' from the configured parameters.
            Select Case typConsignment.ExtraChargeLines(iExtraChargeLine)._ChargeCode
                Case "DG"
                    Call ExtraCharge_DangerousGoods(typConsignment, iExtraChargeLine, typCalc)
                Case "BC"
                    Call ExtraCharge_ConsignmentFee(typConsignment, iExtraChargeLine)
                Case "EXP"
                    Call ExtraCharge_ExpressCharges(typConsignment, iExtraChargeLine)
                Case "DEM"
                    Call ExtraCharge_Demurrage(typConsignment, iExtraChargeLine)
                Case "OPL"  'Onforwarding Pallet Rate
                    Call ExtraCharge_OnforwardingPalletRate(typConsignment, iExtraChargeLine, sErrorMessage)
                ' Fuel levy is left alone here because it depends on the totals of the other rows;
                ' CalcExtraCharges prices it after all of them.
                Case "FL"   'Fuel Levy
                Case "HD" 'Home Delivery
                    Call ExtraCharge_HomeDelivery(typConsignment, iExtraChargeLine, sErrorMessage)
                Case "TAXI"
                    Call ExtraCharge_TaxiTruckRate(typConsignment, iExtraChargeLine, sErrorMessage)
                Case "AQIS"
                    Call ExtraCharge_AQIS(typConsignment, iExtraChargeLine)
                Case "MIN"
                    '*** Calculate Extra charge - Minimum invoice value.
                    Call ExtraCharge_MinimumInvoiceValue(typConsignment, iExtraChargeLine, sErrorMessage)
                Case Else
                    ' An unknown code with no charge ID becomes a fresh row with an empty code,
                    ' which RemoveDeletedExtraCharges drops and AddExtraCharge can reuse. An
                    ' unknown code that has a charge ID is kept as it is.
                    If typConsignment.ExtraChargeLines(iExtraChargeLine).ChargeID = 0 Then typConsignment.ExtraChargeLines(iExtraChargeLine) = New ICS.Entities.cls_TMS_ConsignmentExtraCharges

            End Select

            ' True only if the whole dispatch ran without an exception; otherwise the default
            ' False is returned.
            CalculateExtraChargeLine = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Prices every extra charge row in array order, then works out the fuel levy last because it
    ''' is a percentage of the other rows. It sets ExtraCharges and Total on the consignment and
    ''' returns iFuelLevyLineNo and iOnforwardingPalletRateRowIndex through ByRef. Returns True
    ''' unless an exception was reported.
    ''' </summary>
    Private Function CalcExtraCharges(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, bCalculateTotal As Boolean, typCalc As cls_CalculationVariables, ByRef iFuelLevyLineNo As Integer, ByRef iOnforwardingPalletRateRowIndex As Integer, ByRef sErrorMessage As String) As Boolean
        Dim bCalcExtraCharges As Boolean = False

        Try
            Dim decTotalOtherExtraCharges As Decimal = Nothing
            Dim decTotalOtherExtraCharges_Override As Decimal = Nothing '*** Insert 13/03/09.
            Dim decFuelLevyAmount As Decimal = Nothing
            Dim decTotalOnforwarding_ExclOnforwardingMin As Decimal = Nothing
            Dim decDGAmount As Decimal = Nothing

            Dim decFuelLevyRate As Decimal = Nothing
            Dim bOverrideFuelLevy As Boolean = False
            Dim iMinInvAmtLineNo As Integer = -1

            Dim decFuelLevyAmountByRow As Decimal '*** Added 08/12/09.

            ' Both indexes are reset so a missing row leaves -1 for RemoveDeletedExtraCharges.
            iFuelLevyLineNo = -1
            iOnforwardingPalletRateRowIndex = -1

            With typConsignment
                Dim iLine As Integer
                ' Rows are priced in array order, so a row that reads SubTotal (home delivery,
                ' dangerous goods) sees a raise made by the minimum invoice row only if that row
                ' comes earlier in the array.
                For iLine = 0 To .ExtraChargeLines.Length - 1
                    Select Case .ExtraChargeLines(iLine)._ChargeCode
                        Case "FL"
                            iFuelLevyLineNo = iLine

                        Case "OPL"
                            '*** Get the row index which refers to the Onforwarding Pallet Rate row.
                            iOnforwardingPalletRateRowIndex = iLine

                        Case "MIN"
                            ' The ChargeID test for the MIN row runs after the row is calculated
                            ' below. iMinInvAmtLineNo is therefore set whenever the minimum
                            ' invoice value was applied in this pass.

                    End Select

                    '*** Calculate extra charge line.
                    CalculateExtraChargeLine(sErrorMessage, typConsignment, iLine, typCalc)
                    ' This test must come after the row is priced, because pricing is what sets or
                    ' clears the minimum invoice row's charge ID.
                    If .ExtraChargeLines(iLine)._ChargeCode = "MIN" AndAlso .ExtraChargeLines(iLine).ChargeID > 0 Then iMinInvAmtLineNo = iLine
                Next iLine
            End With

            '*** Get total for other extra charge codes.
            GetTotalExtraCharges(typConsignment, decTotalOtherExtraCharges, decTotalOtherExtraCharges_Override, decFuelLevyAmount, decTotalOnforwarding_ExclOnforwardingMin, decDGAmount)
            ' The totals exclude "MIN", fuel levy and onforwarding rows; those are handled
            ' separately below.
            With typConsignment
                .ExtraCharges = decTotalOtherExtraCharges '*** Insert 13/03/09. (Set extra charge total.)
                ' Total here is subtotal plus other extra charges only; Calculate works out the
                ' final total again after pruning and tax.
                .Total = gcmlFunction.RoundNumber((.SubTotal + .ExtraCharges), -1)
            End With

            '***
            If iFuelLevyLineNo > -1 Then
                ' The fuel levy uses the minimum invoice row index to decide whether SubTotal is
                ' part of its base.
                Call ExtraCharge_FuelLevy(typConsignment, iFuelLevyLineNo, decFuelLevyRate, bOverrideFuelLevy, sErrorMessage, iMinInvAmtLineNo)
                ' The fresh fuel levy total replaces the fuel levy amount summed by
                ' GetTotalExtraCharges before the levy was priced again.
                decFuelLevyAmount = typConsignment.ExtraChargeLines(iFuelLevyLineNo).Total
            End If

            '*** Update extra charge total.
            With typConsignment
                ' The onforwarding and fuel levy amounts are added to the extra charge total after
                ' the first Total was set above, so that Total leaves them out.
                .ExtraCharges += gcmlFunction.RoundNumber(decTotalOnforwarding_ExclOnforwardingMin, -1)   'Add onforwarding charges to the extra charge total.
                .ExtraCharges += decFuelLevyAmount  '*** Added decFuelLevyAmount 11/01/2011 Ref: CR068. (ie. Add fuel levy to extra charge.)
            End With
            bCalcExtraCharges = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bCalcExtraCharges

    End Function

    '' When Min Inv Amt is applied, remove all other extra charge lines.
    Private Sub MinInvAmtApplied_RemoveOtherExtraCharges(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, ByVal bMinInvAmt_Added As Boolean, bMinInvAmtOnforward_Added As Boolean)
        ' Rows with ChargeID 0 are always dropped. "MIN" is kept only if it was added,
        ' onforwarding codes only if no onforwarding minimum was added, and fuel levy and DG
        ' always. Any other row is kept when overridden or when no minimum invoice value was
        ' added.
        Try
            Dim typExtraCharges(-1) As ICS.Entities.cls_TMS_ConsignmentExtraCharges

            With typConsignment
                Dim iLine As Integer
                Dim blnSave As Boolean

                For iLine = 0 To .ExtraChargeLines.Length - 1
                    If .ExtraChargeLines(iLine).ChargeID > 0 Then
                        Select Case .ExtraChargeLines(iLine)._ChargeCode
                            Case "MIN"
                                If bMinInvAmt_Added Then
                                    ReDim Preserve typExtraCharges(typExtraCharges.Length)
                                    typExtraCharges(typExtraCharges.Length - 1) = .ExtraChargeLines(iLine)
                                End If
                            Case "OCM", "OCUB", "OFR"
                                If bMinInvAmtOnforward_Added = False Then
                                    ReDim Preserve typExtraCharges(typExtraCharges.Length)
                                    typExtraCharges(typExtraCharges.Length - 1) = .ExtraChargeLines(iLine)
                                End If
                            Case "FL" '*** Do not delete Fuel Levy line as it may be recalculated later.
                                ReDim Preserve typExtraCharges(typExtraCharges.Length)
                                typExtraCharges(typExtraCharges.Length - 1) = .ExtraChargeLines(iLine)
                            Case "DG"   '*** Do not delete Dangerous Goods line as it may be recalculated later.
                                ReDim Preserve typExtraCharges(typExtraCharges.Length)
                                typExtraCharges(typExtraCharges.Length - 1) = .ExtraChargeLines(iLine)
                            Case Else
                                If .ExtraChargeLines(iLine).Override = ICS.Enums.YesNoType.Yes Or bMinInvAmt_Added = False Then
                                    ReDim Preserve typExtraCharges(typExtraCharges.Length)
                                    typExtraCharges(typExtraCharges.Length - 1) = .ExtraChargeLines(iLine)
                                End If
                        End Select
                    End If
                Next
                .ExtraChargeLines = typExtraCharges
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Writes a rounded fuel levy amount into the given row unless the user overrode it; the index
    ''' must be valid, or the exception is reported.
    ''' </summary>
    Private Sub UpdateFuelLevyAmount(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iFuelLevyLineNo As Integer, decFuelLevyAmount As Decimal)

        Try
            With typConsignment
                With .ExtraChargeLines(iFuelLevyLineNo)
                    If .Override = ICS.Enums.YesNoType.No Then
                        .Total = gcmlFunction.RoundNumber(decFuelLevyAmount, -1)
                    End If
                End With
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region
#Region "    Calculation Functions - Overlength & Cubic  "
    ''' <summary>
    ''' Returns the cubic conversion factor (FixedValue) for a debtor, date and area from a lookup
    ''' with no quantity. Onforwarding or preforwarding uses its own cubic allowance code and the
    ''' others use the standard cubic code. Returns 0 when the lookup gives nothing or an exception
    ''' was reported.
    ''' </summary>
    Public Overloads Function GetCubicConversionUnit(lDebtorID As Long, dteSearchDate As Date, lPricingTableID_2 As Long, bOnForwardPreForward As Boolean) As Decimal
        Dim typPricingSearch As New ICS.Entities.cls_PricingSearch()

        GetCubicConversionUnit = 0
        Try
            ' Same code choice as GetCubicConversion, so the factor here matches the one used
            ' there.
            If bOnForwardPreForward Then
                typPricingSearch.PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Onforwarding_Cubic
                typPricingSearch.IsQuantityBreak = typPrcCodeVar.prmOnForwardingCubicAllowance.FlagField1
            Else
                typPricingSearch.PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Cubic
                typPricingSearch.IsQuantityBreak = typPrcCodeVar.prmCubic.FlagField1
            End If

            '*** Insert 15/04/09.
            typPricingSearch.PricingTableID_1 = lDebtorID   '*** pass debtorID and search date
            typPricingSearch.PricingTableID_2 = lPricingTableID_2
            typPricingSearch.SearchDate = dteSearchDate.Date
            ' No quantity is given, so quantity-break criteria cannot pick a band here; the plain
            ' rate for the date is used.
            typPricingSearch.SearchQuantity = Nothing

            DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            ' Calculate keeps this factor as the cubic unit that turns each line's cubic into a
            ' charge quantity.
            GetCubicConversionUnit = typPricingSearch.FixedValue

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Turns a cubic quantity into cubic weight by multiplying it by the FixedValue found for the
    ''' debtor, date, area and cubic pricing code. Unlike GetCubicConversionUnit, it passes the
    ''' quantity so a quantity-break table can pick the factor. After an exception it returns the
    ''' Decimal default, 0.
    ''' </summary>
    Public Overrides Function GetCubicConversion(lDebtorID As Long, dteSearchDate As Date, dCubic As Double, lPricingTableID_2 As Long, bOnForwardPreForward As Boolean) As Decimal
        'Converts the cubic quantity to cubic weight.

        Dim typPricingSearch As New ICS.Entities.cls_PricingSearch()
        Dim decCubicWeight As Decimal = Nothing
        Try
            '*** added 04/10/08.
            If dCubic = 0 Then
                ' Zero cubic gives 0 without a lookup.
                Return 0
            End If
            '***

            With typPricingSearch
                If bOnForwardPreForward Then    '*** Use onforwarding cubic weight conversion.
                    .PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Onforwarding_Cubic
                    .IsQuantityBreak = typPrcCodeVar.prmOnForwardingCubicAllowance.FlagField1
                Else
                    .PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Cubic
                    .IsQuantityBreak = typPrcCodeVar.prmCubic.FlagField1
                End If

                '*** Insert 15/04/09.
                .PricingTableID_1 = lDebtorID '*** pass debtorID and search date
                .PricingTableID_2 = lPricingTableID_2
                .SearchDate = dteSearchDate.Date
                .SearchQuantity = dCubic
            End With

            DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            ' Example: 2.5 cubic with a FixedValue of 250 gives a cubic weight of 625.
            decCubicWeight = dCubic * typPricingSearch.FixedValue
            Return decCubicWeight

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Clears the first row with the given code in place instead of removing it, so row indexes
    ''' held elsewhere stay valid. The blank row keeps its Override and Description and is dropped
    ''' later by RemoveDeletedExtraCharges or reused by AddExtraCharge. Returns True even when no
    ''' row had the code.
    ''' </summary>
    Private Function RemoveExtraCharge(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, sExtraChargeCode As String) As Boolean
        'This function clears the extra charge row.
        'This function is replacement for the function that code had removed the row from the grid.

        RemoveExtraCharge = False
        Try
            Dim iChargeRow As Integer = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, sExtraChargeCode)
            ' A missing code changes nothing.
            If iChargeRow > -1 Then
                With typConsignment.ExtraChargeLines(iChargeRow)
                    .Quantity = 0
                    .ChargeID = 0
                    .TaxAmount = 0
                    .FixedAmount = 0
                    .Total = 0
                    ._ChargeCode = ""
                    ._ApplyFuelLevy = ICS.Enums.YesNoType.No
                End With
            End If

            RemoveExtraCharge = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


#Region "    Extra Charge Functions  "

    ''' <summary>
    ''' Returns the rounded onforwarding minimum invoice value for the debtor and one area, from one
    ''' lookup with no fallback; 0 when nothing is found.
    ''' </summary>
    Private Function GetOnforwardingMinimumInvValue(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, lOnforwardingAreaID As Long) As Decimal
        GetOnforwardingMinimumInvValue = 0

        Try
            Dim typPricingSearch As New ICS.Entities.cls_PricingSearch
            Dim typPrcCode As ICS.Entities.cls_Param = typPrcCodeVar.prmOnforwardingMinimumInvoiceValue

            With typPricingSearch
                .PricingCodeID = typPrcCode.ID
                .IsQuantityBreak = typPrcCode.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID

                .PricingTableID_2 = lOnforwardingAreaID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With

            DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
            GetOnforwardingMinimumInvValue = gcmlFunction.RoundNumber(typPricingSearch.FixedValue, -1)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Fills an overlength row from the charge master and, when not overridden, takes its quantity
    ''' and rounded total from the overlength totals in typCalc. No pricing lookup is made here.
    ''' </summary>
    Private Sub ExtraCharge_Overlength(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer, typCalc As cls_CalculationVariables)
        'Set predefined extra charge properties.

        Try
            Dim typParamExtraCharge As ICS.Entities.cls_Param = typPrcCodeVar.prmOverlengthCharge
            With typConsignment
                Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typParamExtraCharge.Code, _typConnection)

                With .ExtraChargeLines(iLineNo)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                    ._ChargeCode = typParamExtraCharge.Code
                    .Description = typParamExtraCharge.Description

                    If .Override = ICS.Enums.YesNoType.No Then
                        .Quantity = typCalc.TotalOverlengthItems
                        .Total = gcmlFunction.RoundNumber(typCalc.TotalOverlengthCharges, -1)
                    End If
                End With
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Consignment fee for the debtor on the consignment date. The row's charge ID, GL account,
    ''' fuel levy flag, code and description are always refreshed from the charge master, even on
    ''' overridden rows; only the amount is kept when overridden.
    ''' </summary>
    Private Sub ExtraCharge_ConsignmentFee(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer)


        Try
            Dim typPricingSearch As New ICS.Entities.cls_PricingSearch

            Dim typParamExtraCharge As ICS.Entities.cls_Param = typPrcCodeVar.prmConsignmentFee

            With typPricingSearch
                .PricingCodeID = typParamExtraCharge.ID
                .IsQuantityBreak = typParamExtraCharge.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With
            DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            With typConsignment

                'Set predefined extra charge properties.
                With .ExtraChargeLines(iLineNo)

                    Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typParamExtraCharge.Code, _typConnection)

                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                    ._ChargeCode = typParamExtraCharge.Code
                    .Description = typParamExtraCharge.Description
                    ' The fee is used unrounded and replaces the total whatever the quantity is.
                    If .Override = ICS.Enums.YesNoType.No Then .Total = typPricingSearch.FixedValue

                End With

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the sum of totals of every row flagged to attract fuel levy, leaving out the fuel
    ''' levy row itself: rows of 50 (flagged), 30 (not flagged) and 20 (flagged) give 70. It does
    ''' not check ChargeID, so a flagged row counts even when it is not priced.
    ''' </summary>
    Private Function GetConsignmentTotalAmount_ForFuelLevy(ByRef typExtraCharges() As ICS.Entities.cls_TMS_ConsignmentExtraCharges, iFuelLevyRowIndex As Integer) As Decimal
        'Returns total charges for all consignment charges except Fuel Levy.

        GetConsignmentTotalAmount_ForFuelLevy = Nothing

        Try
            Dim decTotalConsignmentCharge As Decimal = Nothing

            Dim iLine As Integer
            For iLine = 0 To typExtraCharges.Length - 1
                With typExtraCharges(iLine)
                    ' Leaving out the levy row keeps the levy from being charged on itself.
                    If iLine <> iFuelLevyRowIndex AndAlso ._ApplyFuelLevy = ICS.Enums.YesNoType.Yes Then
                        decTotalConsignmentCharge += .Total
                    End If
                End With
            Next iLine

            GetConsignmentTotalAmount_ForFuelLevy = decTotalConsignmentCharge
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Express charge for the debtor and transport mode; the amount is the lookup's FixedValue used
    ''' unrounded, and the total is replaced only when not overridden.
    ''' </summary>
    Private Sub ExtraCharge_ExpressCharges(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer)

        Try
            Dim typPricingSearch As New ICS.Entities.cls_PricingSearch

            Dim typParamExtraCharge As ICS.Entities.cls_Param = typPrcCodeVar.prmExpressCharges

            With typPricingSearch
                .PricingCodeID = typParamExtraCharge.ID
                .IsQuantityBreak = typParamExtraCharge.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                ' The rate depends on the transport mode, so changing the mode changes this charge
                ' on the next pass.
                .PricingTableID_2 = typConsignment.TransportModeID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With
            DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            With typConsignment

                '*** Set predefined extra charge properties.
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typParamExtraCharge.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                    ._ChargeCode = typParamExtraCharge.Code
                    .Description = typParamExtraCharge.Description

                    If .Override = ICS.Enums.YesNoType.No Then
                        '*** Changed 03/04/2012. Fix for rounding error by set express charge to include cents.
                        .Total = typPricingSearch.FixedValue
                    End If
                End With
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Demurrage for the debtor and freight type, falling back to any freight type.
    ''' GetDebtorPricing itself also falls back to no debtor. When not overridden, the total is
    ''' quantity times the rate, and CalculateExtraChargeLine makes sure the quantity is at least 1.
    ''' </summary>
    Private Sub ExtraCharge_Demurrage(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer)

        Try
            Dim typPricingSearch As New ICS.Entities.cls_PricingSearch

            Dim typParamExtraCharge As ICS.Entities.cls_Param = typPrcCodeVar.prmDemurrage
            With typPricingSearch

                .PricingCodeID = typParamExtraCharge.ID
                .IsQuantityBreak = typParamExtraCharge.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.FreightTypeID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)

                '*** Insert 27/04/2010.
                If GetDebtorPricing(typPricingSearch) = ICS.Enums.TrueFalseErrorType.No Then
                    ' The fallback runs only on a plain No, and it repeats the search with freight
                    ' type 0 so a general demurrage rate applies.
                    .PricingCodeID = typParamExtraCharge.ID
                    .IsQuantityBreak = typParamExtraCharge.FlagField1
                    .PricingTableID_1 = typConsignment.DebtorID
                    .PricingTableID_2 = 0
                    .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                    GetDebtorPricing(typPricingSearch)
                End If
                '***

            End With

            With typConsignment

                '*** Set predefined extra charge properties.
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typParamExtraCharge.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                    ._ChargeCode = typParamExtraCharge.Code
                    .Description = typParamExtraCharge.Description
                    If .Override = ICS.Enums.YesNoType.No Then
                        ' Example: quantity 3 at a rate of 40 gives 120; the total is not rounded
                        ' here.
                        .Rate = typPricingSearch.FixedValue
                        .Total = .Quantity * typPricingSearch.FixedValue
                    End If
                End With
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Home delivery as a percentage of the consignment subtotal, with a minimum. Rates are
    ''' searched from most to least specific: debtor with both areas, debtor with any sender area,
    ''' any debtor with both areas, then any debtor and any sender area; the receiver area is always
    ''' part of the search. Nothing is searched when the row is overridden.
    ''' </summary>
    Private Sub ExtraCharge_HomeDelivery(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer, ByRef sErrorMessage As String)

        Try
            Dim bFound As ICS.Enums.TrueFalseErrorType
            Dim typPricingSearch As New ICS.Entities.cls_PricingSearch
            Dim typParamExtraCharge As ICS.Entities.cls_Param = typPrcCodeVar.prmHomeDelivery

            With typConsignment
                ' An overridden row skips every lookup, and its amounts are left as the user set
                ' them.
                If .ExtraChargeLines(iLineNo).Override = ICS.Enums.YesNoType.No Then
                    With typPricingSearch
                        .PricingCodeID = typParamExtraCharge.ID
                        .IsQuantityBreak = typParamExtraCharge.FlagField1
                        .PricingTableID_1 = typConsignment.DebtorID
                        .PricingTableID_2 = typConsignment.SenderAreaID
                        .PricingTableID_3 = typConsignment.ReceiverAreaID
                        .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                    End With
                    bFound = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

                    '*** If no pricing rate was found then search again by passing 0 as pricing table ID 2 (eg. pass 0 to retrieve home delivery rate for any sender area).
                    If bFound <> ICS.Enums.TrueFalseErrorType.Yes Then
                        With typPricingSearch
                            .PricingCodeID = typParamExtraCharge.ID
                            .IsQuantityBreak = typParamExtraCharge.FlagField1
                            .PricingTableID_1 = typConsignment.DebtorID
                            .PricingTableID_2 = 0
                            .PricingTableID_3 = typConsignment.ReceiverAreaID
                            .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                        End With
                        bFound = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                    End If

                    '*** If no pricing rate was found then search again by passing 0 as search pricing table ID 1 (eg. pass 0 to retrieve home delivery rate for any customer account).
                    If bFound <> ICS.Enums.TrueFalseErrorType.Yes Then
                        With typPricingSearch
                            .PricingCodeID = typParamExtraCharge.ID
                            .IsQuantityBreak = typParamExtraCharge.FlagField1
                            .PricingTableID_1 = 0
                            .PricingTableID_2 = typConsignment.SenderAreaID
                            .PricingTableID_3 = typConsignment.ReceiverAreaID
                            .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                        End With
                        bFound = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                    End If

                    '*** If no pricing rate was found then search one more time by passing 0 as search pricing table ID 1 and 2 (eg. pass 0 to retrieve home delivery rate for any customer account and for any pickup area).
                    If bFound <> ICS.Enums.TrueFalseErrorType.Yes Then
                        With typPricingSearch
                            .PricingCodeID = typParamExtraCharge.ID
                            .IsQuantityBreak = typParamExtraCharge.FlagField1
                            .PricingTableID_1 = 0
                            .PricingTableID_2 = 0
                            .PricingTableID_3 = typConsignment.ReceiverAreaID
                            .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                        End With
                        bFound = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                    End If

                End If

            End With

            With typConsignment

                '*** Set predefined extra charge properties.
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typParamExtraCharge.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                    ._ChargeCode = typParamExtraCharge.Code
                    .Description = typParamExtraCharge.Description
                    If .Override = ICS.Enums.YesNoType.No Then
                        .Quantity = 1

                        ' SubTotal is read when this row is priced, so the result depends on where
                        ' freight and any minimum invoice raise stood at that moment. Example:
                        ' subtotal 300 at 5 gives 15.
                        .Total = (CDbl(typConsignment.SubTotal) * (typPricingSearch.FixedValue * 0.01))
                        ' The minimum wins when larger (15 against 20 gives 20), and Rate then
                        ' shows the minimum instead of the percentage.
                        If .Total < typPricingSearch.MinimumValue Then
                            .Rate = typPricingSearch.MinimumValue
                            .Total = typPricingSearch.MinimumValue

                        Else
                            .Rate = typPricingSearch.FixedValue

                        End If

                        '*** Insert 09/07/2009.
                        If bFound <> ICS.Enums.TrueFalseErrorType.Yes Then
                            ' The message is added when all four searches failed; the charge is
                            ' still worked out from whatever values the criteria hold.
                            With typConsignment
                                sErrorMessage += _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_5", New String() {._SenderAreaCode, ._ReceiverAreaCode}) + vbCrLf '*** 'No pricing rates have been entered for Home Delivery charge code '" & typParamExtraCharge.Code & "' (between sender area " & .SenderAreaCode & " and receiver area " & .ReceiverAreaCode & ").'
                            End With
                        End If
                        '***
                    End If
                End With

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Taxi truck charge for the debtor and transport mode, falling back to any debtor. When not
    ''' overridden, the total is quantity times the fixed rate with the minimum as a floor.
    ''' </summary>
    Private Sub ExtraCharge_TaxiTruckRate(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer, ByRef sErrorMessage As String)

        Try
            Dim bFound As ICS.Enums.TrueFalseErrorType
            Dim typPricingSearch As New ICS.Entities.cls_PricingSearch
            Dim typParamExtraCharge As ICS.Entities.cls_Param = typPrcCodeVar.prmTaxiTruckRate

            With typConsignment
                If .ExtraChargeLines(iLineNo).Override = ICS.Enums.YesNoType.No Then
                    With typPricingSearch
                        .PricingCodeID = typParamExtraCharge.ID
                        .IsQuantityBreak = typParamExtraCharge.FlagField1
                        .PricingTableID_1 = typConsignment.DebtorID
                        .PricingTableID_2 = typConsignment.TransportModeID
                        .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                    End With
                    bFound = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

                    '*** If no pricing rate was found then search again by passing 0 as pricing table ID 1 (eg. pass 0 to retrieve the rate for any customer account).

                    If bFound <> ICS.Enums.TrueFalseErrorType.Yes Then
                        With typPricingSearch
                            .PricingCodeID = typParamExtraCharge.ID
                            .IsQuantityBreak = typParamExtraCharge.FlagField1
                            .PricingTableID_1 = 0
                            .PricingTableID_2 = typConsignment.TransportModeID
                            .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                        End With
                        bFound = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                    End If


                End If

            End With

            With typConsignment

                '*** Set predefined extra charge properties.
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typParamExtraCharge.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                    ._ChargeCode = typParamExtraCharge.Code
                    .Description = typParamExtraCharge.Description
                    If .Override = ICS.Enums.YesNoType.No Then
                        ' Example: quantity 2 at 35 gives 70; against a minimum of 90 the total
                        ' and Rate become 90.
                        .Total = (.Quantity * typPricingSearch.FixedValue)
                        If .Total < typPricingSearch.MinimumValue Then
                            .Rate = typPricingSearch.MinimumValue
                            .Total = typPricingSearch.MinimumValue

                        Else
                            .Rate = typPricingSearch.FixedValue

                        End If

                        '*** Insert 09/07/2009.
                        If bFound <> ICS.Enums.TrueFalseErrorType.Yes Then
                            With typConsignment
                                sErrorMessage += _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_6", New String() {._TransportModeCode}) + vbCrLf
                            End With
                        End If
                        '***
                    End If
                End With

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Works out the fuel levy row as a percentage of a base. The rate is searched for the debtor
    ''' and the consignment's from-delivery zone, falling back to any debtor. The base is the sum of
    ''' the other rows that attract levy, plus SubTotal when no minimum invoice value was applied
    ''' and the freight charge code attracts levy. Runs after every other row is priced.
    ''' </summary>
    Private Sub ExtraCharge_FuelLevy(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer, ByRef decFuelLevyRate As Decimal, ByRef bOverrideFuelLevy As Boolean, ByRef sErrorMessage As String, iMinInvAmtLineNo As Integer)
        Try

            Dim bFound As ICS.Enums.TrueFalseErrorType
            Dim typPricingSearch As New ICS.Entities.cls_PricingSearch

            Dim typParamExtraCharge As ICS.Entities.cls_Param = typPrcCodeVar.prmFuelLevy
            ' The rate output is reset each pass and stays 0 for an overridden row, because no
            ' lookup runs then.
            decFuelLevyRate = 0
            With typConsignment
                If .ExtraChargeLines(iLineNo).Override = ICS.Enums.YesNoType.No Then
                    With typPricingSearch
                        .PricingCodeID = typParamExtraCharge.ID
                        .IsQuantityBreak = typParamExtraCharge.FlagField1
                        .PricingTableID_1 = typConsignment.DebtorID
                        .PricingTableID_2 = typConsignment._FromDeliveryZoneID
                        .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                    End With
                    bFound = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                    '*** If no pricing rate was found then search again by passing 0 as pricing table ID 1 (eg. pass 0 to retrieve the fuel levy rate for any customer account).
                    If bFound <> ICS.Enums.TrueFalseErrorType.Yes Then
                        With typPricingSearch
                            .PricingCodeID = typParamExtraCharge.ID
                            .IsQuantityBreak = typParamExtraCharge.FlagField1
                            .PricingTableID_1 = 0
                            .PricingTableID_2 = typConsignment._FromDeliveryZoneID
                            .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                        End With
                        bFound = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                    End If

                    ' The rate is stored as a percentage: 12 becomes 0.12.
                    decFuelLevyRate = typPricingSearch.FixedValue / 100

                End If
            End With

            With typConsignment

                '*** Set predefined charge properties and total.
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typParamExtraCharge.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                    ._ChargeCode = typParamExtraCharge.Code

                    If .Override = ICS.Enums.YesNoType.No Then
                        .Description = typParamExtraCharge.Description
                        bOverrideFuelLevy = False               'Set flag to indicate override for the Fuel Levy amount has not been done so that it will be recalculated if anything changes.
                        ' Base from the other rows only; the levy row is left out by its index.
                        Dim decConSubTotal As Decimal = GetConsignmentTotalAmount_ForFuelLevy(typConsignment.ExtraChargeLines, iLineNo)    'Get consignment subtotal for fuel levy calculation excluding fuel levy amount.

                        '*** Insert 08/12/2009.
                        Dim decFuelLevyValue As Decimal = decConSubTotal       '*** Add original fuel levy value to fuel levy calculation base.
                        ' When the minimum invoice value applied, SubTotal stays out of the base,
                        ' and the minimum invoice row counts only through its own fuel levy flag
                        ' in the sum above.
                        If iMinInvAmtLineNo < 0 Then
                            '*** If minimum invoice value not applied then add it to fuel levy calculation.
                            '*** Find free line haul is calculating fuel levy on min inv amount (free line haul charge code's apply fuel levy flag is on) then add it to above value.
                            Dim typPrcCode_FreeLineHaul As ICS.Entities.cls_Param = typPrcCodeVar.prmFreightAreaToAreaDirect
                            Dim typFreeLineHaulCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typPrcCode_FreeLineHaul.Code, _typConnection)
                            ' Example: other rows 50 plus subtotal 400 at 0.12 gives a levy of 54.
                            If typFreeLineHaulCharge.ApplyFuelLevy = ICS.Enums.YesNoType.Yes Then decFuelLevyValue += typConsignment.SubTotal
                        End If
                        '***

                        .Total = gcmlFunction.RoundNumber(decFuelLevyValue * decFuelLevyRate, -1)

                        '*** Insert 09/07/2009.
                        If bFound <> ICS.Enums.TrueFalseErrorType.Yes OrElse typConsignment._FromDeliveryZoneID < 1 Then
                            ' A missing rate or a from-delivery zone below 1 adds the message
                            ' naming the receiver area and delivery zone.
                            With typConsignment
                                sErrorMessage += _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_7", New String() {._ReceiverAreaCode, ._FromDeliveryZoneCode}) + vbCrLf '*** 'No pricing rates have been entered for Fuel Levy charge code '" & typParamExtraCharge.Code & "' (area : " & .ReceiverAreaCode & ").'
                            End With
                        End If
                        '***
                    Else
                        '*** Remember user override charge so that all the not overrided charges can be recalculated.
                        bOverrideFuelLevy = True
                    End If
                End With


            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Non-online proof of delivery charge for the debtor; when not overridden the total is
    ''' quantity times the fixed rate, rounded.
    ''' </summary>
    Private Sub ExtraCharge_NonOnlinePOD(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer)

        Try
            Dim typPricingSearch As New ICS.Entities.cls_PricingSearch

            Dim typParamExtraCharge As ICS.Entities.cls_Param = typPrcCodeVar.prmNonOnlinePOD
            With typPricingSearch

                .PricingCodeID = typParamExtraCharge.ID
                .IsQuantityBreak = typParamExtraCharge.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With
            DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            With typConsignment

                '*** Set predefined charge properties and total.
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typParamExtraCharge.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                    ._ChargeCode = typParamExtraCharge.Code
                    .Description = typParamExtraCharge.Description

                    If .Override = ICS.Enums.YesNoType.No Then
                        '*** Changed 15/05/09 (round number).
                        .Total = gcmlFunction.RoundNumber(.Quantity * typPricingSearch.FixedValue, -1)
                    End If
                    '***
                End With

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


    ''' <summary>
    ''' Damage waiver for the debtor, either a percentage of the freight and onforwarding subtotals
    ''' or a fixed amount, depending on the customer's insurance charge type. Quantity is set to 1
    ''' in both cases.
    ''' </summary>
    Private Sub ExtraCharge_DamageWaiver(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer)

        Try
            Dim typPricingSearch As New ICS.Entities.cls_PricingSearch

            Dim typParamExtraCharge As ICS.Entities.cls_Param = typPrcCodeVar.prmDamageWaiver
            With typPricingSearch

                .PricingCodeID = typParamExtraCharge.ID
                .IsQuantityBreak = typParamExtraCharge.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With
            DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            With typConsignment

                '*** Set predefined charge properties and total.
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typParamExtraCharge.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                    ._ChargeCode = typParamExtraCharge.Code
                    .Description = typParamExtraCharge.Description

                    If .Override = ICS.Enums.YesNoType.No Then
                        '*** Insert 20/05/2010. - Amend damage waiver to calculate as percentage of total value (eg. can be percentage and also fixed amount).
                        Dim lInsuranceChargeType As Long = typConsignment.Customer.InsuranceChargeType
                        ' Percentage example: subtotal 500 plus onforwarding 100 at 2 gives 12.
                        ' Any other charge type charges the fixed amount once.
                        If lInsuranceChargeType = _lPricingCalcType_Percentage Then
                            .Quantity = 1

                            .Total = gcmlFunction.RoundNumber((CDbl(typConsignment.SubTotal + typConsignment._OnforwardingSubTotal)) * typPricingSearch.FixedValue * 0.01, -1)
                        Else
                            .Quantity = 1
                            '*** Changed 15/05/09 (round number).
                            .Total = gcmlFunction.RoundNumber(.Quantity * typPricingSearch.FixedValue, -1)
                        End If
                    End If
                    '***
                End With

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Base pricing must include all onforwarded lines that have charges applied.
    ''' </summary>
    ''' <param name="typConsignment"></param>
    ''' <param name="iLineNo"></param>
    ''' <param name="typCalc"></param>
    ''' <remarks></remarks>
    Private Sub ExtraCharge_DangerousGoods(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer, typCalc As cls_CalculationVariables)
        ' Looks up the dangerous goods rate for the debtor and charge zone. The percentage form is
        ' scaled by how much of the priced weight is dangerous goods; the fixed form is charged
        ' once.
        Try
            Dim typPricingSearch As New ICS.Entities.cls_PricingSearch

            Dim typParamExtraCharge As ICS.Entities.cls_Param = typPrcCodeVar.prmDangerousGoods

            Dim decDGProportion_ChargeWeight As Decimal '*** Added 10/06/2011.
            With typPricingSearch

                .PricingCodeID = typParamExtraCharge.ID
                .IsQuantityBreak = typParamExtraCharge.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.ChargeZoneID '***
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With
            DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            With typConsignment

                '*** Get the weight of dangerous goods as a proportion of total priced weight.
                If ._PricedWeight = 0 Then
                    ' With no priced weight the proportion is 1, so the full rate still applies
                    ' when dangerous goods exist but nothing was priced by weight.
                    decDGProportion_ChargeWeight = 1                                                            '*** Considered proportion as 1 and ensure minimum applied if hazardous goods and no charge weight.
                Else
                    ' Both weights use the same units: after the cubic branch in Calculate, the
                    ' dangerous goods weight and the priced weight are both converted cubic.
                    decDGProportion_ChargeWeight = typCalc.TotalDangerousGoodsWeight / ._PricedWeight           '*** otherwise maintain proportionality - weight of hazardous goods vs charge weight.
                End If

                '*** Set predefined charge properties and total.
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typParamExtraCharge.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                    ._ChargeCode = typParamExtraCharge.Code
                    .Description = typParamExtraCharge.Description

                    If .Override = ICS.Enums.YesNoType.No Then
                        '*** Dangerous goods charge can be a percentage or a fixed amount.
                        Dim lDGChargeType As Long = typConsignment.Customer.ApplyDGRateChargeType
                        ' Percentage example: dangerous goods 100 of a priced 400 gives 0.25;
                        ' subtotal 800 plus onforwarding 0 gives 200, and at 10 the charge is 20.
                        If lDGChargeType = _lPricingCalcType_Percentage Then
                            .Quantity = 1

                            .Total = gcmlFunction.RoundNumber((CDbl(decDGProportion_ChargeWeight * (typConsignment.SubTotal + typConsignment._OnforwardingSubTotal))) * typPricingSearch.FixedValue * 0.01, -1)
                        Else
                            .Quantity = 1
                            .Total = gcmlFunction.RoundNumber(.Quantity * typPricingSearch.FixedValue, -1)
                        End If
                    End If
                    '***
                End With

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Sets the minimum invoice value row and applies it by raising SubTotal when the subtotal is
    ''' lower. The rate is searched with the same four-step widening as home delivery. The row's
    ''' charge ID is cleared when the minimum does not apply or lines are ignored, which
    ''' CalcExtraCharges reads as "not applied" and which leaves the row out of later totals.
    ''' </summary>
    Private Sub ExtraCharge_MinimumInvoiceValue(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer, ByRef sErrorMessage As String)
        'Calculate charge code - min (minimum invoice value).

        Try
            Dim bFound As ICS.Enums.TrueFalseErrorType     '*** Insert 09/07/2009.
            Dim typPricingSearch As New ICS.Entities.cls_PricingSearch
            Dim typPrcCode_MinInvValue As ICS.Entities.cls_Param = typPrcCodeVar.prmMinimumInvoiceValue

            With typConsignment
                ' No lookup runs when the transport mode ignores lines or the row is overridden.
                If Not ._TransportMode_IgnoreLinesForPricing Then
                    If .ExtraChargeLines(iLineNo).Override = ICS.Enums.YesNoType.No Then
                        With typPricingSearch
                            .PricingCodeID = typPrcCode_MinInvValue.ID
                            .IsQuantityBreak = typPrcCode_MinInvValue.FlagField1
                            .PricingTableID_1 = typConsignment.DebtorID
                            .PricingTableID_2 = typConsignment.SenderAreaID
                            .PricingTableID_3 = typConsignment.ReceiverAreaID
                            .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                        End With
                        bFound = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

                        ' Each fallback runs only while nothing has been found, widening first the
                        ' sender area, then the debtor, then both.
                        If bFound <> ICS.Enums.TrueFalseErrorType.Yes Then
                            With typPricingSearch
                                .PricingCodeID = typPrcCode_MinInvValue.ID
                                .IsQuantityBreak = typPrcCode_MinInvValue.FlagField1
                                .PricingTableID_1 = typConsignment.DebtorID
                                .PricingTableID_2 = 0
                                .PricingTableID_3 = typConsignment.ReceiverAreaID
                                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                            End With
                            bFound = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                        End If

                        If bFound <> ICS.Enums.TrueFalseErrorType.Yes Then
                            With typPricingSearch
                                .PricingCodeID = typPrcCode_MinInvValue.ID
                                .IsQuantityBreak = typPrcCode_MinInvValue.FlagField1
                                .PricingTableID_1 = 0
                                .PricingTableID_2 = typConsignment.SenderAreaID
                                .PricingTableID_3 = typConsignment.ReceiverAreaID
                                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                            End With
                            bFound = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                        End If

                        If bFound <> ICS.Enums.TrueFalseErrorType.Yes Then
                            With typPricingSearch
                                .PricingCodeID = typPrcCode_MinInvValue.ID
                                .IsQuantityBreak = typPrcCode_MinInvValue.FlagField1
                                .PricingTableID_1 = 0
                                .PricingTableID_2 = 0
                                .PricingTableID_3 = typConsignment.ReceiverAreaID
                                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                            End With
                            bFound = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                        End If
                    End If
                End If
                ' The row's settings are written whether or not a lookup ran.
                With .ExtraChargeLines(iLineNo)

                    If typConsignment._TransportMode_IgnoreLinesForPricing Then
                        ' A zero charge ID takes the row out of the header total, and
                        ' RemoveDeletedExtraCharges drops it unless it is overridden.
                        .ChargeID = 0           '*** Use No charge if 'ignore lines for prcing' is true.
                    Else
                        Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typPrcCode_MinInvValue.Code, _typConnection)
                        .ChargeID = typExtraCharge.ID
                        .GLAccountID = typExtraCharge.GLAccountID
                        ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                        ._ChargeCode = typPrcCode_MinInvValue.Code
                        Dim decTotalConsignmentCharge As Decimal
                        ' An overridden row uses the user's total as the minimum instead of the
                        ' looked-up value.
                        If .Override = ICS.Enums.YesNoType.No Then  'Get Total Consignment Charge
                            decTotalConsignmentCharge = gcmlFunction.RoundNumber(typPricingSearch.FixedValue, -1)
                            .Description = typPrcCode_MinInvValue.Description
                            .Quantity = 1
                            .Total = decTotalConsignmentCharge
                        Else
                            'Get Total Consignment Charge
                            decTotalConsignmentCharge = .Total
                        End If

                        'Always apply highest
                        With typConsignment
                            ' Example: subtotal 180 with a minimum of 250 raises SubTotal to 250.
                            ' A subtotal of 300 leaves it and clears the charge ID, because the
                            ' minimum does not apply.
                            If .SubTotal < decTotalConsignmentCharge Then
                                .SubTotal = decTotalConsignmentCharge
                            Else
                                ' A subtotal equal to the minimum also counts as not applied.
                                .ExtraChargeLines(iLineNo).ChargeID = 0
                            End If
                        End With
                    End If

                End With

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Onforwarding minimum invoice value: the debtor's rate for the sender area and for the
    ''' receiver area are looked up separately, and both rounded fixed values are added together. If
    ''' neither is found, the row is replaced with a blank one that RemoveDeletedExtraCharges drops.
    ''' </summary>
    Private Sub ExtraCharge_OnforwardingMinimumInvoiceValue(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer)
        'Only apply if charge for onforwarding minimum value is found for the sender OR receiver area.

        Try
            Dim typPricingSearch_Sender As New ICS.Entities.cls_PricingSearch
            Dim typPricingSearch_Receiver As New ICS.Entities.cls_PricingSearch

            Dim typParamExtraCharge As ICS.Entities.cls_Param = typPrcCodeVar.prmOnforwardingMinimumInvoiceValue

            Dim bFoundSenderCharge As Boolean
            Dim bFoundReceiverCharge As Boolean

            With typPricingSearch_Sender

                .PricingCodeID = typParamExtraCharge.ID
                .IsQuantityBreak = typParamExtraCharge.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.SenderAreaID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With

            With typPricingSearch_Receiver

                .PricingCodeID = typParamExtraCharge.ID
                .IsQuantityBreak = typParamExtraCharge.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.ReceiverAreaID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With
            ' Each lookup result is converted to Boolean with CBool, and either result being True
            ' makes the charge apply.
            bFoundSenderCharge = CBool(DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch_Sender, _typConnection.chlHandler, _typConnection.prmParameters))
            bFoundReceiverCharge = CBool(DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch_Receiver, _typConnection.chlHandler, _typConnection.prmParameters))

            ' Only one side needs a rate; a side with nothing found adds its criteria's FixedValue
            ' to the total.
            If bFoundSenderCharge Or bFoundReceiverCharge Then
                With typConsignment

                    'Set predefined extra charge properties.
                    With .ExtraChargeLines(iLineNo)

                        Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typParamExtraCharge.Code, _typConnection)
                        .ChargeID = typExtraCharge.ID
                        .GLAccountID = typExtraCharge.GLAccountID
                        ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                        ._ChargeCode = typParamExtraCharge.Code
                        .Description = typParamExtraCharge.Description

                        If .Override = ICS.Enums.YesNoType.No Then
                            .Quantity = 1

                            .Total = gcmlFunction.RoundNumber(typPricingSearch_Sender.FixedValue, -1)
                            .Total += gcmlFunction.RoundNumber(typPricingSearch_Receiver.FixedValue, -1)
                        End If
                    End With

                End With
            Else
                ' The replacement row has an empty code, so AddExtraCharge can reuse it.
                typConsignment.ExtraChargeLines(iLineNo) = New ICS.Entities.cls_TMS_ConsignmentExtraCharges
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Onforwarding consignment fee with the same sender-or-receiver rule: applies when either area
    ''' has a rate, and the total is the sum of both rounded fixed values. Otherwise the row is
    ''' replaced with a blank one.
    ''' </summary>
    Private Sub ExtraCharge_OnforwardingConsignmentFee(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer)
        'Only apply if charge for onforwarding consignment fee is found for the sender OR receiver area.

        Try
            Dim typPricingSearch_Sender As New ICS.Entities.cls_PricingSearch
            Dim typPricingSearch_Receiver As New ICS.Entities.cls_PricingSearch


            Dim typParamExtraCharge As ICS.Entities.cls_Param = typPrcCodeVar.prmOnForwardingConsignmentFee

            Dim bFoundSenderCharge As Boolean
            Dim bFoundReceiverCharge As Boolean

            With typPricingSearch_Sender

                .PricingCodeID = typParamExtraCharge.ID
                .IsQuantityBreak = typParamExtraCharge.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.SenderAreaID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With

            With typPricingSearch_Receiver

                .PricingCodeID = typParamExtraCharge.ID
                .IsQuantityBreak = typParamExtraCharge.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.ReceiverAreaID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With
            ' A side counts as found only when the lookup returns Yes.
            bFoundSenderCharge = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch_Sender, _typConnection.chlHandler, _typConnection.prmParameters) = ICS.Enums.TrueFalseErrorType.Yes
            bFoundReceiverCharge = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch_Receiver, _typConnection.chlHandler, _typConnection.prmParameters) = ICS.Enums.TrueFalseErrorType.Yes

            If bFoundSenderCharge Or bFoundReceiverCharge Then
                With typConsignment

                    'Set predefined extra charge properties.
                    With .ExtraChargeLines(iLineNo)

                        Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typParamExtraCharge.Code, _typConnection)
                        .ChargeID = typExtraCharge.ID
                        .GLAccountID = typExtraCharge.GLAccountID
                        ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                        ._ChargeCode = typParamExtraCharge.Code
                        .Description = typParamExtraCharge.Description

                        If .Override = ICS.Enums.YesNoType.No Then
                            .Quantity = 1

                            .Total = gcmlFunction.RoundNumber(typPricingSearch_Sender.FixedValue, -1)

                            .Total += gcmlFunction.RoundNumber(typPricingSearch_Receiver.FixedValue, -1)
                        End If
                    End With

                End With
            Else
                typConsignment.ExtraChargeLines(iLineNo) = New ICS.Entities.cls_TMS_ConsignmentExtraCharges
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Onforwarding line-haul charge: the row total is the consignment's onforwarding subtotal when
    ''' that subtotal is non-zero; otherwise the row is replaced with a blank one. No pricing lookup
    ''' is made.
    ''' </summary>
    Private Sub ExtraCharge_OnforwardingLineHaulCharge(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer)
        'Only apply if there is an onforwarding subtotal.

        Try
            Dim typPricingSearch As New ICS.Entities.cls_PricingSearch

            Dim typParamExtraCharge As ICS.Entities.cls_Param = typPrcCodeVar.prmOnForwardingLineHaulCharge

            ' A Decimal compared with Nothing is compared with zero, so any non-zero subtotal,
            ' including a negative one, sets the charge.
            If typConsignment._OnforwardingSubTotal <> Nothing Then
                With typConsignment

                    'Set predefined extra charge properties.
                    With .ExtraChargeLines(iLineNo)

                        Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typParamExtraCharge.Code, _typConnection)
                        .ChargeID = typExtraCharge.ID
                        .GLAccountID = typExtraCharge.GLAccountID
                        ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                        ._ChargeCode = typParamExtraCharge.Code
                        .Description = typParamExtraCharge.Description

                        If .Override = ICS.Enums.YesNoType.No Then
                            .Quantity = 1
                            .Total = typConsignment._OnforwardingSubTotal
                        End If
                    End With

                End With
            Else
                typConsignment.ExtraChargeLines(iLineNo) = New ICS.Entities.cls_TMS_ConsignmentExtraCharges
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Onforwarding pallet rate for consignments whose sender area is preforwarding, whose receiver
    ''' area is onforwarding, or both. Each side's rate is looked up by debtor and that area, and
    ''' the total is quantity times the sum of the two rates.
    ''' </summary>
    Private Sub ExtraCharge_OnforwardingPalletRate(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer, ByRef sErrorMessage As String)
        Try
            ' An overridden row is left exactly as it is, settings included.
            If typConsignment.ExtraChargeLines(iLineNo).Override = ICS.Enums.YesNoType.Yes Then
                Exit Sub
            End If

            Dim typPricingSearch As New ICS.Entities.cls_PricingSearch
            Dim decPreforwardAreaCharge As Decimal = Nothing
            Dim decOnforwardAreaCharge As Decimal = Nothing

            Dim typPrcCode_OPL As ICS.Entities.cls_Param = typPrcCodeVar.prmOnforwardingPalletRate

            With typConsignment
                If ._SenderAreaIsPreforwarding Then
                    With typPricingSearch
                        .PricingCodeID = typPrcCode_OPL.ID
                        .IsQuantityBreak = typPrcCode_OPL.FlagField1
                        .PricingTableID_1 = typConsignment.DebtorID
                        .PricingTableID_2 = typConsignment.SenderAreaID
                        .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                    End With

                    ' A missing sender-area rate adds a message naming the area code and
                    ' description; the FixedValue read below is then whatever the search left.
                    If GetDebtorPricing(typPricingSearch) <> ICS.Enums.TrueFalseErrorType.Yes Then
                        'Record error message.
                        sErrorMessage += _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_1", New String() {._SenderAreaCode + " - " + ._SenderAreaDescription}) + vbCrLf  '*** 'Missing pricing entry ' On-Forwarding Markup ' for area " & ._SenderAreaCode & " - " & ._SenderAreaDescription & "."
                    End If
                    ' Only the FixedValue is read, so the rate is a flat amount per pallet.
                    decPreforwardAreaCharge = typPricingSearch.FixedValue
                End If

                If ._ReceiverAreaIsOnforwarding Then
                    With typPricingSearch
                        .PricingCodeID = typPrcCode_OPL.ID
                        .IsQuantityBreak = typPrcCode_OPL.FlagField1
                        .PricingTableID_1 = typConsignment.DebtorID
                        .PricingTableID_2 = typConsignment.ReceiverAreaID
                        .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                    End With

                    If GetDebtorPricing(typPricingSearch) <> ICS.Enums.TrueFalseErrorType.Yes Then
                        'Record error message.
                        sErrorMessage += _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_2", New String() {._ReceiverAreaCode + " - " + ._ReceiverAreaDescription}) + vbCrLf '*** 'Missing pricing entry ' On-Forwarding Markup ' for area " & ._ReceiverAreaCode & " - " & ._ReceiverAreaDescription & "."
                    End If
                    decOnforwardAreaCharge = typPricingSearch.FixedValue
                End If

                ' With both rates zero only the total is cleared; the row keeps its charge ID and
                ' code, so a priced row with zero total is later dropped by
                ' RemoveDeletedExtraCharges unless an onforwarding area keeps it.
                If decPreforwardAreaCharge = 0 And decOnforwardAreaCharge = 0 Then
                    'No charge to apply if both preforwarding and onforwarding charges are 0.
                    .ExtraChargeLines(iLineNo).Total = Nothing
                Else
                    With .ExtraChargeLines(iLineNo)
                        Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typPrcCode_OPL.Code, _typConnection)
                        .ChargeID = typExtraCharge.ID
                        .GLAccountID = typExtraCharge.GLAccountID
                        ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                        ._ChargeCode = typPrcCode_OPL.Code
                        .Description = typPrcCode_OPL.Description

                        If .Quantity = 0 Then .Quantity = 1
                        ' Example: quantity 4 with a sender rate of 10 and a receiver rate of 15
                        ' gives 100.
                        .Total = (.Quantity * decPreforwardAreaCharge) + (.Quantity * decOnforwardAreaCharge)
                    End With
                End If
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' AQIS charge for the debtor, charge zone and freight type, retried without the debtor when
    ''' the first search returns No. When not overridden the row gets quantity 1, the standard
    ''' description and the rounded fixed value.
    ''' </summary>
    Private Sub ExtraCharge_AQIS(ByRef typConsignment As ICS.Entities.cls_TMS_Consignment, iLineNo As Integer)
        'Set predefined extra charge properties.
        Try
            Dim typPricingSearch As New ICS.Entities.cls_PricingSearch

            Dim typParamExtraCharge As ICS.Entities.cls_Param = typPrcCodeVar.prmAQIS

            With typPricingSearch

                .PricingCodeID = typParamExtraCharge.ID
                .IsQuantityBreak = typParamExtraCharge.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.ChargeZoneID
                .PricingTableID_3 = typConsignment.FreightTypeID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)

            End With
            ' The first search uses GetPricingValues; only a plain No triggers the retry without
            ' the debtor.
            Dim lResult As ICS.Enums.TrueFalseErrorType = DBStructure.clsPricing.GetPricingValues(typPricingSearch, _typConnection)
            If lResult = ICS.Enums.TrueFalseErrorType.No Then
                With typPricingSearch
                    .PricingTableID_1 = Nothing            '*** eg. Set debtor account = 0. (Does not apply to a debtor).
                End With
                Call DBStructure.clsPricing.GetPricingValues(typPricingSearch, _typConnection)
            End If
            '*** End Insert 09/07/2009.
            '***

            With typConsignment

                '*** Set predefined extra charge properties and total charge.
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As ICS.Entities.cls_ExtraCharge = DBStructure.clsExtraCharge.GetExtraCharge_Code(typParamExtraCharge.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy
                    ._ChargeCode = typParamExtraCharge.Code
                    ' Description and quantity are reset only on a row that is not overridden, so
                    ' a user's wording is kept.
                    If .Override = ICS.Enums.YesNoType.No Then
                        .Description = typParamExtraCharge.Description
                        .Quantity = 1

                        .Total = gcmlFunction.RoundNumber(typPricingSearch.FixedValue, -1)
                    End If
                End With

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sorts every row's total into groups by code: fuel levy, onforwarding ("OCM", "OCUB", "OFR"),
    ''' dangerous goods, and all other non-"MIN" rows, which also add to the override total when
    ''' overridden. Charge ID is not checked, so unpriced rows with a total still count.
    ''' </summary>
    Private Function GetTotalExtraCharges(typConsignment As ICS.Entities.cls_TMS_Consignment, ByRef decTotalOtherExtraCharges As Decimal, ByRef decTotalOtherExtraCharges_Override As Decimal, ByRef decFuelLevyAmount As Decimal, ByRef decTotalOnforwarding_ExclOnforwardingMin As Decimal, ByRef decDGAmount As Decimal) As Boolean
        'Returns total extra charges. (Excludes any charges with code 'MIN')
        GetTotalExtraCharges = False
        Try
            ' The ByRef outputs are cleared on entry so the caller's old values are not summed
            ' into; decTotalOtherExtraCharges_Override is not cleared here and keeps adding to
            ' what the caller passed in.
            decTotalOtherExtraCharges = Nothing
            decFuelLevyAmount = Nothing
            decTotalOnforwarding_ExclOnforwardingMin = Nothing
            decDGAmount = Nothing

            With typConsignment

                Dim iLineNo As Integer
                '*** Go through all lines.
                For iLineNo = 0 To .ExtraChargeLines.Length - 1
                    '*** Handle different charge codes differently.
                    Select Case .ExtraChargeLines(iLineNo)._ChargeCode

                        ' The minimum invoice value row adds to no total, because it acts by
                        ' raising SubTotal.
                        Case "MIN"
                            '*** Do nothing for min invoice value charge.
                        Case "FL"
                            decFuelLevyAmount += .ExtraChargeLines(iLineNo).Total
                        ' Onforwarding rows are kept apart so CalcExtraCharges can add them to
                        ' ExtraCharges after the first Total is set.
                        Case "OCM", "OCUB", "OFR"
                            '*** Add onforwarding charges.
                            decTotalOnforwarding_ExclOnforwardingMin += .ExtraChargeLines(iLineNo).Total
                        Case Else
                            '*** Added condition for DG charge.
                            Select Case .ExtraChargeLines(iLineNo)._ChargeCode
                                ' Dangerous goods rows are counted both in their own total and in
                                ' the general total below.
                                Case "DG"
                                    '*** Added as DG charge is not overridden by user - ie. it is calculated by the system.
                                    decDGAmount += .ExtraChargeLines(iLineNo).Total

                            End Select

                            '*** General calculation.
                            '*** *** Calculate total charges - general.
                            decTotalOtherExtraCharges += .ExtraChargeLines(iLineNo).Total

                            '*** Get amount of total extra charges where override = yes for the consignment.
                            If .ExtraChargeLines(iLineNo).Override = ICS.Enums.YesNoType.Yes Then decTotalOtherExtraCharges_Override += .ExtraChargeLines(iLineNo).Total
                            '***
                    End Select
                Next iLineNo

            End With

            'Return success.
            GetTotalExtraCharges = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the debtor's overlength unit rate and minimum through the ByRef arguments, from one
    ''' lookup with no fallback; the caller does the arithmetic.
    ''' </summary>
    Private Function GetOverlengthCharge(typConsignment As ICS.Entities.cls_TMS_Consignment, ByRef decUnitValue As Decimal, ByRef decMinValue As Decimal) As Boolean
        'Note: This function retrieves overlength charge pricing. It does not do any calculations.
        GetOverlengthCharge = False

        Try
            Dim typPricingSearch As New ICS.Entities.cls_PricingSearch

            Dim typParamExtraCharge As ICS.Entities.cls_Param = typPrcCodeVar.prmOverlengthCharge
            With typPricingSearch

                .PricingCodeID = typParamExtraCharge.ID
                .IsQuantityBreak = typParamExtraCharge.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With
            DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            decMinValue = typPricingSearch.MinimumValue
            decUnitValue = typPricingSearch.FixedValue

            'Return success.
            GetOverlengthCharge = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region
#Region " Other Functions  "
    ''' <summary>
    ''' Looks up rates with GetPricingValues and, on a plain No, retries through
    ''' GetDebtorPricingValues with the debtor cleared. The result is written back into
    ''' typPricingSearch, and the last search's status is returned.
    ''' </summary>
    Private Function GetDebtorPricing(ByRef typPricingSearch As ICS.Entities.cls_PricingSearch) As ICS.Enums.TrueFalseErrorType
        GetDebtorPricing = ICS.Enums.TrueFalseErrorType.No
        Try

            GetDebtorPricing = DBStructure.clsPricing.GetPricingValues(typPricingSearch, _typConnection)
            ' Only No triggers the retry; an error result is returned without retrying.
            If GetDebtorPricing = ICS.Enums.TrueFalseErrorType.No Then
                '*** Keep the pricing code.
                typPricingSearch.PricingTableID_1 = Nothing '*** eg. Set debtor account = 0. (Does not apply to a debtor).
                GetDebtorPricing = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
            End If
            '*** End Insert 09/07/2009.
            '***
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Area-to-area search in four steps, stopping at the first success: full criteria, without
    ''' table 2, without the debtor, then without both. Because the parameter is ByRef and may be
    ''' replaced by a clone, the caller's variable ends up pointing to the criteria of whichever
    ''' search ran last.
    ''' </summary>
    Private Function GetDebtorPricing_AreaToArea(ByRef typPricingSearch As ICS.Entities.cls_PricingSearch) As ICS.Enums.TrueFalseErrorType
        Dim bFound As ICS.Enums.TrueFalseErrorType = ICS.Enums.TrueFalseErrorType.No
        Try
            ' The untouched copy lets the debtor-free search start again with table 2 restored,
            ' after the second step has cleared it.
            Dim typPricingSearchTemp As ICS.Entities.cls_PricingSearch = typPricingSearch.Clone

            bFound = DBStructure.clsPricing.GetPricingValues(typPricingSearch, _typConnection)

            If bFound = ICS.Enums.TrueFalseErrorType.No Then
                ' The second step clears table 2 (the sender area in the freight and commodity
                ' criteria) but keeps the debtor.
                typPricingSearch.PricingTableID_2 = Nothing
                bFound = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                '*** If pricing is not found then try pricing with only commodity.
                If bFound = ICS.Enums.TrueFalseErrorType.No Then
                    ' A fresh clone, so the debtor-free search starts from the original criteria
                    ' and not from the ones with table 2 cleared.
                    typPricingSearch = typPricingSearchTemp.Clone
                    typPricingSearch.PricingTableID_1 = Nothing
                    bFound = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters) '*** Note: To find pricing without debtor, function TryPricingSearch in clsPricing must set DebtorID=null.
                    If bFound = ICS.Enums.TrueFalseErrorType.No Then
                        typPricingSearch.PricingTableID_2 = Nothing
                        bFound = DBStructure.clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                    End If
                End If

            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bFound
    End Function

    ''' <summary>
    ''' Quantity-break version of the four-step area-to-area search: full criteria, without table 2,
    ''' without the debtor, then without both. The bands of the last search that ran are returned in
    ''' typResult. As with the plain version, the ByRef criteria may end up replaced by a clone.
    ''' </summary>
    Private Function GetDebtorPricingValues_QtyBreak_AreaToArea(ByRef typPricingSearch As ICS.Entities.cls_PricingSearch, ByRef typResult() As ICS.Entities.cls_PricingQuantityBreak) As ICS.Enums.TrueFalseErrorType
        '*** Insert 28/04/2010. - Get quantity break pricing. (Handles area to area pricing where qty breaks can be by (debtor, commodity), (debtor, pickup area), (debtor, delivery area....
        Dim lResult As ICS.Enums.TrueFalseErrorType = ICS.Enums.TrueFalseErrorType.No


        Try
            '*** Get pricing. Start searching with most specific pricing criteria (eg. debtor, commodity, from area, to area...)
            Dim typPricingSearchTemp As ICS.Entities.cls_PricingSearch = typPricingSearch.Clone
            ' The most specific search goes first, so a debtor's own bands for the exact areas win
            ' over any more general set.
            lResult = DBStructure.clsPricing.GetDebtorPricingValues_QtyBreak(typPricingSearch, typResult, _typConnection)


            '*** Get pricing without pricing table ID 2.
            If lResult = ICS.Enums.TrueFalseErrorType.No Then
                typPricingSearch.PricingTableID_2 = Nothing
                lResult = DBStructure.clsPricing.GetDebtorPricingValues_QtyBreak(typPricingSearch, typResult, _typConnection)


                '*** Get pricing without debtor.
                If lResult = ICS.Enums.TrueFalseErrorType.No Then
                    ' Started from the untouched copy so table 2 is back in the criteria before
                    ' the debtor is dropped.
                    typPricingSearch = typPricingSearchTemp.Clone
                    typPricingSearch.PricingTableID_1 = Nothing
                    lResult = DBStructure.clsPricing.GetDebtorPricingValues_QtyBreak(typPricingSearch, typResult, _typConnection) '*** Note: To find pricing without debtor, function TryPricingSearch in clsPricing must set DebtorID=null.

                    If lResult = ICS.Enums.TrueFalseErrorType.No Then
                        typPricingSearch.PricingTableID_2 = Nothing
                        lResult = DBStructure.clsPricing.GetDebtorPricingValues_QtyBreak(typPricingSearch, typResult, _typConnection)

                    End If
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lResult

    End Function

#End Region

End Class
