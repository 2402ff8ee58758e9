' Picks the cheapest carrier for a sales order or a TMS consignment by costing the same job once
' for each candidate subcontractor and keeping the lowest result. Each FindMatchingCarriers
' overload either uses the subcontractor already on the record or asks its
' GetAllMatchingSubcontractors overload for every subcontractor ID referenced by a pricing header
' whose effective-date conditions match the record. Each candidate is costed on a clone through
' clsTransportMainCosting, and the successful costings are collected into the caller's list. The
' winning subcontractor and its charges or costs are then copied back onto the passed record, and
' CarrierCost is set. The COSTING preference object is shared by all instances and is created
' once, by the first constructor call, using that call's connection.
Namespace Pricing
Public Class clsTransportCosting_LowestOfMany
    Private _lPieceRatePricingCodeID As Long
    Private _bSaveCosts As Boolean = True
    Private _typConnection As DBStructure.clsConnectionVars
    Private _decCarrierCost As Decimal = 0

    Private Shared _typCostingClientPref As DBStructure.clsDefaultValueVar

    ''' <summary>
    ''' Stores the connection and pricing code ID that every later search and costing in this class
    ''' reads, so an instance must be constructed before either FindMatchingCarriers overload is
    ''' used. Errors are passed to the handler and not rethrown, so a failed constructor still
    ''' returns an object.
    ''' </summary>
    Public Sub New(lPricingCodeID As Long, typConnection As DBStructure.clsConnectionVars)
        Try
            Me._typConnection = typConnection
            If _typCostingClientPref Is Nothing Then
                _typCostingClientPref = New DBStructure.clsDefaultValueVar(typConnection, "COSTING")
            End If

            Me._lPieceRatePricingCodeID = lPricingCodeID

            Dim typPricingCode As DBStructure.cls_PRICING_CODE = DBStructure.clsParamVar.GetClass(typConnection, "PRICING_CODE", lPricingCodeID, False)

            Dim lEquivalentTripRateCode As Long = CLng(typPricingCode.NumField10)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Property SaveCostsPerConsignment As Boolean
        Get
            Return Me._bSaveCosts
        End Get
        Set(value As Boolean)
            Me._bSaveCosts = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the result of the last FindMatchingCarriers call: the winning cost, or 0 after a
    ''' sales-order search that found no carrier. A consignment search that finds no carrier leaves
    ''' the previous value unchanged.
    ''' </summary>
    Public Property CarrierCost As Decimal
        Get
            Return Me._decCarrierCost
        End Get
        Set(value As Decimal)
            Me._decCarrierCost = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when a carrier was chosen and False when the search matched nothing or no
    ''' candidate costed successfully. It returns Error if an exception was caught. lstMatches is
    ''' ByRef, so a Nothing list is replaced by a new one that the caller receives back.
    ''' </summary>
    Public Function FindMatchingCarriers(ByRef typSalesOrder As DBStructure.cls_SalesOrder, ByRef lstMatches As List(Of clsTransportCostingCommon.clsContractorCostDetail)) As DBConnector.TrueFalseErrorType
        Dim terrOperationComplete As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.False  'Return value!!!

        Try
            Dim lstSubcontractorIDs As New List(Of Long)
            If lstMatches Is Nothing Then
                lstMatches = New List(Of clsTransportCostingCommon.clsContractorCostDetail)
            End If

            ' A subcontractor already on the order limits the costing to that one carrier.
            ' Otherwise the search result is passed straight back when it is not True, and
            ' lstMatches is then left as it was.
            If typSalesOrder.SubcontractorID > 0 Then
                lstSubcontractorIDs.Add(typSalesOrder.SubcontractorID)
            Else
                terrOperationComplete = GetAllMatchingSubcontractors(typSalesOrder, lstSubcontractorIDs)
                If terrOperationComplete <> DBConnector.TrueFalseErrorType.True Then
                    Exit Try
                End If
            End If

            lstMatches.Clear()

            If lstSubcontractorIDs.Count > 0 Then
                For lCounter As Integer = 0 To lstSubcontractorIDs.Count - 1
                    ' Each candidate costs its own clone of the order, so one carrier's costing
                    ' cannot alter the caller's order or another candidate. Index is the position
                    ' in lstSubcontractorIDs, not in lstMatches, because failed costings are
                    ' skipped; the winner is therefore looked up by Index later.
                    Dim typContractorCost As New clsTransportCostingCommon.clsContractorCostDetail
                    typContractorCost.Index = lCounter
                    typContractorCost.SalesOrder = typSalesOrder.Clone(Me._typConnection)
                    typContractorCost.SalesOrder.SubcontractorID = lstSubcontractorIDs(lCounter)

                    ' A fresh costing object per candidate, built from the piece-rate pricing
                    ' code, keeps one carrier's state from carrying into the next.
                    Dim clsMainCosting As New clsTransportMainCosting(Me._lPieceRatePricingCodeID, Me._typConnection)
                    If clsMainCosting.Calculate(typContractorCost.SalesOrder, False) = True Then
                        typContractorCost.CarrierCost = clsMainCosting.CarrierCost
                        typContractorCost.Subcontractor = DBStructure.clsSubcontractor.GetSubcontractor(typContractorCost.SalesOrder.SubcontractorID, _typConnection)
                        typContractorCost.SubcontractorZone = DBStructure.clsTMS_SubcontractorZone.GetTMS_SubcontractorZone(typContractorCost.SalesOrder._SubcontractorZoneID, _typConnection)

                        lstMatches.Add(typContractorCost)
                    End If
                Next lCounter
            End If

            ' Decimal.MaxValue is the starting value so that any real cost beats it. The strict
            ' less-than means ties go to the earliest candidate. For example, costs 120, 95 and 95
            ' at indices 0, 1 and 2 give index 1 and a lowest cost of 95.
            Dim decLowestCostForSalesOrder As Decimal = Decimal.MaxValue

            Dim lCarrierNumber As Integer = -1
            For Each typItem As clsTransportCostingCommon.clsContractorCostDetail In lstMatches
                If typItem.CarrierCost < decLowestCostForSalesOrder Then
                    lCarrierNumber = typItem.Index
                    decLowestCostForSalesOrder = typItem.CarrierCost
                End If
            Next typItem

            ' An index still at -1 means no candidate costed successfully, so the freight charge
            ' is removed to avoid leaving a stale cost on the order.
            If lCarrierNumber = -1 Then     'This sales order has no valid carrier
                terrOperationComplete = DBConnector.TrueFalseErrorType.False
                Me.CarrierCost = 0

                'Clear out record of freight cost
                clsTransportCostingCommon.RemoveChargeFromSalesOrder(typSalesOrder, clsTransportCostingCommon.GetExtraChargeForFreightCosts(Me._typConnection), Me._typConnection)
            Else
                ' Only the subcontractor ID and the extra charges are copied from the winning
                ' clone. Any other changes the costing made to that clone do not reach the
                ' caller's order.
                Dim typFinalSalesOrder As DBStructure.cls_SalesOrder = lstMatches.Where(Function(x) x.Index = lCarrierNumber).First.SalesOrder

                typSalesOrder.SubcontractorID = typFinalSalesOrder.SubcontractorID
                typSalesOrder.SalesOrderExtraCharges = typFinalSalesOrder.SalesOrderExtraCharges.ToArray

                terrOperationComplete = DBConnector.TrueFalseErrorType.True
                Me.CarrierCost = decLowestCostForSalesOrder
            End If
        Catch ex As Exception
            terrOperationComplete = DBConnector.TrueFalseErrorType.Error
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return terrOperationComplete
    End Function

    ''' <summary>
    ''' Follows the same flow as the sales-order overload, with three differences. The
    ''' CON_AUTOSELECT_SUBCONTRACTOR preference decides whether the cheapest carrier may be
    ''' assigned. Candidates are compared on ConsignmentCosts.TotalCost. The resulting cost record
    ''' is saved to the database.
    ''' </summary>
    Public Function FindMatchingCarriers(ByRef typConsignment As DBStructure.cls_TMS_Consignment, ByRef lstMatches As List(Of clsTransportCostingCommon.clsContractorCostDetail)) As DBConnector.TrueFalseErrorType
        Dim terrOperationComplete As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.False  'Return value!!!

        Try
            Dim lstSubcontractorIDs As New List(Of Long)
            Dim bCarrierAllocationPermitted As Boolean = True

            ' Auto-selection is off when the preference's ID equals the ID of the No value. In
            ' that case even a consignment that already has a subcontractor runs the full search,
            ' so the alternatives can be listed.
            If Val(_typCostingClientPref.GetValue("CON_AUTOSELECT_SUBCONTRACTOR", DBStructure.clsDefaultValueVar.EnumReturnValue.ID)) = DBStructure.clsYesNoVar.GetValue(Me._typConnection, DBConnector.YesNoType.No, ManageParameters.ReturnTypes.ID) Then
                bCarrierAllocationPermitted = False
            End If

            ' This runs before any clone is taken, so every candidate clone starts from the same
            ' line values.
            typConsignment.SetLineQuoteValues()

            If lstMatches Is Nothing Then
                lstMatches = New List(Of clsTransportCostingCommon.clsContractorCostDetail)
            End If

            If typConsignment.SubcontractorID > 0 And bCarrierAllocationPermitted = True Then
                lstSubcontractorIDs.Add(typConsignment.SubcontractorID)
            Else
                terrOperationComplete = GetAllMatchingSubcontractors(typConsignment, lstSubcontractorIDs)
                If terrOperationComplete <> DBConnector.TrueFalseErrorType.True Then
                    Exit Try
                End If
            End If

            lstMatches.Clear()

            If lstSubcontractorIDs.Count > 0 Then
                For lCounter As Integer = 0 To lstSubcontractorIDs.Count - 1
                    Dim typContractorCost As New clsTransportCostingCommon.clsContractorCostDetail
                    typContractorCost.Index = lCounter
                    typContractorCost.Consignment = typConsignment.Clone()
                    typContractorCost.Consignment.SubcontractorID = lstSubcontractorIDs(lCounter)

                    ' The search omits the zone and product tables, so each candidate's
                    ' calculation method and zone are filled in here for its own subcontractor.
                    ' The zone is chosen using the receiver address.
                    DBStructure.clsConsignment.PopulateSubcontractorCalcMethod(typContractorCost.Consignment, typContractorCost.Consignment.SubcontractorID, Me._typConnection)
                    DBStructure.clsConsignment.PopulateSubcontractorZone(typContractorCost.Consignment, typContractorCost.Consignment.SubcontractorID, typContractorCost.Consignment.ReceiverAddressID, Me._typConnection)

                    ' Candidates are costed in the cheapest-carrier context with no manifest, and
                    ' with per-consignment saving turned off. Weighing up carriers therefore
                    ' writes no costs; only the chosen cost record is saved further down.
                    Dim clsMainCosting As New clsTransportMainCosting(clsTransportPricingInfo.enumMainCostingContext.CheapestCarrierConsignment, Me._typConnection)
                    clsMainCosting.Consignment = typContractorCost.Consignment
                    clsMainCosting.Manifest = Nothing
                    clsMainCosting.SaveCostsPerConsignment = False

                    ' This overload reads each candidate's cost from the clone's ConsignmentCosts,
                    ' not from a CarrierCost property.
                    If clsMainCosting.Calculate() = True Then
                        typContractorCost.Subcontractor = DBStructure.clsSubcontractor.GetSubcontractor(clsMainCosting.Consignment.SubcontractorID, Me._typConnection)
                        typContractorCost.SubcontractorZone = DBStructure.clsTMS_SubcontractorZone.GetTMS_SubcontractorZone(typContractorCost.Consignment._SubcontractorZoneID, Me._typConnection)

                        lstMatches.Add(typContractorCost)
                    End If
                Next lCounter
            End If

            Dim decLowestCostForConsignment As Decimal = Decimal.MaxValue
            Dim lCarrierNumber As Integer = -1

            For Each typItem As clsTransportCostingCommon.clsContractorCostDetail In lstMatches
                If typItem.Consignment.ConsignmentCosts.TotalCost < decLowestCostForConsignment Then
                    lCarrierNumber = typItem.Index
                    decLowestCostForConsignment = typItem.Consignment.ConsignmentCosts.TotalCost
                End If
            Next typItem

            If lCarrierNumber = -1 Then     'This consignment has no valid carrier
                terrOperationComplete = DBConnector.TrueFalseErrorType.False
            Else
                ' With auto-selection on, the cheapest candidate's costs are cloned so that
                ' setting the quote or consignment IDs below does not change the entry held in
                ' lstMatches.
                If bCarrierAllocationPermitted = True Then
                    Dim typFinalConsignment As DBStructure.cls_TMS_Consignment = lstMatches.Where(Function(x) x.Index = lCarrierNumber).First.Consignment
                    typConsignment.SubcontractorID = typFinalConsignment.SubcontractorID
                    typConsignment.ConsignmentCosts = CType(typFinalConsignment.ConsignmentCosts.Clone(), DBStructure.cls_TMS_ConsignmentCost)
                Else
                    ' With auto-selection off, a single match is taken whatever was chosen before.
                    ' Otherwise the previously chosen carrier's costs are kept if that carrier is
                    ' among the matches, even when it is not the cheapest. For example, matches A
                    ' at 100 and B at 80 with A already chosen keep A and 100. If the earlier
                    ' choice is not among the matches, an empty cost record is used and
                    ' SubcontractorID stays as it was.
                    Dim lSelectedSubcontractorID As Long = typConsignment.SubcontractorID  'If a carrier has been selected previously allow the user to have the option to select a different
                    If lstMatches.Count = 1 Then    'only one valid carrier found, so return that one
                        typConsignment.SubcontractorID = lstMatches(0).Consignment.SubcontractorID
                        typConsignment.ConsignmentCosts = CType(lstMatches(0).Consignment.ConsignmentCosts.Clone(), DBStructure.cls_TMS_ConsignmentCost)
                    Else    'return the previously selected one
                        Dim typFinalConsignment As DBStructure.cls_TMS_Consignment = lstMatches.Where(Function(x) x.Subcontractor.ID = lSelectedSubcontractorID).FirstOrDefault()?.Consignment
                        If typFinalConsignment Is Nothing Then
                            typConsignment.ConsignmentCosts = New DBStructure.cls_TMS_ConsignmentCost
                        Else
                            typConsignment.SubcontractorID = typFinalConsignment.SubcontractorID
                            typConsignment.ConsignmentCosts = CType(typFinalConsignment.ConsignmentCosts.Clone(), DBStructure.cls_TMS_ConsignmentCost)
                        End If
                    End If
                End If

                ' The cost record points to either the quote or the consignment through the same
                ' ID, and the other key is zeroed so the record links to only one.
                If typConsignment.IsQuote = True Then 'Prepare record to save
                    typConsignment.ConsignmentCosts.QuoteID = typConsignment.ID
                    typConsignment.ConsignmentCosts.ConsignmentID = 0
                Else
                    typConsignment.ConsignmentCosts.ConsignmentID = typConsignment.ID
                    typConsignment.ConsignmentCosts.QuoteID = 0
                End If

                ' The save result alone decides between True and False. CarrierCost below is
                ' updated whether or not the save succeeded.
                If DBStructure.clsConsignmentCost.SaveConsignmentCost(typConsignment.ConsignmentCosts, typConsignment.IsQuote, Me._typConnection) = True Then
                    terrOperationComplete = DBConnector.TrueFalseErrorType.True
                Else
                    terrOperationComplete = DBConnector.TrueFalseErrorType.False
                End If

                Me.CarrierCost = typConsignment.ConsignmentCosts.TotalCost
            End If
        Catch ex As Exception
            terrOperationComplete = DBConnector.TrueFalseErrorType.Error
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return terrOperationComplete
    End Function

    ''' <summary>
    ''' Finds the pricing-code table slot that holds the transport contractor. It throws when there
    ''' is none, and that exception is reported and returned as Error. The slot number, counted from
    ''' one, names the result column. For example, a contractor at lstCodeTables(2) is read from
    ''' PricingTableID_3.
    ''' </summary>
    Private Function GetAllMatchingSubcontractors(ByRef typSalesOrder As DBStructure.cls_SalesOrder, ByRef lstSubcontractorID As List(Of Long)) As DBConnector.TrueFalseErrorType
        Dim terrOperationComplete As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.False  'Return value!!!

        Try
            Dim typPricingCodeVariables As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(Me._lPieceRatePricingCodeID, Me._typConnection.chlHandler, Me._typConnection.prmParameters, False)
            Dim typFinalSearch As cls_PricingSearch
            Dim dteEffectiveDate As Date
            Dim dsData As DataSet
            Dim strSearchSQL As String = ""
            Dim strOuterSQL As String = ""
            Dim lTransportContractorTableNumber As Integer = 0

            ' Only slots 0 through 8 are examined, and the first TransportContractor slot found is
            ' used.
            For iCounter As Integer = 0 To 8
                If typPricingCodeVariables.lstCodeTables(iCounter).TableTypeEnum = enumPricingTableType.TransportContractor Then
                    lTransportContractorTableNumber = iCounter + 1
                    Exit For
                End If
            Next iCounter

            If lTransportContractorTableNumber = 0 Then
                Throw New Exception("Pricing code does not contain Subcontractor")
            End If

            '------------------------Calculate effective date string----------------------------------------
            typFinalSearch = typPricingCodeVariables.AssignValuesToPricingCode(typSalesOrder, 0)
            dteEffectiveDate = typSalesOrder.DateEntered
            typFinalSearch.SearchQuantity = 1

            Call typPricingCodeVariables.AssignToPricingSearch(typFinalSearch, dteEffectiveDate, enumPricingTableType.None)

            ' Every table is first omitted from the search, then transport mode is set to match
            ' either the order's value or zero. Headers for any contractor therefore qualify on
            ' date and mode alone. Swapping these two calls would wipe out the transport-mode
            ' setting.
            typPricingCodeVariables.SetPricingTableSearchSetting(clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)
            typPricingCodeVariables.SetPricingTableSearchSetting(enumPricingTableType.TransportMode, clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero)

            strSearchSQL = clsPricingEffectiveDate.GetPricingEffectiveDateConditions(Me._typConnection, typFinalSearch, typPricingCodeVariables.TableSearchSettings, False, False)

            '------------------------Prepare outer SQL to find pricing codes that satisfy search criteria----------------------------------------
            strOuterSQL = " SELECT " & vbNewLine
            strOuterSQL &= " _PH_.* " & vbNewLine
            strOuterSQL &= " FROM PricingHeader _PH_  " & vbNewLine
            strOuterSQL &= " WHERE _PH_.ID IN ( " & vbNewLine
            strOuterSQL &= " SELECT PricingHeaderID FROM ( " & vbNewLine
            strOuterSQL &= clsPricing_Listing.GetSQL_EffectiveDateListing(Replace(strSearchSQL, "_PED_", "PED"), Me._typConnection) & vbNewLine           'Contents of SearchSQLString must reference _PED_ table not PED.
            strOuterSQL &= " ) AS SearchResults ) " & vbNewLine

            dsData = Me._typConnection.dbcConnector.GetDataSet(strOuterSQL)

            ' The list is cleared only after the query has run, so an exception while building or
            ' running the query leaves the caller's list as it was.
            lstSubcontractorID.Clear()

            ' An empty result returns False, and a dataset error returns Error. Duplicate
            ' contractor IDs are dropped while keeping the order in which they were first seen.
            ' That order becomes the candidates' Index order, which decides ties between equal
            ' costs.
            Select Case Me._typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.Error
                    terrOperationComplete = DBConnector.TrueFalseErrorType.Error
                    Exit Try
                Case DBConnector.TrueFalseErrorType.True
                    terrOperationComplete = DBConnector.TrueFalseErrorType.False
                Case DBConnector.TrueFalseErrorType.False
                    For Each drvRow As DataRowView In dsData.Tables(0).DefaultView
                        Dim lItem As Long = CLng(drvRow("PricingTableID_" & lTransportContractorTableNumber.ToString))
                        If lstSubcontractorID.Contains(lItem) = False Then lstSubcontractorID.Add(lItem)
                    Next

                    terrOperationComplete = DBConnector.TrueFalseErrorType.True
            End Select
        Catch ex As Exception
            terrOperationComplete = DBConnector.TrueFalseErrorType.Error
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return terrOperationComplete
    End Function

    ''' <summary>
    ''' Unlike the sales-order overload, this search uses the pricing code from the
    ''' CON_CHEAPEST_CARRIER_COST preference when one is set, else the code given to the constructor.
    ''' It also matches on every table except contractor, zone and product.
    ''' </summary>
    Private Function GetAllMatchingSubcontractors(ByRef typConsignment As DBStructure.cls_TMS_Consignment, ByRef lstSubcontractorID As List(Of Long)) As DBConnector.TrueFalseErrorType
        Dim terrOperationComplete As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.False  'Return value!!!

        Try
            Dim lCarrierCostingCodeID As Long = 0   'The pricing code to do carrier selection with
            lCarrierCostingCodeID = Me._lPieceRatePricingCodeID   'default value is the code selected by the user
            ' A preference of zero or below keeps the user's code. A resulting code of zero or below
            ' returns Error_Found before any search is made.
            Dim lPreferenceCodeID As Long = CLng(Val(_typCostingClientPref.GetValue("CON_CHEAPEST_CARRIER_COST", DBStructure.clsDefaultValueVar.EnumReturnValue.ID)))
            If lPreferenceCodeID > 0 Then lCarrierCostingCodeID = lPreferenceCodeID
            If lCarrierCostingCodeID <= 0 Then
                terrOperationComplete = DBConnector.TrueFalseErrorType.Error
                Exit Try
            End If

            Dim typPricingCodeVariables As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lCarrierCostingCodeID, Me._typConnection.chlHandler, Me._typConnection.prmParameters, False)
            Dim typFinalSearch As cls_PricingSearch
            Dim dteEffectiveDate As Date
            Dim dsData As DataSet
            Dim strSearchSQL As String = ""
            Dim strOuterSQL As String = ""
            Dim lTransportContractorTableNumber As Integer = 0

            ' The slot loop runs only when the code has tables. With no contractor slot, a super
            ' user gets an exception, which is reported and returned as Error. Any other user gets
            ' a silent False.
            If typPricingCodeVariables.lstCodeTables.Count > 0 Then
                For iCounter As Integer = 0 To 8
                    If typPricingCodeVariables.lstCodeTables(iCounter).TableTypeEnum = enumPricingTableType.TransportContractor Then
                        lTransportContractorTableNumber = iCounter + 1
                        Exit For
                    End If
                Next iCounter
            End If

            If lTransportContractorTableNumber = 0 Then
                If Me._typConnection.chlHandler.SecurityObject.IsSuperUser Then
                    Throw New Exception("Pricing code does not contain Subcontractor")
                Else
                    Exit Try
                End If
            End If

            '------------------------Calculate effective date string----------------------------------------
            typFinalSearch = typPricingCodeVariables.AssignValuesToPricingCode(typConsignment, 0)
            dteEffectiveDate = typConsignment.DateEntered
            typFinalSearch.SearchQuantity = 1

            Call typPricingCodeVariables.AssignToPricingSearch(typFinalSearch, dteEffectiveDate, enumPricingTableType.None)

            ' The blanket zero-matching setting must be applied first so that the three omissions
            ' after it override it for their own tables.
            typPricingCodeVariables.SetPricingTableSearchSetting(clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero)
            typPricingCodeVariables.SetPricingTableSearchSetting(enumPricingTableType.TransportContractor, clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)    'Get all matching contractors
            typPricingCodeVariables.SetPricingTableSearchSetting(enumPricingTableType.SubContractorZone, clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)    'Will be populated on class load
            typPricingCodeVariables.SetPricingTableSearchSetting(enumPricingTableType.Product, clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)    'Will be populated on class load

            strSearchSQL = clsPricingEffectiveDate.GetPricingEffectiveDateConditions(Me._typConnection, typFinalSearch, typPricingCodeVariables.TableSearchSettings, False, False)

            '------------------------Prepare outer SQL to find pricing codes that satisfy search criteria----------------------------------------
            strOuterSQL = " SELECT " & vbNewLine
            strOuterSQL &= " _PH_.* " & vbNewLine
            strOuterSQL &= " FROM PricingHeader _PH_  " & vbNewLine
            strOuterSQL &= " WHERE _PH_.ID IN ( " & vbNewLine
            strOuterSQL &= " SELECT PricingHeaderID FROM ( " & vbNewLine
            strOuterSQL &= clsPricing_Listing.GetSQL_EffectiveDateListing(Replace(strSearchSQL, "_PED_", "PED"), Me._typConnection) & vbNewLine           'Contents of SearchSQLString must reference _PED_ table not PED.
            strOuterSQL &= " ) AS SearchResults ) " & vbNewLine

            dsData = Me._typConnection.dbcConnector.GetDataSet(strOuterSQL)

            ' Clearing the list after the query keeps the caller's list intact if building or
            ' running the query throws.
            lstSubcontractorID.Clear()

            ' The empty and error outcomes and the first-seen de-duplication follow the
            ' sales-order search, so candidate order again decides ties.
            Select Case Me._typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.Error
                    terrOperationComplete = DBConnector.TrueFalseErrorType.Error
                    Exit Try
                Case DBConnector.TrueFalseErrorType.True
                    terrOperationComplete = DBConnector.TrueFalseErrorType.False
                Case DBConnector.TrueFalseErrorType.False
                    For Each drvRow As DataRowView In dsData.Tables(0).DefaultView
                        Dim lItem As Long = CLng(drvRow("PricingTableID_" & lTransportContractorTableNumber.ToString))
                        If lstSubcontractorID.Contains(lItem) = False Then lstSubcontractorID.Add(lItem)
                    Next

                    terrOperationComplete = DBConnector.TrueFalseErrorType.True
            End Select
        Catch ex As Exception
            terrOperationComplete = DBConnector.TrueFalseErrorType.Error
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return terrOperationComplete
    End Function

End Class

End Namespace
