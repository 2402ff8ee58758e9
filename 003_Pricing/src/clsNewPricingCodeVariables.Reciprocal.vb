' Supports pricing searches that try a route in reverse by swapping charge zone, delivery zones,
' areas and depots. ReciprocalSearch calls the GetReciprocal* helpers, which share the
' ReciprocalDetailsSet flag, to decide which dimensions can be reversed. It writes the swapped IDs
' into a clone of the search, runs SearchPricingValues on the clone and copies the found values
' back. ReciprocalChargeZoneID and the Using* flags persist between calls, so InitReciprocal
' clears them and ResetReciprocalToNormal writes the original IDs back. Around this, the
' SetPricingTableSearchSetting overloads save, change and restore per-table search settings,
' AssignValuesToPricingCode fills table values from a sales order, and two functions build SQL
' text.
Imports System.Math
Imports DBStructure
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports ManageParameters
Imports DBConnector
Imports System.ComponentModel

Namespace Pricing
Partial Public Class clsNewPricingCodeVariables
    '----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    'This is ID values for the area, delivery zone and charge zone which is going to be in the Pricing header search.
    '----------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
    'reciprocal pricing variables start

    Public Function SetPricingTableSearchSetting(ByVal SearchSetting As clsPricingEffectiveDate.EnumSearchSettings) As clsPricingEffectiveDate.EnumSearchSettings()
        ' Snapshot of the settings as they were before this call, with thirteen slots (indexes 0
        ' to 12), one per pricing table line.
        Dim atmpSearchSetting(12) As clsPricingEffectiveDate.EnumSearchSettings
        Try

            ' The copy is taken before any edits, so the returned array is the prior state and can
            ' be passed to the array overload to restore it.
            TableSearchSettings.CopyTo(atmpSearchSetting, 0)
            For Each typCodeTable As clsPricingTable In lstCodeTables
                Select Case typCodeTable.TableTypeEnum
                    Case enumPricingTableType.CalculationMethod
                        TableSearchSettings(typCodeTable.PricingTableLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch
                    Case enumPricingTableType.FlatOrCumulative
                        TableSearchSettings(typCodeTable.PricingTableLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch
                    Case enumPricingTableType.ReciprocalPricing
                        TableSearchSettings(typCodeTable.PricingTableLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch
                    Case enumPricingTableType.ValueAddingType
                        TableSearchSettings(typCodeTable.PricingTableLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch
                    Case Else
                        ' Other tables get SearchSetting only when their table type ID is above
                        ' zero; a table with ID 0 is omitted.
                        If typCodeTable.TableTypeID > 0 Then
                            TableSearchSettings(typCodeTable.PricingTableLineNumber - 1) = SearchSetting
                        Else
                            TableSearchSettings(typCodeTable.PricingTableLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch
                        End If
                End Select
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Returns the earlier settings, not the new ones. If an exception occurs partway through
        ' the loop, TableSearchSettings is left partly updated while the returned snapshot still
        ' holds the earlier state.
        Return atmpSearchSetting

    End Function
    Public Function SetPricingTableSearchSetting(ByVal AllSearchSettings() As clsPricingEffectiveDate.EnumSearchSettings) As Boolean
        Dim bOK As Boolean = False
        Try
            ' Overwrites from index 0. The result is False when the copy throws, for example on a
            ' null array or one longer than TableSearchSettings.
            AllSearchSettings.CopyTo(TableSearchSettings, 0)
            bOK = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bOK = False
        End Try

        Return bOK
    End Function
    Public Function SetPricingTableSearchSetting(ByVal TableTypeEnum As enumPricingTableType, ByVal SearchSetting As clsPricingEffectiveDate.EnumSearchSettings) As Boolean
        Dim bOK As Boolean = False
        Try

            ' Every table of the given type gets the setting. The result is True only when at
            ' least one table matched, and False when the code has no table of that type.
            For Each typCodeTable As clsPricingTable In lstCodeTables
                If typCodeTable.TableTypeEnum = TableTypeEnum Then
                    TableSearchSettings(typCodeTable.PricingTableLineNumber - 1) = SearchSetting
                    bOK = True
                End If
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bOK
    End Function
    ''' <summary>
    ''' Finds the charge zone for the reverse route, caches it in the Reciprocal* fields and sets
    ''' ReciprocalDetailsSet to whether one exists. When Me(ChargeZone) is false, nothing changes
    ''' and the current ReciprocalChargeZoneID is returned.
    ''' </summary>
    Public Function GetReciprocalChargeZone() As Long
        Try
            If Me(enumPricingTableType.ChargeZone) Then
                Dim typChargeZone As New cls_ChargeZone()
                ' A non-zero ID means an earlier call already found the reciprocal zone, so the
                ' lookups are skipped until InitReciprocal resets it to 0.
                If ReciprocalChargeZoneID = 0 Then
                    Dim typSearchChargeZone As cls_ChargeZone
                    typSearchChargeZone = clsTransportPricing_ChargeZone_Cache.GetChargeZone(OriginalChargeZoneID, _typConnection)
                    ' The area lookup is tried only when the original charge zone is defined by
                    ' both delivery zones and both areas are known. Receiver and sender are passed
                    ' in swapped order to get the reverse route.
                    If ((typSearchChargeZone.FromDeliveryZoneID > 0) And (typSearchChargeZone.ToDeliveryZoneID > 0)) And (SenderAreaID > 0) And (ReceiverAreaID > 0) Then
                        typChargeZone = clsTransportPricing_ChargeZone_Cache.GetChargeZoneByArea(ReceiverAreaID, SenderAreaID, DebtorID, _typConnection)
                        ReciprocalChargeZoneID = typChargeZone.ID
                        ReciprocalChargeZoneCode = typChargeZone.Code
                        ReciprocalChargeZoneDesc = typChargeZone.Description
                    End If
                    ' Falls back to depots when the area lookup found nothing or was not tried,
                    ' and the depots differ. A trip from a depot to itself has no reverse.
                    If typChargeZone.ID = 0 And (OriginalFromDepotID <> OriginalToDepotID) Then
                        If ((typSearchChargeZone.FromDepotID > 0) And (typSearchChargeZone.ToDepotID > 0)) And (OriginalFromDepotID > 0) And (OriginalToDepotID > 0) Then
                            typChargeZone = clsTransportPricing_ChargeZone_Cache.GetChargeZoneByDepot(OriginalToDepotID, OriginalFromDepotID, _typConnection)
                            ReciprocalChargeZoneID = typChargeZone.ID
                            ReciprocalChargeZoneCode = typChargeZone.Code
                            ReciprocalChargeZoneDesc = typChargeZone.Description
                        End If
                    End If
                End If
                ' Also true when the ID was cached by an earlier call.
                ReciprocalDetailsSet = ReciprocalChargeZoneID > 0
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return ReciprocalChargeZoneID
    End Function
    ''' <summary>
    ''' Sets ReciprocalDetailsSet to True only when both delivery zones are known and differ. For
    ''' example, zones 4 and 7 give True, while 4 and 4, or 0 and 7, give False. When the two zone
    ''' tables aren't both in use, the flag keeps whatever the previous step set.
    ''' </summary>
    Private Sub GetReciprocalDeliveryZones()
        Try
            If (Me(enumPricingTableType.FromZone)) And (Me(enumPricingTableType.ToZone)) Then
                If (OriginalFromDelZoneID > 0) And (OriginalToDelZoneID > 0) Then
                    ReciprocalDetailsSet = (OriginalFromDelZoneID <> OriginalToDelZoneID)
                Else
                    ReciprocalDetailsSet = False
                End If

            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub
    ''' <summary>
    ''' Same rule for areas: True only for two known, different area IDs. Otherwise False, or
    ''' unchanged when the area tables aren't both in use.
    ''' </summary>
    Private Sub GetReciprocalAreas()
        Try

            If (Me(enumPricingTableType.SenderArea)) And (Me(enumPricingTableType.ReceiverArea)) Then
                If (OriginalFromAreaID > 0) And (OriginalToAreaID > 0) Then
                    ReciprocalDetailsSet = OriginalFromAreaID <> OriginalToAreaID
                Else
                    ReciprocalDetailsSet = False
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)


        End Try
    End Sub
    ''' <summary>
    ''' Same rule for depots, checked last by ReciprocalSearch. Depot IDs of 0 or equal depots leave
    ''' nothing to reverse.
    ''' </summary>
    Private Sub GetReciprocalDepots()
        Try
            If (Me(enumPricingTableType.FromDepot)) And (Me(enumPricingTableType.ToDepot)) Then
                If (OriginalFromDepotID > 0) And (OriginalToDepotID > 0) Then
                    ReciprocalDetailsSet = (OriginalFromDepotID <> OriginalToDepotID)
                Else
                    ReciprocalDetailsSet = False
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)


        End Try
    End Sub
    ''' <summary>
    ''' Undoes the table-ID swaps that ReciprocalSearch leaves behind, writing the originals into
    ''' both the code's table IDs and typPricingSearch.
    ''' </summary>
    Private Sub ResetReciprocalToNormal(ByRef typPricingSearch As cls_PricingSearch)
        Try
            ' This runs when the last reciprocal check succeeded or any dimension has been
            ' swapped since InitReciprocal. When it runs, all four dimensions are written back from
            ' the original IDs.
            If ReciprocalDetailsSet Or UsingReciprocalChargeZone Or UsingReciprocalDeliveryZones Or UsingReciprocalAreas Or UsingReciprocalDepots Then
                SetPricingTableID(enumPricingTableType.ChargeZone, OriginalChargeZoneID)
                AssignToPricingSearch(typPricingSearch, enumPricingTableType.ChargeZone)

                SetPricingTableID(enumPricingTableType.FromZone, OriginalFromDelZoneID)
                SetPricingTableID(enumPricingTableType.ToZone, OriginalToDelZoneID)
                AssignToPricingSearch(typPricingSearch, enumPricingTableType.FromZone)
                AssignToPricingSearch(typPricingSearch, enumPricingTableType.ToZone)

                SetPricingTableID(enumPricingTableType.SenderArea, OriginalFromAreaID)
                SetPricingTableID(enumPricingTableType.ReceiverArea, OriginalToAreaID)
                AssignToPricingSearch(typPricingSearch, enumPricingTableType.SenderArea)
                AssignToPricingSearch(typPricingSearch, enumPricingTableType.ReceiverArea)

                SetPricingTableID(enumPricingTableType.FromDepot, OriginalFromDepotID)
                SetPricingTableID(enumPricingTableType.ToDepot, OriginalToDepotID)
                AssignToPricingSearch(typPricingSearch, enumPricingTableType.FromDepot)
                AssignToPricingSearch(typPricingSearch, enumPricingTableType.ToDepot)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub
    ''' <summary>
    ''' Runs a second search with every reversible dimension swapped. It returns that search's
    ''' result, or False when nothing could be reversed.
    ''' </summary>
    Private Function ReciprocalSearch(ByRef typPricingSearch As cls_PricingSearch, Optional bIncludeCalcMethod As Boolean = False) As TrueFalseErrorType
        Dim eResult As TrueFalseErrorType = TrueFalseErrorType.False
        Try
            Dim typReciprocalSearch As cls_PricingSearch
            ' The swaps go into a clone so the caller's search keeps its original criteria; only
            ' found values are copied back.
            typReciprocalSearch = typPricingSearch.Clone
            ' ReciprocalDetailsSet is overwritten by each dimension's check, so this local records
            ' whether any dimension was swapped at all.
            Dim bReciprocalDetailsSet As Boolean
            If Me(enumPricingTableType.ChargeZone) Then
                GetReciprocalChargeZone()
                If ReciprocalDetailsSet Then
                    SetPricingTableID(enumPricingTableType.ChargeZone, ReciprocalChargeZoneID)
                    AssignToPricingSearch(typReciprocalSearch, enumPricingTableType.ChargeZone)
                    ' The Using* flags stay set after return. AssignPricingTableValues reads
                    ' UsingReciprocalChargeZone, and ResetReciprocalToNormal checks all of them.
                    UsingReciprocalChargeZone = True
                    bReciprocalDetailsSet = True
                End If
            End If

            If (Me(enumPricingTableType.FromZone)) And (Me(enumPricingTableType.ToZone)) Then
                GetReciprocalDeliveryZones()
                If ReciprocalDetailsSet Then
                    'swap zones
                    SetPricingTableID(enumPricingTableType.FromZone, OriginalToDelZoneID)
                    ' SetPricingTableID changes the code's own table IDs, not only the clone's.
                    ' They stay swapped until ResetReciprocalToNormal runs.
                    SetPricingTableID(enumPricingTableType.ToZone, OriginalFromDelZoneID)
                    AssignToPricingSearch(typReciprocalSearch, enumPricingTableType.FromZone)
                    AssignToPricingSearch(typReciprocalSearch, enumPricingTableType.ToZone)
                    UsingReciprocalDeliveryZones = True
                    bReciprocalDetailsSet = True
                End If
            End If

            If (Me(enumPricingTableType.ReceiverArea)) And (Me(enumPricingTableType.SenderArea)) Then
                GetReciprocalAreas()
                If ReciprocalDetailsSet Then
                    'swap areas
                    SetPricingTableID(enumPricingTableType.SenderArea, OriginalToAreaID)
                    SetPricingTableID(enumPricingTableType.ReceiverArea, OriginalFromAreaID)
                    AssignToPricingSearch(typReciprocalSearch, enumPricingTableType.SenderArea)
                    AssignToPricingSearch(typReciprocalSearch, enumPricingTableType.ReceiverArea)
                    UsingReciprocalAreas = True
                    bReciprocalDetailsSet = True
                End If
            End If

            If Me(enumPricingTableType.FromDepot) And Me(enumPricingTableType.ToDepot) And (eResult <> TrueFalseErrorType.True) Then
                GetReciprocalDepots()
                If ReciprocalDetailsSet Then
                    'swap depots
                    SetPricingTableID(enumPricingTableType.FromDepot, OriginalToDepotID)
                    SetPricingTableID(enumPricingTableType.ToDepot, OriginalFromDepotID)
                    AssignToPricingSearch(typReciprocalSearch, enumPricingTableType.FromDepot)
                    AssignToPricingSearch(typReciprocalSearch, enumPricingTableType.ToDepot)
                    UsingReciprocalDepots = True
                    bReciprocalDetailsSet = True
                End If
            End If

            If bReciprocalDetailsSet Then
                ' _bInRecursiveSearch is True only around the nested SearchPricingValues call on
                ' the reversed search.
                _bInRecursiveSearch = True
                eResult = SearchPricingValues(typReciprocalSearch, False, True, bIncludeCalcMethod)
                _bInRecursiveSearch = False
                ' Found values are copied back whether or not the reversed search found a price.
                typPricingSearch.CopyFoundValues(typReciprocalSearch, _typConnection)

            Else
                ' No dimension could be reversed, so no search runs.
                eResult = TrueFalseErrorType.False
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return eResult

    End Function

    ''' <summary>
    ''' Clears the cached reciprocal charge zone ID, so GetReciprocalChargeZone looks it up again.
    ''' It also clears the Using* flags, so a later ResetReciprocalToNormal is driven only by swaps
    ''' made after this call.
    ''' </summary>
    Public Sub InitReciprocal()
        Try
            ReciprocalDetailsSet = False
            ReciprocalChargeZoneID = 0
            UsingReciprocalAreas = False
            UsingReciprocalChargeZone = False
            UsingReciprocalDeliveryZones = False
            UsingReciprocalDepots = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub
    ''' <summary>
    ''' Fills _dicAllTableValues from the sales order, one entry per table type already present as a
    ''' key. Types with no case below keep their existing values.
    ''' </summary>
    Private Sub AssignPricingTableValues(ByVal typSalesOrder As cls_SalesOrder, Optional ByVal lOrderLineIndex As Long = 0)
        Try
            ' ToList snapshots the keys so that writing values inside the loop doesn't disturb the
            ' enumeration.
            For Each eTableType As enumPricingTableType In _dicAllTableValues.Keys.ToList
                Select Case eTableType
                    Case enumPricingTableType.Debtor
                        _dicAllTableValues(eTableType) = typSalesOrder.CustomerID
                        ' Besides the customer itself, the customer's parent is assigned through
                        ' AssignParentTableValue.
                        AssignParentTableValue(eTableType, typSalesOrder.Customer.ParentID)
                    Case enumPricingTableType.FromZone
                        ' Zones, product, principal and charge type are set to 0 here, because
                        ' this fill uses only order-level values.
                        _dicAllTableValues(eTableType) = 0
                    Case enumPricingTableType.ToZone
                        _dicAllTableValues(eTableType) = 0
                    Case enumPricingTableType.ChargeZone
                        ' Uses the reversed charge zone once ReciprocalSearch has swapped it,
                        ' otherwise the order's own zone.
                        If UsingReciprocalChargeZone Then
                            _dicAllTableValues(eTableType) = ReciprocalChargeZoneID
                        Else
                            _dicAllTableValues(eTableType) = typSalesOrder.ChargeZoneID
                        End If

                    Case enumPricingTableType.Product
                        _dicAllTableValues(eTableType) = 0
                    Case enumPricingTableType.Receiver
                        _dicAllTableValues(eTableType) = typSalesOrder.DestinationID
                    Case enumPricingTableType.Principal
                        _dicAllTableValues(eTableType) = 0
                    Case enumPricingTableType.TransportMode
                        _dicAllTableValues(eTableType) = typSalesOrder.TransportModeID
                    Case enumPricingTableType.TransportContractor
                        _dicAllTableValues(eTableType) = typSalesOrder.SubcontractorID
                    Case enumPricingTableType.SubContractorZone
                        _dicAllTableValues(eTableType) = typSalesOrder._SubcontractorZoneID
                    Case enumPricingTableType.Warehouse
                        _dicAllTableValues(eTableType) = typSalesOrder.WarehouseID
                    Case enumPricingTableType.ChargeType
                        _dicAllTableValues(eTableType) = 0
                End Select
                ' Feedback criteria are reset for every key, including those no case matched.
                Me.ResetFeedbackCriteria(eTableType)
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub
    ''' <summary>
    ''' Fills the table values, then resets a fresh search dated on the order date with the time
    ''' dropped. On an exception, the new search is still returned, possibly unfilled.
    ''' </summary>
    Public Function AssignValuesToPricingCode(ByVal typSalesOrder As cls_SalesOrder, Optional ByVal lOrderLineIndex As Long = 0) As cls_PricingSearch
        Dim typResult As New cls_PricingSearch
        Try
            AssignPricingTableValues(typSalesOrder, lOrderLineIndex)
            Me.ResetPricingSearch(typResult, typSalesOrder.OrderDate.Date)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return typResult
    End Function

    ''' <summary>
    ''' Builds a WHERE clause selecting pricing headers of the same main pricing type that have an
    ''' active effective date on or before the search date. The clause refers to [PricingHeader] and
    ''' PCODE, so the query it is appended to must name those tables.
    ''' </summary>
    Private Function GetSQL_ExtraChargeHeaders(ByVal typSearch As cls_PricingSearch, _
                                                          Optional ByVal eReciprocalType As eReciprocalTypes = eReciprocalTypes.FixedByConsignment, _
                                                            Optional ByVal bDoNotMatchThisPricingCode As Boolean = True) As String
        Dim sResult As String = ""
        Try
            sResult = " WHERE "
            If sResult = " WHERE " Then
                sResult &= ""
            Else
                sResult &= " AND " & vbCrLf
            End If
            If bDoNotMatchThisPricingCode Then
                ' Excludes headers of the current pricing code. The trailing AND joins the next
                ' condition.
                sResult &= " [PricingCodeID] <> " & prmPricingCode.ID & vbCrLf
                sResult &= " AND "
            End If
            sResult &= " EXISTS (SELECT ID FROM PricingEffectiveDate PED " & vbCrLf
            sResult &= "             WHERE PED.PricingHeaderID = [PricingHeader].ID " & vbCrLf
            sResult &= "             AND PED.Active = 1 " & vbCrLf
            ' DATEDIFF counts whole days from the effective date to the search date, so a value of
            ' 0 or more means the effective date is on or before the search date. For example, an
            ' effective date on day 1 and a search on day 3 gives 2, which matches.
            sResult &= "             AND DATEDIFF(d,PED.EffectiveDate, " & _typConnection.dbcConnector.Date2SQL(typSearch.SearchDate) & " )>=0 )" & vbCrLf
            ' TextField3 is compared with the numeric value of _eMainPricingType, quoted as a
            ' string by Str2SQL.
            sResult &= " AND PCODE.TextField3 = " & _typConnection.dbcConnector.Str2SQL(Val(_eMainPricingType)) & vbCrLf

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sResult
    End Function
    ''' <summary>
    ''' Builds one SELECT per code table joined by UNION ALL. Each returns the table line number,
    ''' the PRICING_TABLE param the pricing code points to, its feature flags, and how many of this
    ''' code's headers leave that table blank. The result is empty when there are no code tables or
    ''' on error.
    ''' </summary>
    Public Function GetSQL_PricingTables() As String
        Dim sSQL As String = ""
        Try

            Dim ParamFieldID As Integer

            For Each typCodeTable As clsPricingTable In lstCodeTables
                If sSQL <> "" Then
                    sSQL += vbCrLf & " UNION ALL " & vbCrLf
                End If
                'if tablenumber > 9 then tablenumber = tablenumber + 1
                If typCodeTable.PricingTableLineNumber > 9 Then
                    ParamFieldID = typCodeTable.PricingTableLineNumber + 1
                Else
                    ParamFieldID = typCodeTable.PricingTableLineNumber
                End If
                sSQL += " SELECT " & vbCrLf
                sSQL += typCodeTable.PricingTableLineNumber & " AS TableNumber " & vbCrLf
                sSQL += " ,PTABLE.ID AS PricingTableID " & vbCrLf
                sSQL += " ,PTABLE.Code AS TableCode " & vbCrLf
                sSQL += " ,PTABLE.Description AS TableDesc " & vbCrLf
                ' Both flags default to 0 when the code has no feature row for this table.
                sSQL += " ,ISNULL(PFEATURE.Flagfield1,0) AS AllowBlanks " & vbCrLf
                sSQL += " ,ISNULL(PFEATURE.Flagfield2,0) AS HideInactive " & vbCrLf
                ' Counts this code's headers whose PricingTableID_n column is 0, where n is the
                ' table line number.
                sSQL += " ,(SELECT COUNT(*) AS CountBlanks FROM PricingHeader WHERE PricingCodeID = " & prmPricingCode.ID & " AND PricingTableID_" & typCodeTable.PricingTableLineNumber & " = 0) AS BlankCount" & vbCrLf
                sSQL += " FROM Param P " & vbCrLf
                'FROM PRICING CODE
                sSQL += " LEFT JOIN Param PTABLE ON PTABLE.ID = P.Numfield" & ParamFieldID & " AND PTABLE.Param = 'PRICING_TABLE' " & vbCrLf
                sSQL += " LEFT JOIN Param PFEATURE ON PFEATURE.Param = 'PRICING_CODE_TABLE_FEATURES' AND PFEATURE.Numfield1 = P.ID AND PFEATURE.Numfield2 = PTABLE.ID " & vbCrLf
                sSQL += " WHERE " & vbCrLf
                ' PTABLE.ID IS NOT NULL drops the row when the Numfield points to no PRICING_TABLE
                ' param, so such a table produces no row.
                sSQL += " P.Param = 'Pricing_Code' AND PTABLE.ID IS NOT NULL AND P.ID = " & prmPricingCode.ID & vbCrLf
                sSQL += "" & vbCrLf
                sSQL += "" & vbCrLf
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Any partly built SQL is discarded on error.
            sSQL = String.Empty
        End Try
        Return sSQL
    End Function
End Class
End Namespace
