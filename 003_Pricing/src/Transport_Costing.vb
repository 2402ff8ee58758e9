' Computes the cost lines of a transport manifest by looking up pricing rates and writing the
' results into the manifest's extra-cost list. The constructor resolves each pricing code to its
' numeric ID once and keeps it in a field. GetCost then drops every cost line that is not
' overridden and calls the per-cost routines in a fixed order: shipping and AQIS for shipping
' routes, subcontractor fixed and hourly cost, then pickup/delivery or line haul, and last the
' shipping fuel surcharge, which sums the totals already added. Each routine fills a
' cls_PricingSearch and runs a fallback search that blanks table keys when the exact match fails.
' The result goes to AddCostToManifest, which appends a new line or replaces the existing one,
' keeping any overridden total. Each method and the constructor catch their own exceptions and
' report them through the connection's error handler rather than throwing.
Imports DBConnector
Imports ICSGrid.clsGrid
Imports ManageParameters
Imports DBStructure
Imports CentralHandlerLibrary
Imports CommonLibrary

Namespace Pricing
Public Class Transport_Costing
#Region "Declarations"
    ''' <summary>
    ''' Pricing code IDs for each cost type, resolved once in the constructor. A code that does not
    ''' resolve leaves its field at zero, because Val returns zero for text that is not numeric.
    ''' </summary>
    Private _lShippingCostID As Long
    Private _lSubcontractorCostID As Long
    Private _lSubCostHrID As Long
    Private _lLineHaulCostID As Long
    Private _lPickupDeliveryCostID As Long
    Private _lExtraCharge_AqisID As Long
    Private _lExtraCharge_DemurrageID As Long
    Private _lOnforwardingCostID As Long
    Private _lShippingFuelSurchargeID As Long
    Private _lShippingCost_LinearMetreID As Long
    Private _lShippingCost_SquareMetreID As Long

    ''' <summary>
    ''' Cubic pricing code IDs, used only by GetCubicConversion: one for onforwarding and one for
    ''' goods received.
    ''' </summary>
    Private _lPricingCodeID_Onforwarding_Cubic As Long
    Private _lPricingCodeID_Cubic As Long

    ''' <summary>
    ''' Kept after construction because GetCubicConversion reads the FlagField1 value of the cubic
    ''' codes on each call.
    ''' </summary>
    Private _typPricingCodeInfo As PricingCodeInformation
    ''' <summary>
    ''' Supplies the error handler, the parameters and the database connector that every lookup and
    ''' query in the class uses.
    ''' </summary>
    Private _typConnection As clsConnectionVars
#End Region
#Region "Repository"
#Region "Property"
    ''' <summary>
    ''' Exposes the onforwarding pricing code ID so a caller can put it into the search it passes to
    ''' GetOnforwardingCost. Setting it affects only this instance.
    ''' </summary>
    Public Property OnforwardingCostID() As Long
        Get
            OnforwardingCostID = _lOnforwardingCostID
        End Get
        Set(value As Long)
            _lOnforwardingCostID = value
        End Set
    End Property
#End Region

#Region "Method"
    ''' <summary>
    ''' Builds the code-to-ID cache. All later searches read these fields, so an instance is only as
    ''' current as the pricing codes were when it was created.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection

            _typPricingCodeInfo = New PricingCodeInformation(typConnection.chlHandler, typConnection.prmParameters)
            ' GetData returns an object. It is turned into text and then into a number with Val,
            ' so an empty or non-numeric result becomes ID 0.
            _lShippingCostID = Val(_typPricingCodeInfo.GetData("SHIP_COST", ReturnTypes.ID).ToString)
            _lSubcontractorCostID = Val(_typPricingCodeInfo.GetData("SUB_COST", ReturnTypes.ID).ToString)
            _lSubCostHrID = Val(_typPricingCodeInfo.GetData("SUB_COST_HR", ReturnTypes.ID).ToString)
            _lLineHaulCostID = Val(_typPricingCodeInfo.GetData("LH_COST", ReturnTypes.ID).ToString)
            _lPickupDeliveryCostID = Val(_typPricingCodeInfo.GetData("PUD_COST", ReturnTypes.ID).ToString)
            _lExtraCharge_AqisID = Val(_typPricingCodeInfo.GetData("AQIS_COST", ReturnTypes.ID).ToString)
            _lExtraCharge_DemurrageID = Val(_typPricingCodeInfo.GetData("DEM_COST", ReturnTypes.ID).ToString)
            _lOnforwardingCostID = Val(_typPricingCodeInfo.GetData("ONF_COST", ReturnTypes.ID).ToString)
            _lShippingFuelSurchargeID = Val(_typPricingCodeInfo.GetData("FL_COST", ReturnTypes.ID).ToString)

            ' The cubic codes are stored separately from the cost codes because they price goods
            ' by volume for a debtor, not by manifest.
            _lPricingCodeID_Onforwarding_Cubic = Val(_typPricingCodeInfo.GetData("OCUB", ReturnTypes.ID).ToString)
            _lPricingCodeID_Cubic = Val(_typPricingCodeInfo.GetData("CUBIC", ReturnTypes.ID).ToString)

            _lShippingCost_LinearMetreID = Val(_typPricingCodeInfo.GetData("SHIP_LM_COST", ReturnTypes.ID).ToString)
            _lShippingCost_SquareMetreID = Val(_typPricingCodeInfo.GetData("SHIP_SM_COST", ReturnTypes.ID).ToString)
        Catch ex As Exception
            ' If any lookup throws, the fields after it stay zero. The handler is reached through
            ' the parameter, since the field may be the only thing already set.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Linear scan that returns True at the first line whose pricing code matches. An empty list
    ''' gives False.
    ''' </summary>
    Private Function CostExist(ByVal typExtraCost As List(Of cls_TMS_ManifestExtraCost), ByVal lCostingID As Long) As Boolean
        Dim blnCostExist As Boolean = False
        Try
            For Each typItem As cls_TMS_ManifestExtraCost In typExtraCost
                If typItem._PricingCodeID = lCostingID Then
                    blnCostExist = True
                    Exit For
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnCostExist
    End Function

    ''' <summary>
    ''' Returns the position of the first line carrying the pricing code, or -1 when there is none.
    ''' Callers treat -1 as "not present".
    ''' </summary>
    Private Function GetManifestExtraCostIndex(ByVal typManifestExtraCosts As List(Of cls_TMS_ManifestExtraCost), ByVal lPricingCodeID As Long) As Integer
        Dim intIndex As Integer = -1
        Try
            For Each typManifestExtraCost As cls_TMS_ManifestExtraCost In typManifestExtraCosts
                If typManifestExtraCost._PricingCodeID = lPricingCodeID Then
                    ' After the loop finds the matching item, IndexOf locates that item's position
                    ' in the same list.
                    intIndex = typManifestExtraCosts.IndexOf(typManifestExtraCost)
                    Exit For
                End If
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return intIndex
    End Function

    ''' <summary>
    ''' Builds a fresh cost line from the extra-cost catalogue entry for the pricing code and the
    ''' computed quantity, rate and total. It appends the line, or replaces the existing line for
    ''' that code. ByRef allows the list itself to be updated for the caller.
    ''' </summary>
    Private Function AddCostToManifest(ByRef typManifestExtraCosts As List(Of cls_TMS_ManifestExtraCost), ByVal lPricingCodeID As Long, ByVal decQty As Decimal, ByVal decRate As Decimal, ByVal decTotal As Decimal) As Boolean
        Dim blnReturn As Boolean = False
        Try

            ' The existing position is found before the replacement is built, so the old line's
            ' override state can be read further down.
            Dim intIndex As Integer = GetManifestExtraCostIndex(typManifestExtraCosts, lPricingCodeID)
            Dim typReplaceManifestExtraCost As New DBStructure.cls_TMS_ManifestExtraCost
            Dim typExtraCost As cls_TMS_ExtraCost

            ' The catalogue entry supplies the charge ID, code, description, default unit of
            ' measure and fuel levy flag. The pricing data supplies only quantity, rate and total.
            typExtraCost = DBStructure.clsExtraCost.GetTMS_ExtraCostPricingCodeID(lPricingCodeID, _typConnection)

            With typReplaceManifestExtraCost
                .ChargeID = typExtraCost.ID
                ._ChargeCode = typExtraCost.Code
                .Description = typExtraCost.Description
                ' A recalculated line starts as not overridden. The override flag returns only by
                ' copying it from an existing overridden line further down.
                .Override = YesNoType.No
                .Quantity = decQty
                .Rate = decRate
                .Total = decTotal
                .UOMID = typExtraCost.DefaultUOMID
                ' The unit code is looked up from the default UOM ID so the line carries both the
                ' ID and its display code.
                ._UOMCode = DBStructure.clsUnitOfMeasureVar.GetValue(typExtraCost.DefaultUOMID, _typConnection, ReturnTypes.Code)

                ._PricingCodeID = lPricingCodeID
                ' Copied so that GetTotalForFuelLevySurcharge can include or exclude this line
                ' when it builds the surcharge base.
                ._ApplyFuelLevy = typExtraCost.ApplyFuelLevy
            End With

            If intIndex < 0 Then
                typManifestExtraCosts.Add(typReplaceManifestExtraCost)
            Else
                ' An overridden line keeps its manual total while quantity and rate are refreshed.
                ' For example, an overridden total of 500 against a computed 420 stays at 500.
                If (typManifestExtraCosts.Item(intIndex).Override = YesNoType.Yes) Then
                    typReplaceManifestExtraCost.Override = YesNoType.Yes
                    typReplaceManifestExtraCost.Total = typManifestExtraCosts.Item(intIndex).Total
                End If
                ' Replaced in place, so the line keeps its position in the list.
                typManifestExtraCosts.Item(intIndex) = typReplaceManifestExtraCost
            End If
            ' True means the line was added or replaced without an exception. It does not mean a
            ' non-zero amount was found.
            blnReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Deletes every line for the pricing code that is not overridden. Overridden lines for that
    ''' code survive, and a list with no match is left unchanged.
    ''' </summary>
    Private Function RemoveCostFromManifest(ByRef typManifestExtraCosts As List(Of cls_TMS_ManifestExtraCost), ByVal lPricingCodeID As Long) As Boolean
        Dim blnReturn As Boolean = False
        Try
            ' Matches are collected first and removed in a second loop, because removing from a
            ' List(Of T) while a For Each runs over it throws an InvalidOperationException.
            Dim typRemoveManifestExtraCosts As New List(Of DBStructure.cls_TMS_ManifestExtraCost)
            For Each typManifestExtraCost As cls_TMS_ManifestExtraCost In typManifestExtraCosts
                With typManifestExtraCost
                    If ._PricingCodeID = lPricingCodeID And typManifestExtraCost.Override = YesNoType.No Then
                        typRemoveManifestExtraCosts.Add(typManifestExtraCost)
                    End If
                End With
            Next
            For Each typRemoveManifestExtraCost As cls_TMS_ManifestExtraCost In typRemoveManifestExtraCosts
                typManifestExtraCosts.Remove(typRemoveManifestExtraCost)
            Next
            blnReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Prices pickup and delivery by load type and route. The rate is multiplied by whichever is
    ''' larger, the scaled cubic or the weight, and the total is raised to the minimum charge.
    ''' </summary>
    Private Sub GetCost_PickUpDelivery(ByRef typManifest As cls_TMS_Manifest)
        Try
            With typManifest
                ' The cubic is scaled by 1000 so it can be compared with the total weight. For
                ' example, a cubic of 2.5 gives 2500, which beats a weight of 1800, so 2500
                ' becomes the search quantity.
                Dim decLDM As Decimal = (._TotalCubic * 1000)
                ' --------------
                ' Search For The Cubic Rate
                Dim typPricingSearch As New cls_PricingSearch

                typPricingSearch.PricingCodeID = _lPickupDeliveryCostID
                typPricingSearch.PricingTableID_1 = .LoadTypeID
                typPricingSearch.PricingTableID_2 = .RouteCodeID
                If (decLDM > ._TotalWeight) Then
                    typPricingSearch.SearchQuantity = decLDM
                Else
                    typPricingSearch.SearchQuantity = typManifest._TotalWeight
                End If
                typPricingSearch.SearchDate = .DateEntered
                ' GetPickupDeliveryCost may replace typPricingSearch with a fallback search, so
                ' the rate and minimum below come from whichever search matched.
                If (GetPickupDeliveryCost(typPricingSearch) = TrueFalseErrorType.True) Then
                    Dim decTotal As Decimal
                    With typPricingSearch
                        ' Example: a variable rate of 0.12 times a quantity of 2500 gives 300.
                        ' With a minimum of 350, the total becomes 350.
                        decTotal = .VariableValue * .SearchQuantity
                    End With
                    If decTotal < typPricingSearch.MinimumValue Then decTotal = typPricingSearch.MinimumValue
                    AddCostToManifest(.ManifestExtraCosts, _lPickupDeliveryCostID, typPricingSearch.SearchQuantity, typPricingSearch.VariableValue, decTotal)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Looks up a fixed subcontractor charge keyed by subcontractor, route, load type and vehicle
    ''' type. It adds the charge as a single unit whose rate equals its total.
    ''' </summary>
    Private Sub GetCost_SubContractorCost_Old(ByRef typManifest As cls_TMS_Manifest)
        Try
            With typManifest
                ' --------------
                ' Search For The Fixed Rate
                Dim typPricingSearch As New cls_PricingSearch

                typPricingSearch.PricingCodeID = _lSubcontractorCostID
                typPricingSearch.PricingTableID_1 = .SubcontractorID
                typPricingSearch.PricingTableID_2 = .RouteCodeID
                typPricingSearch.PricingTableID_3 = .LoadTypeID
                typPricingSearch.PricingTableID_4 = .VehicleTypeID
                typPricingSearch.SearchDate = .DateEntered
                ' GetSubcontractorCost_Old relaxes load type and vehicle type when the exact match
                ' fails. Subcontractor and route are never blanked.
                If (GetSubcontractorCost_Old(typPricingSearch) = TrueFalseErrorType.True) Then
                    AddCostToManifest(.ManifestExtraCosts, _lSubcontractorCostID, 1, typPricingSearch.FixedValue, typPricingSearch.FixedValue)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the subcontractor cost from clsTransportMainCosting, which is run against this
    ''' manifest, instead of from a pricing-table search.
    ''' </summary>
    Private Sub GetCost_SubContractorCost(ByRef typManifest As cls_TMS_Manifest)
        Try
            Dim typCosting As New clsTransportMainCosting(_typConnection)

            ' Only the manifest is set, with no consignment, so the calculation runs for the
            ' manifest as a whole.
            typCosting.Consignment = Nothing
            typCosting.Manifest = typManifest

            ' When the calculation reports failure, any non-overridden subcontractor line is
            ' removed and nothing is added.
            If Not (typCosting.Calculate) Then
                RemoveCostFromManifest(typManifest.ManifestExtraCosts, _lSubcontractorCostID)
                Exit Sub
            End If

            ' The carrier cost from the calculation becomes both the rate and the total of a
            ' one-unit line.
            Dim decCost As Decimal = typCosting.CarrierCost
            AddCostToManifest(typManifest.ManifestExtraCosts, _lSubcontractorCostID, 1, decCost, decCost)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prices subcontractor or driver time as an hourly rate multiplied by the charged hours. It
    ''' tries up to four progressively looser pricing searches before giving up.
    ''' </summary>
    Private Sub GetCost_SubCostHr(ByRef typManifest As cls_TMS_Manifest)
        Try
            ' Charged hours win. A value of zero falls back to the manifest hours.
            Dim decChargeHour As Decimal = typManifest.ChargedHours
            Dim decHourlyRate As Decimal = 0
            Dim decTotal As Decimal = 0
            Dim decCostHr As Decimal = 0


            ' When the subcontractor cost is overridden on the manifest, the method returns before
            ' any lookup and leaves the cost lines as they are.
            If (typManifest.OverrideSubCost = YesNoType.Yes) Then Exit Sub
            If decChargeHour = 0 Then decChargeHour = typManifest.ManifestHours

            ' The subcontractor's creditor hourly rate takes priority over the driver's. This rate
            ' is used only when the pricing table's matched rate is zero or negative.
            If (typManifest.SubcontractorID > 0) Then
                decCostHr = clsSubcontractor.GetSubcontractor(typManifest.SubcontractorID, _typConnection).Creditor.HourlyRate
            ElseIf (typManifest.DriverID > 0) Then
                decCostHr = clsDriver.GetTMS_Driver(typManifest.DriverID, _typConnection).HourlyRate
            Else
                ' No Subcontractor And No Driver Don't Know Who To Pay
                Exit Sub
            End If

            With typManifest
                Dim eRet As TrueFalseErrorType

                ' --------------
                ' Search For The Fixed Rate
                Dim typPricingSearch As New cls_PricingSearch

                ' First attempt: an exact match on subcontractor, driver, route, load type and
                ' vehicle type. Every attempt resets all fields, because the previous search may
                ' have replaced the object or blanked fields in it.
                typPricingSearch.PricingCodeID = _lSubCostHrID
                typPricingSearch.PricingTableID_1 = .SubcontractorID
                typPricingSearch.PricingTableID_2 = .DriverID
                typPricingSearch.PricingTableID_3 = .RouteCodeID
                typPricingSearch.PricingTableID_4 = .LoadTypeID
                typPricingSearch.PricingTableID_5 = .VehicleTypeID
                typPricingSearch.SearchDate = .DateEntered
                eRet = GetSubCostHr_Search(typPricingSearch)
                ' Second attempt, only when there is a subcontractor: drop the driver and keep the
                ' route.
                If eRet = TrueFalseErrorType.False AndAlso .SubcontractorID > 0 Then
                    typPricingSearch.PricingCodeID = _lSubCostHrID
                    typPricingSearch.PricingTableID_1 = .SubcontractorID
                    typPricingSearch.PricingTableID_2 = 0
                    typPricingSearch.PricingTableID_3 = .RouteCodeID
                    typPricingSearch.PricingTableID_4 = .LoadTypeID
                    typPricingSearch.PricingTableID_5 = .VehicleTypeID
                    typPricingSearch.SearchDate = .DateEntered
                    eRet = GetSubCostHr_Search(typPricingSearch)
                End If
                ' Third attempt: keep the driver and drop the route. This also runs when there is
                ' no subcontractor, so a driver-only manifest gets two attempts.
                If eRet = TrueFalseErrorType.False Then
                    typPricingSearch.PricingCodeID = _lSubCostHrID
                    typPricingSearch.PricingTableID_1 = .SubcontractorID
                    typPricingSearch.PricingTableID_2 = .DriverID
                    typPricingSearch.PricingTableID_3 = 0
                    typPricingSearch.PricingTableID_4 = .LoadTypeID
                    typPricingSearch.PricingTableID_5 = .VehicleTypeID
                    typPricingSearch.SearchDate = .DateEntered
                    eRet = GetSubCostHr_Search(typPricingSearch)
                End If
                ' Fourth attempt, subcontractor only: drop both driver and route, leaving
                ' subcontractor, load type and vehicle type.
                If eRet = TrueFalseErrorType.False AndAlso .SubcontractorID > 0 Then
                    typPricingSearch.PricingCodeID = _lSubCostHrID
                    typPricingSearch.PricingTableID_1 = .SubcontractorID
                    typPricingSearch.PricingTableID_2 = 0
                    typPricingSearch.PricingTableID_3 = 0
                    typPricingSearch.PricingTableID_4 = .LoadTypeID
                    typPricingSearch.PricingTableID_5 = .VehicleTypeID
                    typPricingSearch.SearchDate = .DateEntered
                    eRet = GetSubCostHr_Search(typPricingSearch)
                End If
                ' Example: the matched rate is 0 and the driver's hourly rate is 45, so 45 times 8
                ' charged hours gives 360. If no search matches at all, no line is added, even
                ' when a person rate exists.
                If (eRet = TrueFalseErrorType.True) Then
                    decHourlyRate = typPricingSearch.FixedValue
                    If decHourlyRate <= 0 Then
                        decHourlyRate = decCostHr
                    End If
                    decTotal = decHourlyRate * decChargeHour

                    ' Quantity is the hours and rate is the hourly rate, so the stored line shows
                    ' how its total was formed.
                    AddCostToManifest(.ManifestExtraCosts, _lSubCostHrID, decChargeHour, decHourlyRate, decTotal)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Tries the search exactly. If that fails and both load type (table 4) and vehicle type (table
    ''' 5) are set, it tries one search with table 4 blanked and one with table 5 blanked. If both
    ''' match, the larger FixedValue wins; if one matches, it is used; if neither matches, both are
    ''' blanked. If only one of the two is set, that one is blanked and the search retried. If
    ''' neither is set, the result stays False. ByRef lets the chosen search replace the caller's
    ''' object.
    ''' </summary>
    Friend Function GetSubCostHr_Search(ByRef typPricingSearch As cls_PricingSearch) As DBConnector.TrueFalseErrorType
        Dim eRet As TrueFalseErrorType = TrueFalseErrorType.False
        Try
            With typPricingSearch
                ' Search For The Debtor, Location & Zone
                eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                If (eRet = TrueFalseErrorType.False) Then
                    If .PricingTableID_4 > 0 And .PricingTableID_5 > 0 Then
                        Dim eRetA As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.False
                        Dim eRetB As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.False
                        ' Two search objects come from Clone: one is given a blank table 4 and the
                        ' other a blank table 5, so each can be tried and compared.
                        Dim typBackUpSearchA As Pricing.cls_PricingSearch = typPricingSearch.Clone
                        Dim typBackupSearchB As Pricing.cls_PricingSearch = typPricingSearch.Clone

                        typBackupSearchB.PricingTableID_4 = 0

                        eRetA = clsPricing.GetPricingValues(typBackupSearchB, _typConnection)

                        typBackUpSearchA.PricingTableID_5 = 0
                        eRetB = clsPricing.GetPricingValues(typBackUpSearchA, _typConnection)
                        If eRetA = TrueFalseErrorType.True And eRetB = TrueFalseErrorType.True Then
                            ' Example: the search without table 4 returns 50 and the search
                            ' without table 5 returns 40, so 50 is chosen. A tie goes to the
                            ' search without table 4.
                            If typBackupSearchB.FixedValue >= typBackUpSearchA.FixedValue Then
                                eRet = eRetA
                                typPricingSearch = typBackupSearchB
                            Else
                                eRet = eRetB
                                typPricingSearch = typBackUpSearchA
                            End If
                        ElseIf eRetA = TrueFalseErrorType.True And eRetB = TrueFalseErrorType.False Then
                            eRet = eRetA
                            typPricingSearch = typBackupSearchB
                        ElseIf eRetA = TrueFalseErrorType.False And eRetB = TrueFalseErrorType.True Then
                            eRet = eRetB
                            typPricingSearch = typBackUpSearchA
                        Else
                            ' Neither one-key relaxation matched, so the search is retried with
                            ' both keys blanked on the caller's own object.
                            typPricingSearch.PricingTableID_4 = 0
                            typPricingSearch.PricingTableID_5 = 0
                            eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                        End If
                    ' Only load type is set, so it alone is dropped. When neither is set, no
                    ' further search is made.
                    ElseIf .PricingTableID_4 > 0 And .PricingTableID_5 <= 0 Then
                        typPricingSearch.PricingTableID_4 = 0
                        eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                    ElseIf .PricingTableID_4 <= 0 And .PricingTableID_5 > 0 Then
                        typPricingSearch.PricingTableID_5 = 0
                        eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                    End If
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eRet
    End Function

    ''' <summary>
    ''' Fixed shipping charge keyed by carrier, route and load type, added as a one-unit line.
    ''' GetShippingCost retries without the load type.
    ''' </summary>
    Private Sub GetCost_ShippingCost(ByRef typManifest As cls_TMS_Manifest)
        Try
            With typManifest
                ' --------------
                ' Search For The Fixed Rate
                Dim typPricingSearch As New cls_PricingSearch

                typPricingSearch.PricingCodeID = _lShippingCostID
                typPricingSearch.PricingTableID_1 = .CarrierID
                typPricingSearch.PricingTableID_2 = .RouteCodeID
                typPricingSearch.PricingTableID_3 = .LoadTypeID
                typPricingSearch.SearchDate = .DateEntered
                ' No line is added when neither search matches. GetCost has already removed any
                ' earlier non-overridden shipping line.
                If (GetShippingCost(typPricingSearch) = TrueFalseErrorType.True) Then
                    AddCostToManifest(.ManifestExtraCosts, _lShippingCostID, 1, typPricingSearch.FixedValue, typPricingSearch.FixedValue)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' AQIS charge keyed by carrier and route, with GetExtraCost_AQIS dropping the route on a miss.
    ''' The fixed value is raised to the minimum, so a fixed 80 with a minimum of 100 gives 100.
    ''' </summary>
    Private Sub GetCost_AQISCost(ByRef typManifest As cls_TMS_Manifest)
        Try
            With typManifest
                ' --------------
                ' Search For The Fixed Rate
                Dim typPricingSearch As New cls_PricingSearch

                typPricingSearch.PricingCodeID = _lExtraCharge_AqisID
                typPricingSearch.PricingTableID_1 = .CarrierID
                typPricingSearch.PricingTableID_2 = .RouteCodeID
                typPricingSearch.SearchDate = .DateEntered
                If (GetExtraCost_AQIS(typPricingSearch) = TrueFalseErrorType.True) Then
                    Dim decValue As Decimal = typPricingSearch.FixedValue
                    If decValue < typPricingSearch.MinimumValue Then decValue = typPricingSearch.MinimumValue
                    AddCostToManifest(.ManifestExtraCosts, _lExtraCharge_AqisID, 1, decValue, decValue)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prices shipping per linear metre using the quantity already stored on the existing linear
    ''' metre line. GetCost keeps that line when the load type requires a quantity. Returns False
    ''' when no rate is found, so GetCost falls back to square metre pricing.
    ''' </summary>
    Private Function GetCost_ShippingCost_LinearMetre(ByRef typManifest As cls_TMS_Manifest) As Boolean
        Dim blnReturn As Boolean = False
        Try
            With typManifest
                ' --------------
                ' Search For The Fixed Rate
                Dim typPricingSearch As New cls_PricingSearch

                typPricingSearch.PricingCodeID = _lShippingCost_LinearMetreID
                typPricingSearch.PricingTableID_1 = .CarrierID
                typPricingSearch.PricingTableID_2 = .RouteCodeID
                typPricingSearch.PricingTableID_3 = .LoadTypeID
                typPricingSearch.SearchDate = .DateEntered
                ' A missing rate returns False before the quantity is read, leaving the list
                ' untouched.
                If (GetShippingCost_LinearMetre(typPricingSearch) = TrueFalseErrorType.True) Then
                    Dim intIndex As Integer = GetManifestExtraCostIndex(.ManifestExtraCosts, _lShippingCost_LinearMetreID)
                    Dim decQuantity As Decimal
                    ' With no existing line the quantity is 0, so a zero-total line is still added
                    ' and the method returns True.
                    If intIndex < 0 Then
                        decQuantity = 0
                    Else
                        decQuantity = .ManifestExtraCosts(intIndex).Quantity
                    End If
                    ' Example: a stored quantity of 12.5 at a rate of 30 gives 375. The result of
                    ' AddCostToManifest becomes the method's result.
                    blnReturn = AddCostToManifest(.ManifestExtraCosts, _lShippingCost_LinearMetreID, decQuantity, typPricingSearch.FixedValue, decQuantity * typPricingSearch.FixedValue)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Finds the pricing effective-date record for the square metre code by carrier and route, and
    ''' returns its quantity breaks. It returns an empty array when no record applies or an
    ''' exception occurs.
    ''' </summary>
    Private Function GetQuantityBreak_ShippingCostSquareMetre(typManifest As cls_TMS_Manifest) As cls_PricingQuantityBreak()
        ' Declaring the upper bound as -1 creates a zero-length array, so callers can test Length
        ' without checking for Nothing.
        Dim typItemReturn(-1) As cls_PricingQuantityBreak

        Try
            Dim typPricingEffDate As cls_PricingEffectiveDate
            Dim typPricingSearch As New cls_PricingSearch

            With typManifest
                typPricingSearch.PricingCodeID = _lShippingCost_SquareMetreID
                typPricingSearch.PricingTableID_1 = .CarrierID
                typPricingSearch.PricingTableID_2 = .RouteCodeID
                typPricingSearch.SearchDate = .DateEntered
                typPricingEffDate = clsPricingEffectiveDate.GetPricingEffectiveDate(typPricingSearch, _typConnection)

                ' An ID below 1 means no effective record matched the carrier, route and date, so
                ' the empty array is returned.
                If (typPricingEffDate.ID < 1) Then
                    Return typItemReturn
                End If

                ' Later code uses element 0's QtyFrom as the minimum width and scans from the last
                ' element down. The order of the returned breaks therefore decides which band
                ' applies.
                typItemReturn = clsPricingQuantityBreak.GetPricingQuantityBreak_ByPricingEffectiveID(typPricingEffDate.ID, _typConnection)
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typItemReturn
    End Function

    ''' <summary>
    ''' Prices shipping by square metre per consignment line on the manifest, using width bands.
    ''' Returns True without recalculating when the existing line is overridden, and False when
    ''' there is nothing to price, which lets GetCost fall back to other shipping methods.
    ''' </summary>
    Private Function GetCost_ShippingCost_SquareMetre(ByRef typManifest As cls_TMS_Manifest) As Boolean
        Dim blnReturn As Boolean = False
        Try
            ' The query below selects by manifest ID, so an unsaved manifest with ID below 1
            ' cannot be priced this way and gets False.
            If typManifest.ID < 1 Then
                Return blnReturn
            End If

            With typManifest
                Dim intIndex As Integer = GetManifestExtraCostIndex(.ManifestExtraCosts, _lShippingCost_SquareMetreID)

                ' If cost override, then don't recalc cost , exit sub
                If intIndex > -1 AndAlso .ManifestExtraCosts.Item(intIndex).Override = YesNoType.Yes Then
                    blnReturn = True
                    Return blnReturn
                End If
            End With

            ' Get the quantity break pricing
            Dim typPricingQuantityBreaks As cls_PricingQuantityBreak() = GetQuantityBreak_ShippingCostSquareMetre(typManifest)

            ' Validate
            If typPricingQuantityBreaks.Length < 1 Then
                Return blnReturn
            End If

            Dim strSql As String = ""
            Dim data As DataSet = Nothing
            Dim decTotal As Decimal = 0

            ' The query lists the width and area of each consignment line whose consignment is on
            ' this manifest through TMS_ManifestLine.LocationReferenceID, skipping lines narrower
            ' than the lowest band. For example, width 250 and length 400 give 250 × 400 / 10000 =
            ' 10 square metres.
            strSql &= "DECLARE @MinWidth AS DECIMAL(20,6)" & vbNewLine
            strSql &= "DECLARE @ManifestID AS BIGINT" & vbNewLine
            ' The first band's QtyFrom is multiplied by 100 so it can be compared with the stored
            ' widths. Both numbers are inserted into the SQL text directly.
            strSql &= "SET @MinWidth = " & typPricingQuantityBreaks(0).QtyFrom & " * 100 -- (Metre convert into MilliMetre)" & vbNewLine
            strSql &= "SET @ManifestID = " & typManifest.ID & vbNewLine
            strSql &= "SELECT " & vbNewLine
            strSql &= "	CL.Width As Width" & vbNewLine
            strSql &= "	, ((CL.Width * CL.Length) / 10000) AS SquareMetre " & vbNewLine
            strSql &= "FROM" & vbNewLine
            strSql &= "	TMS_ManifestLine AS ManifestLine" & vbNewLine
            strSql &= "	INNER JOIN TMS_ConsignmentLine CL ON (" & vbNewLine
            strSql &= "		ManifestLine.LocationReferenceID = @ManifestID " & vbNewLine
            strSql &= "		AND ManifestLine.ConsignmentID = CL.ConsignmentID" & vbNewLine
            strSql &= "		AND CL.Width >= @MinWidth" & vbNewLine
            strSql &= "	)" & vbNewLine
            ' SquareMetre = ((CL.Width * CL.Length) / 10000)


            Dim decTotalSquareMetre As Decimal = 0
            Dim decWidthMetre As Decimal
            Dim decSquareMetre As Decimal

            With _typConnection.dbcConnector
                data = .GetDataSet(strSql)
                ' DatasetIsEmpty returns Error, False (rows exist) or True (no rows). No case
                ' handles True, so an empty result adds no line and returns False.
                Select Case .DatasetIsEmpty(data)
                    Case DBConnector.TrueFalseErrorType.Error
                        ' Error
                        _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)

                    Case DBConnector.TrueFalseErrorType.False
                        With data.Tables(0)
                            For intRowIndex As Integer = 0 To .Rows.Count - 1
                                ' Val parses the column text to a Double, which is then stored as
                                ' a Decimal. A null column gives zero.
                                decSquareMetre = Val(.Rows(intRowIndex).Item("SquareMetre").ToString)
                                decWidthMetre = Val(.Rows(intRowIndex).Item("Width").ToString)
                                ' The stored width is divided by 100 to put it on the same scale
                                ' as the band QtyFrom values. For example, 250 becomes 2.5.
                                decWidthMetre = decWidthMetre / 100 ' 1 Metre = 100 CentiMetres

                                decTotalSquareMetre += decSquareMetre
                                ' Each consignment line is priced in its own band, so wide and
                                ' narrow items on one manifest can attract different rates per
                                ' square metre.
                                decTotal += GetShippingCost_SquareMetre(typPricingQuantityBreaks, decSquareMetre, decWidthMetre)
                            Next
                        End With

                        ' The sum of all consignment lines is stored as a single one-unit cost
                        ' line whose rate equals the total.
                        blnReturn = AddCostToManifest(typManifest.ManifestExtraCosts, _lShippingCost_SquareMetreID, 1, decTotal, decTotal)
                End Select
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Charges line haul as route kilometres times a per-km rate found by vehicle type, raised to
    ''' the minimum. Routes with zero kilometres lose any non-overridden line-haul line instead.
    ''' </summary>
    Private Sub GetCost_LineHaulManifestCost(ByRef typManifest As cls_TMS_Manifest, ByVal typRouteCode As DBStructure.cls_RouteHeader)
        Try
            If typRouteCode.TotalKm = 0 Then
                ' Remove any line haul cost
                RemoveCostFromManifest(typManifest.ManifestExtraCosts, _lLineHaulCostID)
                Exit Sub
            End If
            With typManifest
                ' --------------
                ' Search For The Fixed Rate
                Dim typPricingSearch As New cls_PricingSearch

                typPricingSearch.PricingCodeID = _lLineHaulCostID
                typPricingSearch.PricingTableID_1 = .VehicleTypeID
                typPricingSearch.SearchDate = .DateEntered
                ' GetLineHaulCost retries with the vehicle type blanked, so a general rate applies
                ' when no vehicle-specific rate exists.
                If (GetLineHaulCost(typPricingSearch) = TrueFalseErrorType.True) Then
                    ' Example: 420 km at 1.8 gives 756. With a minimum of 900, the charge becomes
                    ' 900.
                    Dim decValue As Decimal = typRouteCode.TotalKm * typPricingSearch.FixedValue
                    If decValue < typPricingSearch.MinimumValue Then decValue = typPricingSearch.MinimumValue
                    AddCostToManifest(.ManifestExtraCosts, _lLineHaulCostID, 1, decValue, decValue)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Recomputes all automatic costs on the manifest. Callers get True unless an exception reaches
    ''' this method. The steps run in order because later ones read lines added by earlier ones.
    ''' </summary>
    Public Overridable Function GetCost(ByRef typManifest As cls_TMS_Manifest) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim typRouteCode As DBStructure.cls_RouteHeader
            With typManifest
                ' Reset The Subcontractor Cost & Carrier Cost
                If (.OverrideSubCost = YesNoType.No) Then .SubcontractorCost = 0
                If (.OverrideCarrierCost = YesNoType.No) Then .CarrierCost = 0

                ' The route header is loaded once and shared by the shipping, line haul and fuel
                ' surcharge steps.
                typRouteCode = DBStructure.clsRouteHeader.GetRouteHeader(.RouteCodeID, _typConnection)

                ' Remove All Cost On Manifest That Have Not Been Overridden
                Dim typOverrideManifestExtraCosts As New List(Of DBStructure.cls_TMS_ManifestExtraCost)
                For Each typManifestExtraCost As DBStructure.cls_TMS_ManifestExtraCost In .ManifestExtraCosts
                    With typManifestExtraCost
                        ' Lines are kept when overridden, or when they are linear metre lines on a
                        ' load type that requires a quantity. GetCost_ShippingCost_LinearMetre
                        ' reads its quantity from that line, so dropping it would reset the
                        ' quantity to zero.
                        If (.Override = YesNoType.Yes) Or (typManifest._LoadType_SpecifyQtyRequired And (._PricingCodeID = _lShippingCost_LinearMetreID)) Then
                            typOverrideManifestExtraCosts.Add(typManifestExtraCost)
                        End If
                    End With
                Next
                ' The filtered list replaces the manifest's list, so every routine below works on
                ' the reduced set.
                .ManifestExtraCosts = typOverrideManifestExtraCosts

                ' For a quantity-driven load type the order is linear metre, then square metre.
                ' Otherwise it is square metre, then the fixed shipping rate. Each fallback runs
                ' only when the earlier method returns False.
                If typRouteCode.IsShipping Then
                    ' Shipping Cost
                    If typManifest._LoadType_SpecifyQtyRequired Then
                        If Not GetCost_ShippingCost_LinearMetre(typManifest) Then
                            GetCost_ShippingCost_SquareMetre(typManifest)
                        End If
                    Else
                        If Not GetCost_ShippingCost_SquareMetre(typManifest) Then
                            GetCost_ShippingCost(typManifest)
                        End If
                    End If

                    ' AQIS
                    GetCost_AQISCost(typManifest)
                End If

                ' Subcontractor Cost
                If (.SubcontractorID > 0) Then

                    ' Subcontractor Cost (Fixed Cost Per Manifest)
                    GetCost_SubContractorCost(typManifest)
                End If

                ' Hourly cost applies when either a subcontractor or a driver is assigned.
                ' GetCost_SubCostHr chooses whose hourly rate backs it up.
                If .SubcontractorID > 0 Or .DriverID > 0 Then
                    ' subcontractor & driver Cost Per Hour
                    GetCost_SubCostHr(typManifest)
                End If
                ' ------------------
                ' To Depot Code
                If (.FromDepotID = .ToDepotID) Then
                    ' ------------------
                    ' Pick Up If From Depot = To Depot
                    GetCost_PickUpDelivery(typManifest)
                Else
                    GetCost_LineHaulManifestCost(typManifest, typRouteCode)
                End If

                ' The fuel surcharge runs last because its base is the sum of the fuel-levy lines
                ' added above.
                If typRouteCode.IsShipping Then
                    CalcShippingFuelSurcharge(typManifest, typRouteCode)
                End If
            End With

            ' Reaching here means no exception escaped this method. Inner routines report their
            ' own errors and return normally, so True does not guarantee every cost was found.
            blnReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Adds the totals of lines flagged for fuel levy. The surcharge line itself is excluded, so
    ''' recalculating does not put the surcharge on itself. An empty list gives 0.
    ''' </summary>
    Private Function GetTotalForFuelLevySurcharge(ByVal typManifest As cls_TMS_Manifest) As Decimal
        GetTotalForFuelLevySurcharge = 0
        Try
            With typManifest
                For Each typManifestExtraCost As cls_TMS_ManifestExtraCost In .ManifestExtraCosts
                    If (typManifestExtraCost._PricingCodeID <> _lShippingFuelSurchargeID) And (typManifestExtraCost._ApplyFuelLevy = YesNoType.Yes) Then
                        GetTotalForFuelLevySurcharge += typManifestExtraCost.Total
                    End If
                Next
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Adds a fuel surcharge for shipping routes as a percentage of the fuel-levy base, found by
    ''' carrier with a fallback to any carrier.
    ''' </summary>
    Private Sub CalcShippingFuelSurcharge(ByRef typManifest As cls_TMS_Manifest, ByRef typRouteCode As cls_RouteHeader)
        Try
            With typManifest
                If typRouteCode.IsShipping = YesNoType.No Then
                    Exit Sub
                End If
                'Search For The Fixed Rate
                Dim typPricingSearch As New cls_PricingSearch

                typPricingSearch.PricingCodeID = _lShippingFuelSurchargeID
                typPricingSearch.PricingTableID_1 = .CarrierID
                ' Only the date part of DateEntered is used, so the time of entry cannot move the
                ' search onto a different effective rate.
                typPricingSearch.SearchDate = New Date(.DateEntered.Year, .DateEntered.Month, .DateEntered.Day)
                If (GetShippingFuelSurcharge(typPricingSearch) = TrueFalseErrorType.True) Then
                    ' FixedValue holds a percentage. For example, 12.5 becomes a multiplier of
                    ' 0.125.
                    Dim decSurcharge As Decimal = (typPricingSearch.FixedValue / 100)
                    ' Both the base total and the resulting surcharge pass through
                    ' gcmlFunction.RoundNumber with -1 before the line is stored.
                    Dim decTotal As Decimal = (gcmlFunction.RoundNumber(GetTotalForFuelLevySurcharge(typManifest), -1) * decSurcharge)
                    decTotal = gcmlFunction.RoundNumber(decTotal, -1)

                    AddCostToManifest(.ManifestExtraCosts, _lShippingFuelSurchargeID, 1, decTotal, decTotal)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a demurrage amount for a subcontractor, vehicle type and hours without touching any
    ''' manifest. It gives 0 when no rate is found or an exception occurs.
    ''' </summary>
    Public Function GetCost_Demurrage(ByVal dteManifestDate As Date, ByVal lSubcontractorID As Long, ByVal lVehicleTypeID As Long, ByVal decHour As Decimal) As Decimal
        GetCost_Demurrage = 0
        Try
            ' --------------
            ' Search For The Fixed Rate
            Dim typPricingSearch As New cls_PricingSearch

            typPricingSearch.PricingCodeID = _lExtraCharge_DemurrageID
            typPricingSearch.PricingTableID_1 = lSubcontractorID
            typPricingSearch.PricingTableID_2 = lVehicleTypeID
            typPricingSearch.SearchDate = dteManifestDate
            If GetExtraCost_Demurrage(typPricingSearch) = TrueFalseErrorType.True Then
                ' Example: a rate of 60 over 2.5 hours gives 150. A minimum of 200 raises the
                ' result to 200.
                Dim decTotal As Decimal = typPricingSearch.FixedValue * decHour
                If decTotal < typPricingSearch.MinimumValue Then decTotal = typPricingSearch.MinimumValue
                GetCost_Demurrage = decTotal
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Tries the search exactly. On a miss with both load type (table 1) and route (table 2) set,
    ''' it tries once without each and keeps the larger quantity-times-rate result. It blanks both
    ''' if neither one matches, or blanks the single key that is set. When neither key is set, the
    ''' result stays False.
    ''' </summary>
    Friend Function GetPickupDeliveryCost(ByRef typPricingSearch As cls_PricingSearch) As DBConnector.TrueFalseErrorType
        Dim eRet As TrueFalseErrorType = TrueFalseErrorType.False
        Try
            With typPricingSearch
                ' Search For The Debtor, Location & Zone
                eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                If (eRet = TrueFalseErrorType.False) Then
                    If .PricingTableID_1 > 0 And .PricingTableID_2 > 0 Then
                        Dim eRetA As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.False
                        Dim eRetB As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.False
                        Dim typBackUpSearchA As Pricing.cls_PricingSearch = typPricingSearch.Clone
                        Dim typBackupSearchB As Pricing.cls_PricingSearch = typPricingSearch.Clone

                        typBackupSearchB.PricingTableID_1 = 0

                        eRetA = clsPricing.GetPricingValues(typBackupSearchB, _typConnection)

                        typBackUpSearchA.PricingTableID_2 = 0
                        eRetB = clsPricing.GetPricingValues(typBackUpSearchA, _typConnection)
                        If eRetA = TrueFalseErrorType.True And eRetB = TrueFalseErrorType.True Then
                            ' Compare To Figure Which Is The General Cost And Which Is The Specific Cost
                            If typBackupSearchB.SearchQuantity * typBackupSearchB.VariableValue >= typBackUpSearchA.SearchQuantity * typBackUpSearchA.VariableValue Then
                                eRet = eRetA
                                typPricingSearch = typBackupSearchB
                            Else
                                eRet = eRetB
                                typPricingSearch = typBackUpSearchA
                            End If
                        ElseIf eRetA = TrueFalseErrorType.True And eRetB = TrueFalseErrorType.False Then
                            eRet = eRetA
                            typPricingSearch = typBackupSearchB
                        ElseIf eRetA = TrueFalseErrorType.False And eRetB = TrueFalseErrorType.True Then
                            eRet = eRetB
                            typPricingSearch = typBackUpSearchA
                        Else
                            ' Both single-key relaxations failed, so the search is retried with
                            ' neither load type nor route.
                            typPricingSearch.PricingTableID_1 = 0
                            typPricingSearch.PricingTableID_2 = 0
                            eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                        End If
                    ElseIf .PricingTableID_1 > 0 And .PricingTableID_2 < 1 Then
                        typPricingSearch.PricingTableID_1 = 0
                        eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                    ElseIf .PricingTableID_1 < 1 And .PricingTableID_2 > 0 Then
                        typPricingSearch.PricingTableID_2 = 0
                        eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                    End If
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eRet
    End Function

    ''' <summary>
    ''' Line haul rates fall back in one step: exact vehicle type first, then table 1 blanked for a
    ''' rate that applies to any vehicle.
    ''' </summary>
    Friend Function GetLineHaulCost(ByRef typPricingSearch As cls_PricingSearch) As DBConnector.TrueFalseErrorType
        Dim eRet As TrueFalseErrorType = TrueFalseErrorType.False
        Try
            With typPricingSearch
                ' Search For The Debtor, Location & Zone
                eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                If (eRet = TrueFalseErrorType.False) Then
                    .PricingTableID_1 = 0
                    eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eRet
    End Function

    ''' <summary>
    ''' Same relaxation pattern as the other multi-key searches, applied to load type (table 3) and
    ''' vehicle type (table 4). When both relaxed searches match, the higher FixedValue wins.
    ''' </summary>
    Friend Function GetSubcontractorCost_Old(ByRef typPricingSearch As cls_PricingSearch) As DBConnector.TrueFalseErrorType
        Dim eRet As TrueFalseErrorType = TrueFalseErrorType.False
        Try
            With typPricingSearch
                ' Search For The Debtor, Location & Zone
                eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                If (eRet = TrueFalseErrorType.False) Then
                    If .PricingTableID_3 > 0 And .PricingTableID_4 > 0 Then
                        Dim eRetA As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.False
                        Dim eRetB As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.False
                        Dim typBackUpSearchA As Pricing.cls_PricingSearch = typPricingSearch.Clone
                        Dim typBackupSearchB As Pricing.cls_PricingSearch = typPricingSearch.Clone

                        typBackupSearchB.PricingTableID_3 = 0

                        eRetA = clsPricing.GetPricingValues(typBackupSearchB, _typConnection)

                        typBackUpSearchA.PricingTableID_4 = 0
                        eRetB = clsPricing.GetPricingValues(typBackUpSearchA, _typConnection)
                        If eRetA = TrueFalseErrorType.True And eRetB = TrueFalseErrorType.True Then
                            If typBackupSearchB.FixedValue >= typBackUpSearchA.FixedValue Then
                                eRet = eRetA
                                typPricingSearch = typBackupSearchB
                            Else
                                eRet = eRetB
                                typPricingSearch = typBackUpSearchA
                            End If
                        ElseIf eRetA = TrueFalseErrorType.True And eRetB = TrueFalseErrorType.False Then
                            eRet = eRetA
                            typPricingSearch = typBackupSearchB
                        ElseIf eRetA = TrueFalseErrorType.False And eRetB = TrueFalseErrorType.True Then
                            eRet = eRetB
                            typPricingSearch = typBackUpSearchA
                        Else
                            typPricingSearch.PricingTableID_3 = 0
                            typPricingSearch.PricingTableID_4 = 0
                            eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                        End If
                    ElseIf .PricingTableID_3 > 0 And .PricingTableID_4 < 1 Then
                        typPricingSearch.PricingTableID_3 = 0
                        eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                    ElseIf .PricingTableID_3 < 1 And .PricingTableID_4 > 0 Then
                        typPricingSearch.PricingTableID_4 = 0
                        eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                    End If
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eRet
    End Function

    ''' <summary>
    ''' Shipping rates first try carrier, route and load type, then drop the load type. Carrier and
    ''' route are never blanked here.
    ''' </summary>
    Friend Function GetShippingCost(ByRef typPricingSearch As cls_PricingSearch) As DBConnector.TrueFalseErrorType
        Dim eRet As TrueFalseErrorType = TrueFalseErrorType.False
        Try
            With typPricingSearch
                ' Search For The Debtor, Location & Zone
                eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                If (eRet = TrueFalseErrorType.False) Then
                    .PricingTableID_3 = 0
                    eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eRet
    End Function

    ''' <summary>
    ''' Uses the same two-step fallback as GetShippingCost, applied to the linear metre pricing
    ''' code.
    ''' </summary>
    Friend Function GetShippingCost_LinearMetre(ByRef typPricingSearch As cls_PricingSearch) As DBConnector.TrueFalseErrorType
        Dim eRet As TrueFalseErrorType = TrueFalseErrorType.False
        Try
            With typPricingSearch
                ' Search For The Debtor, Location & Zone
                eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                If (eRet = TrueFalseErrorType.False) Then
                    .PricingTableID_3 = 0
                    eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eRet
    End Function

    ''' <summary>
    ''' Scans the bands from the last to the first and prices the area at the first band whose
    ''' QtyFrom the width reaches. Returns 0 when the width is below every band.
    ''' </summary>
    Friend Function GetShippingCost_SquareMetre(typPricing As cls_PricingQuantityBreak(), ByVal decSquareMetre As Decimal, ByVal decWidth As Decimal) As Decimal
        Dim decReturn As Decimal = 0

        Try
            For intIndex As Integer = typPricing.Length - 1 To 0 Step -1
                With typPricing(intIndex)
                    ' Example: bands starting at 0, 2 and 3 with rates 10, 12 and 15, and a width
                    ' of 2.5, select the band at 2. Ten square metres then cost 120.
                    If decWidth >= .QtyFrom Then
                        decReturn = decSquareMetre * .ValuePerUnit
                        Exit For
                    End If
                End With
            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return decReturn
    End Function

    ''' <summary>
    ''' Fuel surcharge percentages try the carrier first, then a general rate with the carrier
    ''' blanked.
    ''' </summary>
    Friend Function GetShippingFuelSurcharge(ByRef typPricingSearch As cls_PricingSearch) As DBConnector.TrueFalseErrorType
        Dim eRet As TrueFalseErrorType = TrueFalseErrorType.False
        Try
            With typPricingSearch
                ' Search For The Debtor, Location & Zone
                eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                If (eRet = TrueFalseErrorType.False) Then
                    .PricingTableID_1 = 0
                    eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eRet
    End Function

    ''' <summary>
    ''' Public onforwarding search. The caller fills in the search, including the pricing code,
    ''' which can come from the OnforwardingCostID property. On a miss it relaxes tables 1 and 3
    ''' with the quantity-times-rate comparison, and the chosen search is handed back through ByRef.
    ''' </summary>
    Public Function GetOnforwardingCost(ByRef typPricingSearch As cls_PricingSearch) As DBConnector.TrueFalseErrorType
        Dim eRet As TrueFalseErrorType = TrueFalseErrorType.False
        Try
            With typPricingSearch
                ' Search For The Debtor, Location & Zone
                eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                If (eRet = TrueFalseErrorType.False) Then
                    If .PricingTableID_1 > 0 And .PricingTableID_3 > 0 Then
                        Dim eRetA As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.False
                        Dim eRetB As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.False
                        Dim typBackUpSearchA As Pricing.cls_PricingSearch = typPricingSearch.Clone
                        Dim typBackupSearchB As Pricing.cls_PricingSearch = typPricingSearch.Clone

                        typBackupSearchB.PricingTableID_3 = 0

                        eRetA = clsPricing.GetPricingValues(typBackupSearchB, _typConnection)

                        typBackUpSearchA.PricingTableID_1 = 0
                        eRetB = clsPricing.GetPricingValues(typBackUpSearchA, _typConnection)
                        If eRetA = TrueFalseErrorType.True And eRetB = TrueFalseErrorType.True Then
                            ' Compare To Figure Which Is The General Cost And Which Is The Specific Cost
                            If typBackupSearchB.SearchQuantity * typBackupSearchB.VariableValue >= typBackUpSearchA.SearchQuantity * typBackUpSearchA.VariableValue Then
                                eRet = eRetA
                                typPricingSearch = typBackupSearchB
                            Else
                                eRet = eRetB
                                typPricingSearch = typBackUpSearchA
                            End If
                        ElseIf eRetA = TrueFalseErrorType.True And eRetB = TrueFalseErrorType.False Then
                            eRet = eRetA
                            typPricingSearch = typBackupSearchB
                        ElseIf eRetA = TrueFalseErrorType.False And eRetB = TrueFalseErrorType.True Then
                            eRet = eRetB
                            typPricingSearch = typBackUpSearchA
                        Else
                            typPricingSearch.PricingTableID_1 = 0
                            typPricingSearch.PricingTableID_3 = 0
                            eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                        End If
                    ElseIf .PricingTableID_1 > 0 And .PricingTableID_3 < 1 Then
                        typPricingSearch.PricingTableID_1 = 0
                        eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                    ElseIf .PricingTableID_1 < 1 And .PricingTableID_3 > 0 Then
                        typPricingSearch.PricingTableID_3 = 0
                        eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                    End If
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eRet
    End Function

    ''' <summary>
    ''' AQIS rates try carrier and route, then drop the route to find a carrier-wide rate.
    ''' </summary>
    Friend Function GetExtraCost_AQIS(ByRef typPricingSearch As cls_PricingSearch) As DBConnector.TrueFalseErrorType
        Dim eRet As TrueFalseErrorType = TrueFalseErrorType.False
        Try
            With typPricingSearch
                ' Search For The Debtor, Location & Zone
                eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                If eRet = TrueFalseErrorType.False Then
                    .PricingTableID_2 = 0
                    eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eRet
    End Function

    ''' <summary>
    ''' Demurrage uses the multi-key fallback on subcontractor (table 1) and vehicle type (table 2).
    ''' When both relaxed searches match, the higher FixedValue wins.
    ''' </summary>
    Friend Function GetExtraCost_Demurrage(ByRef typPricingSearch As cls_PricingSearch) As DBConnector.TrueFalseErrorType
        Dim eRet As TrueFalseErrorType = TrueFalseErrorType.False
        Try
            With typPricingSearch
                ' Search For The Debtor, Location & Zone
                eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                If (eRet = TrueFalseErrorType.False) Then
                    If .PricingTableID_1 > 0 And .PricingTableID_2 > 0 Then
                        Dim eRetA As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.False
                        Dim eRetB As DBConnector.TrueFalseErrorType = DBConnector.TrueFalseErrorType.False
                        Dim typBackUpSearchA As Pricing.cls_PricingSearch = typPricingSearch.Clone
                        Dim typBackupSearchB As Pricing.cls_PricingSearch = typPricingSearch.Clone

                        typBackupSearchB.PricingTableID_1 = 0

                        eRetA = clsPricing.GetPricingValues(typBackupSearchB, _typConnection)

                        typBackUpSearchA.PricingTableID_2 = 0
                        eRetB = clsPricing.GetPricingValues(typBackUpSearchA, _typConnection)
                        If eRetA = TrueFalseErrorType.True And eRetB = TrueFalseErrorType.True Then
                            If typBackupSearchB.FixedValue >= typBackUpSearchA.FixedValue Then
                                eRet = eRetA
                                typPricingSearch = typBackupSearchB
                            Else
                                eRet = eRetB
                                typPricingSearch = typBackUpSearchA
                            End If
                        ElseIf eRetA = TrueFalseErrorType.True And eRetB = TrueFalseErrorType.False Then
                            eRet = eRetA
                            typPricingSearch = typBackupSearchB
                        ElseIf eRetA = TrueFalseErrorType.False And eRetB = TrueFalseErrorType.True Then
                            eRet = eRetB
                            typPricingSearch = typBackUpSearchA
                        Else
                            typPricingSearch.PricingTableID_1 = 0
                            typPricingSearch.PricingTableID_2 = 0
                            eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                        End If
                    ElseIf .PricingTableID_1 > 0 And .PricingTableID_2 < 1 Then
                        typPricingSearch.PricingTableID_1 = 0
                        eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                    ElseIf .PricingTableID_1 < 1 And .PricingTableID_2 > 0 Then
                        typPricingSearch.PricingTableID_2 = 0
                        eRet = clsPricing.GetPricingValues(typPricingSearch, _typConnection)
                    End If
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eRet
    End Function

    ''' <summary>
    ''' Converts a cubic quantity into a charge for a debtor and charge zone. The onforwarding or
    ''' goods-received cubic code is chosen by the flag. Zero cubic returns 0 without a lookup.
    ''' </summary>
    Public Function GetCubicConversion(ByVal lDebtorID As Long, ByVal dteSearchDate As Date, ByVal dCubic As Double, ByVal lChargeZoneID As Long, ByVal bOnForwardPreForward As Boolean) As Decimal
        Try
            Dim typDebtorSearch As New cls_PricingSearch
            Dim decTotalRate As Decimal

            If dCubic = 0 Then
                Return 0
            End If

            With typDebtorSearch
                If bOnForwardPreForward Then
                    ' Onforward Pricing
                    .PricingCodeID = _lPricingCodeID_Onforwarding_Cubic
                    ' The pricing code's FlagField1 decides whether the search is treated as a
                    ' quantity-break lookup. It is read fresh on each call.
                    .IsQuantityBreak = Val(_typPricingCodeInfo.GetData("OCUB", ReturnTypes.FlagField1))
                Else
                    ' Goods Received Pricing
                    .PricingCodeID = _lPricingCodeID_Cubic
                    .IsQuantityBreak = Val(_typPricingCodeInfo.GetData("CUBIC", ReturnTypes.FlagField1))
                End If

                .PricingTableID_1 = lDebtorID
                .PricingTableID_2 = lChargeZoneID
                ' The time is stripped so the search compares only the calendar day against
                ' effective dates.
                .SearchDate = dteSearchDate.Date
                .SearchQuantity = dCubic
            End With

            ' The debtor pricing call is given the handler and parameters rather than the
            ' connection bundle. Its return value is not checked, so the total uses whatever
            ' FixedValue the search holds afterwards.
            Call clsPricing.GetDebtorPricingValues(typDebtorSearch, _typConnection.chlHandler, _typConnection.prmParameters)
            ' Example: 1.5 cubic at a fixed value of 80 gives 120.
            decTotalRate = dCubic * typDebtorSearch.FixedValue

            Return decTotalRate
        Catch ex As Exception
            ' After a caught exception the function reaches its end without a Return, so it yields
            ' the Decimal default of 0.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
#End Region
End Class
End Namespace
