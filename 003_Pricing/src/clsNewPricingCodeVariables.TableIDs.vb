Imports ICS_Enums
Imports Pricing.clsNewPricingCodeVariables
Imports CentralHandlerLibrary.dbData_ST
Imports CentralHandlerLibrary.dbData
Imports CentralHandlerLibrary.subModule

Namespace Pricing
Partial Public Class clsNewPricingCodeVariables

    Public ReadOnly Property DescribePricingLineType(iPricingTableLineNumber As Integer) As String
        Get
            'Find out the string name of the pricing table /line in the object represented by iPricingTableLineNumber, e.g. Principal, Warehouse, Product 
            Dim sTableDescription As String = String.Empty

            Try
                ' The first table with this line number decides the description. The result is an
                ' empty string when there is no match, or when lstCodeTables is Nothing and the
                ' exception is handled.
                For Each PricingTable As clsPricingTable In lstCodeTables
                    If PricingTable.PricingTableLineNumber = iPricingTableLineNumber Then
                        sTableDescription = DescribePricingTableEnum(PricingTable.TableTypeEnum, PricingTable.TableParamClass.Description)
                        Exit For
                    End If
                Next

            Catch ex As Exception
                Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try

            DescribePricingLineType = sTableDescription
        End Get
    End Property

    Public ReadOnly Property DescribePricingTable(eTableType As enumPricingTableType) As String
        Get
            'Find out the string name of the pricing table, e.g. Principal, Warehouse, Product 
            Dim sTableDescription As String = String.Empty

            Try
                ' The first table of this type decides the description. The result is empty when
                ' there is no match.
                For Each PricingTable As clsPricingTable In lstCodeTables
                    If PricingTable.TableTypeEnum = eTableType Then
                        sTableDescription = DescribePricingTableEnum(PricingTable.TableTypeEnum, PricingTable.TableParamClass.Description)
                        Exit For
                    End If
                Next
            Catch ex As Exception
                Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try

            DescribePricingTable = sTableDescription
        End Get
    End Property

    Public ReadOnly Property DescribePricingCode() As String
        Get
            ' The result stays empty when no pricing code is loaded.
            Dim sPricingCodeDescription As String = String.Empty

            Try
                If prmPricingCode IsNot Nothing Then
                    sPricingCodeDescription = prmPricingCode.Description
                    ' In Visual Basic, a Nothing string compares equal to "", so a missing
                    ' description also falls back to the code.
                    If sPricingCodeDescription = "" Then sPricingCodeDescription = prmPricingCode.Code
                End If

            Catch ex As Exception
                Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try

            DescribePricingCode = sPricingCodeDescription
        End Get
    End Property

    Public Function SetPricingTableID(TableTypeEnum As enumPricingTableType, lID As Long) As Boolean
        Dim bOK As Boolean = False

        Try
            ' The dictionary is only updated for a table type it already holds. No new key is ever
            ' added here, so the set of keys stays as it was when the dictionary was filled.
            If _dicAllTableValues.Keys.Contains(TableTypeEnum) Then _dicAllTableValues.Item(TableTypeEnum) = lID

            'First, do exact match on TableTypeEnum
            For Each PricingTable As clsPricingTable In lstCodeTables
                ' There is no Exit For, so every table of this type receives the ID. The result is
                ' True if at least one table matched.
                If PricingTable.TableTypeEnum = TableTypeEnum Then
                    PricingTable.TableID = lID
                    bOK = True
                End If
            Next
        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function

    Public Function SetPricingTableID(TableTypeEnum As enumPricingTableType, lID As Long, SearchSetting As clsPricingEffectiveDate.EnumSearchSettings) As Boolean
        'Sets the specific pricing table Id in a list of pricing table for the current pricing code
        Dim bOK As Boolean = False

        Try
            If _dicAllTableValues.Keys.Contains(TableTypeEnum) Then _dicAllTableValues.Item(TableTypeEnum) = lID

            'First, do exact match on TableTypeEnum
            For Each PricingTable As clsPricingTable In lstCodeTables
                If PricingTable.TableTypeEnum = TableTypeEnum Then
                    PricingTable.TableID = lID
                    TableSearchSettings(PricingTable.PricingTableLineNumber - 1) = SearchSetting
                    bOK = True
                End If
            Next
        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function

    Public Function GetPricingTableID(TableTypeEnum As enumPricingTableType, ByRef lID As Long) As Boolean
        'Returns the specific pricing table value (lID) and also whether an entry has been found on the collection
        Dim bOK As Boolean = False

        Try
            'First, do exact match on TableTypeEnum
            For Each PricingTable As clsPricingTable In lstCodeTables
                If PricingTable.TableTypeEnum = TableTypeEnum Then
                    lID = PricingTable.TableID
                    bOK = True
                    Exit For
                End If
            Next

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function
    Public Function GetMatchedTableID(TableTypeEnum As enumPricingTableType, typPricingSearch As cls_PricingSearch, ByRef lID As Long) As Boolean
        Try
            Return GetMatchedTableID(TableTypeEnum, typPricingSearch.PricingHeader, lID)
        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Nothing as a Boolean is False, so an exception in the call reports no match.
        Return Nothing
    End Function
    Public Function GetMatchedTableID(TableTypeEnum As enumPricingTableType, typPricingHeader As cls_PricingHeader, ByRef lID As Long) As Boolean
        Dim bOK As Boolean = False

        Try
            ' Exit Try skips to the return, so a missing header or a zero TableTypeID gives False
            ' and leaves lID unchanged.
            If typPricingHeader Is Nothing Then Exit Try

            'First, do exact match on TableTypeEnum
            For Each PricingTable As clsPricingTable In lstCodeTables
                If PricingTable.TableTypeEnum = TableTypeEnum Then
                    'the first matched table should be the only one

                    If PricingTable.TableTypeID = 0 Then
                        'there is a problem, pricing table type id should be set
                        Exit Try
                    End If

                    With typPricingHeader
                        ' Select Case tests the header slots in order from 1 to 12, so if two
                        ' slots carry the same type ID, the lower-numbered slot wins. If no slot
                        ' matches, the loop moves on to any further table of the same enum type.
                        Select Case PricingTable.TableTypeID
                            Case .PricingTableTypeID_1
                                lID = .PricingTableID_1
                                bOK = True
                                Exit For
                            Case .PricingTableTypeID_2
                                lID = .PricingTableID_2
                                bOK = True
                                Exit For
                            Case .PricingTableTypeID_3
                                lID = .PricingTableID_3
                                bOK = True
                                Exit For
                            Case .PricingTableTypeID_4
                                lID = .PricingTableID_4
                                bOK = True
                                Exit For
                            Case .PricingTableTypeID_5
                                lID = .PricingTableID_5
                                bOK = True
                                Exit For
                            Case .PricingTableTypeID_6
                                lID = .PricingTableID_6
                                bOK = True
                                Exit For
                            Case .PricingTableTypeID_7
                                lID = .PricingTableID_7
                                bOK = True
                                Exit For
                            Case .PricingTableTypeID_8
                                lID = .PricingTableID_8
                                bOK = True
                                Exit For
                            Case .PricingTableTypeID_9
                                lID = .PricingTableID_9
                                bOK = True
                                Exit For
                            Case .PricingTableTypeID_10
                                lID = .PricingTableID_10
                                bOK = True
                                Exit For
                            Case .PricingTableTypeID_11
                                lID = .PricingTableID_11
                                bOK = True
                                Exit For
                            Case .PricingTableTypeID_12
                                lID = .PricingTableID_12
                                bOK = True
                                Exit For
                        End Select

                    End With
                End If
            Next

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function

    Public Function GetPricingTableSearchSetting(TableTypeEnum As enumPricingTableType, ByRef SearchSetting As clsPricingEffectiveDate.EnumSearchSettings) As Boolean
        'Returns the search setting of the specific pricing table and also whether an entry has been found on the collection
        Dim bOK As Boolean = False

        Try
            'First, do exact match on TableTypeEnum
            For Each PricingTable As clsPricingTable In lstCodeTables
                If PricingTable.TableTypeEnum = TableTypeEnum Then
                    ' There is no Exit For here, so if several tables share the same
                    ' TableTypeEnum, the setting of the last one in lstCodeTables is the one
                    ' returned.
                    SearchSetting = TableSearchSettings(PricingTable.PricingTableLineNumber - 1)
                    bOK = True
                End If
            Next

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function
    ''' <summary>
    ''' The search date is set first, and the table IDs are then copied by the overload below.
    ''' </summary>
    Public Sub AssignToPricingSearch(ByRef typPricingSearch As cls_PricingSearch, dtSearchDate As Date, Optional ByVal OnlySet_TableTypeEnum As enumPricingTableType = Nothing)
        Try
            typPricingSearch.SearchDate = dtSearchDate

            Call AssignToPricingSearch(typPricingSearch, OnlySet_TableTypeEnum)

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Sub AssignToPricingSearch(ByRef typPricingSearch As cls_PricingSearch, Optional ByVal OnlySet_TableTypeEnum As enumPricingTableType = Nothing)
        'Update the passed pricing search class with Id values from the lstCodeTables:
        'Note that the default value should ALWAYS be considered in the search variables unless specifically overridden during the search process

        Dim bSetThis As Boolean

        Try
            ' prmPricingCode must be set before this call. Otherwise the exception goes to the
            ' handler before any table ID is copied.
            typPricingSearch.PricingCodeID = prmPricingCode.ID

            For Each PricingTable As clsPricingTable In lstCodeTables
                ' An omitted OnlySet_TableTypeEnum is Nothing, which is 0 for an enum. Zero or any
                ' negative value therefore assigns every table.
                If OnlySet_TableTypeEnum > 0 Then
                    'Only set the indicated TableTypeEnum
                    bSetThis = (OnlySet_TableTypeEnum = PricingTable.TableTypeEnum)
                Else
                    bSetThis = True
                End If

                If bSetThis Then
                    'Assign value of match for LineNumber - 
                    Select Case PricingTable.PricingTableLineNumber
                        Case 1 : typPricingSearch.PricingTableID_1 = PricingTable.TableID
                        Case 2 : typPricingSearch.PricingTableID_2 = PricingTable.TableID
                        Case 3 : typPricingSearch.PricingTableID_3 = PricingTable.TableID
                        Case 4 : typPricingSearch.PricingTableID_4 = PricingTable.TableID
                        Case 5 : typPricingSearch.PricingTableID_5 = PricingTable.TableID
                        Case 6 : typPricingSearch.PricingTableID_6 = PricingTable.TableID
                        Case 7 : typPricingSearch.PricingTableID_7 = PricingTable.TableID
                        Case 8 : typPricingSearch.PricingTableID_8 = PricingTable.TableID
                        Case 9 : typPricingSearch.PricingTableID_9 = PricingTable.TableID
                        Case 10 : typPricingSearch.PricingTableID_10 = PricingTable.TableID
                        Case 11 : typPricingSearch.PricingTableID_11 = PricingTable.TableID
                        Case 12 : typPricingSearch.PricingTableID_12 = PricingTable.TableID
                    End Select
                End If
            Next
        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Function AssignValuesToPricingCode(typServiceCharge As DBStructure.cls_WMS_ServiceCharge, Optional lOrderLineIndex As Long = 0) As cls_PricingSearch
        Dim typPricingSearch As New cls_PricingSearch

        Try
            ' The table values must be filled before the search is reset, because the reset builds
            ' the criteria from them. ChargeDate.Date drops the time so the search compares whole
            ' days.
            AssignPricingTableValues(typServiceCharge, lOrderLineIndex)

            'and assign to Pricing Search so that lantaviaPricingEngine can run through the Pricing Tables to find the correct search
            ResetPricingSearch(typPricingSearch, typServiceCharge.ChargeDate.Date)  'once values have been assigned, reset the criteria

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' On an exception the caller still gets a search object, but it may be only partly filled.
        Return typPricingSearch
    End Function

    Public Sub AssignPricingTableValues(typServiceCharge As DBStructure.cls_WMS_ServiceCharge, Optional lOrderLineIndex As Long = 0)
        'In transport, multiple pallets of different types can be manifested for the same Job. In the warehouse a service could have a differing charge by job based on quantity rather than pallet.

        Try
            ' The keys are copied to a list first because writing a value into the
            ' SortedDictionary while enumerating its live Keys collection would invalidate the
            ' enumerator and throw on the next step.
            For Each lKey As enumPricingTableType In _dicAllTableValues.Keys.ToList
                'Every search is based on the debtorID and chargedate:
                Select Case lKey
                    Case enumPricingTableType.Debtor : _dicAllTableValues(lKey) = typServiceCharge.DebtorID
                    Case enumPricingTableType.FromZone : _dicAllTableValues(lKey) = 0        'At the moment method of charging based on zone for warehouse is not used
                    Case enumPricingTableType.ToZone : _dicAllTableValues(lKey) = 0          'At the moment method of charging based on zone for warehouse is not used
                    Case enumPricingTableType.ChargeZone
                        ' A positive lOrderLineIndex is used without a bounds check. An index past
                        ' the end throws, and the exception stops the whole key loop, so later
                        ' keys keep their earlier values. When there are no lines, the zone keeps
                        ' whatever value it had before.
                        If lOrderLineIndex > 0 Then
                            _dicAllTableValues(lKey) = typServiceCharge.ServiceChargeLines(lOrderLineIndex).ChargeZoneID
                        ElseIf Not typServiceCharge.ServiceChargeLines Is Nothing AndAlso typServiceCharge.ServiceChargeLines.Length > 0 Then
                            'Should only have 1 zone per service charge
                            _dicAllTableValues(lKey) = typServiceCharge.ServiceChargeLines(0).ChargeZoneID
                        End If
                    Case enumPricingTableType.Product : _dicAllTableValues(lKey) = 0        'CAN'T CHARGE PER MOVEMENT - SPECIFIC PRODUCT CODE
                    Case enumPricingTableType.Receiver : _dicAllTableValues(lKey) = 0       'CAN'T CHARGE PER MOVEMENT - SPECIFIC RECEIVER ACCOUNT
                    Case enumPricingTableType.Driver : _dicAllTableValues(lKey) = 0       'At the moment method of charging based on driver for warehouse is not used
                    Case enumPricingTableType.Principal : _dicAllTableValues(lKey) = typServiceCharge.PrincipalID               'VITAL FOR STORAGE CHARGES
                    ' The warehouse key takes the charge's own warehouse, and the parent warehouse
                    ' ID is passed on separately.
                    Case enumPricingTableType.Warehouse : _dicAllTableValues(lKey) = typServiceCharge.WarehouseID : Call AssignParentTableValue(lKey, typServiceCharge._ParentWarehouseID)
                    Case enumPricingTableType.TotalCubicRange : _dicAllTableValues(lKey) = 0
                    Case enumPricingTableType.TotalItemRange : _dicAllTableValues(lKey) = 0
                    Case enumPricingTableType.ChargeType : _dicAllTableValues(lKey) = 0
                    Case enumPricingTableType.ServiceCode
                        'This has the same value in Orders Screen for each Order Line - LinearView so we will only pick up the value for the Base Charge Lines
                        If Not typServiceCharge.ServiceChargeLines Is Nothing AndAlso lOrderLineIndex < typServiceCharge.ServiceChargeLines.Count Then
                            _dicAllTableValues(lKey) = typServiceCharge.ServiceChargeLines(lOrderLineIndex).ChargeTypeID
                        End If
                    Case enumPricingTableType.ProductGroup
                        If Not typServiceCharge.ServiceChargeLines Is Nothing AndAlso lOrderLineIndex < typServiceCharge.ServiceChargeLines.Count Then
                            _dicAllTableValues(lKey) = typServiceCharge.ServiceChargeLines(lOrderLineIndex).ProductGroupID
                        End If
                    Case enumPricingTableType.UnitOfMeasure
                        If Not typServiceCharge.ServiceChargeLines Is Nothing AndAlso lOrderLineIndex < typServiceCharge.ServiceChargeLines.Count Then
                            _dicAllTableValues(lKey) = typServiceCharge.ServiceChargeLines(lOrderLineIndex).UOMID
                        End If

                End Select

                Call ResetFeedbackCriteria(lKey)
            Next
        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The result is always a list and never Nothing. It is empty when nothing is found or an error
    ''' occurs. An omitted lMainCriteriaID is 0.
    ''' </summary>
    Public Function GetExtraChargePricingHeaders(typSearch As cls_PricingSearch, lstAllChargeableProductIDs As List(Of Long), Optional ByVal eReciprocalType As eReciprocalTypes = eReciprocalTypes.FixedByConsignment, Optional bDoNotMatchThisPricingCode As Boolean = True, Optional bRestrictToExtraChargesOnly As Boolean = False, Optional bRestrictToHavingSameMainCriteria As Boolean = False, Optional bIncludeNonSpecific As Boolean = True, Optional lMainCriteriaID As Long = Nothing) As List(Of Long)
        'We don't want to add an extra charge that is the same as a Main Code
        GetExtraChargePricingHeaders = New List(Of Long)

        Try
            Dim strSQL As String = String.Empty

            Dim lstPricingHeaders As List(Of PricingCodeCharge)
            Select Case eInternalPricingEnum
                Case enumInternalPricingCode.Transport_Main_GeneralFreight
                    'Get Extra Charges that are missing from the Jobcard - use a document that is based on value passed through
                    strSQL = GetSQL_ExtraChargeHeaders(typSearch, eReciprocalType, bDoNotMatchThisPricingCode)
                    lstPricingHeaders = GetPricingHeaders(strSQL, bRestrictToHavingSameMainCriteria, lMainCriteriaID, bIncludeNonSpecific)

                Case Else
                    'Get Extra Charges that are missing from the Jobcard - use a document that is based on value passed through
                    strSQL = GetSQL_ExtraChargeHeaders(typSearch, eReciprocalType, bDoNotMatchThisPricingCode)
                    lstPricingHeaders = GetPricingHeaders(strSQL, bRestrictToHavingSameMainCriteria, lMainCriteriaID, bIncludeNonSpecific)

            End Select

            If lstPricingHeaders Is Nothing OrElse lstPricingHeaders.Count = 0 Then Exit Try

            'Update list to include only one unique instance of each pricing code matching the list - all matches are the same and the criteria/date are the same
            Dim lstDistinct As List(Of PricingCodeCharge) = (From x As PricingCodeCharge In lstPricingHeaders Group By key = x.PricingCodeID Into g = Group Select g.First).ToList

            GetExtraChargePricingHeaders.Clear()

            For Each PricingCodeCharge As PricingCodeCharge In lstDistinct
                ' When bRestrictToExtraChargesOnly is False, every distinct code is returned. When
                ' it is True, only codes flagged PossibleExtraCharge are returned.
                If Not bRestrictToExtraChargesOnly OrElse PricingCodeCharge.PossibleExtraCharge Then GetExtraChargePricingHeaders.Add(PricingCodeCharge.PricingCodeID)
            Next

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class

End Namespace
