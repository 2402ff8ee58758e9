' Groups a consignment with other priceable consignments that have the same debtor and receiver
' and share its delivery manifests. It also decides, line by line, whether declared or actual
' freight dimensions drive the price. GetConsolidatedConsignment queries the matching consignments
' and loads their lines and extra charges. It returns one combined entry per distinct pickup
' depot, or the input alone when consolidation does not apply. DecideToUseDeclaredOrActual calls
' CheckActualExceedsDeclared for seven dimensions of each line, and that helper only ever clears a
' line's declared flag. Both methods use the shared connection object for parameters and error
' reporting.
Namespace Pricing
Partial Public Class clsTransportPricing_GeneralFreight
    Implements IConsignmentPricingInterface

    'Returns an array of cls_TMS_Consignment that can be summatted.
    Private Function GetConsolidatedConsignment(ByVal typConsignment As DBStructure.cls_TMS_Consignment) As List(Of DBStructure.cls_TMS_Consignment)
        ' The result holds either the input consignment with its consolidated flag cleared, or one
        ' clone per pickup depot carrying the combined lines, merged extra charges and summed
        ' totals of the whole group. Errors go to the handler and the list is still returned, so
        ' after a query error or exception it may be empty or partly filled.
        Dim lstConsignment As New List(Of DBStructure.cls_TMS_Consignment)
        Try
            Dim strSQL As String
            Dim dsConsignments As DataSet
            Dim typNewConsignment As DBStructure.cls_TMS_Consignment

            Dim lstConsignmentLine As New List(Of DBStructure.cls_TMS_ConsignmentLine)
            Dim lstConsignmentExtraCharges As New List(Of DBStructure.cls_TMS_ConsignmentExtraCharges)
            Dim typConsignmentConsolidated As DBStructure.cls_TMS_Consignment

            Dim lstLonglPickupDepot As New List(Of Long)

            Dim strChargeCode As String

            ' Maps a charge ID to the first non-override extra charge line seen for it, so later
            ' lines with that ID add their Total onto it instead of appearing as separate entries.
            Dim dctExtraCharges As New Generic.Dictionary(Of Long, DBStructure.cls_TMS_ConsignmentExtraCharges)

            ' Translates the charge type ID into its code, used only to spot the HOM and HDEL
            ' charge types below.
            strChargeCode = DBStructure.clsParamVar.GetValue(_typConnection, "CHARGE_TYPE", ManageParameters.ReturnTypes.ID, typConsignment.ChargeTypeID, ManageParameters.ReturnTypes.Code)

            'If Override Subtotal then do not translate. Do not consolidate HOM or HDEL charges.
            If typConsignment.OverrideSubTotal = DBConnector.YesNoType.Yes _
                OrElse typConsignment._ChargeOverrideSubtotal = DBConnector.YesNoType.Yes _
                OrElse strChargeCode = "HOM" OrElse strChargeCode = "HDEL" Then
                typConsignment.ConsolidatedPricingFlag = DBConnector.YesNoType.No
                lstConsignment.Add(typConsignment)
                Exit Try
            End If

            ' Builds a comma-separated list of three financial status IDs for the NOT IN filters
            ' further down.
            Dim strFinStatus As String
            strFinStatus = CStr(DBStructure.clsParamVar.GetID(_typConnection, "CONSIGN_FIN_STATUS", 3))
            strFinStatus &= ", " & DBStructure.clsParamVar.GetID(_typConnection, "CONSIGN_FIN_STATUS", 5)
            strFinStatus &= ", " & DBStructure.clsParamVar.GetID(_typConnection, "CONSIGN_FIN_STATUS", 4)

            ' Candidates must share debtor, receiver name and receiver address with the input.
            ' Their manifest line must be type 2 with the candidate set to auto-delivery, or type
            ' 3 with a line status other than the excluded manifest status.
            strSQL = "SELECT TMS_Consignment.ID, TMS_Consignment.PickupDepotID FROM TMS_Consignment "
            strSQL &= " INNER JOIN TMS_ManifestLine ON TMS_ManifestLine.ConsignmentID = TMS_Consignment.ID "
            strSQL &= " LEFT JOIN Param AS P_ChargeType ON P_ChargeType.ID = TMS_Consignment.ChargeTypeID "
            strSQL &= " WHERE DebtorID = " & typConsignment.DebtorID
            strSQL &= " AND ReceiverName = " & _typConnection.dbcConnector.Str2SQL(typConsignment.ReceiverName)
            strSQL &= " AND ReceiverAddressID = " & typConsignment.ReceiverAddressID
            ' The format closes only the type 2 branch; the type 3 branch stays open until the
            ' status test on the next line closes both groups.
            strSQL &= String.Format(" AND ((TMS_Consignment.AutoDelivery = 1 AND TMS_ManifestLine.ManifestType = {0}) OR (TMS_ManifestLine.ManifestType = {1} " _
                                    , 2, 3)
            strSQL &= " AND TMS_ManifestLine.LineStatusID <> " & DBStructure.clsParamVar.GetID(_typConnection, "MANIFEST_STATUS", 10) & "))"
            ' The subquery is left open and closed by whichever branch below matches this
            ' consignment's own delivery mode. Only manifests where it appears as type 2 (auto
            ' delivery) or as a non-excluded type 3 line are searched.
            strSQL &= " AND TMS_ManifestLine.ManifestID IN (SELECT ManifestID FROM TMS_ManifestLine WHERE ConsignmentID = " & typConsignment.ID

            If typConsignment.AutoDelivery = DBConnector.YesNoType.Yes Then
                strSQL &= " AND TMS_ManifestLine.ManifestType = " & 2 & ")"
            Else
                strSQL &= " AND TMS_ManifestLine.ManifestType = " & 3
                strSQL &= " AND TMS_ManifestLine.LineStatusID <> " & DBStructure.clsParamVar.GetID(_typConnection, "MANIFEST_STATUS", 10) & ")"
            End If
            ' Drops the consignment itself and any with an overridden subtotal, matching the early
            ' exit above.
            strSQL &= " AND TMS_Consignment.ID <> " & typConsignment.ID
            strSQL &= " AND TMS_Consignment.OverrideSubTotal = 0 "

            ' An unconsolidated consignment only gathers others outside the three financial
            ' statuses. One already consolidated also picks up others flagged as consolidated,
            ' whatever their status.
            If typConsignment.ConsolidatedPricingFlag = DBConnector.YesNoType.No Then
                strSQL &= " AND TMS_Consignment.FinancialStatusID NOT IN (" & strFinStatus & ")"
            Else
                strSQL &= " AND (TMS_Consignment.ConsolidatedPricingFlag  = 1 OR TMS_Consignment.FinancialStatusID NOT IN (" & strFinStatus & "))"
            End If
            strSQL &= " AND ISNULL(P_ChargeType.Code, '') NOT IN('HDEL','HOM') "
            ' Ordering by depot means the second pass below adds the extra per-depot entries in
            ' ascending depot order.
            strSQL &= " ORDER BY PickupDepotID "

            dsConsignments = _typConnection.dbcConnector.GetDataSet(strSQL)

            ' Error reports and leaves the list empty. False means matches were found. Any other
            ' result (no rows) prices the consignment on its own.
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsConsignments)
                Case DBConnector.TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' Emptied before the clone is taken; the candidates loaded below are added to
                    ' the clone's member collection.
                    typConsignment.ConsolidatedConsignments.Clear()


                    typConsignmentConsolidated = typConsignment.Clone

                    lstConsignmentLine.AddRange(typConsignment.ConsignmentLines.Select(Function(l) CType(l, DBStructure.cls_TMS_ConsignmentLine)).ToList)


                    ' Override charge lines always stay as separate entries, and the rest are
                    ' merged by charge ID. For example, non-override lines of charge 7 totalling
                    ' 10 and 5 leave one charge 7 entry of 15, while an override line of charge 7
                    ' stays separate.
                    For Each CXL As DBStructure.cls_TMS_ConsignmentExtraCharges In typConsignment.ExtraChargeLines
                        If CXL.Override = DBConnector.YesNoType.Yes Then
                            lstConsignmentExtraCharges.Add(CXL)
                        Else
                            If dctExtraCharges.ContainsKey(CXL.ChargeID) Then
                                dctExtraCharges(CXL.ChargeID).Total += CXL.Total
                            Else
                                lstConsignmentExtraCharges.Add(CXL)
                                dctExtraCharges.Add(CXL.ChargeID, CXL)
                            End If

                        End If
                    Next

                    For Each drRow As DataRow In dsConsignments.Tables(0).Rows
                        ' Each candidate is reloaded with its original lines and extra charges and
                        ' flagged as consolidated before joining the combined lists.
                        typNewConsignment = DBStructure.clsConsignment.GetConsignment(drRow("ID"), _typConnection, False)
                        typNewConsignment.ConsolidatedPricingFlag = DBConnector.YesNoType.Yes
                        DBStructure.clsConsignmentLine.GetConsignmentLines(typNewConsignment, _typConnection, DBStructure.clsConsignmentLine.EnumConsignmentLineTable.Original, False)
                        DBStructure.clsConsignmentExtraCharge.GetConsignmentExtraCharges(typNewConsignment, _typConnection, DBStructure.clsConsignmentExtraCharge.EnumConsignmentExtraChargesTable.Original, False)
                        typConsignmentConsolidated.ConsolidatedConsignments.Add(typNewConsignment)
                        lstConsignmentLine.AddRange(typNewConsignment.ConsignmentLines.Select(Function(l) CType(l, DBStructure.cls_TMS_ConsignmentLine)).ToList)

                        ' Same merge as for the input, sharing the dictionary, so a charge ID seen
                        ' on any earlier member absorbs this line's total.
                        For Each CXL As DBStructure.cls_TMS_ConsignmentExtraCharges In typNewConsignment.ExtraChargeLines
                            If CXL.Override = DBConnector.YesNoType.Yes Then
                                lstConsignmentExtraCharges.Add(CXL)
                            Else
                                If dctExtraCharges.ContainsKey(CXL.ChargeID) Then
                                    dctExtraCharges(CXL.ChargeID).Total += CXL.Total
                                Else
                                    lstConsignmentExtraCharges.Add(CXL)
                                    dctExtraCharges.Add(CXL.ChargeID, CXL)
                                End If

                            End If
                        Next

                    Next

                    ' The first result entry is the input's clone, with totals summed over every
                    ' member's lines. For example, lines costing 40 and 60 with actual weights 100
                    ' and 250 give SubTotal 100 and TotalWeight 350.
                    With typConsignmentConsolidated
                        .ConsignmentLines = lstConsignmentLine.ToArray 'Need To Match Breakable
                        .ExtraChargeLines = lstConsignmentExtraCharges.ToArray
                        .ConsolidatedPricingFlag = DBConnector.YesNoType.Yes
                        .SubTotal = lstConsignmentLine.Sum(Function(l) l.CostPrice)
                        .TotalWeight = lstConsignmentLine.Sum(Function(l) l.ActualWeight)
                        .TotalItems = lstConsignmentLine.Sum(Function(l) l.Items)
                        .ConsolidatedPricingFlag = DBConnector.YesNoType.Yes


                        ' The input takes the clone's member collection and is appended to it, so
                        ' the group lists every candidate followed by the input. Its depot is
                        ' recorded so the next pass skips that depot.
                        typConsignment.ConsolidatedConsignments = typConsignmentConsolidated.ConsolidatedConsignments
                        typConsignment.ConsolidatedConsignments.Add(typConsignment)
                        typConsignment.ConsolidatedPricingFlag = DBConnector.YesNoType.Yes
                        lstLonglPickupDepot.Add(typConsignment.PickupDepotID)
                        lstConsignment.Add(typConsignmentConsolidated)
                    End With

                    ' Adds one entry per pickup depot not yet covered, cloned from the first
                    ' member at that depot. With the input at depot 1 and candidates at depots 1,
                    ' 2, 2 and 3, the result holds entries for depots 1, 2 and 3, each with the
                    ' same combined lines and totals.
                    For Each drRow As DataRow In dsConsignments.Tables(0).Rows
                        If lstLonglPickupDepot.Contains(CLng(drRow("PickupDepotID"))) Then
                            Continue For
                        Else
                            For Each typCon As DBStructure.cls_TMS_Consignment In typConsignment.ConsolidatedConsignments
                                If typCon.PickupDepotID = drRow("PickupDepotID") Then

                                    Dim lstNewConsignmentLine As New List(Of DBStructure.cls_TMS_ConsignmentLine)
                                    Dim lstNewConsignmentExtraCharges As New List(Of DBStructure.cls_TMS_ConsignmentExtraCharges)

                                    ' Each per-depot entry gets its own lists, but the line and
                                    ' charge objects inside them are shared by every entry.
                                    lstNewConsignmentLine = lstConsignmentLine.Select(Function(l) CType(l, DBStructure.cls_TMS_ConsignmentLine)).ToList
                                    lstNewConsignmentExtraCharges = lstConsignmentExtraCharges.Select(Function(l) CType(l, DBStructure.cls_TMS_ConsignmentExtraCharges)).ToList

                                    typConsignmentConsolidated = typCon.Clone

                                    With typConsignmentConsolidated
                                        .ConsignmentLines = lstNewConsignmentLine.ToArray 'Need To Match Breakable
                                        .ExtraChargeLines = lstNewConsignmentExtraCharges.ToArray
                                        .ConsolidatedPricingFlag = DBConnector.YesNoType.Yes
                                        .SubTotal = lstConsignmentLine.Sum(Function(l) l.CostPrice)
                                        .TotalWeight = lstConsignmentLine.Sum(Function(l) l.ActualWeight)
                                        .TotalItems = lstConsignmentLine.Sum(Function(l) l.Items)
                                        .ConsolidatedPricingFlag = DBConnector.YesNoType.Yes
                                        ' Every entry points at the input consignment's member
                                        ' collection.
                                        .ConsolidatedConsignments = typConsignment.ConsolidatedConsignments
                                        lstConsignment.Add(typConsignmentConsolidated)
                                        lstLonglPickupDepot.Add(typConsignmentConsolidated.PickupDepotID)
                                    End With
                                    ' Only the first member at this depot is used, and the
                                    ' recorded depot makes later rows for it skip.
                                    Exit For
                                End If
                            Next
                        End If

                    Next

                Case Else
                    ' No candidates were found, so the consignment is priced alone and any earlier
                    ' consolidated flag is cleared.
                    typConsignment.ConsolidatedPricingFlag = DBConnector.YesNoType.No
                    lstConsignment.Add(typConsignment)
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstConsignment
    End Function

    ''' <summary>
    ''' When the client preference to show declared values is on, marks the consignment and picks
    ''' declared or actual dimensions for each line. The consignment's actual-dimensions flag is set
    ''' if any line uses actuals. When the preference is off, nothing is changed.
    ''' </summary>
    Private Sub DecideToUseDeclaredOrActual(ByVal typConsignment As DBStructure.cls_TMS_Consignment)
        Try
            ' -1 means the preference has not been read yet, so it is fetched once and kept in the
            ' field for later calls.
            If _lShowDeclaredValues = -1 Then
                _lShowDeclaredValues = DBStructure.clsClientPreferences.GetClientPrefDefaultID("SHOW_DECLARED_VALUES", _typConnection)
            End If

            If _lShowDeclaredValues <> DBStructure.clsYesNoVar.Yes(_typConnection) Then Exit Sub
            typConsignment._ShowingDeclaredValues = True
            ' Reset first, so the flag ends as Yes only if some line below switches to actuals.
            typConsignment.UsingActualDimensionsFlag = DBConnector.YesNoType.No
            For Each typLine In typConsignment.ConsignmentLines
                ' Always-use-actual applies only to lines with declared items or pallets; a line
                ' with neither falls through to the declared or variance branches.
                If typConsignment.AlwaysUseActualDimensionsFlag = DBConnector.YesNoType.Yes And (typLine.DeclaredItems <> 0 Or typLine.DeclaredPallets <> 0) Then
                    typLine._CalculateUsingDeclared = False
                    typLine.CalculatedUsingActuals = DBConnector.YesNoType.Yes
                    typConsignment.UsingActualDimensionsFlag = DBConnector.YesNoType.Yes
                    Continue For
                ElseIf typConsignment.AlwaysUseDeclaredDimensionsFlag <> DBConnector.YesNoType.No Then
                    typLine._CalculateUsingDeclared = True
                    typLine.CalculatedUsingActuals = DBConnector.YesNoType.No
                    Continue For
                Else
                    ' Starts from declared and lets each dimension check switch the line to
                    ' actuals. The checks only clear the flag, so one dimension out of tolerance
                    ' is enough and their order does not matter.
                    typLine._CalculateUsingDeclared = True
                    typLine.CalculatedUsingActuals = DBConnector.YesNoType.No
                    CheckActualExceedsDeclared(typLine.DeclaredCubic, typLine.Cubic, DBStructure.eFreightdimensionType.Cubic, typLine)
                    CheckActualExceedsDeclared(typLine.DeclaredItems, typLine.Items, DBStructure.eFreightdimensionType.Items, typLine)
                    CheckActualExceedsDeclared(typLine.DeclaredPallets, typLine.Pallets, DBStructure.eFreightdimensionType.Pallets, typLine)
                    CheckActualExceedsDeclared(typLine.DeclaredWeight, typLine.Weight, DBStructure.eFreightdimensionType.Weight, typLine)
                    CheckActualExceedsDeclared(typLine.DeclaredHeight, typLine.Height, DBStructure.eFreightdimensionType.Height, typLine)
                    CheckActualExceedsDeclared(typLine.DeclaredLength, typLine.Length, DBStructure.eFreightdimensionType.Length, typLine)
                    CheckActualExceedsDeclared(typLine.DeclaredWidth, typLine.Width, DBStructure.eFreightdimensionType.Width, typLine)

                    If Not typLine._CalculateUsingDeclared Then
                        typLine.CalculatedUsingActuals = DBConnector.YesNoType.Yes
                        typConsignment.UsingActualDimensionsFlag = DBConnector.YesNoType.Yes
                    End If

                    Continue For
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the line's declared flag when the actual value is positive with nothing declared, or
    ''' when it exceeds the declared value by more than the percentage allowed for this dimension
    ''' type. It never sets the flag back, and the caller reads the flag afterwards. For example,
    ''' declared 10 and actual 12 give a 20 percent excess, which switches to actuals when the
    ''' allowance is 10.
    ''' </summary>
    Private Sub CheckActualExceedsDeclared(ByVal decDeclared As Decimal, ByVal decActual As Decimal, ByVal eFieldType As DBStructure.eFreightdimensionType, ByVal typLine As DBStructure.cls_TMS_ConsignmentLine)
        Try
            Dim decOffBy As Decimal
            decOffBy = decActual - decDeclared
            ' Tested before the percentage, so a positive actual against a zero declaration never
            ' reaches the division.
            If decActual > 0 AndAlso decDeclared = 0 Then
                typLine._CalculateUsingDeclared = False
            ElseIf decOffBy <> 0 AndAlso ((decOffBy / decDeclared) * 100) > DBStructure.clsParamVar.GetNumericValue(_typConnection, "FREIGHT_DIMENSION_ALLOWED_VARIANCE", ManageParameters.ReturnTypes.Code, DBStructure.clsParamVar.GetID(_typConnection, "FREIGHT_DIMENSION_TYPE", eFieldType), ManageParameters.ReturnTypes.NumField1) Then
                typLine._CalculateUsingDeclared = False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
End Namespace
