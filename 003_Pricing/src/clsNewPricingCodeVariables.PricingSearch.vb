' Looks up pricing records for a search object and reports on what was found. GetPricingHeaders
' builds one SQL query over PricingHeader's twelve table-type and table-ID slot pairs and returns
' each distinct pricing code that matches a main criterion and, for debtors and principals, the
' related party. SearchPricingValues finds an effective-date record, narrows it by quantity break,
' may retry as a reciprocal search, and then repeats the search for parent table values by calling
' itself; each successful search is kept in LastPricingSearch. GetFeedBackEnum and GetFeedBack
' read that stored header to report which setting a given table type took, and
' ForceAttemptReciprocalSearch and SearchPricingValues use that report to decide whether a
' reciprocal result counts. _bInRecursiveSearch must be clear at the top level, because it turns
' off both the parent-value pass and the forced reciprocal check.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports DBStructure
Imports DBStructure.clsParam
Imports DBStructure.clsConnectionVars
Imports DBStructure.clsParamVar
Imports ManageParameters

Namespace Pricing
Partial Public Class clsNewPricingCodeVariables

#Region "Variables"

#End Region

#Region "Pricing search"


    ''' <summary>
    ''' Returns one entry per distinct PricingCodeID and PossibleExtraCharge pair among the headers
    ''' that match sSearchClause and, when a main criteria table type exists, have at least one slot
    ''' naming that type or the related debtor or principal type. sSearchClause is appended as it
    ''' stands right after the joins, so it must open the WHERE clause; the slot filter is joined to
    ''' it with AND. The list is created before the Try, so any failure returns whatever entries
    ''' were added so far, usually none.
    ''' </summary>
    Private Function GetPricingHeaders(ByVal sSearchClause As String, ByVal bRestrictToHavingSameMainCriteria As Boolean, ByVal lMainCriteriaID As Long, ByVal IncludeNonSpecific As Boolean) As List(Of PricingCodeCharge)

        GetPricingHeaders = New List(Of PricingCodeCharge)

        Try

            Dim iLoop As Integer
            Dim iColumn As Integer
            Dim sSQL As String

            Dim dtsPricingFound As DataSet
            Dim eTypeEnumPricingTable As DBConnector.TrueFalseErrorType


            sSQL = ""

            ' Takes the first code table with a positive TableTypeID. The result is 0 when there
            ' is none, and then the slot filter is left out, so only sSearchClause restricts the
            ' headers.
            Dim lMainCriteriaTableTypeID As Long = (From x In lstCodeTables
                                                     Where x.TableTypeID > 0
                                                     Select x.TableTypeID).FirstOrDefault

            ' Two Param lookups map the table type ID to its PRICING_TABLE record's NumField1, and
            ' then to that record's PRICING_TABLE_TYPE_ENUM NumField1. The result is the enum that
            ' decides whether a related party is added. Val turns a non-numeric result into 0,
            ' which gives no related criterion.
            Dim lMainCriteriaTable As Long = CLng(Val(GetValue(_typConnection, "PRICING_TABLE", ReturnTypes.ID, lMainCriteriaTableTypeID, ReturnTypes.NumField1, False, False)))
            Dim ePricingTableTypeEnum As enumPricingTableType = CType(CInt(Val(GetValue(_typConnection, "PRICING_TABLE_TYPE_ENUM", ReturnTypes.ID, lMainCriteriaTable, ReturnTypes.NumField1, False, False))), enumPricingTableType)

            Dim lRelatedTableID As Long = 0
            Dim lRelatedValueID As Long = 0

            ' Only Debtor and Principal criteria get a related criterion. Each one finds the other
            ' party's table by running the two lookups in reverse (match NumField1, return ID),
            ' then converts the main criteria ID to the other party's ID. A debtor search
            ' therefore also picks up headers keyed on its principal, and the reverse. Any other
            ' enum leaves both related values at 0.
            Select Case ePricingTableTypeEnum

                Case enumPricingTableType.Debtor

                    Dim lPrincipalTypeID As Long = CLng(Val(GetValue(_typConnection, "PRICING_TABLE_TYPE_ENUM", ReturnTypes.NumField1, enumPricingTableType.Principal, ReturnTypes.ID, False, False)))
                    lRelatedTableID = CLng(Val(GetValue(_typConnection, "PRICING_TABLE", ReturnTypes.NumField1, lPrincipalTypeID, ReturnTypes.ID, False, False)))
                    lRelatedValueID = clsPrincipal.GetPrincipalID(lMainCriteriaID, _typConnection)

                Case enumPricingTableType.Principal

                    Dim lDebtorTypeID As Long = CLng(Val(GetValue(_typConnection, "PRICING_TABLE_TYPE_ENUM", ReturnTypes.NumField1, enumPricingTableType.Debtor, ReturnTypes.ID, False, False)))
                    lRelatedTableID = CLng(Val(GetValue(_typConnection, "PRICING_TABLE", ReturnTypes.NumField1, lDebtorTypeID, ReturnTypes.ID, False, False)))
                    lRelatedValueID = clsPrincipal.GetDebtorID(lMainCriteriaID, _typConnection)

            End Select

            ' The inner query returns every matching header row. The outer query groups on
            ' PricingCodeID and PossibleExtraCharge, so a code shared by several headers is
            ' returned once.
            sSQL += "SELECT " & vbNewLine
            sSQL += "PricingCodeID, PossibleExtraCharge " & vbNewLine
            sSQL += "FROM ( " & vbNewLine
            sSQL += " SELECT " & vbNewLine
            sSQL += " [PricingHeader].[ID] " & vbNewLine
            sSQL += ", [PricingCodeID] " & vbNewLine
            sSQL += ", [PricingTableTypeID_1] " & vbNewLine
            sSQL += ", [PricingTableID_1] " & vbNewLine
            sSQL += ", [PricingTableTypeID_2] " & vbNewLine
            sSQL += ", [PricingTableID_2] " & vbNewLine
            sSQL += ", [PricingTableTypeID_3] " & vbNewLine
            sSQL += ", [PricingTableID_3] " & vbNewLine
            sSQL += ", [PricingTableTypeID_4] " & vbNewLine
            sSQL += ", [PricingTableID_4] " & vbNewLine
            sSQL += ", [PricingTableTypeID_5] " & vbNewLine
            sSQL += ", [PricingTableID_5] " & vbNewLine
            sSQL += ", [PricingTableTypeID_6] " & vbNewLine
            sSQL += ", [PricingTableID_6] " & vbNewLine
            sSQL += ", [PricingTableTypeID_7] " & vbNewLine
            sSQL += ", [PricingTableID_7] " & vbNewLine
            sSQL += ", [PricingTableTypeID_8] " & vbNewLine
            sSQL += ", [PricingTableID_8] " & vbNewLine
            sSQL += ", [PricingTableTypeID_9] " & vbNewLine
            sSQL += ", [PricingTableID_9] " & vbNewLine
            sSQL += ", [PricingTableTypeID_10] " & vbNewLine
            sSQL += ", [PricingTableID_10] " & vbNewLine
            sSQL += ", [PricingTableTypeID_11] " & vbNewLine
            sSQL += ", [PricingTableID_11] " & vbNewLine
            sSQL += ", [PricingTableTypeID_12] " & vbNewLine
            sSQL += ", [PricingTableID_12] " & vbNewLine
            sSQL += ", [PricingHeader].[LastUpdated] " & vbNewLine
            sSQL += ", [PricingTypeID] " & vbNewLine
            sSQL += ", ISNULL(PENUM.NumField1,0) AS PricingCodeEnum " & vbNewLine
            sSQL += ", ISNULL(PENUM.Flagfield1,0) AS PossibleExtraCharge " & vbNewLine
            sSQL += " FROM [PricingHeader] " & vbNewLine
            sSQL += " LEFT JOIN [Param] PCODE ON PCODE.ID = [PricingHeader].PricingCodeID " & vbNewLine
            ' PENUM is reached through the code's Numfield10, which points at an
            ' INTERNAL_PRICING_CODE Param. The LEFT JOINs keep codes that have no such link, and
            ' ISNULL turns their enum and extra-charge flag into 0.
            sSQL += " LEFT JOIN [Param] PENUM ON PENUM.Param = 'INTERNAL_PRICING_CODE' AND PENUM.ID = PCODE.Numfield10 " & vbNewLine
            sSQL += sSearchClause

            ' Builds ' AND ( slot1 OR slot2 ... OR slot12 )'. Each slot clause tests that slot's
            ' type column against the main table type and, when an ID is given, that slot's ID
            ' column against the main criteria ID.
            If lMainCriteriaTableTypeID > 0 Then

                sSQL += " AND " & vbNewLine
                sSQL += " ( " & vbNewLine


                For iLoop = 1 To 12

                    'ALTER TABLE
                    If iLoop < 10 Then
                        ' This branch covers 1 to 9. The Else adds 1 to the previous 9 and gives
                        ' 10, 11 and 12, so every pass targets column number iLoop.
                        iColumn = iLoop
                    Else
                        iColumn = iColumn + 1
                    End If

                    ' The first slot opens the group without OR, and every later slot is ORed on.
                    If iColumn > 1 Then
                        sSQL += " OR " & vbNewLine
                    End If

                    sSQL += " ([PricingTableTypeID_" & iColumn & "] = " & lMainCriteriaTableTypeID

                    ' A criteria ID of 0 or less matches on table type alone, so any header with
                    ' that type in any slot qualifies.
                    If lMainCriteriaID > 0 Then

                        If IncludeNonSpecific Then

                            ' With IncludeNonSpecific, a slot ID of 0 also matches. For ID 55 the
                            ' test becomes (PricingTableID_n = 55 OR PricingTableID_n = 0), which
                            ' admits headers whose slot holds no specific value.
                            sSQL += " AND ([PricingTableID_" & iColumn & "] = " & lMainCriteriaID & " OR [PricingTableID_" & iColumn & "] = 0) " & vbNewLine

                        Else

                            sSQL += " AND [PricingTableID_" & iColumn & "] = " & lMainCriteriaID & vbNewLine

                        End If
                    End If

                    ' The related criterion goes inside this slot's parentheses after an OR.
                    ' Because AND binds tighter than OR in SQL, the slot reads (main type AND main
                    ' ID) OR (related type AND related ID).
                    If lRelatedTableID > 0 Then
                        sSQL += " OR ([PricingTableTypeID_" & iColumn & "] = " & lRelatedTableID

                        If lRelatedValueID > 0 Then


                            If IncludeNonSpecific Then

                                sSQL += " AND ([PricingTableID_" & iColumn & "] = " & lRelatedValueID & " OR [PricingTableID_" & iColumn & "] = 0) " & vbNewLine
                            Else
                                sSQL += " AND [PricingTableID_" & iColumn & "] = " & lRelatedValueID & vbNewLine


                            End If

                        End If

                        ' Closes the related clause only; the slot clause stays open until the
                        ' line below.
                        sSQL += ")" & vbNewLine

                    End If

                    ' Closes the slot clause, so the next OR starts a new slot.
                    sSQL += ")" & vbNewLine

                Next

                ' Closes the twelve-slot group that was opened after the AND.
                sSQL += " ) " & vbNewLine


            End If

            ' AllHeaders is the alias that SQL Server requires for a subquery used in FROM.
            sSQL += ") AS AllHeaders " & vbNewLine
            sSQL += "GROUP BY PricingCodeID, PossibleExtraCharge " & vbNewLine


            'Check for error and display message
            dtsPricingFound = _typConnection.chlHandler.DatabaseObject.GetDataSet(sSQL)

            ' DatasetIsEmpty gives True when there are no rows, False when there are rows and
            ' Error on failure. The True case does nothing, so an empty result returns an empty
            ' list.
            eTypeEnumPricingTable = _typConnection.dbcConnector.DatasetIsEmpty(dtsPricingFound)

            Select Case eTypeEnumPricingTable

                Case DBConnector.TrueFalseErrorType.Error

                    'An error has occured

                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.True


                Case DBConnector.TrueFalseErrorType.False

                    'There are rows
                    Dim typPricingCodeCharge As PricingCodeCharge

                    For iRowCounter As Long = 0 To dtsPricingFound.Tables(0).Rows.Count - 1 Step 1

                        typPricingCodeCharge = New PricingCodeCharge

                        typPricingCodeCharge.PricingCodeID = CLng(dtsPricingFound.Tables(0).Rows(CInt(iRowCounter)).Item("PricingCodeID"))
                        ' The flag has already been through ISNULL, so only a stored 1 gives True;
                        ' 0 or an unlinked code gives False.
                        typPricingCodeCharge.PossibleExtraCharge = (dtsPricingFound.Tables(0).Rows(CInt(iRowCounter)).Item("PossibleExtraCharge") = 1)

                        GetPricingHeaders.Add(typPricingCodeCharge)

                    Next

            End Select

        Catch ex As Exception
            ' Exceptions are reported, and the entries added before the failure are still
            ' returned.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Searches for a rate that matches typPricingSearch. It returns True when found, False when
    ''' nothing matches and Error on an exception. On success typPricingSearch (ByRef, and possibly
    ''' replaced by a clone) carries the found header and values, and LastPricingSearch holds a
    ''' copy. bResetTableSearchSettings restarts the per-table settings and clears
    ''' LastPricingSearch; False keeps the settings from an earlier pass. bAllowReciprocalSearch
    ''' enables the reciprocal retry, and the recursive parent-value calls below pass False.
    ''' </summary>
    Public Function SearchPricingValues(ByRef typPricingSearch As cls_PricingSearch,
                                        Optional bAllowReciprocalSearch As Boolean = True, Optional bResetTableSearchSettings As Boolean = True,
                                        Optional bUseWeightOrCubic As Boolean = False) As DBConnector.TrueFalseErrorType

        ' Starts as True so each later step can only lower it; the first step that fails sets
        ' False.
        SearchPricingValues = TrueFalseErrorType.True

        Try

            Dim typPricing As cls_PricingEffectiveDate

            Dim typPricingQuantityBreak As cls_PricingQuantityBreak

            Dim sSQL As String

            Dim bTryExtraCharge As Boolean

            If bResetTableSearchSettings Then
                SetPricingTableSearchSetting()
                LastPricingSearch = Nothing
            End If

            If bUseWeightOrCubic Or typPricingSearch._UseDebtorRateOnly Then

                For Each pricingTable In lstCodeTables
                    'Exclude Quantity Break, reciprocal area / zone.
                    'SET calc method as plain derived calc method value
                    Dim tableTyp = pricingTable.TableTypeEnum
                    Select Case tableTyp
                        ' This is a bitwise And of the enum and the flag. True converts to -1, so
                        ' when bUseWeightOrCubic is set the case value equals CalculationMethod;
                        ' when it is clear the value is 0.
                        Case enumPricingTableType.CalculationMethod And bUseWeightOrCubic
                            TableSearchSettings(pricingTable.PricingTableLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.SearchMultipleValuesAlways
                            ' Values already supplied for this table are kept. Otherwise the table
                            ' is searched over three PRICING_CALC_METHOD IDs, looked up by
                            ' NumField1 4, 1 and 5, with SearchMultipleValuesAlways so that any of
                            ' them can match.
                            If Not typPricingSearch.MultiplePricingValues.ContainsKey(pricingTable.PricingTableLineNumber - 1) Then
                                typPricingSearch.MultiplePricingValues.Add(pricingTable.PricingTableLineNumber - 1, New List(Of Long))
                                With typPricingSearch.MultiplePricingValues(pricingTable.PricingTableLineNumber - 1)
                                    .Add(GetID(_typConnection, "PRICING_CALC_METHOD", 4, ReturnTypes.NumField1, False))
                                    .Add(GetID(_typConnection, "PRICING_CALC_METHOD", 1, ReturnTypes.NumField1, False))
                                    .Add(GetID(_typConnection, "PRICING_CALC_METHOD", 5, ReturnTypes.NumField1, False))
                                End With
                            End If

                        ' Uses the same bitwise pattern: the case value is Debtor only when
                        ' _UseDebtorRateOnly is set, and the Debtor table is then always searched.
                        Case enumPricingTableType.Debtor And typPricingSearch._UseDebtorRateOnly
                            TableSearchSettings(pricingTable.PricingTableLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.SearchAlways
                    End Select

                Next
            End If

            ' Reciprocal state is set back to normal before the direct search, so an earlier
            ' reciprocal pass does not carry over.
            If bAllowReciprocalSearch Then
                ResetReciprocalToNormal(typPricingSearch)
            End If


            ' GetPricingEffectiveDate does the match using the table settings. It also receives
            ' this class's matching effective-dates dataset and full SQL text fields. An ID below
            ' 1 means no match.
            typPricing = clsPricingEffectiveDate.GetPricingEffectiveDate(typPricingSearch, TableSearchSettings, _dtsMatchingEffDates, _sFullSQLQuery, _typConnection)

            If typPricing.ID < 1 Then
                SearchPricingValues = TrueFalseErrorType.False
            End If


            'Check pricing found assign values, for quantity break or not quantity break
            If SearchPricingValues = TrueFalseErrorType.True Then

                ' The header and found values are copied onto the search even when the
                ' quantity-break check below later turns the result to False.
                typPricingSearch.PricingHeader = clsPricing.GetPricingHeader(typPricing.PricingHeaderID, _typConnection)


                'QUANTITY BREAK FOUND ?
                'If quantitiy break then re-search with quantity restriction
                typPricingSearch.CopyFoundValues(typPricing, _typConnection)

                If IsQuantityBreak Then
                    sSQL = ""
                    sSQL = " WHERE PricingEffectiveDateID = " & typPricing.ID

                    ' Quantity ranges are half-open: QtyFrom is inclusive and QtyTo is exclusive.
                    ' A quantity of 10 matches a 10 to 20 break but not a 5 to 10 break. With
                    ' SearchQuantity at 0 or less, no range is applied and any break of the
                    ' effective date can be returned.
                    If typPricingSearch.SearchQuantity > 0 Then
                        sSQL = sSQL & " AND QtyFrom <=" & typPricingSearch.SearchQuantity
                        sSQL = sSQL & " AND QtyTo > " & typPricingSearch.SearchQuantity
                    End If

                    typPricingQuantityBreak = clsPricingQuantityBreak.GetPricingQuantityBreak(sSQL, _typConnection)

                    typPricingSearch.CopyFoundValues(typPricingQuantityBreak, _typConnection)

                    'check quantity breaks only if it is found
                    If typPricingQuantityBreak.ID > 0 And Not typPricingSearch.FailedMaxQtyLimit(_typConnection) Then

                        ' A break is accepted only if one was found and FailedMaxQtyLimit reports
                        ' false. Otherwise the whole search counts as failed, even though the
                        ' effective date matched.
                        SearchPricingValues = TrueFalseErrorType.True
                    Else
                        SearchPricingValues = TrueFalseErrorType.False
                    End If

                    ' QtyBreaks is emptied and then refilled with every break of the effective
                    ' date, not only the one matching SearchQuantity.
                    ReDim typPricingSearch.QtyBreaks(-1)
                    typPricingSearch.QtyBreaks = clsPricingQuantityBreak.GetPricingQuantityBreak_ByPricingEffectiveID(typPricing.ID, _typConnection)
                End If


                ' A direct match was used, so all four reciprocal flags are cleared.
                If bAllowReciprocalSearch Then

                    UsingReciprocalChargeZone = False
                    UsingReciprocalDeliveryZones = False
                    UsingReciprocalAreas = False
                    UsingReciprocalDepots = False


                End If
            End If

            bTryExtraCharge = False

            'Reciprocal search, if nothing found in non reciprocal search
            If bAllowReciprocalSearch And SearchPricingValues = TrueFalseErrorType.True Then
                ' LastPricingSearch must hold this result before ForceAttemptReciprocalSearch
                ' runs. That method reads the found header's ReciprocalPricing setting through
                ' GetFeedBackEnum, which looks only at LastPricingSearch.
                LastPricingSearch = CType(typPricingSearch.Clone, cls_PricingSearch)
                ' True means the direct match's zone or area values were all 0 and its
                ' ReciprocalPricing setting is 1. In that case a reciprocal search is tried even
                ' though a rate was found.
                bTryExtraCharge = ForceAttemptReciprocalSearch(typPricingSearch)
            End If


            If SearchPricingValues = TrueFalseErrorType.False Or bTryExtraCharge = True Then

                If bAllowReciprocalSearch Then
                    ' When the reciprocal search is forced after a direct match, the current
                    ' search is saved so it can be restored if the reciprocal search does not
                    ' succeed.
                    Dim typSearchCopy = New cls_PricingSearch
                    If bTryExtraCharge Then
                        typSearchCopy = CType(typPricingSearch.Clone, cls_PricingSearch)
                    End If
                    'perform Reciprocal search
                    SearchPricingValues = ReciprocalSearch(typPricingSearch, bUseWeightOrCubic)
                    'If not a reciprocal source record
                    If SearchPricingValues = TrueFalseErrorType.True AndAlso GetFeedBackEnum(enumPricingTableType.ReciprocalPricing) = 0 Then
                        ' A reciprocal hit counts only when the found header's ReciprocalPricing
                        ' setting is nonzero.
                        SearchPricingValues = TrueFalseErrorType.False

                    End If
                    ' If the forced reciprocal try fails, the reciprocal state is reset, and both
                    ' the search object and LastPricingSearch are restored from the saved copy.
                    If SearchPricingValues <> TrueFalseErrorType.True And bTryExtraCharge Then
                        'probably extra charge code
                        ResetReciprocalToNormal(typPricingSearch)
                        InitReciprocal()
                        'search
                        typPricingSearch = CType(typSearchCopy.Clone, cls_PricingSearch)
                        LastPricingSearch = CType(typPricingSearch.Clone, cls_PricingSearch)
                    ElseIf SearchPricingValues <> TrueFalseErrorType.True Then
                        ResetReciprocalToNormal(typPricingSearch)
                        InitReciprocal()
                    End If
                End If


            End If

            ' Any successful outcome, direct or reciprocal, is stored as LastPricingSearch for
            ' later GetFeedBackEnum calls.
            If SearchPricingValues = TrueFalseErrorType.True Then
                LastPricingSearch = CType(typPricingSearch.Clone, cls_PricingSearch)
            End If

            ' Only the top-level call runs the parent-value pass. The recursive calls below set
            ' _bInRecursiveSearch, so they neither recurse again nor force a reciprocal search.
            If Not _bInRecursiveSearch Then
                ' Only parent values whose table type is one of the configured code tables are
                ' tried.
                For Each kvp In From x In _dicAllParentTableValues Where (From y In lstCodeTables Select y.TableTypeEnum).ToList.Contains(x.Key)


                    ' Each parent attempt works on its own clone, so a failed attempt leaves
                    ' typPricingSearch unchanged.
                    Dim searchCopy = CType(typPricingSearch.Clone, cls_PricingSearch)
                    Dim matchedExact As Long
                    If SearchPricingValues = TrueFalseErrorType.True Then
                        'Performs the table ID find
                        GetMatchedTableID(kvp.Key, typPricingSearch.PricingHeader, matchedExact)
                        ' If the current match already used an exact value for this table, the
                        ' parent value is not tried and the entry is flagged as matched through
                        ' the child.
                        If matchedExact > 0 Then
                            'Can't search further for these values, as a child value's values were found
                            kvp.Value.MatchedUsingChildExact = True
                            Continue For
                        End If
                    End If
                    ' The parent's value becomes the table's search value and is copied into the
                    ' clone before the recursive call.
                    SetPricingTableID(kvp.Key, kvp.Value.ValueID)
                    _bInRecursiveSearch = True
                    AssignToPricingSearch(searchCopy, enumPricingTableType.None)
                    kvp.Value.SearchAttempted = True
                    ' The recursive call runs with reciprocal search off. Its result replaces this
                    ' function's result, so after the loop the result reflects the last parent
                    ' attempt that ran.
                    SearchPricingValues = SearchPricingValues(searchCopy, False, bResetTableSearchSettings)
                    If SearchPricingValues = TrueFalseErrorType.True Then
                        'Performs the table ID find
                        GetMatchedTableID(kvp.Key, searchCopy.PricingHeader, matchedExact)
                        If matchedExact > 0 Then
                            kvp.Value.MatchedUsingParentExact = True

                        End If
                        ' A successful parent search replaces the caller's search object with the
                        ' parent result.
                        typPricingSearch = CType(searchCopy.Clone, cls_PricingSearch)

                    End If
                    ' Cleared after each attempt, so the next iteration and later top-level calls
                    ' run the full logic.
                    _bInRecursiveSearch = False
                Next
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Error tells the caller that the search itself failed, not that no rate exists.
            SearchPricingValues = TrueFalseErrorType.Error
        End Try


    End Function

    ''' <summary>
    ''' Decides, after a direct match, whether a reciprocal search should still be tried. It returns
    ''' True only when the found location values are all 0 and the header's ReciprocalPricing
    ''' setting is 1. The location values checked are the charge zone, or the from and to zones
    ''' (plus both areas when both area tables exist), or the sender and receiver areas. The first
    ''' configured option in that order decides, and inside a recursive parent-value search the
    ''' result is always False.
    ''' </summary>
    Private Function ForceAttemptReciprocalSearch(ByRef typPricingSearch As cls_PricingSearch) As Boolean
        ForceAttemptReciprocalSearch = False
        Try
            If _bInRecursiveSearch Then
                Exit Function
            End If
            Dim FoundTableID As Long = 0
            ' VB's And does not short-circuit, so GetMatchedTableID runs here even when the
            ' default property is false for ChargeZone. Only a FoundTableID of 0 goes on to the
            ' ReciprocalPricing check.
            If Me(enumPricingTableType.ChargeZone) And GetMatchedTableID(enumPricingTableType.ChargeZone, typPricingSearch, FoundTableID) Then
                If FoundTableID = 0 Then
                    If GetFeedBackEnum(enumPricingTableType.ReciprocalPricing) = 1 Then
                        ForceAttemptReciprocalSearch = True
                    End If
                End If

            ElseIf Me(enumPricingTableType.FromZone) And Me(enumPricingTableType.ToZone) Then

                If GetMatchedTableID(enumPricingTableType.FromZone, typPricingSearch, FoundTableID) Then
                    If FoundTableID = 0 Then
                        If GetMatchedTableID(enumPricingTableType.ToZone, typPricingSearch, FoundTableID) Then
                            If FoundTableID = 0 Then
                                ' When both area tables also exist, both areas must be 0 as well;
                                ' without them, zero zones are enough.
                                If Me(enumPricingTableType.SenderArea) And Me(enumPricingTableType.ReceiverArea) Then
                                    If GetMatchedTableID(enumPricingTableType.SenderArea, typPricingSearch, FoundTableID) Then
                                        If FoundTableID = 0 Then
                                            If GetMatchedTableID(enumPricingTableType.ReceiverArea, typPricingSearch, FoundTableID) Then
                                                If FoundTableID = 0 Then
                                                    If GetFeedBackEnum(enumPricingTableType.ReciprocalPricing) = 1 Then
                                                        ForceAttemptReciprocalSearch = True
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    If GetFeedBackEnum(enumPricingTableType.ReciprocalPricing) = 1 Then
                                        ForceAttemptReciprocalSearch = True
                                    End If

                                End If
                            End If
                        End If
                    End If
                End If
            ElseIf Me(enumPricingTableType.SenderArea) And Me(enumPricingTableType.ReceiverArea) Then
                ' Areas on their own are checked only when neither the charge zone nor the zone
                ' pair applies, and both areas must be 0.
                If GetMatchedTableID(enumPricingTableType.SenderArea, typPricingSearch, FoundTableID) Then
                    If FoundTableID = 0 Then
                        If GetMatchedTableID(enumPricingTableType.ReceiverArea, typPricingSearch, FoundTableID) Then
                            If FoundTableID = 0 Then
                                If GetFeedBackEnum(enumPricingTableType.ReciprocalPricing) = 1 Then
                                    ForceAttemptReciprocalSearch = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

            ForceAttemptReciprocalSearch = False
        End Try

    End Function

    ''' <summary>
    ''' Passes the request on to the search object. On an exception the error is reported and an
    ''' empty string is returned.
    ''' </summary>
    Public Function ExplainSearchFailure(ByRef typInPricingSearch As cls_PricingSearch) As String
        ExplainSearchFailure = String.Empty
        Try

            ExplainSearchFailure = typInPricingSearch.ExplainSearchFailure(_typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns NumField1 of the Param that the last successful search's header used for the given
    ''' table type; ForceAttemptReciprocalSearch compares the ReciprocalPricing result with 1. It
    ''' returns 0 when there is no stored search or header, when the header has no slot for that
    ''' type, or on error.
    ''' </summary>
    Public Function GetFeedBackEnum(ByVal eGetTableSettingEnum As enumPricingTableType) As Integer
        GetFeedBackEnum = 0 'only if success, is true returned
        Try
            If LastPricingSearch Is Nothing Then
                Exit Function
            End If
            If LastPricingSearch.PricingHeader Is Nothing Then
                Exit Function
            End If
            Dim typPrmFound As New cls_Param
            Dim LngTableID As Long
            ' GetFeedBack replaces typPrmFound with the Param it loads, and the Nothing check
            ' guards against an empty result.
            If GetFeedBack(LastPricingSearch.PricingHeader, eGetTableSettingEnum, LngTableID, typPrmFound) Then
                'This table was used in the search
                If typPrmFound IsNot Nothing Then
                    GetFeedBackEnum = CInt(typPrmFound.NumField1)
                End If

            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Scans the header's twelve slots in order and stops at the first slot that has a type set and
    ''' whose code table at the same line number has an enum Param with NumField1 equal to
    ''' eGetTableSetting. Matching is by slot position against lstCodeTables, not by the slot's type
    ''' ID value. It returns False for a Nothing header or when no slot matches.
    ''' </summary>
    Public Function GetFeedBack(ByVal typPricingHeaderFound As cls_PricingHeader, ByVal eGetTableSetting As enumPricingTableType, Optional ByRef lFoundTableID As Long = 0, Optional ByRef prmRelevantEnum As cls_Param = Nothing) As Boolean

        'Returns True if the found pricing header used a table whose enumerated setting is eGetTableSetting,
        'and returns the value used for that table in prmRelevantEnum
        Dim enumTypeOfCodeTable As Long

        Dim lValueID As Long

        Try
            Dim typPrmEnums As New cls_Param

            Dim prmRelevantPricingTable As New cls_Param

            If typPricingHeaderFound Is Nothing Then

            Else

                For iLoop As Integer = 1 To 12

                    Select Case iLoop
                        Case 1
                            enumTypeOfCodeTable = typPricingHeaderFound.PricingTableTypeID_1
                            lValueID = typPricingHeaderFound.PricingTableID_1
                        Case 2
                            enumTypeOfCodeTable = typPricingHeaderFound.PricingTableTypeID_2
                            lValueID = typPricingHeaderFound.PricingTableID_2
                        Case 3
                            enumTypeOfCodeTable = typPricingHeaderFound.PricingTableTypeID_3
                            lValueID = typPricingHeaderFound.PricingTableID_3
                        Case 4
                            enumTypeOfCodeTable = typPricingHeaderFound.PricingTableTypeID_4
                            lValueID = typPricingHeaderFound.PricingTableID_4
                        Case 5
                            enumTypeOfCodeTable = typPricingHeaderFound.PricingTableTypeID_5
                            lValueID = typPricingHeaderFound.PricingTableID_5
                        Case 6
                            enumTypeOfCodeTable = typPricingHeaderFound.PricingTableTypeID_6
                            lValueID = typPricingHeaderFound.PricingTableID_6
                        Case 7
                            enumTypeOfCodeTable = typPricingHeaderFound.PricingTableTypeID_7
                            lValueID = typPricingHeaderFound.PricingTableID_7
                        Case 8
                            enumTypeOfCodeTable = typPricingHeaderFound.PricingTableTypeID_8
                            lValueID = typPricingHeaderFound.PricingTableID_8
                        Case 9
                            enumTypeOfCodeTable = typPricingHeaderFound.PricingTableTypeID_9
                            lValueID = typPricingHeaderFound.PricingTableID_9
                        Case 10
                            enumTypeOfCodeTable = typPricingHeaderFound.PricingTableTypeID_10
                            lValueID = typPricingHeaderFound.PricingTableID_10
                        Case 11
                            enumTypeOfCodeTable = typPricingHeaderFound.PricingTableTypeID_11
                            lValueID = typPricingHeaderFound.PricingTableID_11
                        Case 12
                            enumTypeOfCodeTable = typPricingHeaderFound.PricingTableTypeID_12
                            lValueID = typPricingHeaderFound.PricingTableID_12
                    End Select

                    ' A type ID of 0 marks an unused slot, which is skipped.
                    If enumTypeOfCodeTable > 0 Then

                        Dim iLineNumber As Integer = iLoop
                        Dim typTableFound = (From x In lstCodeTables
                                      Where x.PricingTableLineNumber = iLineNumber).FirstOrDefault
                        If typTableFound IsNot Nothing Then

                            typPrmEnums = typTableFound.TableParamClass

                            ' typPrmEnums holds the last code table examined, so after Exit For it
                            ' is the matched table's Param, and its TextField2 is used below.
                            If CInt(typTableFound.TableEnumParamClass.NumField1) = eGetTableSetting Then
                                GetFeedBack = True
                                Exit For
                            End If

                        End If

                    End If

                Next

                ' For CalculationMethod, FlatOrCumulative, ReciprocalPricing and ValueAddingType,
                ' the Param with the slot's value ID is loaded from the Param group named by the
                ' table's TextField2. Other types return True and leave prmRelevantEnum as it was
                ' passed in.
                If GetFeedBack Then
                    Select Case eGetTableSetting

                        Case enumPricingTableType.CalculationMethod

                            prmRelevantEnum = GetClass(_typConnection, typPrmEnums.TextField2, lValueID, False)

                        Case enumPricingTableType.FlatOrCumulative

                            prmRelevantEnum = GetClass(_typConnection, typPrmEnums.TextField2, lValueID, False)

                        Case enumPricingTableType.ReciprocalPricing

                            prmRelevantEnum = GetClass(_typConnection, typPrmEnums.TextField2, lValueID, False)

                        Case enumPricingTableType.ValueAddingType

                            prmRelevantEnum = GetClass(_typConnection, typPrmEnums.TextField2, lValueID, False)

                    End Select
                End If


            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

#End Region


End Class
End Namespace
