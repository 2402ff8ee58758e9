' Prices a transport consignment in place. Calculate totals the line weights and cubes, converts
' cube to chargeable weight, and prices the freight and each commodity line from debtor pricing
' tables. It then rebuilds, prices, prunes and sums the extra charge rows before it sets tax and
' total. The consignment is passed ByRef between steps, so its sub-totals and ExtraChargeLines are
' shared state, and the steps must run in Calculate's order. Lookups fall back from specific keys
' such as debtor and areas to general ones, and a price that is not found adds to a message shown
' according to a client preference.
Option Strict Off
Option Explicit On

Imports CentralHandlerLibrary
Imports DBStructure
Imports DBConnector
Imports ManageParameters
Imports CommonLibrary
Imports Pricing
Imports Mod_Common

''' <summary>
''' Retail pricing on top of Pricing.Consignment. It overrides Calculate and GetCubicConversion.
''' Parameter IDs are looked up once in the constructor, and every calculation compares against
''' those cached values.
''' </summary>
Public Class Consignment
    Inherits Pricing.Consignment



    ''' <summary>
    ''' Financial status ID stamped onto the consignment at the start of Calculate. It is the
    ''' CONSIGN_FIN_STATUS parameter found by NumField1 = 1.
    ''' </summary>
    Dim _lConsignFinancialStatusID_Price As Long

    ''' <summary>
    ''' ID of the cumulative debtor pricing method. When Customer.DebtorPricingMethod equals it,
    ''' freight and commodity prices are built by summing quantity breaks instead of one rate times
    ''' quantity.
    ''' </summary>
    Dim _lDebtorPricingMethod_Cumulative As Long
    ''' <summary>
    ''' ID of the percentage calculation type. The damage waiver and DG charges compare the
    ''' customer's charge type with it to choose between a percentage of the sub-totals and a flat
    ''' amount.
    ''' </summary>
    Dim _lPricingCalcType_Percentage As Long


    ''' <summary>
    ''' Commodity charge method IDs (cubic, weight, length) that GetCommodityChargeQty matches
    ''' against each commodity's NumField1.
    ''' </summary>
    Dim _typCommodityChargeMethod As clsCommodityChargeMethodVariables
    ''' <summary>
    ''' Commodity lookup used only to read a commodity's charge method.
    ''' </summary>
    Dim _typCommodityVar As clsCommodityVariables
    ''' <summary>
    ''' Connection bundle (handler, parameters, database objects) built once in the constructor.
    ''' Every pricing lookup and error report in this class uses it.
    ''' </summary>
    Dim _typConnection As clsConnectionVars

    ''' <summary>
    ''' Pricing code parameters, giving each search its pricing code ID and quantity-break flag and
    ''' each extra charge row its code and description. Friend, so other classes in the same
    ''' assembly can read the same instance.
    ''' </summary>
    Friend typPrcCodeVar As clsPricingCodeVariables


    ''' <summary>
    ''' Client preferences for the CONSIGNMENT section. They are read once, to find the pricing
    ''' advice type.
    ''' </summary>
    Dim typConsignmentClientPref As clsDefaultValueVar
    ''' <summary>
    ''' Decides when Calculate pops up missing-price messages: when saving, when calculating, or
    ''' both. The status bar copy is shown regardless.
    ''' </summary>
    Dim _ePricingAlertType As enumConsignmentPricingAdviceType

    ''' <summary>
    ''' Builds the connection bundle first, because every helper created after it takes that bundle.
    ''' It then caches parameter IDs so that Calculate does not repeat these lookups on every call.
    ''' </summary>
    Public Sub New(ByVal chlHandler As CentralHandlerLibrary.Handler)
        MyBase.New(chlHandler)
        Dim prmParameters As ManageParameters.clsManageParameters


        'Initialise Constants to be used in this procedure
        prmParameters = New ManageParameters.clsManageParameters
        prmParameters.CentralHandler = chlHandler

        'Initialise Connection variables
        _typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameters)

        ' Preferences are scoped to the CONSIGNMENT section; only PRICING_ADVICE_TYPE is read from
        ' them here.
        typConsignmentClientPref = New DBStructure.clsDefaultValueVar(_typConnection, "CONSIGNMENT")

        typPrcCodeVar = New clsPricingCodeVariables
        typPrcCodeVar.Initialise(_typConnection)

        _typCommodityChargeMethod = New clsCommodityChargeMethodVariables(_typConnection)
        _typCommodityVar = New clsCommodityVariables(_typConnection)


        _lDebtorPricingMethod_Cumulative = _typConnection.prmParameters.GetParamID("DEBTOR_PRICING_METHOD", ManageParameters.SearchParam_Types.Code, "CUMULATIVE", ManageParameters.SearchParam_SortByTypes.PRM_SORT_BY_DESC)
        _lPricingCalcType_Percentage = _typConnection.prmParameters.GetParamID("PRICE_CALC_TYPE", ManageParameters.SearchParam_Types.Code, "%", ManageParameters.SearchParam_SortByTypes.PRM_SORT_BY_DESC)

        _lConsignFinancialStatusID_Price = Val(_typConnection.prmParameters.GetParamID("CONSIGN_FIN_STATUS", ManageParameters.SearchParam_Types.NumField1, CStr(1), ManageParameters.SearchParam_SortByTypes.PRM_SORT_BY_DESC))

        ' The preference holds a parameter number as text. Val turns it into a number, which
        ' GetParamClass uses to find the advice type parameter.
        Dim intAdviceType As Long = Val(typConsignmentClientPref.GetValue("PRICING_ADVICE_TYPE", DBStructure.clsDefaultValueVar.EnumReturnValue.Value))
        ' NumField1 of that parameter is cast to the advice enum that Calculate's message switch
        ' tests.
        _ePricingAlertType = _typConnection.prmParameters.GetParamClass("CONSIGNMENT_PRICE_ADVICE_TYPE", intAdviceType).NumField1
    End Sub

    ''' <summary>
    ''' Copies the pricing outcome back onto each consignment line after Calculate has priced the
    ''' consignment. Commodity lines take their own detail, stored by SetLinesInfo at the same
    ''' index. Other lines share the consignment-level rate from SetSubTotal and get a quantity from
    ''' weight or cube. Example: cube 0.4 with cubic unit 250 gives ChargeQuantity 100; rate 1.2
    ''' gives LineTotal 120; a default tax rate of 10 gives LineTax 12.
    ''' </summary>
    Private Function SetLineChargeDetail(ByRef typConsignment As cls_TMS_Consignment, ByVal typChargeDetail As cls_ConsignmentLineChargeDetail) As Boolean
        SetLineChargeDetail = False
        Try
            With typConsignment
                ' Relies on _CommodityDetail being indexed the same way as ConsignmentLines, which
                ' SetLinesInfo guarantees by storing each entry under the line's loop index.
                For lCount As Integer = 0 To .ConsignmentLines.Length - 1
                    With .ConsignmentLines(lCount)
                        .TaxID = typChargeDetail.TaxID

                        If .CommodityID > 0 Then
                            .ChargingMethodID = typPrcCodeVar.lChargeItem_Commodity

                            ' A commodity line without stored detail keeps the charge values it
                            ' already had; only its tax and charging method change.
                            If Not IsNothing(typChargeDetail._CommodityDetail(lCount)) Then
                                .ChargeQuantity = typChargeDetail._CommodityDetail(lCount).ChargeQty
                                .ChargeRate = typChargeDetail._CommodityDetail(lCount).ChargeRate
                                .ChargeFixedAmt = typChargeDetail._CommodityDetail(lCount).ChargeFixedAmt
                                .MinChargeAmt = typChargeDetail._CommodityDetail(lCount).MinChargeAmt
                                .LineTotal = typChargeDetail._CommodityDetail(lCount).LineTotal
                            End If
                        Else
                            ' Follows the choice Calculate made. Cubic charging is set only when
                            ' converted cube beat dead weight, and then each non-commodity line is
                            ' charged on its own cube times the same cubic unit.
                            If typChargeDetail._ChargingByCubicWeight Then
                                If typConsignment._IsQuote Then
                                    .ChargeQuantity = .QtCubic * typChargeDetail._CubicUnit
                                Else
                                    .ChargeQuantity = .Cubic * typChargeDetail._CubicUnit
                                End If
                            Else
                                ' Quotes carry quoted measurements in the Qt fields; real
                                ' consignments use the actual measurements.
                                If typConsignment._IsQuote Then
                                    .ChargeQuantity = CDec(.QtWeight)
                                Else
                                    .ChargeQuantity = CDec(.Weight)
                                End If
                            End If
                            .ChargeRate = typChargeDetail.ChargeRate
                            .ChargeFixedAmt = typChargeDetail.ChargeFixedAmt
                            .MinChargeAmt = typChargeDetail.MinChargeAmt
                            .ChargingMethodID = typChargeDetail.ChargeMethodID

                            ' The line total is quantity times rate only. The fixed amount and
                            ' minimum are recorded on the line but are not added into this figure.
                            .LineTotal = .ChargeQuantity * .ChargeRate
                        End If
                        ' The default tax rate is a percentage, so 10 becomes a factor of 0.1 of
                        ' the line total. It is looked up again for each line.
                        .LineTax = .LineTotal * (clsTax.GetDefaultTaxRate(_typConnection) * 0.01)
                    End With
                Next

                SetLineChargeDetail = True
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Prices the whole consignment in place and returns the result of CalcExtraCharges. The order
    ''' matters. Line totals and cube conversions come first. Freight pricing then resets and sets
    ''' the sub-totals, and commodity line-haul is added after that reset. Extra charges are then
    ''' regenerated, priced, pruned and summed, and only after that are tax and total set.
    ''' Missing-price messages gathered in sMsg along the way are shown at the end.
    ''' </summary>
    Public Overrides Function Calculate(ByRef typConsignment As cls_TMS_Consignment) As Boolean
        Calculate = False
        Try
            Dim typCalc As New cls_CalculationVariables
            Dim decPreforwardingCubic As Decimal
            Dim decOnforwardingCubic As Decimal
            Dim decOnforwardingCubic_Receiver As Decimal
            Dim decDGCubic As Decimal
            Dim decCommodityCubic As Decimal
            ' Row indexes that CalcExtraCharges finds and RemoveDeletedExtraCharges uses. A value
            ' of -1 means no such row.
            Dim iFuelLevyLineNo As Integer = -1
            Dim iOnforwardingPalletRateRowIndex As Integer = -1
            Dim decCubicUnit As Decimal = 0
            Dim sMsg As String = ""
            ' Consignment-level charge detail filled while pricing. SetLineChargeDetail copies it
            ' onto the lines at the end.
            Dim typLineChargeDetail As New cls_ConsignmentLineChargeDetail

            With typLineChargeDetail
                'NOTE : Service Level of once only is NOT factored in!!
                .TaxID = clsTax.GetDefaultTaxID(_typConnection)
                ' Weight charging is the default. The method switches to the cubic charge item
                ' only if cubic weight wins below.
                .ChargeMethodID = typPrcCodeVar.lChargeItem_Kgs

            End With

            With typConsignment
                .FinancialStatusID = _lConsignFinancialStatusID_Price
                ' The cubic unit is the debtor's cube-to-weight factor for the charge zone.
                ' SetLinesInfo needs it to work out the weight-based commodity quantities.
                decCubicUnit = GetCubicConversionUnit(.DebtorID, .Consignment_Date, typConsignment.ChargeZoneID, False)

                ' Fills typCalc with line totals and prices the commodity lines. typCalc is
                ' replaced inside, so this call must come before any use of its totals.
                SetLinesInfo(typLineChargeDetail, typConsignment, typCalc, decCubicUnit, sMsg)

                'CONSIGN_ONFORWARDING_ARE_IN_QUOTE_INCLUDED_IN_CUBIC_AND_WEIGHT
                decPreforwardingCubic = GetCubicConversion(.DebtorID, .Consignment_Date, CDbl(typCalc.TotalCubic), typConsignment.ChargeZoneID, False)
                ' Each conversion returns cube times the debtor's factor, or 0 without a lookup
                ' when the cube is 0. Example: cube 0.5 at factor 250 gives 125.
                decCommodityCubic = GetCubicConversion(.DebtorID, .Consignment_Date, CDbl(typCalc.TotalCubic_Commodity), typConsignment.ChargeZoneID, False)
                ' Both on-forwarding conversions use the same on-forwarding cube with the
                ' on-forwarding pricing code. One looks up the factor for the sender area and the
                ' other for the receiver area, and their sum becomes CubicOnForwardWeight.
                decOnforwardingCubic = GetCubicConversion(.DebtorID, .Consignment_Date, CDbl(typCalc.TotalCubic_Onforwarding), typConsignment.SenderAreaID, True)
                decOnforwardingCubic_Receiver = GetCubicConversion(.DebtorID, .Consignment_Date, CDbl(typCalc.TotalCubic_Onforwarding), typConsignment.ReceiverAreaID, True)
                .CubicOnForwardWeight = decOnforwardingCubic + decOnforwardingCubic_Receiver

                'Add cubic weight
                decDGCubic = GetCubicConversion(.DebtorID, .Consignment_Date, CDbl(typCalc.TotalDangerousGoodsCubic), typConsignment.ChargeZoneID, False)
                .CubicWeight = decPreforwardingCubic

                ' A SubTotal marked as overridden is not reset here; OrgSubTotal is always reset
                ' and rebuilt from the calculated figures.
                If .OverrideSubTotal = YesNoType.No Then .SubTotal = 0
                .OrgSubTotal = 0
                ._OnforwardingSubTotal = 0

                ' Freight pricing runs when there is any weight or cube, unless the transport mode
                ' says lines are ignored for pricing.
                If (typCalc.TotalWeight > 0 OrElse decPreforwardingCubic > 0 OrElse typCalc.TotalWeight_Onforwarding > 0 OrElse .CubicOnForwardWeight > 0) AndAlso Not ._TransportMode_IgnoreLinesForPricing Then

                    'Derive Consignment Price(s)

                    If (typCalc.TotalWeight > 0 Or decPreforwardingCubic > 0) Then
                        ' Charges on the larger of cubic weight and dead weight. Example: dead
                        ' weight 100 with cubic weight 125 prices on 125 and marks the lines for
                        ' cubic charging. With cubic weight 80 it prices on 100.
                        If decPreforwardingCubic > typCalc.TotalWeight Then
                            With typLineChargeDetail
                                ._ChargingByCubicWeight = True
                                ._CubicUnit = decCubicUnit
                                .ChargeMethodID = typPrcCodeVar.lChargeItem_Cubic
                            End With

                            ' Charge_ByWeight resets SubTotal, OrgSubTotal and
                            ' _OnforwardingSubTotal before pricing, so anything added to them
                            ' earlier in this method is discarded.
                            Charge_ByWeight(typConsignment, decPreforwardingCubic, decOnforwardingCubic, decOnforwardingCubic_Receiver, sMsg, typLineChargeDetail)

                            ' _PricedWeight is the weight actually priced. The DG charge divides
                            ' DG weight by it to get the DG share of the consignment.
                            typConsignment._PricedWeight = decPreforwardingCubic

                            typConsignment.ChargeWeight = decPreforwardingCubic
                            typConsignment.ChargeOnForwardWeight = decOnforwardingCubic + decOnforwardingCubic_Receiver
                            ' In cubic mode the DG share must be in the same unit as the priced
                            ' weight, so the converted DG cube replaces the DG weight.
                            typCalc.TotalDangerousGoodsWeight = decDGCubic
                        Else

                            Charge_ByWeight(typConsignment, typCalc.TotalWeight, typCalc.TotalWeight_Onforwarding, typCalc.TotalWeight_Onforwarding, sMsg, typLineChargeDetail)
                            typConsignment._PricedWeight = typCalc.TotalWeight

                            .ChargeWeight = typCalc.TotalWeight

                            If ._OnforwardingSubTotal = 0 Then
                                .ChargeOnForwardWeight = 0
                            Else
                                .ChargeOnForwardWeight = decOnforwardingCubic + decOnforwardingCubic_Receiver
                            End If
                        End If
                    End If
                    'Ticket571 : Handle no On-Forwarding Pricing
                Else
                    ' Nothing to price here. ChargeWeight still reports the dead weight, and
                    ' SubTotal holds only the commodity line-haul added below.
                    .ChargeWeight = typCalc.TotalWeight
                End If

                ' Commodity line-haul from SetLinesInfo is added only after freight pricing,
                ' because Charge_ByWeight zeroes the sub-totals.
                If .OverrideSubTotal = YesNoType.No Then
                    .SubTotal += typCalc.TotalCommodityPrice_LineHaul
                End If
                .OrgSubTotal += typCalc.TotalCommodityPrice_LineHaul
                ._OnforwardingSubTotal += typCalc.TotalCommodityPrice_Onforwarding

                ' Extra charge rows are rebuilt on every call, apart from rows that must survive,
                ' then each row is priced and rows without a charge are dropped. CalcExtraCharges
                ' must come before RemoveDeletedExtraCharges, because it supplies the fuel levy
                ' and pallet rate row indexes that the pruning uses.
                GenerateAutomaticExtraCharges(typConsignment, typCalc)
                Calculate = CalcExtraCharges(typConsignment, False, typCalc, iFuelLevyLineNo, iOnforwardingPalletRateRowIndex, sMsg)
                RemoveDeletedExtraCharges(typConsignment, iFuelLevyLineNo, iOnforwardingPalletRateRowIndex)

                With typConsignment
                    ' SubTotal may have been raised by the minimum invoice value during
                    ' CalcExtraCharges, so it is rounded only at this point.
                    .SubTotal = RoundNumber(.SubTotal, 2)

                    ' Recomputed from the pruned rows, replacing the interim figure that
                    ' CalcExtraCharges set. The MIN row is left out because its amount is already
                    ' in SubTotal.
                    .ExtraCharges = GetConsignmentHeaderExtraCharges(typConsignment)
                    ' Example: SubTotal 100 and extra charges 20 at a default tax rate of 10 give
                    ' tax 12 and total 132.
                    .Tax = RoundNumber((.SubTotal + .ExtraCharges) * (clsTax.GetDefaultTaxRate(_typConnection) / 100), -1)
                    .Total = .SubTotal + .ExtraCharges + .Tax
                End With
            End With

            ' Runs after pricing, so the costing sees the final consignment. It takes the dead
            ' weight together with both converted on-forwarding cubes.
            clsConsignmentCosting.GetOnforwardingCost(typConsignment, typCalc.TotalWeight, decOnforwardingCubic, decOnforwardingCubic_Receiver, _typConnection)

            ' Copies rates onto the lines last, once typLineChargeDetail holds the final method,
            ' rate and minimum.
            SetLineChargeDetail(typConsignment, typLineChargeDetail)

            'Check minimun charge rate
            'Ticket 5781
            If sMsg <> "" Then
                'Ticket 90606
                If Not Me._typConnection.chlHandler.SuppressMessages Then
                    ' Pop-ups depend on the client's advice type and on whether the call came from
                    ' saving. An advice type matching no case shows no pop-up, but the message
                    ' still reaches the status bar.
                    With typConsignment
                        Select Case _ePricingAlertType
                            Case enumConsignmentPricingAdviceType.PopupWhenSaving
                                If ._IsFromSaving Then
                                    Me._typConnection.chlHandler.Msg_Handler(sMsg, MsgBoxStyle.Exclamation)
                                End If
                            Case enumConsignmentPricingAdviceType.PopupWhenCalculate
                                If Not ._IsFromSaving Then
                                    Me._typConnection.chlHandler.Msg_Handler(sMsg, MsgBoxStyle.Exclamation)
                                End If
                            Case enumConsignmentPricingAdviceType.PopupForBoth
                                Me._typConnection.chlHandler.Msg_Handler(sMsg, MsgBoxStyle.Exclamation)
                        End Select
                    End With
                    ' Shown on the status bar whatever the advice type, unless the handler
                    ' suppresses messages.
                    Me._typConnection.chlHandler.ShowMsgOnStatusBar(sMsg)
                End If

            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    'Ticket #2635
    'Overhaul of how Consignment Additional Charges/Extra Charges are calculated
    'Codes moved to each function
    Private Function AddExtraCharge(ByRef typConsignment As cls_TMS_Consignment, ByVal sCode As String)
        ' Makes sure a row with the given code exists. An existing row is left untouched.
        ' Otherwise the first row whose code is empty is replaced by a new one, and only if there
        ' is none is the array grown by one. Reusing emptied rows, such as those cleared by
        ' RemoveExtraCharge, stops them from piling up.
        Try
            Dim iLineNumber As Integer


            iLineNumber = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, sCode)
            With typConsignment
                If iLineNumber < 0 Then
                    iLineNumber = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "")
                    If iLineNumber < 0 Then
                        'Make sure that you do not just pass " " in the GetExtraChargeRowIndex!!!--CAUSE BUG 1790!!!
                        ReDim Preserve .ExtraChargeLines(.ExtraChargeLines.Length)

                        ' After ReDim Preserve the new slot is the last index and holds Nothing
                        ' until it is assigned on the next line.
                        iLineNumber = .ExtraChargeLines.Length - 1

                        .ExtraChargeLines(iLineNumber) = New cls_TMS_ConsignmentExtraCharges
                        .ExtraChargeLines(iLineNumber)._ChargeCode = sCode
                    Else
                        ' The emptied row is replaced by a fresh object rather than edited, so no
                        ' values left in the cleared row carry over.
                        .ExtraChargeLines(iLineNumber) = New cls_TMS_ConsignmentExtraCharges
                        .ExtraChargeLines(iLineNumber)._ChargeCode = sCode
                    End If
                End If
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Linear search for the first row whose code matches exactly, returning -1 when there is none.
    ''' Codes are compared as they are, so case and spacing must match the codes used elsewhere in
    ''' this class.
    ''' </summary>
    Private Function GetExtraChargeRowIndex(ByVal typExtraChargeLines() As cls_TMS_ConsignmentExtraCharges, ByVal sChargeCode As String) As Integer
        Dim iCount As Integer

        GetExtraChargeRowIndex = -1

        Try
            'Takes care of going down the extra charge array as it was just going down forever even
            'though the correct line was found!!!
            For iCount = 0 To typExtraChargeLines.Length - 1
                If typExtraChargeLines(iCount)._ChargeCode = sChargeCode Then
                    GetExtraChargeRowIndex = iCount
                    Exit For
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the extra charge list before pricing. It keeps only the rows that must survive
    ''' recalculation, copying them into a new array, and then adds the standard rows. DG is added
    ''' when there is DG weight; BC, EXP, FL and AQIS are added if missing; MIN is added unless
    ''' lines are ignored for pricing. Every other row is dropped, so automatic charges are
    ''' recreated from current data on each calculation.
    ''' </summary>
    Private Function GenerateAutomaticExtraCharges(ByRef typConsignment As cls_TMS_Consignment, ByVal typCalc As cls_CalculationVariables)
        Try

            Dim typTmpExtraCharges() As cls_TMS_ConsignmentExtraCharges
            Dim typExtraCharge As cls_TMS_ConsignmentExtraCharges
            'Problem was that the extra charge line was deleted when the row # was incremented as the top line was deleted in the array not the one being iterated
            'Splitting the array in two and adding the non-top lines fixed the problem
            ReDim typTmpExtraCharges(-1)

            'Clears extra charges except those with IDs and These are HD (Home Delivery) and demurrage as they are dependent on guidelines
            With typConsignment
                ' A row is kept if it is overridden, if the sender area is preforwarding or the
                ' receiver area is on-forwarding, or if its code is HD. It is also kept if it is
                ' the transport mode's own extra charge or carries the demurrage code.
                For Each typExtraCharge In .ExtraChargeLines
                    If Not (typExtraCharge.Override <> YesNoType.Yes AndAlso Not typConsignment._SenderAreaIsPreforwarding AndAlso Not typConsignment._ReceiverAreaIsOnforwarding AndAlso typExtraCharge._ChargeCode <> "HD" AndAlso (._TransportMode_ExtraChargeID <= 0 OrElse typExtraCharge.ChargeID <> ._TransportMode_ExtraChargeID)) OrElse _
                            typExtraCharge._ChargeCode = typPrcCodeVar.prmDemurrage.Code Then
                        ReDim Preserve typTmpExtraCharges(typTmpExtraCharges.Length)
                        ' Each kept row is stored as its Clone rather than as the original object.
                        typTmpExtraCharges(typTmpExtraCharges.Length - 1) = typExtraCharge.Clone
                    End If
                Next
                ' The array is replaced whole instead of rows being removed while it is being
                ' iterated.
                .ExtraChargeLines = typTmpExtraCharges
            End With

            ' DG is added only for non-zero DG weight. A DG row kept above is found by
            ' AddExtraCharge and reused, not duplicated.
            If typCalc.TotalDangerousGoodsWeight <> 0 Then
                'Changing the inline codes to calling a function just as every single one of the extra charges.
                AddExtraCharge(typConsignment, "DG")
            End If

            ' AddExtraCharge already skips codes that exist, so these checks only save it a second
            ' search.
            If GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "BC") < 0 Then AddExtraCharge(typConsignment, "BC")
            If GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "EXP") < 0 Then AddExtraCharge(typConsignment, "EXP")
            If GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "FL") < 0 Then AddExtraCharge(typConsignment, "FL")
            If GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, "AQIS") < 0 Then AddExtraCharge(typConsignment, "AQIS")

            'Add Minimum only if the lines are not ignored for pricing
            If Not typConsignment._TransportMode_IgnoreLinesForPricing Then AddExtraCharge(typConsignment, "MIN")

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Drops extra charge rows that did not end up carrying a charge, and rounds the totals of the
    ''' rows it keeps. The fuel levy row is excluded from the charge-ID and override tests and is
    ''' appended after the loop, so it normally ends up last. The indexes passed in refer to the
    ''' list as CalcExtraCharges left it, so this must run directly after that method.
    ''' </summary>
    Private Sub RemoveDeletedExtraCharges(ByRef typConsignment As cls_TMS_Consignment, ByRef iFuelLevyLineNo As Integer, ByVal iOnforwardingPalletRateRowIndex As Integer)
        Dim typExtraCharges() As DBStructure.cls_TMS_ConsignmentExtraCharges
        Dim iCount As Integer
        Dim blnAdd As Boolean

        Try
            ReDim typExtraCharges(-1)

            With typConsignment
                For iCount = 0 To .ExtraChargeLines.Length - 1
                    ' A row is kept when it is the transport mode's charge; when it has a charge
                    ' ID and a non-zero total; when it is overridden; when it is the pallet rate
                    ' row while either area is pre- or on-forwarding; or when its code is the home
                    ' delivery or demurrage code.
                    If ._TransportMode_ExtraChargeID > 0 AndAlso _
                    .ExtraChargeLines(iCount).ChargeID = ._TransportMode_ExtraChargeID Then
                        blnAdd = True
                    ElseIf .ExtraChargeLines(iCount).ChargeID > 0 AndAlso iCount <> iFuelLevyLineNo AndAlso .ExtraChargeLines(iCount).Total <> 0 Then
                        blnAdd = True
                    ElseIf .ExtraChargeLines(iCount).Override = YesNoType.Yes AndAlso iCount <> iFuelLevyLineNo Then
                        blnAdd = True
                    ElseIf (typConsignment._SenderAreaIsPreforwarding OrElse typConsignment._ReceiverAreaIsOnforwarding) AndAlso iCount = iOnforwardingPalletRateRowIndex Then
                        blnAdd = True
                    ' The non-empty test stops an empty parameter code from matching every emptied
                    ' row.
                    ElseIf .ExtraChargeLines(iCount)._ChargeCode = typPrcCodeVar.prmHomeDelivery.Code AndAlso _
                    .ExtraChargeLines(iCount)._ChargeCode <> "" Then
                        blnAdd = True
                    Else
                        blnAdd = .ExtraChargeLines(iCount)._ChargeCode = typPrcCodeVar.prmDemurrage.Code AndAlso _
                        .ExtraChargeLines(iCount)._ChargeCode <> ""
                    End If

                    If blnAdd Then
                        ReDim Preserve typExtraCharges(typExtraCharges.Length)
                        typExtraCharges(typExtraCharges.Length - 1) = .ExtraChargeLines(iCount)
                        With typExtraCharges(typExtraCharges.Length - 1)
                            ' Only rows kept in this loop are rounded here; the fuel levy row
                            ' appended below keeps its total as it is.
                            .Total = RoundNumber(.Total, -1)
                        End With
                    End If
                Next

                'Adds the Fuel Levy line in even when it has been removed!!!
                'Ticket 832 : No Fuel Levy charge
                If iFuelLevyLineNo > -1 AndAlso iFuelLevyLineNo < .ExtraChargeLines.Length AndAlso .ExtraChargeLines(iFuelLevyLineNo).ChargeID > 0 Then
                    ' The fuel levy row is appended only while its index is still inside the array
                    ' and it still carries a charge ID.
                    ReDim Preserve typExtraCharges(typExtraCharges.Length)
                    typExtraCharges(typExtraCharges.Length - 1) = .ExtraChargeLines(iFuelLevyLineNo)
                End If

                .ExtraChargeLines = typExtraCharges
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sums the totals of rows that carry a charge ID, skipping the first MIN row, because the
    ''' minimum invoice value is folded into SubTotal rather than charged as an extra. Rounding
    ''' happens after the Try, so a partial sum is still rounded if the loop fails. Example: BC 5,
    ''' FL 12 and MIN 50, all with charge IDs, give 17.
    ''' </summary>
    Private Function GetConsignmentHeaderExtraCharges(ByRef typConsignment As cls_TMS_Consignment) As Decimal
        Dim iMinimumInvoiceRowIndex As Integer
        GetConsignmentHeaderExtraCharges = 0
        Try
            With typConsignment
                'Footer extra charges
                iMinimumInvoiceRowIndex = GetExtraChargeRowIndex(.ExtraChargeLines, "MIN")
                For iCount As Integer = 0 To .ExtraChargeLines.Length - 1
                    If .ExtraChargeLines(iCount).ChargeID > 0 And iCount <> iMinimumInvoiceRowIndex Then
                        GetConsignmentHeaderExtraCharges += .ExtraChargeLines(iCount).Total
                    End If
                Next
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        'Ticket 2452
        'Changed the rounding to be consistent through-out the program
        GetConsignmentHeaderExtraCharges = RoundNumber(GetConsignmentHeaderExtraCharges, -1)
    End Function

    ''' <summary>
    ''' Totals line weights and cubes into a fresh typCalc and prices commodity lines one by one.
    ''' Commodity lines feed the commodity and on-forwarding totals, and their prices go into
    ''' TotalCommodityPrice_LineHaul. Other lines feed TotalWeight, TotalCubic and the on-forwarding
    ''' totals, so freight pricing sees only non-commodity lines. DG totals count every flagged
    ''' line. The quote and actual loops differ only in which fields they read.
    ''' </summary>
    Private Function SetLinesInfo(ByRef typLineChargeDetail As cls_ConsignmentLineChargeDetail, ByVal typConsignment As cls_TMS_Consignment, ByRef typCalc As cls_CalculationVariables, _
                                ByVal decCubicUnit As Decimal, ByRef sErrorMessage As String) As Boolean

        SetLinesInfo = False
        Try
            Dim typDefaultCommodityPricingSearch As New cls_PricingSearch
            Dim typCommodityPricingSearch As cls_PricingSearch
            Dim MyParam As cls_Param
            Dim decCommodityChargeQty As Decimal
            Dim typConsLineCommChargeDetail As cls_ConsignmentLineCommodityChargeDetail
            Dim bIsMinimumApplied As Boolean

            ' Template search for commodity pricing. Area and commodity keys are set for each
            ' line, and the template is cloned so that one line's lookup results do not carry into
            ' the next.
            With typDefaultCommodityPricingSearch
                MyParam = typPrcCodeVar.prmCommodityAreaToAreaDirect
                .PricingCodeID = MyParam.ID
                .PricingTableID_1 = typConsignment.DebtorID    'DebtorAccountID
                .IsQuantityBreak = MyParam.FlagField1
                .SearchDate = typConsignment.Consignment_Date.Date
            End With

            ' typCalc is ByRef and replaced here, so totals from any earlier call are discarded.
            typCalc = New cls_CalculationVariables

            With typConsignment

                If ._IsQuote Then
                    For iCount As Integer = 0 To .ConsignmentLines.Length - 1
                        With .ConsignmentLines(iCount)
                            If .DGFreightFlag = YesNoType.Yes Then
                                typCalc.TotalDangerousGoodsWeight += .QtWeight
                                typCalc.TotalDangerousGoodsCubic += .QtCubic
                            End If

                            If .CommodityID > 0 Then
                                decCommodityChargeQty = GetCommodityChargeQty(typConsignment, iCount, .CommodityID, decCubicUnit)
                                typDefaultCommodityPricingSearch.PricingTableID_1 = typConsignment.DebtorID
                                typDefaultCommodityPricingSearch.PricingTableID_2 = typConsignment.SenderAreaID
                                typDefaultCommodityPricingSearch.PricingTableID_3 = typConsignment.ReceiverAreaID
                                typDefaultCommodityPricingSearch.PricingTableID_4 = .CommodityID

                                typConsLineCommChargeDetail = New cls_ConsignmentLineCommodityChargeDetail
                                typCommodityPricingSearch = typDefaultCommodityPricingSearch.Clone()

                                bIsMinimumApplied = False

                                ' A zero charge quantity skips the lookup and prices the line at
                                ' 0. The rate and fixed value recorded below then come from the
                                ' clone, which has not been searched.
                                If decCommodityChargeQty = 0 Then
                                    typConsLineCommChargeDetail.LineTotal = 0
                                Else
                                    ' GetCommodityPrice fills the clone with the values it found
                                    ' and sets bIsMinimumApplied when the minimum replaced the
                                    ' computed price.
                                    typConsLineCommChargeDetail.LineTotal = GetCommodityPrice(iCount, typConsignment, typCommodityPricingSearch, decCommodityChargeQty, sErrorMessage, ._CommodityCode, bIsMinimumApplied)
                                End If

                                typConsLineCommChargeDetail.ChargeRate = typCommodityPricingSearch.VariableValue
                                typConsLineCommChargeDetail.ChargeFixedAmt = typCommodityPricingSearch.FixedValue

                                ' MinChargeAmt is recorded only when the minimum set the price, so
                                ' SetLineChargeDetail shows a minimum on the line only in that
                                ' case.
                                If bIsMinimumApplied Then
                                    typConsLineCommChargeDetail.MinChargeAmt = typCommodityPricingSearch.MinimumValue
                                Else
                                    typConsLineCommChargeDetail.MinChargeAmt = 0
                                End If

                                typConsLineCommChargeDetail.ChargeQty = decCommodityChargeQty
                                typCalc.TotalCommodityPrice_LineHaul += typConsLineCommChargeDetail.LineTotal
                                ' Stored under the consignment line's index so that
                                ' SetLineChargeDetail can match it back to the line.
                                typLineChargeDetail._CommodityDetail(iCount) = typConsLineCommChargeDetail

                                ' Commodity weight and cube count toward on-forwarding but not
                                ' toward TotalWeight and TotalCubic, so commodity freight is not
                                ' priced a second time by weight.
                                typCalc.TotalWeight_Onforwarding += .QtWeight
                                typCalc.TotalCubic_Onforwarding += .QtCubic

                                typCalc.TotalWeight_Commodity += .QtWeight
                                typCalc.TotalCubic_Commodity += .QtCubic
                            Else
                                typCalc.TotalWeight += .QtWeight
                                typCalc.TotalCubic += .QtCubic

                                typCalc.TotalWeight_Onforwarding += .QtWeight
                                typCalc.TotalCubic_Onforwarding += .QtCubic
                            End If
                        End With
                    Next
                Else
                    For iCount As Integer = 0 To .ConsignmentLines.Length - 1

                        With .ConsignmentLines(iCount)
                            If .DGFreightFlag = YesNoType.Yes Then
                                typCalc.TotalDangerousGoodsWeight += .Weight
                                typCalc.TotalDangerousGoodsCubic += .Cubic
                            End If

                            If .CommodityID > 0 Then
                                decCommodityChargeQty = GetCommodityChargeQty(typConsignment, iCount, .CommodityID, decCubicUnit)
                                typDefaultCommodityPricingSearch.PricingTableID_1 = typConsignment.DebtorID
                                typDefaultCommodityPricingSearch.PricingTableID_2 = typConsignment.SenderAreaID
                                typDefaultCommodityPricingSearch.PricingTableID_3 = typConsignment.ReceiverAreaID
                                typDefaultCommodityPricingSearch.PricingTableID_4 = .CommodityID

                                typConsLineCommChargeDetail = New cls_ConsignmentLineCommodityChargeDetail
                                typCommodityPricingSearch = typDefaultCommodityPricingSearch.Clone()

                                bIsMinimumApplied = False

                                If decCommodityChargeQty = 0 Then
                                    typConsLineCommChargeDetail.LineTotal = 0
                                Else
                                    typConsLineCommChargeDetail.LineTotal = GetCommodityPrice(iCount, typConsignment, typCommodityPricingSearch, decCommodityChargeQty, sErrorMessage, ._CommodityCode, bIsMinimumApplied)
                                End If

                                typConsLineCommChargeDetail.ChargeRate = typCommodityPricingSearch.VariableValue
                                typConsLineCommChargeDetail.ChargeFixedAmt = typCommodityPricingSearch.FixedValue

                                If bIsMinimumApplied Then
                                    typConsLineCommChargeDetail.MinChargeAmt = typCommodityPricingSearch.MinimumValue
                                Else
                                    typConsLineCommChargeDetail.MinChargeAmt = 0
                                End If


                                typConsLineCommChargeDetail.ChargeQty = decCommodityChargeQty
                                typCalc.TotalCommodityPrice_LineHaul += typConsLineCommChargeDetail.LineTotal
                                typLineChargeDetail._CommodityDetail(iCount) = typConsLineCommChargeDetail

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

            ' True only when every line was processed without an exception; Calculate does not
            ' read this result.
            SetLinesInfo = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds and runs a commodity area-to-area search keyed on debtor, sender area, receiver area
    ''' and commodity. A commodity ID of 0 returns an empty search object that has not been run.
    ''' </summary>
    Private Function GetCommodityPricingCondition(ByVal typConsignment As cls_TMS_Consignment, ByVal lCommodityID As Long) As cls_PricingSearch
        Dim typCommodityPricingSearch As New cls_PricingSearch

        Try


            If lCommodityID <> 0 Then
                Dim MyParam As cls_Param
                MyParam = typPrcCodeVar.prmCommodityAreaToAreaDirect
                With typCommodityPricingSearch
                    .PricingCodeID = MyParam.ID
                    .IsQuantityBreak = MyParam.FlagField1
                    .PricingTableID_1 = typConsignment.DebtorID
                    .PricingTableID_2 = typConsignment.SenderAreaID
                    .PricingTableID_3 = typConsignment.ReceiverAreaID
                    .PricingTableID_4 = lCommodityID
                    .SearchDate = typConsignment.Consignment_Date.Date
                End With

                clsPricing.GetDebtorPricingValues(typCommodityPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCommodityPricingSearch
    End Function

    ''' <summary>
    ''' Prices one commodity line for quantity decQty. For cumulative customers, each break wholly
    ''' below the quantity adds (QtyTo - QtyFrom) × rate, and the break containing the quantity adds
    ''' its share plus its fixed value. Example: breaks 0–10 at 2 and 10–50 at 1.5 with fixed value
    ''' 5, quantity 25: 20 + ((25 - 10) + 1) × 1.5 + 5 = 49. Otherwise the price is quantity × rate
    ''' + fixed, e.g. 25 × 1.5 + 5 = 42.5. A result below the minimum becomes the minimum.
    ''' </summary>
    Private Function GetCommodityPrice(ByVal lConLineNo As Long, ByVal typConsignment As cls_TMS_Consignment, ByRef typPricingSearch As cls_PricingSearch, ByVal decQty As Decimal, ByRef sErrorMessage As String, ByVal sCommodityCode As String, ByRef bMinimumApplied As Boolean) As Decimal

        GetCommodityPrice = 0
        Try


            Dim ePricingResult As TrueFalseErrorType
            Dim typQtyBreaks() As cls_PricingQuantityBreak
            With typPricingSearch
                ' Cleared first so that values from an earlier search cannot survive a failed
                ' lookup on this object.
                .VariableValue = 0
                .FixedValue = 0
            End With

            With typConsignment
                If .Customer.DebtorPricingMethod = _lDebtorPricingMethod_Cumulative Then
                    ePricingResult = GetDebtorPricingValues_QtyBreak_AreaToArea(typPricingSearch, typQtyBreaks)
                    Dim decTotal As Decimal = 0

                    'calculate price --------------------------------------
                    For iCount As Integer = 0 To typQtyBreaks.Length - 1
                        With typQtyBreaks(iCount)
                            ' The loop stops at the first break whose upper bound exceeds the
                            ' quantity, so breaks after it are ignored. If the quantity is also
                            ' below that break's start, nothing more is added.
                            If .QtyTo <= decQty Then
                                decTotal += (.QtyTo - .QtyFrom) * .ValuePerUnit
                            Else
                                If .QtyFrom <= decQty Then
                                    ' A break starting at 1 charges the whole quantity at its
                                    ' rate. Other breaks charge from QtyFrom up to the quantity
                                    ' inclusive, hence the + 1.
                                    If .QtyFrom = 1 Then
                                        decTotal += (decQty * .ValuePerUnit) + .FixedValue
                                    Else
                                        decTotal += (((decQty - .QtyFrom) + 1) * .ValuePerUnit) + .FixedValue
                                    End If
                                End If
                                Exit For
                            End If
                        End With
                    Next

                    'return price for this line ----------------------------
                    GetCommodityPrice = RoundNumber(decTotal, -1)
                Else
                    typPricingSearch.SearchQuantity = CDbl(decQty)
                    ' GetDebtorPricing_AreaToArea can reassign this ByRef search to a clone, so
                    ' the rate and fixed value are read back from the parameter after the call.
                    ePricingResult = GetDebtorPricing_AreaToArea(typPricingSearch)
                    GetCommodityPrice = RoundNumber((decQty * typPricingSearch.VariableValue) + typPricingSearch.FixedValue, -1)
                End If

                ' The minimum applies to both pricing methods. bMinimumApplied tells SetLinesInfo
                ' to record the minimum on the line.
                If GetCommodityPrice < typPricingSearch.MinimumValue Then
                    GetCommodityPrice = typPricingSearch.MinimumValue
                    bMinimumApplied = True
                Else
                    bMinimumApplied = False
                End If

                ' Reported only when no step of the fallback chain returned True, and only when
                ' SubTotal is not overridden.
                If ePricingResult <> TrueFalseErrorType.True And .OverrideSubTotal = YesNoType.No Then
                    sErrorMessage &= _typConnection.chlHandler.GetMLMessage("frmConsignment_46", sCommodityCode) & vbCrLf
                End If

            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Works out the quantity a commodity line is charged on, from the commodity's charge method.
    ''' Cubic uses the cube; weight uses the greater of weight and converted cube; length uses
    ''' length divided by 100. Any other method uses items, or pallets when items is 0. Examples:
    ''' weight 40 with cube 0.2 and unit 250 gives 50; length 250 gives 2.5; 0 items and 3 pallets
    ''' gives 3. Quotes use the Qt fields.
    ''' </summary>
    Private Function GetCommodityChargeQty(ByVal typConsignment As cls_TMS_Consignment, ByVal lConLineNo As Long, ByVal lCommodityID As Long, ByVal decCubicUnit As Decimal) As Decimal
        GetCommodityChargeQty = 0


        Try
            With typConsignment
                ' The commodity's NumField1 holds its charge method ID. Val turns it into a number
                ' so it can match the IDs held by _typCommodityChargeMethod.
                Select Case Val(_typCommodityVar.GetCommodity(lCommodityID, ReturnTypes.NumField1))
                    Case _typCommodityChargeMethod.lChargeMethodID_Cubic
                        If ._IsQuote Then
                            GetCommodityChargeQty = .ConsignmentLines(lConLineNo).QtCubic
                        Else
                            GetCommodityChargeQty = .ConsignmentLines(lConLineNo).Cubic
                        End If
                    Case _typCommodityChargeMethod.lChargeMethodID_Weight
                        Dim decWeight As Decimal
                        Dim decCubicWeight As Decimal
                        If ._IsQuote Then
                            decWeight = .ConsignmentLines(lConLineNo).QtWeight
                            decCubicWeight = decCubicUnit * .ConsignmentLines(lConLineNo).QtCubic
                        Else
                            decWeight = .ConsignmentLines(lConLineNo).Weight
                            decCubicWeight = decCubicUnit * .ConsignmentLines(lConLineNo).Cubic
                        End If

                        If decCubicWeight > decWeight Then
                            GetCommodityChargeQty = decCubicWeight
                        Else
                            GetCommodityChargeQty = decWeight
                        End If

                    Case _typCommodityChargeMethod.lChargeMethodID_Length
                        If ._IsQuote Then
                            GetCommodityChargeQty = .ConsignmentLines(lConLineNo).QtLength
                        Else
                            GetCommodityChargeQty = .ConsignmentLines(lConLineNo).Length
                        End If

                        GetCommodityChargeQty /= 100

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
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Resets the three sub-totals and prices decWeight against the freight area-to-area table for
    ''' the debtor, sender area and receiver area. The search date is the consignment date with its
    ''' time dropped.
    ''' </summary>
    Private Function Charge_ByWeight(ByRef typConsignment As DBStructure.cls_TMS_Consignment, ByVal decWeight As Decimal, ByVal decPreforwardingWeight As Decimal, ByVal decOnforwardingWeight As Decimal, ByRef sErrorMessage As String, ByRef typLineChargeDetail As cls_ConsignmentLineChargeDetail) As Boolean
        Dim typPricingSearch As cls_PricingSearch
        Charge_ByWeight = False
        Try


            'Calculate Preforwarding SubTotal
            With typConsignment
                ' Reset here as well as in Calculate, so callers must add any other amounts to the
                ' sub-totals after this call returns.
                If .OverrideSubTotal = YesNoType.No Then .SubTotal = 0
                .OrgSubTotal = 0
                ._OnforwardingSubTotal = 0

                typPricingSearch = New cls_PricingSearch

                With typPricingSearch

                    .PricingCodeID = clsPricingCodeVariables.lPricingCodeID_FreightAreaToAreaDirect
                    .IsQuantityBreak = typPrcCodeVar.prmFreightAreaToAreaDirect.FlagField1
                    .PricingTableID_1 = typConsignment.DebtorID
                    .PricingTableID_2 = typConsignment.SenderAreaID
                    .PricingTableID_3 = typConsignment.ReceiverAreaID
                    .PricingTableID_4 = 0
                    .PricingTableID_5 = 0

                    .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                    .SearchQuantity = CDbl(decWeight)

                End With

                ' A zero weight skips pricing, so SubTotal stays 0 and no minimum is applied.
                If decWeight <> 0 Then SetSubTotal(typConsignment, typPricingSearch, decWeight, sErrorMessage, typLineChargeDetail)
            End With

            Charge_ByWeight = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Adds the freight price for decWeight to SubTotal (unless it is overridden) and to
    ''' OrgSubTotal, then raises each to the lookup's minimum if it falls below. For cumulative
    ''' customers the breaks are summed: with breaks 0–10 at 2 and 10–50 at 1.5 plus fixed value 5,
    ''' weight 25 gives 20 + (25 - 10) × 1.5 + 5 = 47.5. Otherwise the price is weight × rate +
    ''' fixed.
    ''' </summary>
    Private Function SetSubTotal(ByRef typConsignment As DBStructure.cls_TMS_Consignment, ByVal typPricingSearch As cls_PricingSearch, ByVal decWeight As Decimal, ByRef sErrorMessage As String, ByRef typLineChargeDetail As cls_ConsignmentLineChargeDetail) As Boolean

        SetSubTotal = False
        Dim ePricingResult As TrueFalseErrorType
        Try


            Dim typQtyBreaks() As cls_PricingQuantityBreak

            With typConsignment
                If .Customer.DebtorPricingMethod = _lDebtorPricingMethod_Cumulative Then
                    ePricingResult = GetDebtorPricingValues_QtyBreak_AreaToArea(typPricingSearch, typQtyBreaks)
                    Dim decTotal As Decimal = 0

                    'calculate price --------------------------------------
                    For iCount As Integer = 0 To typQtyBreaks.Length - 1
                        With typQtyBreaks(iCount)
                            If .QtyTo <= decWeight Then
                                decTotal += (.QtyTo - .QtyFrom) * .ValuePerUnit
                            Else
                                'This second condition was added to handle when the actually input is zero.
                                If .QtyFrom <= decWeight Then
                                    decTotal += ((decWeight - .QtyFrom) * .ValuePerUnit) + .FixedValue
                                End If
                                Exit For
                            End If
                        End With
                    Next

                    'return price for this line ----------------------------
                    If .OverrideSubTotal = YesNoType.No Then .SubTotal += RoundNumber(decTotal, -1)
                    .OrgSubTotal += RoundNumber(decTotal, -1)
                Else
                    ePricingResult = GetDebtorPricing_AreaToArea(typPricingSearch)
                    If .OverrideSubTotal = YesNoType.No Then .SubTotal += RoundNumber((decWeight * typPricingSearch.VariableValue) + typPricingSearch.FixedValue, -1)
                    .OrgSubTotal += RoundNumber((decWeight * typPricingSearch.VariableValue) + typPricingSearch.FixedValue, -1)
                    ' The rate and fixed value found are kept so that SetLineChargeDetail can put
                    ' them on the non-commodity lines.
                    typLineChargeDetail.ChargeRate = typPricingSearch.VariableValue
                    typLineChargeDetail.ChargeFixedAmt = typPricingSearch.FixedValue
                End If

                'Allow minimum rate if the sub-total is less than minimum price
                If .OverrideSubTotal = YesNoType.No AndAlso .SubTotal < typPricingSearch.MinimumValue Then
                    .SubTotal = typPricingSearch.MinimumValue
                    typLineChargeDetail.MinChargeAmt = typPricingSearch.MinimumValue
                End If
                If .OrgSubTotal < typPricingSearch.MinimumValue Then
                    .OrgSubTotal = typPricingSearch.MinimumValue
                End If


                ' A missing freight price is reported with the sender and receiver area codes, but
                ' not when SubTotal is overridden.
                If ePricingResult <> TrueFalseErrorType.True And .OverrideSubTotal = YesNoType.No Then
                    sErrorMessage &= _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_3", ._SenderAreaCode, ._ReceiverAreaCode) & vbCrLf
                End If
            End With
            SetSubTotal = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Prices one extra charge row by dispatching on its code; the index is checked only against
    ''' the upper bound. A row that is not overridden and has quantity 0 gets quantity 1 first, so
    ''' per-unit charges such as demurrage and taxi rate price at least one unit. FL does nothing
    ''' here, because CalcExtraCharges prices it after all other rows once their totals are known.
    ''' An unknown code without a charge ID is replaced by a new empty row.
    ''' </summary>
    Friend Function CalculateExtraChargeLine(ByRef sErrorMessage As String, ByVal typConsignment As cls_TMS_Consignment, ByVal iExtraChargeLine As Integer, Optional ByVal typCalc As cls_CalculationVariables = Nothing) As Boolean
        Try

            If iExtraChargeLine <= UBound(typConsignment.ExtraChargeLines) Then
                With typConsignment.ExtraChargeLines(iExtraChargeLine)
                    If .Override = DBConnector.YesNoType.No AndAlso .Quantity = 0 Then .Quantity = 1
                End With
                Select Case typConsignment.ExtraChargeLines(iExtraChargeLine)._ChargeCode
                    Case "DG"
                        ExtraCharge_DangerousGoods(typConsignment, iExtraChargeLine, typCalc)
                    Case "BC"
                        ExtraCharge_ConsignmentFee(typConsignment, iExtraChargeLine)
                    Case "EXP"
                        ExtraCharge_ExpressCharges(typConsignment, iExtraChargeLine)
                    Case "DEM"
                        ExtraCharge_Demurrage(typConsignment, iExtraChargeLine)

                    Case "OPL" 'OnforwardingPalletRate
                        ExtraCharge_OnforwardingPalletRate(typConsignment, iExtraChargeLine, sErrorMessage)
                    Case "FL"

                    Case "HD"
                        ExtraCharge_HomeDelivery(typConsignment, iExtraChargeLine, sErrorMessage)
                    Case "TAXI"
                        ExtraCharge_TaxiTruckRate(typConsignment, iExtraChargeLine, sErrorMessage)
                    Case "AQIS"
                        ExtraCharge_AQIS(typConsignment, iExtraChargeLine)
                    Case "MIN"
                        ExtraCharge_MinimumInvoiceValue(typConsignment, iExtraChargeLine, sErrorMessage)
                    Case Else
                        If typConsignment.ExtraChargeLines(iExtraChargeLine).ChargeID = 0 Then
                            typConsignment.ExtraChargeLines(iExtraChargeLine) = New cls_TMS_ConsignmentExtraCharges
                        End If
                End Select
            End If
            CalculateExtraChargeLine = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Prices every extra charge row in array order, noting the FL, OPL and applied MIN rows, then
    ''' sums the rows by kind and prices the fuel levy last. Order matters: a row that reads
    ''' SubTotal sees a minimum-invoice increase only if it comes after the MIN row. ExtraCharges
    ''' and Total set here are interim, and Calculate recomputes both after pruning.
    ''' </summary>
    Private Function CalcExtraCharges(ByRef typConsignment As cls_TMS_Consignment, ByVal bCalculateTotal As Boolean, ByVal typCalc As cls_CalculationVariables, ByRef iFuelLevyLineNo As Integer, ByRef iOnforwardingPalletRateRowIndex As Integer, ByRef sErrorMessage As String) As Boolean
        Dim decOtherExtraCharges As Decimal = 0
        Dim decFuelLevyRate As Decimal = 0
        Dim bFuelLevy_OverrideIsOn As Boolean
        Dim decTotalOtherExtraCharges_Override As Decimal = 0
        Dim decTotalOnforwarding_ExcOnforwardingMin As Decimal = 0
        Dim decDGAmt As Decimal = 0
        Dim decFuelLevyAmt As Decimal = 0
        Dim iMinInvAmtLineNo As Integer = -1

        Try
            ' Reset so that indexes from a previous call cannot be returned for this consignment.
            iFuelLevyLineNo = -1
            iOnforwardingPalletRateRowIndex = -1

            With typConsignment
                'Stops as soon as it gets to the second extra charge line but gets fuel levy
                For iCount As Integer = 0 To .ExtraChargeLines.Length - 1
                    ' No Exit For, so the last matching FL, OPL or MIN row wins. The MIN index is
                    ' taken from ChargeID after that row is repriced below, so it is set whenever
                    ' the minimum invoice value was applied in this pass.
                    Select Case typConsignment.ExtraChargeLines(iCount)._ChargeCode
                        Case "FL"
                            iFuelLevyLineNo = iCount
                        Case "OPL"
                            iOnforwardingPalletRateRowIndex = iCount
                    End Select
                    CalculateExtraChargeLine(sErrorMessage, typConsignment, iCount, typCalc)
                    If typConsignment.ExtraChargeLines(iCount)._ChargeCode = "MIN" AndAlso typConsignment.ExtraChargeLines(iCount).ChargeID > 0 Then iMinInvAmtLineNo = iCount
                Next

                ' The fuel levy and on-forwarding amounts are kept apart from the other extra
                ' charges. MIN is left out because it is already in SubTotal.
                GetTotalExtraCharges(typConsignment, decOtherExtraCharges, decTotalOtherExtraCharges_Override, decFuelLevyAmt, decTotalOnforwarding_ExcOnforwardingMin, decDGAmt)

                .ExtraCharges = decOtherExtraCharges

                'The code much later in the end does not work for both On-Forwarding and Demurrage Minimum Value
                .Total = RoundNumber(.SubTotal + .ExtraCharges, -1)

                If iFuelLevyLineNo > -1 Then
                    ' Priced after the loop and the totals so that the levy base includes every
                    ' other row. iMinInvAmtLineNo decides whether SubTotal is added to that base.
                    ExtraCharge_FuelLevy(typConsignment, iFuelLevyLineNo, decFuelLevyRate, bFuelLevy_OverrideIsOn, sErrorMessage, iMinInvAmtLineNo)
                    ' The levy row's new total replaces the amount summed above, which was taken
                    ' before the levy was priced.
                    decFuelLevyAmt = typConsignment.ExtraChargeLines(iFuelLevyLineNo).Total
                End If

                .ExtraCharges += RoundNumber(decTotalOnforwarding_ExcOnforwardingMin, -1)
                .ExtraCharges += decFuelLevyAmt

                CalcExtraCharges = True
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    'Ticket #2689
    'In normal cases take away the minimum invoice amount
    'PLUS On-Forwarding and Demurage minimums other extra charges
    'and add a flat On-Forwarding Charge line
    Private Sub MinInvAmtApplied_RemoveOtherExtraCharges(ByRef typConsignment As cls_TMS_Consignment, ByVal bMinInvAmt_Added As Boolean, ByVal bMinInvAmtOnforward_Added As Boolean)
        ' Keeps rows that carry a charge ID, filtered by which minimum was added. MIN stays only
        ' when the minimum invoice amount was added, and the OCM, OCUB and OFR on-forwarding rows
        ' only when the on-forwarding minimum was not. FL and DG always stay. Other rows stay only
        ' if overridden or if no minimum invoice amount was added. Rows without a charge ID are
        ' dropped in every case.
        Dim typTmpExtraCharges() As cls_TMS_ConsignmentExtraCharges

        Try
            ReDim typTmpExtraCharges(-1)
            With typConsignment
                For lCount As Integer = 0 To .ExtraChargeLines.Length - 1
                    If .ExtraChargeLines(lCount).ChargeID > 0 Then
                        Select Case .ExtraChargeLines(lCount)._ChargeCode
                            Case "MIN"
                                If bMinInvAmt_Added Then
                                    ReDim Preserve typTmpExtraCharges(typTmpExtraCharges.Length)
                                    typTmpExtraCharges(typTmpExtraCharges.Length - 1) = .ExtraChargeLines(lCount)
                                End If
                            Case "OCM", "OCUB", "OFR"
                                If Not bMinInvAmtOnforward_Added Then
                                    ReDim Preserve typTmpExtraCharges(typTmpExtraCharges.Length)
                                    typTmpExtraCharges(typTmpExtraCharges.Length - 1) = .ExtraChargeLines(lCount)
                                End If
                            Case "FL"
                                ReDim Preserve typTmpExtraCharges(typTmpExtraCharges.Length)
                                typTmpExtraCharges(typTmpExtraCharges.Length - 1) = .ExtraChargeLines(lCount)
                            Case "DG"
                                'DGs should only include the total value of actual DG charges
                                ReDim Preserve typTmpExtraCharges(typTmpExtraCharges.Length)
                                typTmpExtraCharges(typTmpExtraCharges.Length - 1) = .ExtraChargeLines(lCount)
                            Case Else
                                If .ExtraChargeLines(lCount).Override = DBConnector.YesNoType.Yes Or Not bMinInvAmt_Added Then
                                    ReDim Preserve typTmpExtraCharges(typTmpExtraCharges.Length)
                                    typTmpExtraCharges(typTmpExtraCharges.Length - 1) = .ExtraChargeLines(lCount)
                                End If
                        End Select
                    End If
                Next
                .ExtraChargeLines = typTmpExtraCharges

            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Sets the fuel levy row's total, rounded, unless the user overrode it. The index must point
    ''' at an existing row.
    ''' </summary>
    Private Sub UpdateFuelLevyAmount(ByRef typConsignment As cls_TMS_Consignment, ByVal iFuelLevyLineNo As Integer, ByVal decFuelLevyAmount As Decimal)
        Try
            With typConsignment
                With .ExtraChargeLines(iFuelLevyLineNo)
                    If .Override = DBConnector.YesNoType.No Then .Total = RoundNumber(decFuelLevyAmount, -1)
                End With
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    'Need to input DebtorId and other search parmaters
    Public Function GetCubicConversionUnit(ByVal lDebtorID As Long, ByVal dteSearchDate As Date, ByVal lPricingTableID_2 As Long, ByVal bOnForwardPreForward As Boolean) As Decimal
        ' Looks up the cube-to-weight factor for a debtor and area without converting anything. It
        ' uses the on-forwarding cubic code when bOnForwardPreForward is set and the standard
        ' cubic code otherwise. The factor is the lookup's FixedValue, with SearchQuantity 0. The
        ' result is 0 if the lookup throws.
        Dim typPricingSearch As cls_PricingSearch


        Try
            typPricingSearch = New cls_PricingSearch
            With typPricingSearch
                If bOnForwardPreForward Then
                    .PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Onforwarding_Cubic
                    .IsQuantityBreak = typPrcCodeVar.prmOnForwardingCubicAllowance.FlagField1
                Else
                    .PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Cubic
                    .IsQuantityBreak = typPrcCodeVar.prmCubic.FlagField1
                End If
                .PricingTableID_1 = lDebtorID
                .PricingTableID_2 = lPricingTableID_2

                .SearchDate = dteSearchDate.Date
                .SearchQuantity = 0
            End With

            'Getting cubic conversion weight
            clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            GetCubicConversionUnit = typPricingSearch.FixedValue
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    'Need to input DebtorId and other search parmaters
    Public Overrides Function GetCubicConversion(ByVal lDebtorID As Long, ByVal dteSearchDate As Date, ByVal dCubic As Double, ByVal lPricingTableID_2 As Long, ByVal bOnForwardPreForward As Boolean) As Decimal
        ' Converts cube to chargeable weight as cube × the factor found for the debtor and area. A
        ' zero cube returns 0 without a lookup. Example: cube 1.2 with factor 250 gives 300.
        Dim typPricingSearch As cls_PricingSearch


        Try
            typPricingSearch = New cls_PricingSearch

            If dCubic = 0 Then
                Return 0
            End If


            With typPricingSearch
                If bOnForwardPreForward Then
                    .PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Onforwarding_Cubic
                    .IsQuantityBreak = typPrcCodeVar.prmOnForwardingCubicAllowance.FlagField1
                Else
                    .PricingCodeID = clsPricingCodeVariables.lPricingCodeID_Cubic
                    .IsQuantityBreak = typPrcCodeVar.prmCubic.FlagField1
                End If
                .PricingTableID_1 = lDebtorID
                .PricingTableID_2 = lPricingTableID_2

                .SearchDate = dteSearchDate.Date
                .SearchQuantity = dCubic
            End With

            'Getting cubic conversion weight
            clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            Return dCubic * typPricingSearch.FixedValue
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Clears the first row with the given code in place rather than removing it. Quantity, charge
    ''' ID, tax, fixed amount and total go to 0, the code is emptied and the fuel levy flag turned
    ''' off. The emptied row is the kind AddExtraCharge reuses, and with no charge ID
    ''' RemoveDeletedExtraCharges normally drops it. Returns True even when no row matched.
    ''' </summary>
    Private Function RemoveExtraCharge(ByRef typConsignment As cls_TMS_Consignment, ByVal sExtraChargeCode As String) As Boolean
        Dim iRowIndex As Integer

        RemoveExtraCharge = False

        Try


            iRowIndex = GetExtraChargeRowIndex(typConsignment.ExtraChargeLines, sExtraChargeCode)

            If iRowIndex > -1 Then
                With typConsignment.ExtraChargeLines(iRowIndex)
                    .Quantity = 0
                    .ChargeID = 0
                    .TaxAmount = 0
                    .FixedAmount = 0
                    .Total = 0

                    ._ChargeCode = ""
                    ._ApplyFuelLevy = DBConnector.YesNoType.No
                End With
            End If
            RemoveExtraCharge = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Looks up the on-forwarding minimum invoice value for the debtor and one area and returns it
    ''' rounded, or 0 if the lookup throws.
    ''' </summary>
    Private Function GetOnforwardingMinimumInvValue(ByRef typConsignment As cls_TMS_Consignment, ByVal lOnforwardingAreaID As Long) As Decimal
        Dim typPricingSearch As cls_PricingSearch
        Dim MyParam As cls_Param

        GetOnforwardingMinimumInvValue = 0

        Try

            typPricingSearch = New cls_PricingSearch
            With typPricingSearch
                MyParam = typPrcCodeVar.prmOnforwardingMinimumInvoiceValue
                .PricingCodeID = MyParam.ID
                .IsQuantityBreak = MyParam.FlagField1

                'Ticket 2689
                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = lOnforwardingAreaID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With

            clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            'Minimum Charge should be $5.50 not $ 5.5
            GetOnforwardingMinimumInvValue = RoundNumber(typPricingSearch.FixedValue, -1)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fills an overlength row from typCalc's overlength item count and charge total. The
    ''' identifying fields are always refreshed; quantity and total change only when the row is not
    ''' overridden.
    ''' </summary>
    Private Sub ExtraCharge_Overlength(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer, ByVal typCalc As cls_CalculationVariables)
        Dim MyParam As cls_Param

        Try

            MyParam = typPrcCodeVar.prmOverlengthCharge
            With typConsignment
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As cls_ExtraCharge

                    typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy


                    ._ChargeCode = MyParam.Code
                    .Description = MyParam.Description


                    If .Override = DBConnector.YesNoType.No Then
                        .Quantity = typCalc.TotalOverlengthItems
                        .Total = RoundNumber(typCalc.TotalOverlengthCharges, -1)
                    End If

                End With
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prices the row dispatched for BC from a debtor-only lookup. Its total is the fixed value
    ''' unless the row is overridden.
    ''' </summary>
    Private Sub ExtraCharge_ConsignmentFee(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
        Dim typPricingSearch As cls_PricingSearch
        Dim MyParam As cls_Param

        Try
            typPricingSearch = New cls_PricingSearch

            MyParam = typPrcCodeVar.prmConsignmentFee
            With typPricingSearch


                .PricingCodeID = MyParam.ID
                .IsQuantityBreak = MyParam.FlagField1

                'Ticket 2689
                .PricingTableID_1 = typConsignment.DebtorID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)

                clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)


            End With
            With typConsignment
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As cls_ExtraCharge

                    ' Charge ID, GL account and fuel levy flag come from the extra charge record
                    ' for the code and are refreshed even on overridden rows; only the amount
                    ' respects Override. The other pricing routines below follow the same pattern.
                    typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy


                    ._ChargeCode = MyParam.Code
                    .Description = MyParam.Description

                    'Ticket 1853
                    If .Override = DBConnector.YesNoType.No Then
                        ' Stored unrounded; RemoveDeletedExtraCharges rounds it if the row is
                        ' kept.
                        .Total = typPricingSearch.FixedValue
                    End If
                End With
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sums the totals of rows flagged to attract the fuel levy, skipping the levy row itself so
    ''' the levy is never charged on itself. Example: flagged BC 5 and HD 15 with unflagged EXP 8
    ''' gives 20.
    ''' </summary>
    Private Function GetConsignmentTotalAmount_ForFuelLevy(ByRef typExtraCharges() As cls_TMS_ConsignmentExtraCharges, ByVal iFuelLevyRowIndex As Integer) As Decimal
        Dim decTotalAmount As Decimal

        GetConsignmentTotalAmount_ForFuelLevy = 0

        Try
            decTotalAmount = 0

            For lCount As Integer = 0 To typExtraCharges.Length - 1
                With typExtraCharges(lCount)
                    If lCount <> iFuelLevyRowIndex AndAlso _
                    ._ApplyFuelLevy = YesNoType.Yes Then
                        decTotalAmount += .Total
                    End If
                End With
            Next
            GetConsignmentTotalAmount_ForFuelLevy = decTotalAmount
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Prices the EXP row from a debtor and transport mode lookup. The total is the fixed value
    ''' unless the row is overridden.
    ''' </summary>
    Private Sub ExtraCharge_ExpressCharges(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
        Dim typPricingSearch As cls_PricingSearch
        Dim MyParam As cls_Param

        Try
            typPricingSearch = New cls_PricingSearch

            MyParam = typPrcCodeVar.prmExpressCharges
            With typPricingSearch


                .PricingCodeID = MyParam.ID
                .IsQuantityBreak = MyParam.FlagField1

                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.TransportModeID
                'May have to change the date for the connote date
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)

                clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            End With

            With typConsignment
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As cls_ExtraCharge

                    typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy


                    ._ChargeCode = MyParam.Code
                    .Description = MyParam.Description

                    'Ticket 1853
                    If .Override = DBConnector.YesNoType.No Then
                        .Total = typPricingSearch.FixedValue
                    End If
                End With
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prices the demurrage row per unit: Rate is the fixed value and Total is quantity × rate,
    ''' e.g. 3 × 40 = 120. The lookup tries debtor and freight type, then debtor with no freight
    ''' type when that returns False. GetDebtorPricing retries each of these without the debtor.
    ''' </summary>
    Private Sub ExtraCharge_Demurrage(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
        Dim typPricingSearch As cls_PricingSearch
        Dim MyParam As cls_Param

        Try
            typPricingSearch = New cls_PricingSearch

            MyParam = typPrcCodeVar.prmDemurrage
            With typPricingSearch

                .PricingCodeID = MyParam.ID
                .IsQuantityBreak = MyParam.FlagField1

                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.FreightTypeID
                'May have to change the date for the connote date
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With

            ' GetDebtorPricing can set PricingTableID_1 to 0 during its own fallback, so the
            ' second attempt sets every key again.
            If GetDebtorPricing(typPricingSearch) = TrueFalseErrorType.False Then
                With typPricingSearch

                    .PricingCodeID = MyParam.ID
                    .IsQuantityBreak = MyParam.FlagField1

                    .PricingTableID_1 = typConsignment.DebtorID
                    .PricingTableID_2 = 0
                    'May have to change the date for the connote date
                    .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                End With

                GetDebtorPricing(typPricingSearch)
            End If

            With typConsignment
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As cls_ExtraCharge

                    typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy


                    ._ChargeCode = MyParam.Code
                    .Description = MyParam.Description


                    'Ticket 1853
                    If .Override = DBConnector.YesNoType.No Then
                        .Rate = typPricingSearch.FixedValue
                        .Total = (.Quantity * typPricingSearch.FixedValue)
                    End If
                End With
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    'Takes the main charge from the consignment sub-total
    Private Sub ExtraCharge_HomeDelivery(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer, ByRef sErrorMessage As String)
        ' Prices the home delivery row as a percentage of SubTotal, with a minimum. Example:
        ' SubTotal 200 at 5 gives 10, which becomes 15 under a minimum of 15; Rate shows whichever
        ' applied. The lookup runs only for rows that are not overridden. It falls back through
        ' debtor+sender+receiver, debtor+receiver, sender+receiver and receiver alone.
        Dim typPricingSearch As cls_PricingSearch
        Dim ePricingResult As TrueFalseErrorType
        Dim MyParam As cls_Param

        Try
            ePricingResult = TrueFalseErrorType.False

            typPricingSearch = New cls_PricingSearch

            MyParam = typPrcCodeVar.prmHomeDelivery
            If typConsignment.ExtraChargeLines(iLineNo).Override = DBConnector.YesNoType.No Then
                With typPricingSearch
                    .PricingCodeID = MyParam.ID
                    .IsQuantityBreak = MyParam.FlagField1
                    .PricingTableID_1 = typConsignment.DebtorID
                    .PricingTableID_2 = typConsignment.SenderAreaID
                    .PricingTableID_3 = typConsignment.ReceiverAreaID
                    'May have to change the date for the connote date
                    .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                End With

                ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

                If ePricingResult <> TrueFalseErrorType.True Then
                    'PickupAreaID is not used in the search
                    With typPricingSearch
                        .PricingCodeID = MyParam.ID
                        .IsQuantityBreak = MyParam.FlagField1
                        .PricingTableID_1 = typConsignment.DebtorID
                        .PricingTableID_2 = 0
                        .PricingTableID_3 = typConsignment.ReceiverAreaID
                        'May have to change the date for the connote date
                        .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                    End With

                    ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                End If

                If ePricingResult <> TrueFalseErrorType.True Then
                    With typPricingSearch
                        .PricingCodeID = MyParam.ID
                        .IsQuantityBreak = MyParam.FlagField1
                        .PricingTableID_1 = 0
                        .PricingTableID_2 = typConsignment.SenderAreaID
                        .PricingTableID_3 = typConsignment.ReceiverAreaID
                        'May have to change the date for the connote date
                        .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                    End With

                    ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                End If

                If ePricingResult <> TrueFalseErrorType.True Then
                    With typPricingSearch
                        .PricingCodeID = MyParam.ID
                        .IsQuantityBreak = MyParam.FlagField1
                        .PricingTableID_1 = 0
                        .PricingTableID_2 = 0
                        .PricingTableID_3 = typConsignment.ReceiverAreaID
                        'May have to change the date for the connote date
                        .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                    End With

                    ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                End If
            End If

            With typConsignment.ExtraChargeLines(iLineNo)
                Dim typExtraCharge As cls_ExtraCharge

                typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                .ChargeID = typExtraCharge.ID
                .GLAccountID = typExtraCharge.GLAccountID
                ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy


                ._ChargeCode = MyParam.Code
                .Description = MyParam.Description


                'Ticket 2186
                If .Override = DBConnector.YesNoType.No Then
                    .Quantity = 1
                    ' Uses SubTotal as it stands at this row's position, so a minimum invoice
                    ' applied by a MIN row later in the array is not included.
                    .Total = typConsignment.SubTotal * (typPricingSearch.FixedValue * 0.01)
                    If .Total < typPricingSearch.MinimumValue Then
                        .Rate = typPricingSearch.MinimumValue
                        .Total = typPricingSearch.MinimumValue
                    Else
                        .Rate = typPricingSearch.FixedValue
                    End If

                    ' Reported only when none of the four lookups returned True.
                    If ePricingResult <> TrueFalseErrorType.True Then
                        With typConsignment
                            sErrorMessage &= _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_5", ._SenderAreaCode, ._ReceiverAreaCode) & vbCrLf
                        End With
                    End If
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prices the TAXI row as quantity × fixed value, with a minimum, trying debtor+transport mode
    ''' and then transport mode alone. Example: 2 × 30 = 60 becomes 80 under a minimum of 80, with
    ''' Rate 80.
    ''' </summary>
    Private Sub ExtraCharge_TaxiTruckRate(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer, ByRef sErrorMessage As String)
        Dim typPricingSearch As cls_PricingSearch
        Dim ePricingResult As TrueFalseErrorType
        Dim MyParam As cls_Param

        Try
            ePricingResult = TrueFalseErrorType.False

            typPricingSearch = New cls_PricingSearch

            MyParam = typPrcCodeVar.prmTaxiTruckRate
            If typConsignment.ExtraChargeLines(iLineNo).Override = DBConnector.YesNoType.No Then
                With typPricingSearch
                    .PricingCodeID = MyParam.ID
                    .IsQuantityBreak = MyParam.FlagField1
                    .PricingTableID_1 = typConsignment.DebtorID
                    .PricingTableID_2 = typConsignment.TransportModeID
                    'May have to change the date for the connote date
                    .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                End With

                ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

                If ePricingResult <> TrueFalseErrorType.True Then
                    With typPricingSearch
                        .PricingCodeID = MyParam.ID
                        .IsQuantityBreak = MyParam.FlagField1
                        .PricingTableID_1 = 0
                        .PricingTableID_2 = typConsignment.TransportModeID
                        'May have to change the date for the connote date
                        .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                    End With

                    ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                End If
            End If

            With typConsignment.ExtraChargeLines(iLineNo)
                Dim typExtraCharge As cls_ExtraCharge

                typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                .ChargeID = typExtraCharge.ID
                .GLAccountID = typExtraCharge.GLAccountID
                ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy


                ._ChargeCode = MyParam.Code
                .Description = MyParam.Description


                If .Override = DBConnector.YesNoType.No Then
                    .Total = .Quantity * typPricingSearch.FixedValue
                    If .Total < typPricingSearch.MinimumValue Then
                        .Rate = typPricingSearch.MinimumValue
                        .Total = typPricingSearch.MinimumValue
                    Else
                        .Rate = typPricingSearch.FixedValue
                    End If

                    If ePricingResult <> TrueFalseErrorType.True Then
                        With typConsignment
                            sErrorMessage &= _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_6", ._TransportModeCode) & vbCrLf
                        End With
                    End If
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prices the fuel levy as a percentage of a base. The base is the total of the other rows
    ''' flagged for the levy, plus SubTotal when there is no applied MIN row and the freight charge
    ''' itself is flagged. Example: flagged rows of 20 plus SubTotal 180 at a fixed value of 12 give
    ''' 200 × 0.12 = 24. Lookups try debtor+delivery zone, then the delivery zone alone.
    ''' </summary>
    Private Sub ExtraCharge_FuelLevy(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer, ByRef decFuelLevyRate As Decimal, ByRef bOverrideFuelLevy As Boolean, ByRef sErrorMessage As String, ByVal iMinInvAmtLineNo As Integer)
        Dim typPricingSearch As cls_PricingSearch
        Dim ePricingResult As TrueFalseErrorType
        Dim decFuelLevyAmt As Decimal
        Dim MyParam As cls_Param

        Try
            ePricingResult = TrueFalseErrorType.False

            typPricingSearch = New cls_PricingSearch

            MyParam = typPrcCodeVar.prmFuelLevy
            ' The rate stays 0 for overridden rows, which keep their own total.
            decFuelLevyRate = 0

            If typConsignment.ExtraChargeLines(iLineNo).Override = DBConnector.YesNoType.No Then
                With typPricingSearch
                    .PricingCodeID = MyParam.ID
                    .IsQuantityBreak = MyParam.FlagField1
                    .PricingTableID_1 = typConsignment.DebtorID
                    .PricingTableID_2 = typConsignment._FromDeliveryZoneID
                    'May have to change the date for the connote date
                    .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                End With

                ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

                If ePricingResult <> TrueFalseErrorType.True Then
                    With typPricingSearch
                        .PricingCodeID = MyParam.ID
                        .IsQuantityBreak = MyParam.FlagField1
                        .PricingTableID_1 = 0
                        .PricingTableID_2 = typConsignment._FromDeliveryZoneID
                        'May have to change the date for the connote date
                        .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                    End With

                    ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                End If

                ' The fixed value is a percentage, so 12 becomes 0.12.
                decFuelLevyRate = typPricingSearch.FixedValue / 100
            End If

            With typConsignment.ExtraChargeLines(iLineNo)
                Dim typExtraCharge As cls_ExtraCharge

                typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                .ChargeID = typExtraCharge.ID
                .GLAccountID = typExtraCharge.GLAccountID
                ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy


                ._ChargeCode = MyParam.Code
                'Ticket 2331

                If .Override = DBConnector.YesNoType.No Then
                    .Description = MyParam.Description
                    bOverrideFuelLevy = False
                    decFuelLevyAmt = GetConsignmentTotalAmount_ForFuelLevy(typConsignment.ExtraChargeLines, iLineNo)
                    'Ticket 1287 - Fuel Levy should be on the Minimum Invoice Charge
                    'Only add the sub-total IF there is no MIN lines in the consignment SINCE the Fuel Levy is based on the MIN which is the SUB TOTAL
                    If iMinInvAmtLineNo < 0 Then
                        ' The freight charge's own fuel levy flag decides whether SubTotal joins
                        ' the levy base.
                        If clsExtraCharge.GetExtraCharge_Code(typPrcCodeVar.prmFreightAreaToAreaDirect.Code, _typConnection).ApplyFuelLevy = YesNoType.Yes Then
                            decFuelLevyAmt += typConsignment.SubTotal
                        End If
                    End If
                    .Total = RoundNumber(decFuelLevyAmt * decFuelLevyRate, -1)

                    ' A missing delivery zone is reported even when a zone-less lookup found a
                    ' rate.
                    If ePricingResult <> TrueFalseErrorType.True OrElse _
                    typConsignment._FromDeliveryZoneID < 1 Then
                        With typConsignment
                            sErrorMessage &= _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_7", ._ReceiverAreaCode, ._FromDeliveryZoneCode) & vbCrLf
                        End With
                    End If
                Else
                    bOverrideFuelLevy = True
                End If

            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prices a row from a debtor-only lookup as quantity × fixed value, rounded, unless the row is
    ''' overridden.
    ''' </summary>
    Private Sub ExtraCharge_NonOnlinePOD(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
        Dim typPricingSearch As cls_PricingSearch
        Dim MyParam As cls_Param

        Try
            typPricingSearch = New cls_PricingSearch

            MyParam = typPrcCodeVar.prmNonOnlinePOD
            With typPricingSearch


                .PricingCodeID = MyParam.ID
                .IsQuantityBreak = MyParam.FlagField1


                .PricingTableID_1 = typConsignment.DebtorID

                'May have to change the date for the connote date
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)

                clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            End With
            With typConsignment
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As cls_ExtraCharge

                    typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy


                    ._ChargeCode = MyParam.Code
                    .Description = MyParam.Description


                    If .Override = DBConnector.YesNoType.No Then
                        .Total = RoundNumber(.Quantity * typPricingSearch.FixedValue, -1)
                    End If
                End With
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prices a damage waiver row. When the customer's insurance charge type is the percentage
    ''' type, total = (SubTotal + on-forwarding sub-total) × fixed value %, e.g. (200 + 50) × 2% =
    ''' 5. Otherwise it is the fixed value once. Quantity becomes 1 either way.
    ''' </summary>
    Private Sub ExtraCharge_DamageWaiver(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
        Dim typPricingSearch As cls_PricingSearch
        Dim lDebtorInsurancePricingMethodType As Long
        Dim MyParam As cls_Param

        Try
            typPricingSearch = New cls_PricingSearch

            MyParam = typPrcCodeVar.prmDamageWaiver
            With typPricingSearch


                .PricingCodeID = MyParam.ID
                .IsQuantityBreak = MyParam.FlagField1


                .PricingTableID_1 = typConsignment.DebtorID

                'May have to change the date for the connote date
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)

                clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            End With
            With typConsignment
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As cls_ExtraCharge

                    typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy


                    ._ChargeCode = MyParam.Code
                    .Description = MyParam.Description


                    If .Override = DBConnector.YesNoType.No Then
                        lDebtorInsurancePricingMethodType = typConsignment.Customer.InsuranceChargeType

                        Select Case lDebtorInsurancePricingMethodType
                            Case _lPricingCalcType_Percentage
                                .Quantity = 1
                                .Total = RoundNumber(((typConsignment.SubTotal + typConsignment._OnforwardingSubTotal) * typPricingSearch.FixedValue * 0.01), -1)

                            Case Else
                                .Quantity = 1
                                .Total = RoundNumber(.Quantity * typPricingSearch.FixedValue, -1)
                        End Select
                    End If
                End With
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prices the DG row. For percentage customers the charge is scaled by the DG share of the
    ''' priced weight. DG weight 30 out of priced weight 120 gives 0.25, and with SubTotal 200 at
    ''' rate 10 the total is 0.25 × 200 × 10% = 5. Otherwise it is the fixed value once. A zero
    ''' priced weight uses a share of 1.
    ''' </summary>
    Private Sub ExtraCharge_DangerousGoods(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer, ByVal typCalc As cls_CalculationVariables)
        Dim typPricingSearch As cls_PricingSearch
        Dim LDebtorDangerousGoodsPricingMethodType As Long
        Dim MyParam As cls_Param
        Dim decDGMultiplier As Decimal

        Try
            typPricingSearch = New cls_PricingSearch

            MyParam = typPrcCodeVar.prmDangerousGoods
            With typPricingSearch


                .PricingCodeID = MyParam.ID
                .IsQuantityBreak = MyParam.FlagField1

                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.ChargeZoneID

                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)

                clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            End With
            With typConsignment
                If ._PricedWeight = 0 Then
                    decDGMultiplier = 1
                Else
                    decDGMultiplier = typCalc.TotalDangerousGoodsWeight / ._PricedWeight
                End If

                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As cls_ExtraCharge

                    typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy


                    ._ChargeCode = MyParam.Code
                    .Description = MyParam.Description


                    If .Override = DBConnector.YesNoType.No Then
                        LDebtorDangerousGoodsPricingMethodType = typConsignment.Customer.ApplyDGRateChargeType

                        Select Case LDebtorDangerousGoodsPricingMethodType
                            Case _lPricingCalcType_Percentage
                                .Quantity = 1
                                .Total = RoundNumber((decDGMultiplier * (typConsignment.SubTotal + typConsignment._OnforwardingSubTotal)) * typPricingSearch.FixedValue * 0.01, -1)
                            Case Else
                                .Quantity = 1
                                .Total = RoundNumber(.Quantity * typPricingSearch.FixedValue, -1)

                        End Select
                    End If
                End With
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the minimum invoice value. The lookup gives the minimum, and an overridden row uses
    ''' its own total instead. If SubTotal is below the minimum it is raised to it and the row keeps
    ''' its charge ID; otherwise the charge ID is cleared so the row drops out. The summing methods
    ''' keep this row out of ExtraCharges, because its amount is already in SubTotal. Example:
    ''' SubTotal 40 with minimum 50 gives SubTotal 50.
    ''' </summary>
    Private Sub ExtraCharge_MinimumInvoiceValue(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer, ByRef sErrorMessage As String)
        Dim typPricingSearch As cls_PricingSearch
        Dim ePricingResult As TrueFalseErrorType
        Dim Total As Decimal
        Dim MyParam As cls_Param

        Try
            ePricingResult = TrueFalseErrorType.False

            typPricingSearch = New cls_PricingSearch

            MyParam = typPrcCodeVar.prmMinimumInvoiceValue
            With typConsignment
                ' The lookup is skipped for overridden rows and when lines are ignored for
                ' pricing.
                If Not ._TransportMode_IgnoreLinesForPricing AndAlso .ExtraChargeLines(iLineNo).Override = DBConnector.YesNoType.No Then
                    With typPricingSearch
                        .PricingCodeID = MyParam.ID
                        .IsQuantityBreak = MyParam.FlagField1
                        .PricingTableID_1 = typConsignment.DebtorID
                        .PricingTableID_2 = typConsignment.SenderAreaID
                        .PricingTableID_3 = typConsignment.ReceiverAreaID
                        .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                    End With

                    'Ticket 3770
                    'Check the if pricing table 2 (sender area) pricing exists
                    'If not, then search the pricing table 3 (receiver area) pricing
                    'If not, search for debtor minimum price overall only
                    ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

                    'Ok, so the sender area price did not exist
                    'Now it is time to search for debtor minimum price
                    'using just the debtor and the receiver area
                    If ePricingResult <> TrueFalseErrorType.True Then
                        With typPricingSearch
                            .PricingCodeID = MyParam.ID
                            .IsQuantityBreak = MyParam.FlagField1
                            .PricingTableID_1 = typConsignment.DebtorID
                            .PricingTableID_2 = 0
                            .PricingTableID_3 = typConsignment.ReceiverAreaID
                            'May have to change the date for the connote date
                            .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                        End With

                        'To calculate the Pricing for other conditions
                        ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                    End If

                    If ePricingResult <> TrueFalseErrorType.True Then
                        With typPricingSearch
                            .PricingCodeID = MyParam.ID
                            .IsQuantityBreak = MyParam.FlagField1
                            .PricingTableID_1 = 0
                            .PricingTableID_2 = typConsignment.SenderAreaID
                            .PricingTableID_3 = typConsignment.ReceiverAreaID
                            'May have to change the date for the connote date
                            .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                        End With

                        'To calculate the Pricing for other conditions
                        ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                    End If

                    If ePricingResult <> TrueFalseErrorType.True Then
                        With typPricingSearch
                            .PricingCodeID = MyParam.ID
                            .IsQuantityBreak = MyParam.FlagField1
                            .PricingTableID_1 = 0
                            .PricingTableID_2 = 0
                            .PricingTableID_3 = typConsignment.ReceiverAreaID
                            'May have to change the date for the connote date
                            .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                        End With

                        'To calculate the Pricing for other conditions
                        ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                    End If
                End If

                With .ExtraChargeLines(iLineNo)
                    ' When the transport mode ignores lines, the row gets no charge ID, so it is
                    ' dropped and SubTotal is left alone.
                    If typConsignment._TransportMode_IgnoreLinesForPricing Then
                        .ChargeID = 0
                    Else
                        Dim typExtraCharge As cls_ExtraCharge

                        typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                        .ChargeID = typExtraCharge.ID
                        .GLAccountID = typExtraCharge.GLAccountID
                        ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy

                        ._ChargeCode = MyParam.Code
                        If .Override = DBConnector.YesNoType.No Then
                            Total = RoundNumber(typPricingSearch.FixedValue, -1)
                            .Description = MyParam.Description
                            .Quantity = 1
                            .Total = Total
                        Else
                            Total = .Total
                        End If

                        With typConsignment
                            ' This raise does not check OverrideSubTotal.
                            If (.SubTotal < Total) Then
                                .SubTotal = Total
                            Else
                                ' With no charge ID, a row that is not overridden is not counted
                                ' as the applied MIN row by CalcExtraCharges and is dropped by
                                ' RemoveDeletedExtraCharges.
                                .ExtraChargeLines(iLineNo).ChargeID = 0
                            End If
                        End With
                    End If
                End With
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    'Ticket #2689
    'On-Forwarding Charge
    'This needs to use the On-Forwarding Area Minimum Charge rate if greater than zero AND
    'Add the On-Forwarding ConsignmentFee to that if non-zero
    Private Sub ExtraCharge_OnforwardingMinimumInvoiceValue(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
        ' Adds the on-forwarding minimum invoice values for the sender and receiver areas into one
        ' row, each side rounded first, e.g. 5.5 + 4.4 = 9.9. If neither lookup result counts as
        ' True when taken as a Boolean, the row is replaced by an empty one.
        Dim typOnforwardingPricing_Sender As cls_PricingSearch
        Dim typOnforwardingPricing_Receiver As cls_PricingSearch
        Dim bMinimumApplied1 As Boolean
        Dim bMinimumApplied2 As Boolean
        Dim MyParam As cls_Param

        Try
            typOnforwardingPricing_Sender = New cls_PricingSearch
            typOnforwardingPricing_Receiver = New cls_PricingSearch

            MyParam = typPrcCodeVar.prmOnforwardingMinimumInvoiceValue
            With typOnforwardingPricing_Sender
                .PricingCodeID = MyParam.ID
                .IsQuantityBreak = MyParam.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.SenderAreaID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With
            With typOnforwardingPricing_Receiver
                .PricingCodeID = MyParam.ID
                .IsQuantityBreak = MyParam.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.ReceiverAreaID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With
            bMinimumApplied1 = clsPricing.GetDebtorPricingValues(typOnforwardingPricing_Sender, _typConnection.chlHandler, _typConnection.prmParameters)
            bMinimumApplied2 = clsPricing.GetDebtorPricingValues(typOnforwardingPricing_Receiver, _typConnection.chlHandler, _typConnection.prmParameters)
            If bMinimumApplied1 Or bMinimumApplied2 Then
                With typConsignment
                    With .ExtraChargeLines(iLineNo)

                        Dim typExtraCharge As cls_ExtraCharge

                        typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                        .ChargeID = typExtraCharge.ID
                        .GLAccountID = typExtraCharge.GLAccountID
                        ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy

                        ._ChargeCode = MyParam.Code
                        .Description = MyParam.Description

                        If .Override = DBConnector.YesNoType.No Then
                            .Quantity = 1
                            .Total = RoundNumber(typOnforwardingPricing_Sender.FixedValue, -1)
                            .Total += RoundNumber(typOnforwardingPricing_Receiver.FixedValue, -1)
                        End If
                    End With
                End With
            Else
                typConsignment.ExtraChargeLines(iLineNo) = New cls_TMS_ConsignmentExtraCharges
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    'Ticket #2689
    'On-Forwarding Charge
    'This needs to use the On-Forwarding Area Minimum Charge rate if greater than zero AND
    'Add the On-Forwarding ConsignmentFee to that if non-zero
    Private Sub ExtraCharge_OnforwardingConsignmentFee(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
        ' Adds the on-forwarding consignment fees for the sender and receiver areas into one row,
        ' each side rounded first. The row is replaced by an empty one when neither lookup returns
        ' True.
        Dim typOnforwardingPricing_Sender As cls_PricingSearch
        Dim typOnforwardingPricing_Receiver As cls_PricingSearch
        Dim bPricingExist1 As Boolean
        Dim bPricingExist2 As Boolean
        Dim MyParam As cls_Param

        Try
            typOnforwardingPricing_Sender = New cls_PricingSearch
            typOnforwardingPricing_Receiver = New cls_PricingSearch

            MyParam = typPrcCodeVar.prmOnForwardingConsignmentFee
            With typOnforwardingPricing_Sender
                .PricingCodeID = MyParam.ID
                .IsQuantityBreak = MyParam.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.SenderAreaID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With
            With typOnforwardingPricing_Receiver
                .PricingCodeID = MyParam.ID
                .IsQuantityBreak = MyParam.FlagField1
                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.ReceiverAreaID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With

            bPricingExist1 = clsPricing.GetDebtorPricingValues(typOnforwardingPricing_Sender, _typConnection.chlHandler, _typConnection.prmParameters) = TrueFalseErrorType.True
            bPricingExist2 = clsPricing.GetDebtorPricingValues(typOnforwardingPricing_Receiver, _typConnection.chlHandler, _typConnection.prmParameters) = TrueFalseErrorType.True

            If bPricingExist1 Or bPricingExist2 Then

                With typConsignment

                    With .ExtraChargeLines(iLineNo)
                        Dim typExtraCharge As cls_ExtraCharge

                        typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                        .ChargeID = typExtraCharge.ID
                        .GLAccountID = typExtraCharge.GLAccountID
                        ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy


                        ._ChargeCode = MyParam.Code
                        .Description = MyParam.Description

                        'Ticket 1853
                        If .Override = DBConnector.YesNoType.No Then
                            .Quantity = 1
                            .Total = RoundNumber(typOnforwardingPricing_Sender.FixedValue, -1)
                            .Total += RoundNumber(typOnforwardingPricing_Receiver.FixedValue, -1)
                        End If
                    End With
                End With
            Else
                typConsignment.ExtraChargeLines(iLineNo) = New cls_TMS_ConsignmentExtraCharges
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Carries the on-forwarding sub-total into a row of its own. When there is no on-forwarding
    ''' sub-total the row is replaced by an empty one.
    ''' </summary>
    Private Sub ExtraCharge_OnforwardingLineHaulCharge(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
        Dim MyParam As cls_Param

        Try
            Dim typPricingSearch As New cls_PricingSearch
            MyParam = typPrcCodeVar.prmOnForwardingLineHaulCharge

            If typConsignment._OnforwardingSubTotal <> 0 Then


                With typConsignment
                    With .ExtraChargeLines(iLineNo)
                        Dim typExtraCharge As cls_ExtraCharge

                        typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                        .ChargeID = typExtraCharge.ID
                        .GLAccountID = typExtraCharge.GLAccountID
                        ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy

                        ._ChargeCode = MyParam.Code
                        .Description = MyParam.Description
                        'Ticket #2689
                        If .Override = DBConnector.YesNoType.No Then
                            .Quantity = 1
                            .Total = typConsignment._OnforwardingSubTotal
                        End If
                    End With
                End With
            Else
                typConsignment.ExtraChargeLines(iLineNo) = New cls_TMS_ConsignmentExtraCharges
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Prices the OPL row per unit for a preforwarding sender area and an on-forwarding receiver
    ''' area. Each side is looked up by debtor and area with GetDebtorPricing's fallback. Total =
    ''' quantity × (sender rate + receiver rate), e.g. quantity 2 with 15 and 10 gives 50. A missing
    ''' rate on either side is reported with that area's code and description.
    ''' </summary>
    Private Sub ExtraCharge_OnforwardingPalletRate(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer, ByRef sErrorMessage As String)
        Dim typPricingSearch As cls_PricingSearch
        Dim decPreforwardingSubTotal As Decimal
        Dim decOnforwardingSubTotal As Decimal
        Dim MyParam As cls_Param

        Try
            'Ticket #2689
            'If the Override flag is set for this extra charge line
            'Leave the user changes untouched and do NOT change it
            If typConsignment.ExtraChargeLines(iLineNo).Override = DBConnector.YesNoType.Yes Then Exit Sub

            typPricingSearch = New cls_PricingSearch

            decPreforwardingSubTotal = 0
            decOnforwardingSubTotal = 0
            MyParam = typPrcCodeVar.prmOnforwardingPalletRate

            With typConsignment
                If ._SenderAreaIsPreforwarding Then
                    With typPricingSearch

                        .PricingCodeID = MyParam.ID
                        .IsQuantityBreak = MyParam.FlagField1

                        .PricingTableID_1 = typConsignment.DebtorID
                        .PricingTableID_2 = typConsignment.SenderAreaID
                        'May have to change the date for the connote date
                        .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                    End With

                    If GetDebtorPricing(typPricingSearch) <> TrueFalseErrorType.True Then
                        sErrorMessage &= _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_1", ._SenderAreaCode & " - " & ._SenderAreaDescription) & vbCrLf
                    End If

                    decPreforwardingSubTotal = typPricingSearch.FixedValue
                End If

                If ._ReceiverAreaIsOnforwarding Then
                    ' The same search object is reused for the receiver side, and GetDebtorPricing
                    ' may have cleared its debtor key, so every key is set again.
                    With typPricingSearch

                        .PricingCodeID = MyParam.ID
                        .IsQuantityBreak = MyParam.FlagField1

                        .PricingTableID_1 = typConsignment.DebtorID
                        .PricingTableID_2 = typConsignment.ReceiverAreaID
                        'May have to change the date for the connote date
                        .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
                    End With

                    If GetDebtorPricing(typPricingSearch) <> TrueFalseErrorType.True Then
                        sErrorMessage &= _typConnection.chlHandler.GetMLMessage("Pricing_Consignment_2", ._ReceiverAreaCode & " - " & ._ReceiverAreaDescription) & vbCrLf
                    End If

                    decOnforwardingSubTotal = typPricingSearch.FixedValue
                End If
                ' With no rate on either side only the total is zeroed. The row keeps its code and
                ' any charge ID, and RemoveDeletedExtraCharges keeps the OPL row while either area
                ' flag is set.
                If decPreforwardingSubTotal = 0 And decOnforwardingSubTotal = 0 Then
                    .ExtraChargeLines(iLineNo).Total = 0
                Else
                    With .ExtraChargeLines(iLineNo)
                        Dim typExtraCharge As cls_ExtraCharge

                        typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                        .ChargeID = typExtraCharge.ID
                        .GLAccountID = typExtraCharge.GLAccountID
                        ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy

                        ._ChargeCode = MyParam.Code
                        .Description = MyParam.Description
                        If .Quantity = 0 Then .Quantity = 1
                        .Total = (.Quantity * decPreforwardingSubTotal) + (.Quantity * decOnforwardingSubTotal)
                    End With
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prices the AQIS row from a debtor, charge zone and freight type lookup. It retries without
    ''' the debtor only when the first result is False, not when it is an error result. Total is the
    ''' rounded fixed value unless the row is overridden.
    ''' </summary>
    Private Sub ExtraCharge_AQIS(ByRef typConsignment As cls_TMS_Consignment, ByVal iLineNo As Integer)
        Dim typPricingSearch As cls_PricingSearch
        Dim ePricingResult As TrueFalseErrorType
        Dim MyParam As cls_Param

        Try
            typPricingSearch = New cls_PricingSearch

            MyParam = typPrcCodeVar.prmAQIS
            With typPricingSearch


                .PricingCodeID = MyParam.ID
                .IsQuantityBreak = MyParam.FlagField1

                .PricingTableID_1 = typConsignment.DebtorID
                .PricingTableID_2 = typConsignment.ChargeZoneID
                .PricingTableID_3 = typConsignment.FreightTypeID

                'May have to change the date for the connote date
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With

            ePricingResult = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
            If ePricingResult <> TrueFalseErrorType.False Then
                'go straight ahead
            Else
                typPricingSearch.PricingTableID_1 = 0
                clsPricing.GetPricingValues(typPricingSearch, _typConnection)
            End If

            With typConsignment
                With .ExtraChargeLines(iLineNo)
                    Dim typExtraCharge As cls_ExtraCharge

                    typExtraCharge = clsExtraCharge.GetExtraCharge_Code(MyParam.Code, _typConnection)
                    .ChargeID = typExtraCharge.ID
                    .GLAccountID = typExtraCharge.GLAccountID
                    ._ApplyFuelLevy = typExtraCharge.ApplyFuelLevy


                    ._ChargeCode = MyParam.Code


                    If .Override = DBConnector.YesNoType.No Then
                        .Description = MyParam.Description
                        .Quantity = 1
                        .Total = RoundNumber(typPricingSearch.FixedValue, -1)
                    End If
                End With
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Splits extra charge totals into buckets. FL goes to the fuel levy amount, OCM, OCUB and OFR
    ''' to the on-forwarding total, and MIN is skipped. Everything else goes to the other total,
    ''' with DG also counted on its own and overridden rows also added to the override total. The
    ''' override total is added to without being reset, so the caller starts it at 0. Charge IDs are
    ''' not checked here.
    ''' </summary>
    Private Function GetTotalExtraCharges(ByVal typConsignment As cls_TMS_Consignment, ByRef decTotalOtherExtraCharges As Decimal, ByRef decTotalOtherExtraCharges_Override As Decimal, ByRef decFuelLevyAmount As Decimal, ByRef decTotalOnforwarding_ExclOnforwardingMin As Decimal, ByRef decDGAmount As Decimal) As Boolean
        Try
            Dim sExtraChargeCode As String

            decTotalOtherExtraCharges = 0
            decFuelLevyAmount = 0
            decTotalOnforwarding_ExclOnforwardingMin = 0
            decDGAmount = 0
            With typConsignment
                For lCount As Integer = 0 To .ExtraChargeLines.Length - 1
                    sExtraChargeCode = .ExtraChargeLines(lCount)._ChargeCode

                    If sExtraChargeCode = "MIN" Then
                        'skip this record
                    ElseIf sExtraChargeCode = "FL" Then
                        decFuelLevyAmount += .ExtraChargeLines(lCount).Total
                        'Ticket 537 - Show On-Forwarding Charge on Web
                    ElseIf sExtraChargeCode = "OCM" OrElse sExtraChargeCode = "OCUB" OrElse sExtraChargeCode = "OFR" Then
                        decTotalOnforwarding_ExclOnforwardingMin += .ExtraChargeLines(lCount).Total
                    Else
                        If .ExtraChargeLines(lCount)._ChargeCode = "DG" Then
                            decDGAmount += .ExtraChargeLines(lCount).Total
                        End If

                        decTotalOtherExtraCharges += .ExtraChargeLines(lCount).Total

                        If .ExtraChargeLines(lCount).Override = DBConnector.YesNoType.Yes Then
                            decTotalOtherExtraCharges_Override += .ExtraChargeLines(lCount).Total
                        End If
                    End If
                Next
            End With
            GetTotalExtraCharges = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reads the debtor's overlength unit value and minimum into the ByRef outputs from a
    ''' debtor-only lookup.
    ''' </summary>
    Private Function GetOverlengthCharge(ByVal typConsignment As DBStructure.cls_TMS_Consignment, ByRef decUnitValue As Decimal, ByRef decMinValue As Decimal) As Boolean
        Try
            Dim typPricingSearch As New cls_PricingSearch
            Dim MyParam As cls_Param

            MyParam = typPrcCodeVar.prmOverlengthCharge
            With typPricingSearch
                .PricingCodeID = MyParam.ID
                .IsQuantityBreak = MyParam.FlagField1

                'Ticket #2689
                .PricingTableID_1 = typConsignment.DebtorID
                .SearchDate = New Date(typConsignment.Consignment_Date.Year, typConsignment.Consignment_Date.Month, typConsignment.Consignment_Date.Day)
            End With


            clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

            decMinValue = typPricingSearch.MinimumValue

            decUnitValue = typPricingSearch.FixedValue

            GetOverlengthCharge = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs a general pricing lookup and, only when it returns False, repeats it without the debtor
    ''' through the debtor pricing lookup. The debtor key is cleared on the caller's object, so
    ''' callers set it again before reusing the object. An error result is returned without any
    ''' fallback.
    ''' </summary>
    Private Function GetDebtorPricing(ByRef typPricingSearch As cls_PricingSearch) As TrueFalseErrorType
        Dim ePricingResult As TrueFalseErrorType


        GetDebtorPricing = TrueFalseErrorType.False
        Try
            ePricingResult = clsPricing.GetPricingValues(typPricingSearch, _typConnection)

            If ePricingResult = TrueFalseErrorType.False Then
                typPricingSearch.PricingTableID_1 = 0
                ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
            End If

            GetDebtorPricing = ePricingResult
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Searches area-to-area prices from most to least specific: the full keys, then without table
    ''' 2 (the sender area), then the original keys without the debtor, then without both debtor and
    ''' table 2. Each step runs only if the previous one returned False. Because the ByRef parameter
    ''' can be reassigned to a clone, the caller's variable ends up holding the search that produced
    ''' the result.
    ''' </summary>
    Private Function GetDebtorPricing_AreaToArea(ByRef typPricingSearch As cls_PricingSearch) As TrueFalseErrorType
        Dim ePricingResult As TrueFalseErrorType

        GetDebtorPricing_AreaToArea = TrueFalseErrorType.False

        Try
            Dim typCopiedPricingSearch As cls_PricingSearch

            ' Taken before any key is cleared, so that the third step can restart from the
            ' original keys with only the debtor removed.
            typCopiedPricingSearch = typPricingSearch.Clone()
            ePricingResult = clsPricing.GetPricingValues(typPricingSearch, _typConnection)

            If ePricingResult = TrueFalseErrorType.False Then
                'When lost the 2nd level if match then check for 3rd level
                typPricingSearch.PricingTableID_2 = 0
                ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

                If ePricingResult = TrueFalseErrorType.False Then
                    'When lost the 3rd level if match then check for 4th level
                    typPricingSearch = typCopiedPricingSearch.Clone()
                    typPricingSearch.PricingTableID_1 = 0
                    ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)

                    If ePricingResult = TrueFalseErrorType.False Then
                        'When lost the 4th level if match then check for 5th level
                        typPricingSearch.PricingTableID_2 = 0
                        ePricingResult = clsPricing.GetDebtorPricingValues(typPricingSearch, _typConnection.chlHandler, _typConnection.prmParameters)
                    End If
                End If
            End If

            GetDebtorPricing_AreaToArea = ePricingResult
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same fallback order as GetDebtorPricing_AreaToArea, but returns quantity breaks in
    ''' typResult. Every step uses the quantity-break lookup, and typResult holds the breaks from
    ''' the last attempt made.
    ''' </summary>
    Private Function GetDebtorPricingValues_QtyBreak_AreaToArea(ByRef typPricingSearch As cls_PricingSearch, ByRef typResult() As cls_PricingQuantityBreak) As TrueFalseErrorType
        GetDebtorPricingValues_QtyBreak_AreaToArea = TrueFalseErrorType.False


        Try
            Dim typCopiedPricingSearch As cls_PricingSearch

            typCopiedPricingSearch = typPricingSearch.Clone()
            GetDebtorPricingValues_QtyBreak_AreaToArea = clsPricing.GetDebtorPricingValues_QtyBreak(typPricingSearch, typResult, _typConnection)

            If GetDebtorPricingValues_QtyBreak_AreaToArea = TrueFalseErrorType.False Then
                'When lost the 2nd level if match then check for 3rd level
                typPricingSearch.PricingTableID_2 = 0
                GetDebtorPricingValues_QtyBreak_AreaToArea = clsPricing.GetDebtorPricingValues_QtyBreak(typPricingSearch, typResult, _typConnection)

                If GetDebtorPricingValues_QtyBreak_AreaToArea = TrueFalseErrorType.False Then
                    'When lost the 3rd level if match then check for 4th level
                    typPricingSearch = typCopiedPricingSearch.Clone()
                    typPricingSearch.PricingTableID_1 = 0
                    GetDebtorPricingValues_QtyBreak_AreaToArea = clsPricing.GetDebtorPricingValues_QtyBreak(typPricingSearch, typResult, _typConnection)

                    If GetDebtorPricingValues_QtyBreak_AreaToArea = TrueFalseErrorType.False Then
                        'When lost the 4th level if match then check for 5th level
                        typPricingSearch.PricingTableID_2 = 0
                        GetDebtorPricingValues_QtyBreak_AreaToArea = clsPricing.GetDebtorPricingValues_QtyBreak(typPricingSearch, typResult, _typConnection)

                    End If
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
