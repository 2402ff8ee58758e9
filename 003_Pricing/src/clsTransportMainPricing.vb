' Chooses a pricing strategy from the configured main pricing code and runs it on a sales order or
' a consignment. For consignments it then works out a cost weight for each line and rolls up extra
' charges, tax and total. The constructor resolves the pricing code, using general freight when
' none is configured, and loads the pricing defaults. Both Calculate overloads skip pricing and
' return True when DISABLE_TMS_PRICING matches the Yes value. Consignment pricing clears the extra
' charge and charge zone caches before the strategy runs, then ends with RoundExtraCharges.
Imports CentralHandlerLibrary
Imports DBStructure

Namespace Pricing
Public Class clsTransportMainPricing
    Implements IConsignmentPricingInterface

    ''' <summary>
    ''' The internal enum of the main pricing code. The Select Case blocks use it to pick the
    ''' strategy.
    ''' </summary>
    Private _eMasterPricingInUse As enumInternalPricingCode
    Private _lMainPricingCodeID As Long

    ''' <summary>
    ''' These fields belong to each instance and its connection. The consignment defaults and
    ''' tax values load once per instance, on the first RoundExtraCharges call, and are not read again.
    ''' </summary>
    Private _typConsignmentDefaults As DBStructure.clsDefaultValueVar
    Private _typPricingDefaults As DBStructure.clsDefaultValueVar
    Private _lDefaultTaxID As Long
    Private _decDefaultTaxRate As Decimal
    Private _typConnection As clsConnectionVars

    Public Sub New(typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection

            ' Zero means no main pricing code is set, so the general freight code is looked up and
            ' used instead.
            _lMainPricingCodeID = clsTransportPricingInfo.GetMainPricingCode(_typConnection)

            If _lMainPricingCodeID = 0 Then
                _eMasterPricingInUse = enumInternalPricingCode.Transport_Main_GeneralFreight
                _lMainPricingCodeID = clsPricingCode.GetPricingCodeID(_eMasterPricingInUse, typConnection)
            Else
                _eMasterPricingInUse = clsPricingCode.GetPricingCodeInternalEnum(_typConnection, _lMainPricingCodeID)
            End If

            ' Each instance loads the pricing defaults for its own connection.
            _typPricingDefaults = New clsDefaultValueVar(_typConnection, "PRICING")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' This overload handles fewer codes than the consignment overload. HighestPricing, Zone and
    ''' Distance leave typPricing as Nothing, so the method returns False.
    ''' </summary>
    Public Overridable Function Calculate(ByRef typSalesOrder As cls_SalesOrder) As Boolean Implements IConsignmentPricingInterface.Calculate

        Dim bReturn As Boolean = False
        Try
            Dim typPricing As IConsignmentPricingInterface = Nothing
            ' Pricing is disabled when the numeric value of the setting equals NumField1 of the
            ' Yes row. In that case the method reports success without changing anything.
            If Val(_typPricingDefaults.GetValue("DISABLE_TMS_PRICING", clsDefaultValueVar.EnumReturnValue.VALUE)) = Val(clsYesNoVar.GetValue(_typConnection, DBConnector.YesNoType.YES, ManageParameters.ReturnTypes.NUMFIELD1)) Then
                bReturn = True
            Else
                Select Case _eMasterPricingInUse
                    Case enumInternalPricingCode.Transport_Main_GeneralFreight, enumInternalPricingCode.Transport_Main_Pricing_Flexible
                        typPricing = New clsTransportPricing_GeneralFreight(_lMainPricingCodeID, _typConnection)
                    Case enumInternalPricingCode.Transport_Main_Pricing_ValueAddedCost
                        typPricing = New clsTransportPricing_ValueAddedCost(_lMainPricingCodeID, _typConnection)
                    Case enumInternalPricingCode.Transport_Main_Pricing_FuelDelivery
                        typPricing = New clsTransportPricing_FuelDelivery(_typConnection)
                End Select
                If (typPricing IsNot Nothing) Then
                    bReturn = typPricing.Calculate(typSalesOrder)
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    Public Overridable Function Calculate(ByRef typConsignment As cls_TMS_Consignment) As Boolean Implements IConsignmentPricingInterface.Calculate

        Dim bReturn As Boolean = False
        Try
            Dim typPricing As IConsignmentPricingInterface = Nothing

            If (typConsignment IsNot Nothing) Then
                If Val(_typPricingDefaults.GetValue("DISABLE_TMS_PRICING", clsDefaultValueVar.EnumReturnValue.VALUE)) = Val(clsYesNoVar.GetValue(_typConnection, DBConnector.YesNoType.YES, ManageParameters.ReturnTypes.NUMFIELD1)) Then
                    bReturn = True
                Else

                    ' The financial status is mapped to the enum through NumField1 of its
                    ' CONSIGN_FIN_STATUS row. Invoiced, credited and paid consignments are not
                    ' repriced and return True.
                    Dim eConsignmentStatus = CType(DBStructure.clsParamVar.GetEnum(_typConnection, "CONSIGN_FIN_STATUS", typConsignment.FinancialStatusID, ManageParameters.ReturnTypes.NumField1, False), eConsignFinStatus)

                    If (eConsignmentStatus <> eConsignFinStatus.Invoiced AndAlso eConsignmentStatus <> eConsignFinStatus.Credit AndAlso eConsignmentStatus <> eConsignFinStatus.Paid) Then
                        Dim dWeight, dItems, dCostWeight As Decimal

                        ' The totals are set fresh on each call, not added to earlier values. A
                        ' Nothing ConsignmentLines throws here and the method returns False.
                        For Each cLine As DBStructure.cls_TMS_ConsignmentLine In typConsignment.ConsignmentLines
                            dWeight += cLine.Weight
                            dItems += cLine.Items
                        Next cLine

                        typConsignment.TotalWeight = dWeight
                        typConsignment.TotalItems = dItems

                        Select Case _eMasterPricingInUse
                            Case enumInternalPricingCode.Transport_Main_GeneralFreight, enumInternalPricingCode.Transport_Main_Pricing_Flexible,
                                 enumInternalPricingCode.Transport_Main_Pricing_HighestPricing, enumInternalPricingCode.Transport_Main_Pricing_Zone,
                                 enumInternalPricingCode.Transport_Main_Pricing_Distance
                                typPricing = New clsTransportPricing_GeneralFreight(_lMainPricingCodeID, _typConnection)
                            Case enumInternalPricingCode.Transport_Main_Pricing_ValueAddedCost
                                typPricing = New clsTransportPricing_ValueAddedCost(_lMainPricingCodeID, _typConnection)
                            Case enumInternalPricingCode.Transport_Main_Pricing_FuelDelivery
                                typPricing = New clsTransportPricing_FuelDelivery(_typConnection)
                        End Select

                        If (typPricing IsNot Nothing) Then
                            ' Both caches are cleared before the strategy runs, so this
                            ' calculation starts with them empty.
                            clsTransportPricing_ExtraCharges_Cache.Reset()
                            clsTransportPricing_ChargeZone_Cache.Reset()
                            bReturn = typPricing.Calculate(typConsignment)
                        End If

                        Dim typCommodityVar As clsCommodityVariables = New clsCommodityVariables(_typConnection)

                        ' Cubic conversion always goes through a general freight object. The
                        ' strategy itself is reused when it is general freight. IIf evaluates both
                        ' arguments, so a new general freight object is built either way.
                        Dim typGeneralFreightPricing As clsTransportPricing_GeneralFreight = IIf(TypeOf typPricing Is clsTransportPricing_GeneralFreight, typPricing, New clsTransportPricing_GeneralFreight(_lMainPricingCodeID, _typConnection))
                        Dim lCommodityID_Temp As Long

                        For lLine_Ind As Long = 0 To typConsignment.ConsignmentLines.Count - 1
                            Dim typLine As cls_TMS_ConsignmentLine = typConsignment.ConsignmentLines(lLine_Ind)

                            ' Unless ALWAYS_POPULATE_CUBIC_WEIGHT is Yes, cubic weight is
                            ' recalculated as Metrics.Cubic times the conversion unit of the first
                            ' pricing code. For example, 0.5 times 200 gives 100. When the setting
                            ' is Yes, the existing CubicWeight is kept.
                            If Not _typPricingDefaults.GetValue_DefaultValue("ALWAYS_POPULATE_CUBIC_WEIGHT") = clsYesNoVar.Yes(_typConnection) Then

                                Dim dConversion As Decimal = typGeneralFreightPricing.GetCubicConversionUnit(typConsignment, lLine_Ind, typGeneralFreightPricing.PricingCodes(0))
                                Dim dCubicWeight_Line As Decimal = typLine.Metrics.Cubic * dConversion
                                typLine.CubicWeight = dCubicWeight_Line

                            End If

                            ' Cost weight is the larger of dead weight and cubic weight. For
                            ' example, a weight of 80 with a cubic weight of 100 gives 100.
                            If typLine.Weight > typLine.CubicWeight Then
                                typLine.CostWeight = typLine.Weight
                            Else
                                typLine.CostWeight = typLine.CubicWeight
                            End If

                            ' First fallback for a zero cost weight: NumField2 of the chargeable
                            ' commodity's COMMODITY row.
                            If typLine.CostWeight = 0 And typLine.CommodityID > 0 Then

                                lCommodityID_Temp = clsCommodityFunction.GetChargeableCommodity(typLine.CommodityID, _typConnection, typCommodityVar)
                                typLine.CostWeight = DBStructure.clsParamVar.GetNumericValue(_typConnection, "COMMODITY", ManageParameters.ReturnTypes.ID, lCommodityID_Temp, ManageParameters.ReturnTypes.NumField2, False, False)
                            End If

                            ' Second fallback, based on the line's Cubic and not Metrics.Cubic.
                            ' For example, a Cubic of 2 gives 500.
                            If typLine.CostWeight = 0 And typLine.Cubic <> 0 Then
                                typLine.CostWeight = typLine.Cubic * 250
                            End If

                            dCostWeight += typLine.CostWeight

                        Next lLine_Ind

                        typConsignment.TotalCostWeight = dCostWeight

                        ' Runs whatever the strategy returned, and its outcome does not change
                        ' bReturn.
                        RoundExtraCharges(typConsignment)

                    Else
                        bReturn = True
                    End If

                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Rounds each extra charge line, then sets ExtraCharges, Tax and Total on the consignment from
    ''' SubTotal.
    ''' </summary>
    Public Sub RoundExtraCharges(typConsignment As cls_TMS_Consignment)
        Dim dTotalExtraCharges As Decimal

        Try
            If _typConsignmentDefaults Is Nothing Then
                _typConsignmentDefaults = New clsDefaultValueVar(_typConnection, "CONSIGNMENT")
                ' The tax ID comes from CN_DEFAULT_TAX. A zero ID makes every call fall back to
                ' clsTax.GetDefaultTaxRate.
                _lDefaultTaxID = Val(_typConsignmentDefaults.GetValue("CN_DEFAULT_TAX", clsDefaultValueVar.EnumReturnValue.VALUE))
                _decDefaultTaxRate = clsParamVar.GetClass(_typConnection, "TAX", _lDefaultTaxID, False).NumField1
            End If

            Dim dTaxRate As Decimal
            If _lDefaultTaxID = 0 Then
                dTaxRate = clsTax.GetDefaultTaxRate(_typConnection)
            Else
                dTaxRate = _decDefaultTaxRate
            End If

            ' A tax-exempt customer overrides whichever rate was chosen above.
            If typConsignment.Customer.TaxExemptFlag = DBConnector.YesNoType.YES Then
                dTaxRate = 0
            End If

            ' With no extra charge lines, an empty array is stored so that ExtraCharges comes out
            ' as zero.
            If typConsignment.ExtraChargeLines Is Nothing Then
                typConsignment.ExtraChargeLines = New cls_TMS_ConsignmentExtraCharges() {}
            End If

            For lExtraCharge_Ind As Integer = 0 To typConsignment.ExtraChargeLines.Length - 1
                Dim typExtraCharge As cls_TMS_ConsignmentExtraCharges = typConsignment.ExtraChargeLines(lExtraCharge_Ind)
                ' Each line total is rounded in place before it is added, so ExtraCharges is the
                ' sum of the rounded totals.
                typExtraCharge.Total = gcmlFunction.RoundNumber(typExtraCharge.Total, -1)
                dTotalExtraCharges += typExtraCharge.Total
                typExtraCharge = Nothing
            Next lExtraCharge_Ind

            With typConsignment
                .ExtraCharges = dTotalExtraCharges
                ' For example, a SubTotal of 100, ExtraCharges of 20 and a rate of 10 give a tax
                ' of 12 before rounding and a Total of 132.
                .Tax = gcmlFunction.RoundNumber((.SubTotal + .ExtraCharges) * (dTaxRate / 100), -1)
                .Total = .SubTotal + .ExtraCharges + .Tax
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
End Namespace
