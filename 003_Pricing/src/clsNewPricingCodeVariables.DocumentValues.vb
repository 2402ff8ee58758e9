Imports Pricing.clsPricingCode.enumInternalPricingCode
Imports CommonLibrary
Imports DBStructure

Namespace Pricing
Partial Public Class clsNewPricingCodeVariables

    Private Sub AssignPricingTableValues(ByVal typWMSPricingDetail As WMS_PricingDetail)
        Try
            ' WMS / 3PL pricing
            For Each eTempKey As enumPricingTableType In _dicAllTableValues.Keys.ToList
                Select Case eTempKey
                    Case enumPricingTableType.Debtor
                        _dicAllTableValues(eTempKey) = typWMSPricingDetail.CustomerID
                        ' The parent debtor is passed alongside the debtor so that a parent's
                        ' rates can also apply. Warehouse below does the same with the parent
                        ' warehouse.
                        AssignParentTableValue(eTempKey, typWMSPricingDetail.ParentDebtorID)
                    Case enumPricingTableType.Principal
                        _dicAllTableValues(eTempKey) = typWMSPricingDetail.PrincipalID
                    Case enumPricingTableType.Warehouse
                        _dicAllTableValues(eTempKey) = typWMSPricingDetail.WarehouseID
                        AssignParentTableValue(eTempKey, typWMSPricingDetail.ParentWarehouseID)
                    Case enumPricingTableType.ChargeZone
                        _dicAllTableValues(eTempKey) = typWMSPricingDetail.ChargeZoneID
                    Case enumPricingTableType.ServiceCode
                        _dicAllTableValues(eTempKey) = typWMSPricingDetail.ServiceCodeID
                    Case enumPricingTableType.ProductGroup
                        _dicAllTableValues(eTempKey) = typWMSPricingDetail.ProductGroupID
                    Case enumPricingTableType.UnitOfMeasure
                        _dicAllTableValues(eTempKey) = typWMSPricingDetail.UnitOfMeasureID
                    Case enumPricingTableType.ChargeType
                        _dicAllTableValues(eTempKey) = typWMSPricingDetail.ChargeTypeID
                    Case enumPricingTableType.TotalCubicRange
                        ' The cubic and item range IDs are keyed by the customer, and the item
                        ' range also depends on the charge type.
                        _dicAllTableValues(eTempKey) = clsTransportPricingCommon.GetTotalCubicParamID(_typConnection, typWMSPricingDetail.TotalCubic, typWMSPricingDetail.CustomerID)
                    Case enumPricingTableType.TotalItemRange
                        _dicAllTableValues(eTempKey) = clsTransportPricingCommon.GetTotalItemsParamID(_typConnection, typWMSPricingDetail.TotalItems, typWMSPricingDetail.CustomerID, typWMSPricingDetail.ChargeTypeID)
                    Case enumPricingTableType.BinClass
                        _dicAllTableValues(eTempKey) = typWMSPricingDetail.BinClassID
                    Case enumPricingTableType.PackageType
                        _dicAllTableValues(eTempKey) = typWMSPricingDetail.PackageTypeID
                    Case enumPricingTableType.PalletType
                        _dicAllTableValues(eTempKey) = typWMSPricingDetail.PalletTypeID
                End Select

                ' Every key gets its feedback criteria reset, including keys no Case matched.
                ResetFeedbackCriteria(eTempKey)
            Next
        Catch ex As Exception
            ' Errors are handed to the handler and not rethrown, so the dictionary may be only
            ' partly filled.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Function AssignValuesToPricingCode(ByRef typWMSPricingDetail As WMS_PricingDetail) As Pricing.cls_PricingSearch
        '----------------------------------------------------------------------------------------------------
        ' Procedure 	:	AssignValuesToPricingCode
        ' Purpose 		:	Assign values to Pricing Code tables - WMS \ 3PL
        '
        ' Variables		:   
        ' Returns 		:	cls_PricingSearch
        ' Notes		    :   This is the procedure called to find rate for WMS \ 3PL
        '
        ' Modification history :
        '
        ' Date      Reason	
        ' 23 mar 09 Initial Version (TD-8992)
        '----------------------------------------------------------------------------------------------------
        Dim typPricingSearch As New cls_PricingSearch

        Try

            'Assign values to tables
            AssignPricingTableValues(typWMSPricingDetail)
            ' This runs only after all table values are filled. The WMS pricing date is used as
            ' given, with no time stripped.
            ResetPricingSearch(typPricingSearch, typWMSPricingDetail.PricingDate)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The search object is returned even when filling failed.
        Return typPricingSearch
    End Function

#Region "Transport Function"
    Private Sub AssignPricingTableValues(ByVal typConsignment As cls_TMS_Consignment, Optional lConLineIndex As Long = 0)
        '----------------------------------------------------------------------------------------------------
        ' Procedure 	:	AssignPricingTableValues
        ' Purpose 		:	In this procedure assign values to pricing codes - Transport
        '
        ' Variables		:   typConsignment: contains values that needs to be search for pricing rate
        ' Returns 		:	Nothing	
        ' Notes		    :   
        '
        ' Modification history :
        '
        ' Date      Reason
        ' ??        Original
        ' 23 Aug 13 HHT-1461 - Apply reciprocal rates for additional charges
        '----------------------------------------------------------------------------------------------------
        Try
            ' Keys are copied with ToList because writing a value back into the SortedDictionary
            ' while enumerating its live Keys collection would invalidate the enumerator. Only
            ' tables already present as keys are filled; no key is ever added here.
            For Each eTempKey As enumPricingTableType In _dicAllTableValues.Keys.ToList
                Select Case eTempKey
                    Case enumPricingTableType.Debtor
                        _dicAllTableValues(eTempKey) = typConsignment.DebtorID
                        AssignParentTableValue(eTempKey, typConsignment.Customer.ParentID)
                    Case enumPricingTableType.FromZone
                        ' With reciprocal delivery zones the consignment's To zone is searched as
                        ' From and the From zone as To. Areas and depots below swap the same way
                        ' under their own flags.
                        If UsingReciprocalDeliveryZones = True Then
                            _dicAllTableValues(eTempKey) = typConsignment._ToDeliveryZoneID
                        Else
                            _dicAllTableValues(eTempKey) = typConsignment._FromDeliveryZoneID
                        End If

                    Case enumPricingTableType.ToZone
                        If UsingReciprocalDeliveryZones = True Then
                            _dicAllTableValues(eTempKey) = typConsignment._FromDeliveryZoneID
                        Else
                            _dicAllTableValues(eTempKey) = typConsignment._ToDeliveryZoneID
                        End If

                    Case enumPricingTableType.ChargeZone
                        ' The reciprocal charge zone is used only when UsingReciprocalChargeZone
                        ' is True. ReciprocalChargeZoneID must already be set before this runs.
                        If UsingReciprocalChargeZone = True Then
                            _dicAllTableValues(eTempKey) = ReciprocalChargeZoneID
                        Else
                            _dicAllTableValues(eTempKey) = typConsignment.ChargeZoneID
                        End If

                    Case enumPricingTableType.Product
                        Dim lCommodityID As Long = 0
                        ' An index past the last consignment line leaves the commodity at 0. When
                        ' a chargeable commodity with a positive ID is found, it replaces the
                        ' line's own commodity.
                        If lConLineIndex < typConsignment.ConsignmentLines.Length Then
                            lCommodityID = typConsignment.ConsignmentLines(lConLineIndex).CommodityID
                            If lCommodityID > 0 Then
                                Dim typChargeableCommodity As cls_ConsignmentLineCommodityChargeDetail = clsCommodityFunction.GetChargeableCommodity(lCommodityID, typConsignment.ConsignmentLines(lConLineIndex)._CommodityCode, _typConnection, Nothing)
                                If typChargeableCommodity.ChargeableCommodityID > 0 Then
                                    lCommodityID = typChargeableCommodity.ChargeableCommodityID
                                End If
                            End If
                        End If
                        _dicAllTableValues(eTempKey) = lCommodityID

                    Case enumPricingTableType.TransportMode
                        _dicAllTableValues(eTempKey) = typConsignment.TransportModeID
                    Case enumPricingTableType.SenderArea
                        If UsingReciprocalAreas = True Then
                            _dicAllTableValues(eTempKey) = typConsignment.ReceiverAreaID
                        Else
                            _dicAllTableValues(eTempKey) = typConsignment.SenderAreaID
                        End If

                    Case enumPricingTableType.ReceiverArea
                        If UsingReciprocalAreas = True Then
                            _dicAllTableValues(eTempKey) = typConsignment.SenderAreaID
                        Else
                            _dicAllTableValues(eTempKey) = typConsignment.ReceiverAreaID
                        End If

                    Case enumPricingTableType.FromDepot
                        If UsingReciprocalDepots = True Then
                            _dicAllTableValues(eTempKey) = typConsignment.DeliveryDepotID
                        Else
                            _dicAllTableValues(eTempKey) = typConsignment.PickupDepotID
                        End If

                    Case enumPricingTableType.ToDepot
                        If UsingReciprocalDepots = True Then
                            _dicAllTableValues(eTempKey) = typConsignment.PickupDepotID
                        Else
                            _dicAllTableValues(eTempKey) = typConsignment.DeliveryDepotID
                        End If

                    Case enumPricingTableType.TransportContractor
                        'If value is already set from a supplier rate the maintain the previously set supplier as the rate may
                        'have been set for a particular supplier
                        If _dicAllTableValues(eTempKey) <= 0 Then
                            _dicAllTableValues(eTempKey) = typConsignment.SubcontractorID
                        End If

                    Case enumPricingTableType.Sender
                        _dicAllTableValues(eTempKey) = typConsignment.SenderID
                    Case enumPricingTableType.Receiver
                        _dicAllTableValues(eTempKey) = typConsignment.ReceiverID
                    Case enumPricingTableType.FreightType
                        _dicAllTableValues(eTempKey) = typConsignment.FreightTypeID
                    Case enumPricingTableType.CustomerGroup
                        _dicAllTableValues(eTempKey) = typConsignment.Customer.CustomGroupID
                    Case enumPricingTableType.TotalCubicRange
                        ' The cubic and item range IDs are looked up per debtor. Both depend on
                        ' the consignment totals at the moment of the call.
                        _dicAllTableValues(eTempKey) = clsTransportPricingCommon.GetTotalCubicParamID(_typConnection, typConsignment.GetTotalCubic(-1), typConsignment.DebtorID)
                    Case enumPricingTableType.TotalItemRange
                        _dicAllTableValues(eTempKey) = clsTransportPricingCommon.GetTotalItemsParamID(_typConnection, typConsignment.GetTotalItems(), typConsignment.DebtorID, typConsignment.ChargeTypeID)
                    Case enumPricingTableType.Warehouse
                        ' Transport pricing never searches by warehouse or charge item, so both
                        ' are forced to 0.
                        _dicAllTableValues(eTempKey) = 0
                    Case enumPricingTableType.ChargeType
                        _dicAllTableValues(eTempKey) = typConsignment.ChargeTypeID
                    Case enumPricingTableType.ChargeItem
                        _dicAllTableValues(eTempKey) = 0
                    ' These tables are left with whatever value they already hold for transport.
                    ' ResetFeedbackCriteria below still runs for them because it sits outside the
                    ' Select.
                    Case enumPricingTableType.Creditor
                    Case enumPricingTableType.CalculationMethod
                    Case enumPricingTableType.ReciprocalPricing
                    Case enumPricingTableType.FlatOrCumulative
                    Case enumPricingTableType.Principal
                    Case enumPricingTableType.SubContractorZone
                    Case enumPricingTableType.BinLocationType
                    Case enumPricingTableType.ProductGroup
                    Case enumPricingTableType.PackageType
                    Case enumPricingTableType.ValueAddingType
                    Case enumPricingTableType.FuelPriceRange
                    Case enumPricingTableType.Driver
                    Case enumPricingTableType.DeliveryCondition
                    Case enumPricingTableType.InventoryProduct
                    Case enumPricingTableType.UnitOfMeasure
                    Case enumPricingTableType.ProductType
                End Select
                ResetFeedbackCriteria(eTempKey)
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Function AssignValuesToPricingCode(ByVal typConsignment As cls_TMS_Consignment, Optional lConLineIndex As Long = 0) As Pricing.cls_PricingSearch
        '----------------------------------------------------------------------------------------------------
        ' Procedure 	:	AssignValuesToPricingCode
        ' Purpose 		:	Assign values to Pricing Code tables - Transport
        '
        ' Variables		:   typConsignment: contains values that needs to be search for pricing rate
        ' Returns 		:	cls_PricingSearch
        ' Notes		    :   Procedure called from Transportation Function
        '
        ' Modification history :
        '
        ' Date      Reason
        ' ??        Original
        ' 23 Mar 09 TD-8992 - Changed naming of these pricing values used in Inter City Pricing
        '----------------------------------------------------------------------------------------------------
        Dim typPricingSearch As New cls_PricingSearch
        Try
            'Assign values to tables
            AssignPricingTableValues(typConsignment, lConLineIndex)

            ' Time of day is dropped from the consignment date before it is used as the pricing
            ' date.
            ResetPricingSearch(typPricingSearch, typConsignment.Consignment_Date.Date)
            ' This runs after the search is built. It records the consignment's unswapped IDs, so
            ' the Original* fields never reflect the reciprocal flags.
            AssignDeliveryAreaVariables(typConsignment)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPricingSearch
    End Function

    ''' <summary>
    ''' Builds a transport search for one extra-charge line. The ExtraCharge table holds that line's
    ''' ChargeID, or 0 when the index is past the last line.
    ''' </summary>
    Public Function AssignExtraChargeValuesToPricingCode(ByVal typConsignment As cls_TMS_Consignment, Optional iChargeLineIndex As Integer = 0) As Pricing.cls_PricingSearch
        '----------------------------------------------------------------------------------------------------
        ' Procedure 	:	AssignExtraChargeValuesToPricingCode
        ' Purpose 		:	Assign values to Pricing Extra Charge Code tables - Transport
        '
        ' Variables		:   typConsignment: contains values that needs to be search for pricing rate
        ' Returns 		:	cls_PricingSearch
        ' Notes		    :   Procedure called from Transportation Function
        '
        ' Modification history :
        '
        ' Date      Reason
        ' 29May2012 68294 Extra Charge Pricing Code
        '----------------------------------------------------------------------------------------------------
        Dim typPricingSearch As New cls_PricingSearch

        Try
            'Assign values to tables
            AssignPricingTableValues(typConsignment, 0)
            ' This call must come after AssignPricingTableValues, because it only overwrites the
            ' ExtraCharge key and leaves every other table as just filled.
            AssignPricingTableExtraChargeValues(typConsignment, iChargeLineIndex)

            ResetPricingSearch(typPricingSearch, typConsignment.Consignment_Date.Date)
            AssignDeliveryAreaVariables(typConsignment)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPricingSearch
    End Function

    Private Sub AssignPricingTableExtraChargeValues(ByVal typConsignment As cls_TMS_Consignment, Optional lChargeLineIndex As Long = 0)
        '----------------------------------------------------------------------------------------------------
        ' Procedure 	:	AssignPricingTableExtraChargeValues
        ' Purpose 		:	In this procedure assign values to pricing codes - Transport
        '
        ' Variables		:   typConsignment: contains values that needs to be search for pricing rate
        ' Returns 		:	Nothing	
        ' Notes		    :   
        '
        ' Modification history :
        '
        ' Date      Reason
        ' 29May2012 68294 Extra Charge Pricing Code
        '----------------------------------------------------------------------------------------------------
        '
        Try
            For Each eTempKey As enumPricingTableType In _dicAllTableValues.Keys.ToList
                Select Case eTempKey
                    Case enumPricingTableType.ExtraCharge
                        ' An index at or past the number of extra-charge lines sets ExtraCharge to
                        ' 0. For example, 2 lines with index 2 gives 0.
                        If lChargeLineIndex < typConsignment.ExtraChargeLines.Length Then
                            _dicAllTableValues(eTempKey) = typConsignment.ExtraChargeLines(lChargeLineIndex).ChargeID
                        Else
                            _dicAllTableValues(eTempKey) = 0
                        End If
                End Select
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Fills the display codes used on the surcharge tabs. Any ID of zero or less gives an empty
    ''' code and a description starting with "* ... not found".
    ''' </summary>
    Private Sub AssignDeliveryAreaVariables(ByVal typConsignment As cls_TMS_Consignment)
        Try
            'Now assign the new codes for areas, zones and depot codes that will be
            'Used to display the codes in the surcharges tabs
            SenderAreaID = typConsignment.SenderAreaID
            ReceiverAreaID = typConsignment.ReceiverAreaID
            DebtorID = typConsignment.DebtorID

            OriginalChargeZoneID = typConsignment.ChargeZoneID
            OriginalFromDelZoneID = typConsignment._FromDeliveryZoneID
            OriginalToDelZoneID = typConsignment._ToDeliveryZoneID
            OriginalFromAreaID = typConsignment.SenderAreaID
            OriginalToAreaID = typConsignment.ReceiverAreaID
            OriginalFromDepotID = typConsignment.PickupDepotID
            OriginalToDepotID = typConsignment.DeliveryDepotID

            ' When PickupDepotID is 0, FromDepotCode becomes "" and FromDepotDesc becomes "*
            ' Sender Depot not found". The same pattern applies to the other depot, the areas and
            ' the zones below.
            If typConsignment.PickupDepotID > 0 Then
                FromDepotCode = typConsignment._FromDepotCode
                FromDepotDesc = typConsignment._FromDepotDesc
            Else
                FromDepotCode = ""
                FromDepotDesc = "* Sender Depot not found"
            End If

            If typConsignment.DeliveryDepotID > 0 Then
                ToDepotCode = typConsignment._ToDepotCode
                ToDepotDesc = typConsignment._ToDepotDesc
            Else
                ToDepotCode = ""
                ToDepotDesc = "* Receiver Depot not found"
            End If

            If typConsignment.SenderAreaID > 0 Then
                FromAreaCode = typConsignment._SenderAreaCode
                FromAreaDesc = typConsignment._SenderAreaDescription
            Else
                FromAreaCode = ""
                FromAreaDesc = "* Sender Area not found"
            End If

            If typConsignment.ReceiverAreaID > 0 Then
                ToAreaCode = typConsignment._ReceiverAreaCode
                ToAreaDesc = typConsignment._ReceiverAreaDescription
            Else
                ToAreaCode = ""
                ToAreaDesc = "* Receiver Area not found"
            End If
            If typConsignment._FromDeliveryZoneID > 0 Then
                SenderDelZoneCode = typConsignment._FromDeliveryZoneCode
                SenderDelZoneDesc = typConsignment._FromDeliveryZoneDesc
            Else
                SenderDelZoneCode = ""
                SenderDelZoneDesc = "* Sender Delivery Zone not found"
            End If

            If typConsignment._ToDeliveryZoneID > 0 Then
                ReceiverDelZoneCode = typConsignment._ToDeliveryZoneCode
                ReceiverDelZoneDesc = typConsignment._ToDeliveryZoneDesc
            Else
                ReceiverDelZoneCode = ""
                ReceiverDelZoneDesc = "* Receiver Delivery Zone not found"
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Function LoadAllExtraChargePricingCodes(typConsignment As cls_TMS_Consignment, _
                                    lstAllChargeableProductIDs As List(Of Long), _
                                    Optional IncludeNonSpecific As Boolean = True) As List(Of clsNewPricingCodeVariables)
        '-------------------------------------------------------------------------------
        ' Procedure:    LoadAllExtraChargePricingCodes 
        ' Purpose:      This function fetches all chargeable pricing codes into collection
        '               from a consigment ID. An optional parameter indicates if Non specific
        '               codes such as "open" or "default" should also be returned
        ' Returns:      a collection of ChargeablePricingCode objects based on
        '               the flags provided
        ' ------------------------------------------------------------------------------
        ' History:
        ' When                  What
        ' 23 ocT 2013           Add Order Charges Tab
        '
        '-------------------------------------------------------------------------------
        Dim colPricingCodes As New List(Of clsNewPricingCodeVariables)

        ' No exception leaves this method; failures go to Err_Handler.
        Try
            Dim typPricingSearch As New cls_PricingSearch
            Dim lstChargePricingHeaders As List(Of Long)
            Dim blnLoadPricingCode As Boolean

            'Reset collection
            colPricingCodes.Clear()

            'create pricing code search object based on the given consignment
            typPricingSearch = AssignValuesToPricingCode(typConsignment, 0)

            ' Check if reciprocal areas, depots and zones need to be used in the
            ' search.
            GetReciprocalChargeZone()
            GetReciprocalDeliveryZones()
            GetReciprocalAreas()
            GetReciprocalDepots()

            ' Now set all the pricing tables for partial matching - this is the best way to start
            ' the search for pricing codes

            Dim arrSearchSetting() As clsPricingEffectiveDate.EnumSearchSettings = _
                SetPricingTableSearchSetting(clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)
            ' Debtor is the only table left in the search, set to SearchAlsoForZero.
            SetPricingTableSearchSetting(enumPricingTableType.Debtor, clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero)

            ' Check if the consignment has specific charges rate applied from Orders Module
            ' and we are using specific charge pricing code.  If so we need to
            ' change the debtor to be Flat not SearchAlsoZero
            Dim blnApplySpecificCharges = False
            ' This is True only when the consignment's charge-type pricing code is this code and
            ' the code is the override-prices-on-consignment kind. It is passed negated as the
            ' fourth argument of the header search.
            If typConsignment._ChargeTypePricingCodeID = prmPricingCode.ID AndAlso eInternalPricingEnum = enumInternalPricingCode.TMS_GenericCharge_OverridePricesOnConsignment Then blnApplySpecificCharges = True

            ' Get a collection of chargeable pricing codes headers for the given search
            lstChargePricingHeaders = GetExtraChargePricingHeaders(typPricingSearch, lstAllChargeableProductIDs, eReciprocalTypes.AnyDirection, Not blnApplySpecificCharges, False, False, IncludeNonSpecific, 0)

            ' A Nothing result from the header search yields an empty list, not Nothing.
            If lstChargePricingHeaders Is Nothing Then Return colPricingCodes

            ' for each returned charge pricing code, check if it exisits in the collection
            ' if not create a new pricing code instance and add to collection
            For Each lPricingCodeID As Long In lstChargePricingHeaders
                ' assume code to be loaded
                blnLoadPricingCode = True

                ' Check if pricing code already exists
                ' in the collection
                For Each clsItem As clsNewPricingCodeVariables In colPricingCodes
                    ' A header ID already present in the list is not loaded again, so each pricing
                    ' code appears at most once. The scan does not stop at the first match, which
                    ' only costs time.
                    If clsItem.prmPricingCode.ID = lPricingCodeID Then blnLoadPricingCode = False
                Next clsItem

                'if not already added, then load if from database
                'and add to collection
                If blnLoadPricingCode Then
                    ' Each new ID is read from the database into its own
                    ' clsNewPricingCodeVariables instance.
                    Dim clsNewPricingCode As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lPricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)

                    colPricingCodes.Add(clsNewPricingCode)
                End If
            Next lPricingCodeID

            ' Reset the setting to Initial state
            SetPricingTableSearchSetting(arrSearchSetting)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return colPricingCodes

    End Function

    Public Function ExplainSearchFailure(ByVal typConsignment As cls_TMS_Consignment, _
                                                            ByRef typInPricingSearch As cls_PricingSearch) As String
        ' With no exclusion list, every table in lstCodeTables is explained.
        Dim lstExcludeTables As List(Of enumPricingTableType) = Nothing
        Return ExplainSearchFailure(typConsignment, typInPricingSearch, lstExcludeTables)
    End Function

    Public Function ExplainSearchFailure(ByVal typConsignment As cls_TMS_Consignment, _
                                                            ByRef typInPricingSearch As cls_PricingSearch, _
                                                            ByVal eExcludeTable As enumPricingTableType) As String
        Dim lstExcludeTables As New List(Of enumPricingTableType)
        ' Wraps the single excluded table in a list so that one implementation serves all
        ' overloads.
        lstExcludeTables.Add(eExcludeTable)
        Return ExplainSearchFailure(typConsignment, typInPricingSearch, lstExcludeTables)

    End Function
    ''' <summary>
    ''' Builds the text from the captions and value codes of lstCodeTables. For example, one table
    ''' with code X followed by one with no code gives "&lt;caption1&gt; = X, &lt;caption2&gt;".
    ''' </summary>
    Public Function ExplainSearchFailure(ByVal typConsignment As cls_TMS_Consignment, _
                                                            ByRef typInPricingSearch As cls_PricingSearch, _
                                                            ByRef lstExcludeTables As List(Of enumPricingTableType)) As String
        '--------------------------------------------------------------------------------------
        ' ExplainSearchFailure
        '
        ' This function should be restricted to the Transport module only, which requires the dependancy
        ' to be taken on a consignment in its header. From the consignment and  a pricing code variable, 
        ' a user friendly message explaining this failure is built and the message returned to the called
        '
        ' 28 Nov 11 Original
        ' 18 Apr 12 Optimised code and allowed to exclude one table
        '
        '--------------------------------------------------------------------------------------
        Dim strError As String = ""

        Try

            'For each table in the pricing code, check its current value and build up a list
            '(using the pricing code tables objects DescDispCaptions) of all the conditions
            'used to try to find a rate

            'Loops through Tables
            For Each clsPricingCodeTable In lstCodeTables

                'If not to be excluded from explanation
                If lstExcludeTables Is Nothing OrElse Not lstExcludeTables.Contains(clsPricingCodeTable.TableTypeEnum) Then

                    Dim strValueCode As String = ""
                    Select Case clsPricingCodeTable.TableTypeEnum
                        ' These tables describe how a rate is calculated rather than what the
                        ' search matched on, so they add nothing to the explanation.
                        Case enumPricingTableType.CalculationMethod, _
                              enumPricingTableType.ReciprocalPricing, _
                             enumPricingTableType.FlatOrCumulative, _
                               enumPricingTableType.ValueAddingType

                    Case Else
                        'Get the TMS code value for the current table type
                        strValueCode = GetTableValueCode(clsPricingCodeTable, typConsignment)

                        'Otherwise build the dominant search conditions together into a list to give to the user
                        'Add a comma separation for any created previously in the string
                        If strError <> "" Then
                            ' The separator is added only when something has already been written,
                            ' so the text never starts with a comma.
                            strError &= ", "
                        End If

                        'add the Table's Dominant Search Condition to error
                        strError &= GetDominantDisplayCaption(clsPricingCodeTable)

                        'if the table has a value code (has TMS code, other than the non-specific TMS code)
                        If strValueCode <> "" Then
                            'Add the condition value to error
                            strError &= " = " & strValueCode
                        End If
                    End Select

                End If
            Next clsPricingCodeTable

        Catch ex As Exception
            ' After an exception the text built so far is returned, possibly empty.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        'Note: If no error string is created, but failure is generated from a Dominant table lookup, the source code is possibly dependant on a
        '       new condition added to a new type of pricing code that has not been factored for

        Return strError
    End Function
#End Region

#Region "Customer Order"
    Private Sub AssignPricingTableValues(ByVal typCustomerOrder As cls_CustomerOrder, Optional lOrderLineIndex As Long = 0)
        '----------------------------------------------------------------------------------------------------
        ' Procedure 	:	AssignPricingTableValues
        ' Purpose 		:	In this procedure assign values to pricing codes - Customer Order
        '
        ' Variables		:   typCustomerOrder: contains values that needs to be search for pricing rate
        ' Returns 		:	Nothing	
        ' Notes		    :   
        '
        ' Modification history :
        '
        ' Date      Reason
        ' ??        Original
        '----------------------------------------------------------------------------------------------------
        '
        Try
            For Each eTempKey As enumPricingTableType In _dicAllTableValues.Keys.ToList
                Select Case eTempKey
                    Case enumPricingTableType.Debtor
                        _dicAllTableValues(eTempKey) = typCustomerOrder.CustomerID
                        AssignParentTableValue(eTempKey, typCustomerOrder.Customer.ParentID)
                    Case enumPricingTableType.ChargeZone
                        If UsingReciprocalChargeZone = True Then
                            _dicAllTableValues(eTempKey) = ReciprocalChargeZoneID
                        Else
                            _dicAllTableValues(eTempKey) = typCustomerOrder.ChargeZoneID
                        End If

                    ' Customer orders have no delivery zones or product, so these tables are
                    ' searched as 0.
                    Case enumPricingTableType.FromZone
                        _dicAllTableValues(eTempKey) = 0

                    Case enumPricingTableType.ToZone
                        _dicAllTableValues(eTempKey) = 0

                    ' BinClass is also forced to 0 below.
                    Case enumPricingTableType.Product
                        _dicAllTableValues(eTempKey) = 0

                    Case enumPricingTableType.Receiver
                        _dicAllTableValues(eTempKey) = typCustomerOrder.DestinationID

                    Case enumPricingTableType.Principal
                        _dicAllTableValues(eTempKey) = typCustomerOrder.PrincipalID
                    Case enumPricingTableType.ProductGroup
                        ' When there are no order lines, or the index is past the last line,
                        ' ProductGroup keeps its existing value rather than being set to zero.
                        ' ServiceCode and UnitOfMeasure below follow the same rule.
                        If Not (typCustomerOrder.CustomerOrderLines Is Nothing OrElse _
                               lOrderLineIndex >= typCustomerOrder.CustomerOrderLines.Count) Then
                            _dicAllTableValues(eTempKey) = typCustomerOrder.CustomerOrderLines(lOrderLineIndex)._ProductGroupID
                        End If

                    Case enumPricingTableType.Warehouse
                        _dicAllTableValues(eTempKey) = typCustomerOrder.WarehouseID
                        AssignParentTableValue(eTempKey, typCustomerOrder._ParentWarehouseID)


                    Case enumPricingTableType.TotalCubicRange
                        Dim decTotalCubic As Decimal
                        decTotalCubic = typCustomerOrder.GetTotalCubic(_typConnection)
                        ' The cubic and item ranges are looked up by the principal's customer ID,
                        ' not by typCustomerOrder.CustomerID.
                        _dicAllTableValues(eTempKey) = clsTransportPricingCommon.GetTotalCubicParamID(_typConnection, decTotalCubic, typCustomerOrder.Principal.CustomerID)


                    Case enumPricingTableType.TotalItemRange
                        Dim iTotalItems As Integer
                        iTotalItems = typCustomerOrder.GetTotalItems(_typConnection)
                        _dicAllTableValues(eTempKey) = clsTransportPricingCommon.GetTotalItemsParamID(_typConnection, iTotalItems, typCustomerOrder.Principal.CustomerID, typCustomerOrder.ChargeTypeID)

                    Case enumPricingTableType.ChargeType
                        _dicAllTableValues(eTempKey) = typCustomerOrder.ChargeTypeID

                    Case enumPricingTableType.ServiceCode
                        If Not (typCustomerOrder.CustomerOrderLines Is Nothing OrElse _
                               lOrderLineIndex >= typCustomerOrder.CustomerOrderLines.Count) Then
                            _dicAllTableValues(eTempKey) = typCustomerOrder.CustomerOrderLines(lOrderLineIndex).ChargingMethodID
                        End If


                    Case enumPricingTableType.UnitOfMeasure
                        If Not (typCustomerOrder.CustomerOrderLines Is Nothing OrElse _
                               lOrderLineIndex >= typCustomerOrder.CustomerOrderLines.Count) Then
                            _dicAllTableValues(eTempKey) = typCustomerOrder.CustomerOrderLines(lOrderLineIndex).ChargingUOMID
                        End If

                    Case enumPricingTableType.BinClass
                        _dicAllTableValues(eTempKey) = 0

                    Case enumPricingTableType.Driver
                    Case enumPricingTableType.DeliveryCondition
                    Case enumPricingTableType.InventoryProduct
                    Case enumPricingTableType.ProductType

                End Select
                ResetFeedbackCriteria(eTempKey)

            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    Public Function AssignValuesToPricingCode(ByVal typCustomerOrder As cls_CustomerOrder, Optional lOrderLineIndex As Long = 0) As Pricing.cls_PricingSearch
        '----------------------------------------------------------------------------------------------------
        ' Procedure 	:	AssignValuesToPricingCode
        ' Purpose 		:	Assign values to Pricing Code tables - Customer Order
        '
        ' Variables		:   typCustomerOrder: contains values that needs to be search for pricing rate
        ' Returns 		:	cls_PricingSearch
        ' Notes		    :   Procedure called from Transportation Function
        '
        ' Modification history :
        '
        ' Date      Reason	
        ' ??        Original
        '----------------------------------------------------------------------------------------------------
        '
        Dim typPricingSearch As New cls_PricingSearch
        Try
            'Assign values to tables
            AssignPricingTableValues(typCustomerOrder, lOrderLineIndex)

            ResetPricingSearch(typPricingSearch, typCustomerOrder.OrderDate.Date)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPricingSearch
    End Function

    ''' <summary>
    ''' Same steps as the consignment version, but without reciprocal lookups and with Principal
    ''' kept in the search. The settings returned at the next step are not put back afterwards.
    ''' </summary>
    Public Function LoadAllExtraChargePricingCodes(typCustomerOrder As cls_CustomerOrder, _
                                    lstAllChargeableProductIDs As List(Of Long), _
                                    Optional IncludeNonSpecific As Boolean = True) As List(Of clsNewPricingCodeVariables)
        '-------------------------------------------------------------------------------
        ' Procedure:    LoadAllExtraChargePricingCodes 
        ' Purpose:      This function fetches all chargeable pricing codes into collection
        '               from a consigment ID. An optional parameter indicates if Non specific
        '               codes such as "open" or "default" should also be returned
        ' Returns:      a collection of ChargeablePricingCode objects based on
        '               the flags provided
        ' ------------------------------------------------------------------------------
        ' History:
        ' When                  What
        ' 03 Aug 2012           Moved this from Extra Charge to its own file
        ' 23 ocT 2013           Add Order Charges Tab
        '
        '-------------------------------------------------------------------------------
        Dim colPricingCodes As New List(Of clsNewPricingCodeVariables)

        Try
            Dim typPricingSearch As New cls_PricingSearch
            Dim lstChargePricingHeaders As List(Of Long)
            Dim blnLoadPricingCode As Boolean

            'Reset collection
            colPricingCodes.Clear()

            'create pricing code search object based on the given consignment
            typPricingSearch = AssignValuesToPricingCode(typCustomerOrder, 0)

            ' Now set all the pricing tables for partial matching - this is the best way to start
            ' the search for pricing codes

            Dim arrSearchSetting() As clsPricingEffectiveDate.EnumSearchSettings = _
                SetPricingTableSearchSetting(clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch)
            ' Debtor and Principal are the two tables left in the search, each set to
            ' SearchAlsoForZero.
            SetPricingTableSearchSetting(enumPricingTableType.Debtor, clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero)
            SetPricingTableSearchSetting(enumPricingTableType.Principal, clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero)

            ' Get a collection of chargeable pricing codes headers for the given search
            ' For customer order there is no need of reciprocal search
            lstChargePricingHeaders = GetExtraChargePricingHeaders(typPricingSearch, lstAllChargeableProductIDs, eReciprocalTypes.FixedByConsignment, False, True, False, IncludeNonSpecific, 0)

            ' A Nothing result from the header search yields an empty list.
            If lstChargePricingHeaders Is Nothing Then Return colPricingCodes

            ' for each returned charge pricing code, check if it exisits in the collection
            ' if not create a new pricing code instance and add to collection
            For iCount = 0 To lstChargePricingHeaders.Count - 1
                ' assume code to be loaded
                blnLoadPricingCode = True

                ' Check if pricing code already exists
                ' in the collection
                For Each clsItem As clsNewPricingCodeVariables In colPricingCodes
                    ' A header ID already loaded is skipped, so each pricing code appears once.
                    If clsItem.prmPricingCode.ID = lstChargePricingHeaders(iCount) Then blnLoadPricingCode = False
                Next clsItem

                'if not already added, then load if from database
                'and add to collection
                If blnLoadPricingCode Then
                    Dim clsNewPricingCode As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lstChargePricingHeaders(iCount), _typConnection.chlHandler, _typConnection.prmParameters, False)

                    colPricingCodes.Add(clsNewPricingCode)
                End If
            Next iCount
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return colPricingCodes

    End Function
#End Region

End Class
End Namespace
