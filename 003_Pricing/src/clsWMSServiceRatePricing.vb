' Prices warehouse service charges by looking them up in configured pricing codes. The constructor
' caches a warehouse pricing code and a transport service-charge pricing code, plus the fuel-levy
' settings. The per-line Calculate picks one of the cached codes from the service code's type, or
' uses a per-service override code, and runs the pricing search. It turns the matched values into
' a unit rate, a total and a readable note. The charge-level Calculate runs each charge line
' through that per-line Calculate, writes the results back, and then adds or replaces a fuel-levy
' line. The cached pricing-code objects are shared by every call on an instance, so search
' settings changed for one calculation are put back right after the search. The file also declares
' the pricing enumerations and calculation interfaces of the Pricing namespace.
Imports Pricing
Imports DBStructure
Imports DBConnector
Imports ManageParameters

Namespace Pricing
''' <summary>
''' Holds one connection and the pricing codes resolved from it. Build one instance and reuse it
''' across many lines, since the constructor does the database lookups.
''' </summary>
Public Class WMS_ServiceRate_Pricing

    ''' <summary>
    ''' Resolves pricing-code keys such as "SR" and "TSR" to IDs. It is used only in the
    ''' constructor.
    ''' </summary>
    Private _typPricingCodeInfo As PricingCodeInformation
    ''' <summary>
    ''' Supplies the IDs that mark a service code as a transport or a warehouse service.
    ''' GetChargingServiceType compares against these.
    ''' </summary>
    Private _typServiceCodeType As clsServiceCodeTypeVar
    Private _typConnection As clsConnectionVars

    ''' <summary>
    ''' ID of the pricing code found under key "SR". It is loaded into _typMainServiceCharge.
    ''' </summary>
    Private _lPricingCodeID_ServiceCharge As Long
    ''' <summary>
    ''' ID of the pricing code found under key "TSR". It is loaded into _typTMSServiceCharge.
    ''' </summary>
    Private _lPricingCodeID_TransportServiceCharge As Long
    ''' <summary>
    ''' Default pricing code for warehouse-type services. GetAllMatchedCriteria also uses it.
    ''' </summary>
    Private _typMainServiceCharge As clsNewPricingCodeVariables
    ''' <summary>
    ''' Default pricing code for transport-type services.
    ''' </summary>
    Private _typTMSServiceCharge As clsNewPricingCodeVariables
    ''' <summary>
    ''' Pricing code ID from the WMS_FUEL_LEVY_PRICING client preference. It is read in the
    ''' constructor.
    ''' </summary>
    Private _lWMSFuelLevyPricingCodeID As Long = 0
    ''' <summary>
    ''' Service code ID from the FUEL_LEVY_CHARGE client preference, given to the generated
    ''' fuel-levy line. When it is zero, no levy is added.
    ''' </summary>
    Private _lFuelLevyChargeID As Long

    Public Sub New(ByVal typConnection As clsConnectionVars)

        Try
            Me._typConnection = typConnection
            Me._typPricingCodeInfo = New PricingCodeInformation(typConnection.chlHandler, typConnection.prmParameters)
            Me._typServiceCodeType = New clsServiceCodeTypeVar(typConnection)
            ' Val of the ID's text turns a missing or non-numeric lookup into 0, instead of
            ' raising a conversion error.
            Me._lPricingCodeID_ServiceCharge = Val(Me._typPricingCodeInfo.GetData("SR", ManageParameters.ReturnTypes.id).ToString)
            Me._lPricingCodeID_TransportServiceCharge = Val(Me._typPricingCodeInfo.GetData("TSR", ManageParameters.ReturnTypes.id).ToString)

            ' Both pricing codes are loaded once here and kept. Later calls change their search
            ' settings in place, which is why Calculate restores them.
            Me._typMainServiceCharge = clsPricingCode.GetPricingCodeVars(Me._lPricingCodeID_ServiceCharge, _typConnection.chlHandler, _typConnection.prmParameters, False)
            Me._typTMSServiceCharge = clsPricingCode.GetPricingCodeVars(Me._lPricingCodeID_TransportServiceCharge, _typConnection.chlHandler, _typConnection.prmParameters, False)

            Me._lWMSFuelLevyPricingCodeID = clsClientPreferences.GetClientPrefDefaultID("WMS_FUEL_LEVY_PRICING", typConnection)
            Me._lFuelLevyChargeID = clsClientPreferences.GetClientPrefDefaultID("FUEL_LEVY_CHARGE", typConnection)

        Catch ex As Exception
            ' Any failure is reported through the handler and not rethrown. Fields set after the
            ' failing step keep their defaults, for example Nothing pricing codes or a zero
            ' fuel-levy ID.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Classifies a service code as transport or warehouse from the SERVICE_CODE parameter's
    ''' NumField3. An unmatched type, or an error, falls back to Warehouse_Services.
    ''' </summary>
    Private Function GetChargingServiceType(ByVal lServiceCodeID As Long) As enumWMS_ServicePricingType
        Dim eReturnValue As enumWMS_ServicePricingType = enumWMS_ServicePricingType.Warehouse_Services
        Try
            ' NumField3 of the SERVICE_CODE row with this ID holds the service-type ID. Val gives
            ' 0 when it is empty.
            Dim lServiceType As Long = Val(clsParamVar.GetValue(Me._typConnection, "SERVICE_CODE", ManageParameters.ReturnTypes.id,
                                                                lServiceCodeID, ManageParameters.ReturnTypes.NumField3, False, False).ToString)

            If lServiceType = Me._typServiceCodeType.lTransportServices Then
                eReturnValue = enumWMS_ServicePricingType.Transport_Services
            ElseIf lServiceType = Me._typServiceCodeType.lWarehouseServices Then
                eReturnValue = enumWMS_ServicePricingType.Warehouse_Services
            End If

        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eReturnValue
    End Function

    ''' <summary>
    ''' Returns the rate of the minimum storage charge for a principal and warehouse on a date, by
    ''' running Calculate for one synthetic line. It returns 0 when the lookup fails or throws.
    ''' </summary>
    Public Function GetPrincipalWHMinimum(ByVal lPrincipalID As Long, ByVal lWarehouseID As Long, dteEffectiveDate As Date, typConnection As clsConnectionVars) As Decimal
        ' Nothing on a Decimal is 0, so the return value is 0 unless Calculate succeeds.
        Dim decReturnValue As Decimal = Nothing
        Try

            Dim typPricingDetail As New WMS_PricingDetail

            Dim typDefValue As New clsDefaultValueVar(typConnection, "SERVICE_CHARGES")

            ' The service code comes from the MINIMUM_STORAGE_CHARGE_CODE default value in the
            ' SERVICE_CHARGES group, not from the caller.
            typPricingDetail.ServiceCodeID = typDefValue.GetValue_DefaultValue("MINIMUM_STORAGE_CHARGE_CODE")
            typPricingDetail.PricingDate = dteEffectiveDate
            typPricingDetail.WarehouseID = lWarehouseID
            typPricingDetail.PrincipalID = lPrincipalID

            ' The unit of measure is resolved in two steps, first a UOM_TYPE ID and then the
            ' UNIT_OF_MEASURE row found by that type through NumField1.
            Dim lUOMType As Long = clsParamVar.GetID(typConnection, "UOM_TYPE", 1,
                                                     ManageParameters.ReturnTypes.NumField1, False)

            typPricingDetail.UnitOfMeasureID = clsParamVar.GetID(typConnection, "UNIT_OF_MEASURE", lUOMType,
                                                                 ManageParameters.ReturnTypes.NumField1, False)


            ' No quantity is set on the detail, so only UnitRate is taken from the result and
            ' TotalAmount is ignored.
            Dim typPricingResults As WMS_PricingResult = Me.Calculate(typPricingDetail)
            decReturnValue = typPricingResults.UnitRate

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return decReturnValue
    End Function


    ''' <summary>
    ''' Prices one service line. It chooses a pricing code, searches it, and builds a
    ''' WMS_PricingResult. That result carries the rate, the total, a message beginning "Customer
    ''' Contract - " or "Manual Price Required!", and, when asked, the UOM matched by pricing.
    ''' Exceptions are reported and the partly filled result is returned.
    ''' </summary>
    Public Overridable Function Calculate(ByRef typPricingDetail As WMS_PricingDetail) As WMS_PricingResult
        Dim typWMSPricingResult As New WMS_PricingResult
        Dim lTempID As Long

        Try
            Dim typPrimarySearchResult As New cls_PricingSearch

            Dim eSearchService As enumWMS_ServicePricingType
            Dim typPricingCodeToUse As clsNewPricingCodeVariables = Nothing

            ' The UOM description is captured now for the notes text. Blank descriptions are
            ' tested later on the detail field itself.
            Dim strUOMDesc As String = typPricingDetail._UnitOfMeasureDesc

            ' This step runs before the override check below, so the cached warehouse or transport
            ' code is the fallback when the service has no code of its own.
            eSearchService = Me.GetChargingServiceType(typPricingDetail.ServiceCodeID)

            Select Case eSearchService
                Case enumWMS_ServicePricingType.Warehouse_Services
                    typPricingCodeToUse = Me._typMainServiceCharge
                Case enumWMS_ServicePricingType.Transport_Services
                    typPricingCodeToUse = Me._typTMSServiceCharge
            End Select

            ' NumField1 of the SERVICE_CODE row may name a pricing code specific to this service.
            ' A positive value replaces the default chosen above.
            Dim lServiceWMSPricingCodePricingCodeID As Long = Val(clsParamVar.GetValue(Me._typConnection, "SERVICE_CODE", ManageParameters.ReturnTypes.id,
                                                                                       typPricingDetail.ServiceCodeID, ManageParameters.ReturnTypes.NumField1, False, False))
            If lServiceWMSPricingCodePricingCodeID > 0 Then
                typPricingCodeToUse = clsPricingCode.GetPricingCodeVars(lServiceWMSPricingCodePricingCodeID,
                                                                         Me._typConnection.chlHandler,
                                                                         Me._typConnection.prmParameters, False)

            End If

            ' Copies the detail's criteria (customer, warehouse, zone, product group, UOM and so
            ' on) into a fresh search object for this pricing code.
            typPrimarySearchResult = typPricingCodeToUse.AssignValuesToPricingCode(typPricingDetail)

            With typPrimarySearchResult

                ' If the code reports a service-code table but the ID it returns is below 1, the
                ' result is returned at once with only the "Invalid Service Code." message set.
                If typPricingCodeToUse.GetPricingTableID(enumPricingTableType.ServiceCode,
                                                      lTempID) AndAlso lTempID < 1 Then
                    typWMSPricingResult.Message = "Invalid Service Code."
                    Return typWMSPricingResult
                End If


                ' Drops the time of day, so effective-date matching compares whole dates.
                .SearchDate = New Date(typPricingDetail.PricingDate.Year, typPricingDetail.PricingDate.Month, typPricingDetail.PricingDate.Day)
                .SearchQuantity = typPricingDetail.Qty
                Dim eOriginalSearchSettings As clsPricingEffectiveDate.EnumSearchSettings() = {}
                Dim typUnitOfMeasure As cls_Param = New cls_Param
                Dim bIsCumulativePrice As Boolean = False

                ' The call without arguments resets the table search settings. Because the pricing
                ' code object is shared between calls, this clears settings left by earlier uses.
                typPricingCodeToUse.SetPricingTableSearchSetting()
                If typPricingDetail._bDeriveUOMFromPricing Then
                    eOriginalSearchSettings = typPricingCodeToUse.TableSearchSettings.ToArray
                    typPricingCodeToUse.SetPricingTableSearchSetting(enumPricingTableType.UnitOfMeasure,
                                                              clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)
                End If

                Dim eSearchValues As TrueFalseErrorType = typPricingCodeToUse.SearchPricingValues(typPrimarySearchResult, False, False, False)

                ' The saved settings are restored right after the search. Without this, the shared
                ' pricing code would keep skipping the UOM table for later lines that supply their
                ' own UOM.
                If typPricingDetail._bDeriveUOMFromPricing Then
                    typPricingCodeToUse.SetPricingTableSearchSetting(eOriginalSearchSettings)
                End If

                ' The flat or cumulative choice is read from the search feedback, so it has to
                ' come after SearchPricingValues.
                bIsCumulativePrice = typPricingCodeToUse.GetFeedBackEnum(enumPricingTableType.FlatOrCumulative) = enumDebtorPricingMethod.Cumulative

                Dim strNotes As String = ""
                With typWMSPricingResult
                    Select Case eSearchValues
                        Case TrueFalseErrorType.True
                            .TaxAmount = 0
                            .TaxRate = 0
                            ' Quantity-break codes price by bands, either cumulative across bands
                            ' or by a single band. Other codes use FixedValue as a per-unit rate.
                            If typPricingCodeToUse.IsQuantityBreak Then
                                If bIsCumulativePrice Then
                                    Dim decRate As Decimal = 0
                                    Dim decUnits As Decimal = 0
                                    Dim decTotal As Decimal = 0

                                    Dim strNoteVolumePart As String = ""
                                    Dim bIsCompleted As Boolean = False
                                    ' Bands are walked in array order. A band whose QtyTo is at or
                                    ' below the quantity is counted whole, as (QtyTo − QtyFrom) ×
                                    ' ValuePerUnit. The first band reaching past the quantity is
                                    ' counted in part and ends the loop. A band that starts above
                                    ' the quantity also ends it, adding nothing.
                                    For ctr As Integer = 0 To typPrimarySearchResult.QtyBreaks.Length - 1
                                        With typPrimarySearchResult.QtyBreaks(ctr)
                                            If .QtyTo <= typPrimarySearchResult.SearchQuantity Then
                                                decUnits = .QtyTo - .QtyFrom
                                                decTotal = decTotal + (decUnits * .ValuePerUnit)
                                            Else
                                                If .QtyFrom <= typPrimarySearchResult.SearchQuantity Then
                                                    ' A partial band starting at 1 counts the whole
                                                    ' quantity. Example: one band 1–100 at 0.50 with a
                                                    ' fixed value of 5 and a quantity of 40 gives 40 ×
                                                    ' 0.50 + 5 = 25. A band starting at 11 with a
                                                    ' quantity of 15 counts 15 − 10 = 5 units.
                                                    If .QtyFrom = 1 Then
                                                        decUnits = typPrimarySearchResult.SearchQuantity
                                                        decTotal = decTotal + (decUnits * .ValuePerUnit) + .FixedValue
                                                    Else
                                                        decUnits = typPrimarySearchResult.SearchQuantity - (.QtyFrom - 1)
                                                        decTotal = decTotal + (decUnits * .ValuePerUnit) + .FixedValue
                                                    End If
                                                End If
                                                bIsCompleted = True
                                            End If
                                            If strNoteVolumePart <> "" Then
                                                strNoteVolumePart = strNoteVolumePart & ", "
                                            End If
                                            strNoteVolumePart = strNoteVolumePart & Me._typConnection.mlpProcessor.FormatNumber(decUnits, "Decimal") & " x " & gcmlFunction.FormatCurrency(.ValuePerUnit, 2, 4)
                                            If .FixedValue > 0 Then _
                                                strNoteVolumePart = strNoteVolumePart & " + " & gcmlFunction.FormatCurrency(typPrimarySearchResult.FixedValue, 2, 4) & " Fixed Cost"
                                        End With

                                        If bIsCompleted Then Exit For
                                    Next

                                    ' The average rate is the total over the whole quantity. In
                                    ' the example above, 25 / 40 = 0.625. A zero quantity makes
                                    ' this Decimal division throw, which sends control to the
                                    ' Catch below.
                                    decRate = decTotal / typPrimarySearchResult.SearchQuantity

                                    .TotalAmount = gcmlFunction.RoundNumber(decTotal, -1)
                                    .UnitRate = gcmlFunction.RoundNumber(decRate, -1)

                                    strNotes = strNoteVolumePart
                                    strNotes = strNotes & ". Total " & Me._typConnection.mlpProcessor.FormatNumber(typPrimarySearchResult.SearchQuantity, "Decimal")
                                    strNotes = strNotes & " of " & strUOMDesc
                                    strNotes = strNotes & " = " & gcmlFunction.FormatCurrency(.TotalAmount, 2, 4)
                                    strNotes = strNotes & " (" & typUnitOfMeasure.Description & ")"

                                Else 'not cumulative
                                    ' A single-band price is quantity × VariableValue +
                                    ' FixedValue. For example, 12 × 2.50 + 10 = 40. UnitRate is
                                    ' the variable rate alone, not the average.
                                    .TotalAmount = gcmlFunction.RoundNumber(typPrimarySearchResult.SearchQuantity * typPrimarySearchResult.VariableValue + typPrimarySearchResult.FixedValue, -1)
                                    .UnitRate = typPrimarySearchResult.VariableValue
                                    strNotes = gcmlFunction.FormatCurrency(typPrimarySearchResult.VariableValue, 2, 4)
                                    ' The per-UOM and fixed-cost wording is added only when the
                                    ' line has a UOM description. Otherwise the note is just the
                                    ' rate.
                                    If typPricingDetail._UnitOfMeasureDesc.Trim <> "" Then
                                        strNotes = strNotes & " per " & strUOMDesc & " + " & gcmlFunction.FormatCurrency(typPrimarySearchResult.FixedValue, 2, 4) & " Fixed Cost."
                                    End If
                                End If

                                ' The minimum is applied to the rounded total only. UnitRate is
                                ' left as computed, so with a minimum of 50 the example above
                                ' reports a total of 50 and a rate of 2.50.
                                If .TotalAmount < typPrimarySearchResult.MinimumValue Then
                                    .TotalAmount = typPrimarySearchResult.MinimumValue
                                    strNotes = strNotes & " - Minimum Amount Applied " & gcmlFunction.FormatCurrency(typPrimarySearchResult.MinimumValue, 2, 4)
                                End If
                            Else
                                ' Codes without quantity breaks use FixedValue as the per-unit
                                ' rate. For example, 12 × 3 = 36, with a unit rate of 3. The same
                                ' minimum rule follows.
                                .TotalAmount = gcmlFunction.RoundNumber(typPrimarySearchResult.SearchQuantity * typPrimarySearchResult.FixedValue, -1)
                                .UnitRate = typPrimarySearchResult.FixedValue
                                strNotes = gcmlFunction.FormatCurrency(typPrimarySearchResult.FixedValue, 2, 4)
                                If typPricingDetail._UnitOfMeasureDesc.Trim <> "" Then
                                    strNotes = strNotes & " per " & typPricingDetail._UnitOfMeasureDesc
                                End If

                                If .TotalAmount < typPrimarySearchResult.MinimumValue Then
                                    .TotalAmount = typPrimarySearchResult.MinimumValue
                                    strNotes = strNotes & " - Minimum Amount Applied " & gcmlFunction.FormatCurrency(typPrimarySearchResult.MinimumValue, 2, 4)
                                End If
                            End If

                            .Message = "Customer Contract - " & strNotes

                            ' The matched UOM ID and its code are read from the search result.
                            ' They are only set when the pricing code reports a matched UOM table
                            ' entry.
                            If typPricingDetail._bDeriveUOMFromPricing Then
                                Dim lMatchedUOM As Long = 0
                                If typPricingCodeToUse.GetMatchedTableID(enumPricingTableType.UnitOfMeasure, typPrimarySearchResult, lMatchedUOM) Then
                                    .ChargeUOMID = lMatchedUOM
                                    .ChargeUOMCode = clsParamVar.GetValue(Me._typConnection, "UNIT_OF_MEASURE", ManageParameters.ReturnTypes.id, lMatchedUOM, ManageParameters.ReturnTypes.Code, False, False)
                                End If
                            End If


                        ' No matching price was found. The total is Qty × whatever FixedValue the
                        ' search left, and the message flags that the price must be entered by
                        ' hand.
                        Case TrueFalseErrorType.False
                            .Message = "Manual Price Required!"
                            .TaxAmount = 0
                            .TaxRate = 0
                            .TotalAmount = gcmlFunction.RoundNumber(typPricingDetail.Qty * typPrimarySearchResult.FixedValue, -1)
                            .UnitRate = typPrimarySearchResult.FixedValue

                        ' A search error leaves the result without a message or amounts.
                        Case TrueFalseErrorType.Error

                    End Select
                End With

            End With

        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMSPricingResult
    End Function


    ''' <summary>
    ''' Prices every line of a service charge in place and then applies the fuel levy. It returns
    ''' False only when an exception escapes and is reported.
    ''' </summary>
    Public Overridable Function Calculate(ByVal typServiceCharge As cls_WMS_ServiceCharge) As Boolean
        Dim bReturnValue As Boolean
        Try
            Dim typPricingResult As WMS_PricingResult
            ' One detail object is reused for all lines. Each pass overwrites the fields set below
            ' before calling Calculate.
            Dim typPricingDetail As New WMS_PricingDetail

            For Each typServiceChargeLine As cls_WMS_ServiceChargeLine In typServiceCharge.ServiceChargeLines
                With typPricingDetail
                    .CustomerID = typServiceCharge.DebtorID
                    .ChargeZoneID = typServiceChargeLine.ChargeZoneID
                    .ProductGroupID = typServiceChargeLine.ProductGroupID
                    .Qty = typServiceChargeLine.ChargeQuantity
                    .UnitOfMeasureID = typServiceChargeLine.UOMID
                    ._UnitOfMeasureDesc = typServiceChargeLine._UOMCode
                    .WarehouseID = typServiceCharge.WarehouseID
                    .ParentWarehouseID = typServiceCharge._ParentWarehouseID
                    .ServiceCodeID = typServiceChargeLine.ChargeTypeID
                    .PricingDate = typServiceCharge.ChargeDate

                End With

                typPricingResult = Me.Calculate(typPricingDetail)
                With typServiceChargeLine
                    ' A zero unit rate leaves the line's existing ChargeRate and LineTotal alone.
                    ' This keeps manually entered prices when no rate is found.
                    If typPricingResult.UnitRate <> 0 Then
                        .ChargeRate = typPricingResult.UnitRate
                        .LineTotal = typPricingResult.TotalAmount
                    End If
                End With
            Next

            ' The levy runs after all lines are priced, because it sums their LineTotal values.
            Me.AddFuelLevyExtraCharge(typServiceCharge)

            bReturnValue = True
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bReturnValue = False
        End Try
        Return bReturnValue
    End Function

    ''' <summary>
    ''' Adds one fuel-levy line worth a percentage of the totals of lines whose service code has
    ''' FlagField2 set. Any existing line with the fuel-levy charge type is replaced, so running it
    ''' again does not duplicate the levy.
    ''' </summary>
    Private Sub AddFuelLevyExtraCharge(ByVal typServiceCharge As cls_WMS_ServiceCharge)
        Try
            Dim typCodeToUse As clsNewPricingCodeVariables
            Dim decTotalChargeAmount As Decimal

            ' The pricing code is loaded on each call from the ID read from client preferences.
            typCodeToUse = clsPricingCode.GetPricingCodeVars(Me._lWMSFuelLevyPricingCodeID, Me._typConnection.chlHandler, Me._typConnection.prmParameters, False)

            ' Without a levy pricing code or a levy charge ID, the lines are left exactly as they
            ' are.
            If typCodeToUse Is Nothing Or Me._lFuelLevyChargeID = 0 Then Exit Sub

            ' Works on a list copy, because lines are removed and added. The array is written back
            ' at the end.
            Dim lstExtraChargeLines As List(Of cls_WMS_ServiceChargeLine) = typServiceCharge.ServiceChargeLines.ToList

            For Each typChargeLine As cls_WMS_ServiceChargeLine In lstExtraChargeLines
                ' The flag is stored on each line as it is read, so it is saved on every line, not
                ' only on those that add to the sum.
                typChargeLine._ApplyFuelLevy = clsParamVar.GetFlag(Me._typConnection, "SERVICE_CODE",
                                                                   ReturnTypes.id, typChargeLine.ChargeTypeID, ReturnTypes.FlagField2, False)
                If typChargeLine._ApplyFuelLevy Then
                    decTotalChargeAmount = decTotalChargeAmount + typChargeLine.LineTotal
                End If
            Next

            Dim typFuelLevySearchResult As cls_PricingSearch = New cls_PricingSearch
            typFuelLevySearchResult = typCodeToUse.AssignValuesToPricingCode(typServiceCharge, 0)
            typCodeToUse.AssignToPricingSearch(typFuelLevySearchResult, typServiceCharge.ChargeDate, enumPricingTableType.None)
            ' The search quantity is the money total of the flagged lines, not a unit count, so
            ' levy bands are matched on value.
            typFuelLevySearchResult.SearchQuantity = decTotalChargeAmount
            If typCodeToUse.SearchPricingValues(typFuelLevySearchResult, True, True, False) = TrueFalseErrorType.True Then


                Dim typWMSServiceChargeLine As New cls_WMS_ServiceChargeLine
                Dim typParam As cls_Param = clsParamVar.GetClass(Me._typConnection, "SERVICE_CODE",
                                                                 ReturnTypes.id, Me._lFuelLevyChargeID, False)


                With typWMSServiceChargeLine
                    .ChargeTypeID = Me._lFuelLevyChargeID
                    ' VariableValue is a percentage. A flagged total of 400 at 5 gives a rate and
                    ' a line total of 400 × 5 / 100 = 20, on a quantity of 1.
                    .ChargeRate = typFuelLevySearchResult.SearchQuantity * (typFuelLevySearchResult.VariableValue / 100)
                    .LineTotal = gcmlFunction.RoundNumber(typFuelLevySearchResult.SearchQuantity * (typFuelLevySearchResult.VariableValue / 100), -1)
                    ._ChargeTypeCode = typParam.Code
                    ._ChargeTypeDesc = typParam.Description
                    .ChargeQuantity = 1
                End With

                ' Every line already carrying the fuel-levy charge type is removed, including a
                ' levy added by an earlier run.
                lstExtraChargeLines.RemoveAll(Function(typExtraCharge As cls_WMS_ServiceChargeLine)
                                                  Return typExtraCharge.ChargeTypeID = typWMSServiceChargeLine.ChargeTypeID
                                              End Function)
                ' A levy of zero or less is not added. Since the old levy line was already
                ' removed, the charge ends up with no levy line.
                If typWMSServiceChargeLine.LineTotal > 0 Then _
                    lstExtraChargeLines.Add(typWMSServiceChargeLine)
            End If

            ' Runs even when the levy search fails. The write-back then keeps the same lines, with
            ' their new _ApplyFuelLevy flags.
            typServiceCharge.ServiceChargeLines = lstExtraChargeLines.ToArray

        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Passes the criteria search to the warehouse pricing code only. The transport code and
    ''' per-service override codes are not consulted. It returns False when that code was not loaded
    ''' or the call throws.
    ''' </summary>
    Public Function GetAllMatchedCriteria(ByVal typWMSDetails As WMS_PricingDetail, ByVal eTableMustFind As enumPricingTableType,
                                          eTableValuesToReturn As enumPricingTableType, ByRef lstServiceCodes As List(Of Long)) As Boolean
        Dim bReturnValue As Boolean = False
        Try
            If Me._typMainServiceCharge Is Nothing Then : Exit Function : End If
            bReturnValue = _typMainServiceCharge.GetAllMatchedCriteria(typWMSDetails, eTableMustFind, eTableValuesToReturn, lstServiceCodes)
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function

End Class
End Namespace

#Region "Enumurations"

Namespace Pricing
''' <summary>
''' The members have no explicit values, so they number from 0 in the order written. Inserting a
''' member shifts the value of every later one.
''' </summary>
Public Enum EnumPricingMethodPriority
    ListPrice
    ProductPriceLevel
    CustomerPrice
    SpecialPrice
    VolumePrice
    CustomerDiscountVolume
    CustomerProductPricingVolume
    PricingGroupDiscountVolume
    PricingGroupPriceVolume
    CostPlusPriceVolume
    CustomerDiscountAreaVolume
    CustomerProductPricingAreaVolume
    PricingGroupDiscountAreaVolume
    PricingGroupPriceAreaVolume
    GroupSpecialPrice
    GroupPercentageDiscount
    PromotionPrice
    SalesOrderLinePrice
    ManualDiscount
End Enum

''' <summary>
''' Values are fixed from 0 to 4, so members can be reordered without changing their numbers.
''' </summary>
Public Enum eFD_OverallPricingMethod
    Undefined = 0
    WelteMex = 1
    Picnic = 2
    FP = 3
    TELROMEX = 4
End Enum

Public Enum eFD_DeliveryCondition
    Undefined = 0
    Single_Basic = 1
    Double_Basic = 2
    Triple_Basic = 3
    Trailer = 4
    Single_Local = 5
    Single_UC = 6
    Transfer = 7
    Special = 8
End Enum

''' <summary>
''' Friend makes this usable only inside this assembly.
''' </summary>
Friend Enum ePricingCalculationMethod
    Undefined = 0
    WeightBased = 1
    ItemBased = 2
    ItemWeightBreak = 3
    CubicBased = 4
    DeadWeightOnly = 5
End Enum

Public Enum eProductCostType
    PurchaseOrder = 1
    MFGCostUpdate = 2
    StockOrder = 3
    ManualEntry = 4
End Enum

Public Enum ePromoProdCalcType
    WH_Product_Cust = 1
    Product_Cust = 2
    WH_Product_CustGroup = 3
    Product_CustGroup = 4
    WH_Product = 5
    Product = 6
End Enum

Public Enum ePromoProdGroupCalcType
    WH_ProdGroup_Cust = 1
    ProdGroup_Cust = 2
    WH_ProdGroup_CustGroup = 3
    ProdGroup_CustGroup = 4
    WH_ProdGroup = 5
    ProdGroup = 6
End Enum

Public Enum ePromotionPriceType
    SalesOrder = 1
    PurchaseOrder = 2
End Enum

Public Enum ePromotionType
    SupplyFree = 1
    Discount = 2
    SupplyAltProduct = 3
End Enum

''' <summary>
''' DecreaseBy and SetAmountTo follow the explicit 1 and become 2 and 3.
''' </summary>
Public Enum enumEffectiveDateUpdateMethod
    IncreaseBy = 1
    DecreaseBy
    SetAmountTo
End Enum

''' <summary>
''' Starts at 0 with Undefined, and each later member adds 1.
''' </summary>
Public Enum enumConOverallPricingMethod
    Undefined
    ByConsignmentLine
    ByConsignmentProduct
    ByConsignmentWeight
    ByConsignmentWeightThenProductWeight
    ByConsignmentProductThenLine
    ByConsignmentWeightThenLine
End Enum

''' <summary>
''' The values run from 1 to 4, so 0 is not a named member.
''' </summary>
Public Enum enumConsignmentPricingAdviceType
    PopupWhenCalculate = 1
    PopupWhenSaving
    PopupForBoth
    NoPopup
End Enum

''' <summary>
''' Cumulative is 2. Calculate compares the flat-or-cumulative feedback against it to pick the
''' banded running-total method.
''' </summary>
Public Enum enumDebtorPricingMethod
    Unknown = 0
    FlatNormal = 1
    Cumulative
End Enum

''' <summary>
''' The values are grouped in numbered ranges. Members without a value take the previous value plus
''' 1. For example, Transport_Con_CubicMetreConversion is 1001 and
''' Transport_Con_MimetroChargePercent is 1023. Adding a member inside a run shifts every later
''' member of that run.
''' </summary>
Public Enum enumInternalPricingCode

    Undefined = 0
    Transport_Main_GeneralFreight = 100
    Transport_Main_Pricing_Flexible = 101
    Transport_Main_Pricing_FuelDelivery = 102
    Transport_Main_Pricing_ValueAddedCost = 103
    Transport_Main_Pricing_HighestPricing = 104
    Transport_Main_Pricing_Zone = 105
    Transport_Main_Pricing_Distance = 106

    Transport_Con_ConsignmentBasic = 1000
    Transport_Con_CubicMetreConversion
    Transport_Con_Minimum
    Transport_Con_DeStuff_20
    Transport_Con_DeStuff_40
    Transport_Con_ExcessWeight
    Transport_Con_Futile_Pickup
    Transport_Con_Pallet_Hand_Unload
    Transport_Con_Handling
    Transport_Con_Hourly
    Transport_Con_Pickup_Surcharge
    Transport_Con_Sameday_Delivery
    Transport_Con_Semi_Hour
    Transport_Con_Tail_Lift
    Transport_Con_Waiting_Time
    Transport_Con_Warehouse_Pickup
    Transport_Con_Wrap_Charge
    Transport_Con_CartonHandling
    Transport_Con_PalletHandling
    Transport_Con_AutoExtraChargePerConsignment
    Transport_Con_FuelLevy
    Transport_Agreed_Fuel_Price
    Transport_Con_MimetroChargeAuto
    Transport_Con_MimetroChargePercent

    ''' <summary>
    ''' Transport_FuelDeliv_Receiver_SenderDepot and Transport_FuelDeliv_Receiver_FuelPrice become
    ''' 1031 and 1032, leaving a gap before the explicit 1035.
    ''' </summary>
    Transport_FuelDeliv_RateChart = 1030
    Transport_FuelDeliv_Receiver_SenderDepot
    Transport_FuelDeliv_Receiver_FuelPrice
    Transport_FuelDeliv_Minimum_Delivery = 1035

    ''' <summary>
    ''' Transport_Book_In_fee starts a run from 1060 to 1064 (Transport_PRIDATRO_DeStuffWrap),
    ''' before the explicit 1070.
    ''' </summary>
    Transport_DG_Surcharge = 1050
    Transport_Book_In_fee = 1060
    Transport_Oversize_Load
    Transport_BDouble_Charge
    Transport_BDouble_Hour_Charge
    Transport_PRIDATRO_DeStuffWrap
    Transport_Excess_Weight_Multiplier = 1070

    Transport_Consolidated_Con_Minimum = 1100
    Transport_Con_Home_Delivery = 1109
    Transport_Con_Home_Delivery_Install = 1110
    ''' <summary>
    ''' The four members after this one run from 1116 to 1119.
    ''' </summary>
    Transport_Con_Full_Truck_Load = 1115
    Transport_Con_PickupFee
    Transport_Con_DeliveryFee
    Transport_Con_LineHaul
    Transport_OverDimensions

    Transport_Line_CubicMetreConversion = 2000
    Transport_Line_CubicCharge
    Transport_Line_FullTruckLoad
    Transport_Line_Semi_Load
    Transport_Line_Single_Trailer

    TMS_GenericCharge_ApplyToConsignment = 3000
    TMS_GenericCharge_ManualToConsignment
    TMS_GenericCharge_AutoSingleOnlyToConsignment
    TMS_GenericCharge_ManualSingleOnlyToConsignment
    TMS_GenericCharge_ManualToConsignment_Percent

    TMS_GenericCharge_OverridePricesOnConsignment = 3100
    TMS_GenericCharge_OverridePricesOnConsignmentAuto
    TMS_GenericCharge_CalculateLikeMain = 3103

    Transport_Onforwarding_General_Freight = 4500
    Transport_Onforwarding_MinimumCharge = 4510
    Transport_Onforwarding_BasicCharge = 4520
    Transport_Onforwarding_Cubic = 4530

    ''' <summary>
    ''' This value sits outside its neighbours' range, and the member after it sets its own value,
    ''' so its position does not affect the numbering.
    ''' </summary>
    Transport_Invoice_Minimum = 201

    ''' <summary>
    ''' The contractor run goes from 10000 to 10006. Transport_Cost_CubicMetreConversion continues
    ''' the same run as 10007 and Transport_Cost_SubcontractorTripRate as 10008, leaving a gap
    ''' before 10010.
    ''' </summary>
    Transport_Contractor_Main_Costing = 10000
    Transport_ChargeZone_Contractor_Proportion
    Transport_Contractor_Commission_Percentage
    Transport_Contractor_Piece_Rate
    Transport_Contractor_Basic_Charge
    Transport_Contractor_ConMinimum_Charge
    Transport_Contractor_CheapestOfMany

    Transport_Cost_CubicMetreConversion
    Transport_Cost_SubcontractorTripRate
    Transport_SalesOrder_Auto_Freight = 10010

    Transport_Costing_Onforwarding_General = 20000
    Transport_Costing_Onforwarding_Basic = 20005

    ''' <summary>
    ''' The warehouse run goes from 21000 to 21008 (Warehouse_Cost_Subcontractor_Total).
    ''' </summary>
    Warehouse_Basic_Charge = 21000
    Warehouse_Cust_Order_Minimum
    Warehouse_Cost_Subcontractor_Minimum
    Warehouse_Cost_Subcontractor_Rate
    Warehouse_Cost_Subcontractor_Basic
    Warehouse_Cost_Subcontractor_Fuel_Levy
    Warehouse_Cost_Subcontractor_Cubic_Conversion
    Warehouse_Cost_Subcontractor_Value_Add
    Warehouse_Cost_Subcontractor_Total

End Enum

Public Enum enumOverallWeightCalulationType
    Undefined = 0
    ByDeadWeight = 1
    ByCubicWeight = 2
End Enum
End Namespace

#End Region

#Region "Interfaces"

Namespace Pricing
''' <summary>
''' Calculate is overloaded by document type. The ByRef parameters let an implementation swap the
''' caller's object as well as change it.
''' </summary>
Public Interface IConsignmentPricingInterface
    Function Calculate(ByRef typConsignment As cls_TMS_Consignment) As Boolean
    Function Calculate(ByRef typSalesOrder As cls_SalesOrder) As Boolean
End Interface

Public Interface ICustomerOrderCostingInterface
    Function Calculate(ByRef typCustomerOrder As cls_CustomerOrder) As Boolean
End Interface

Public Interface ICustomerOrderPricingInterface
    Function Calculate(ByRef typCustomerOrder As cls_CustomerOrder) As Boolean
End Interface

Public Interface IStockOrderCostingInterface
    Function Calculate(ByRef typStockOrder As cls_StockOrder) As Boolean
End Interface

Public Interface IStockOrderPricingInterface
    Function Calculate(ByRef typStockOrder As cls_StockOrder) As Boolean
End Interface

''' <summary>
''' Unlike the other interfaces, Calculate takes no argument and works on whichever document
''' properties were set. ReturnObject is typed Object, so callers must cast it.
''' </summary>
Public Interface clsTransportCostingPublicInterface
    Function Calculate() As Boolean
    Property SaveCostsPerConsignment As Boolean
    Property Manifest As cls_TMS_Manifest
    Property SalesOrder As cls_SalesOrder
    Property Consignment As cls_TMS_Consignment
    ReadOnly Property ReturnObject As Object
End Interface
End Namespace

#End Region
