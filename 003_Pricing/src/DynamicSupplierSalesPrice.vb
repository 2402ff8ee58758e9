' Looks up a supplier's unit cost for a product on a date and quantity, using the generic pricing
' engine in clsPricing. The public entry is SupplierProductPricing.GetPrice, which takes a
' cls_PurchasePriceSearch and returns a cls_SupplierProductPricingResult. GetPrice tries the "SPP"
' pricing code first and falls back to the "SPGP" code. Each attempt runs through
' GetSupplierPricing, which retries once with the first pricing table cleared. For SPP, the search
' fields are filled by reflection in an order read from the pricing-code parameters, and that
' order is cached for the instance's lifetime.
Imports DBStructure
Namespace Pricing
''' <summary>
''' Holds the inputs for one supplier price lookup. GetPrice may change Qty on the caller's own
''' instance, because this is a class.
''' </summary>
Public Class cls_PurchasePriceSearch
    Public SupplierID As Long
    Public ProductID As Long
    Public ProductGroupID As Long
    Public ProductStyleID As Long
    Public UnitOfMeasureID As Long
    Public Qty As Decimal
    Public SearchDate As Date

    Public Sub New()

    End Sub

    ''' <summary>
    ''' ProductStyleID defaults to 0 when omitted, so style-based SPP fields then search with 0.
    ''' </summary>
    Public Sub New(ByVal lSupplierID As Long, ByVal lProductID As Long, ByVal lProductGroupID As Long,
                   ByVal lUOMID As Long, ByVal decQty As Decimal, ByVal dteSearchDate As Date, Optional lProductStyleID As Long = 0)

        SupplierID = lSupplierID
        ProductID = lProductID
        ProductGroupID = lProductGroupID
        UnitOfMeasureID = lUOMID
        Qty = decQty
        SearchDate = dteSearchDate
        ProductStyleID = lProductStyleID

    End Sub

End Class

''' <summary>
''' Define a success or failure for me.
''' </summary>
Public Class cls_SupplierProductPricingResult
    ''' <summary>
    ''' The defaults (zero costs, UnitCostFound False, empty Message) are what callers receive when
    ''' an exception stops a lookup partway.
    ''' </summary>
    Public UnitCost As Decimal = 0
    Public UnitCostEffectiveDate As Date
    Public TotalCost As Decimal = 0
    Public UnitCostFound As Boolean = False
    Public Message As String = ""
End Class

''' <summary>
''' Holds the connection whose handler receives every caught exception, plus the cached SPP field
''' layout. Errors are never rethrown; each method returns whatever it had built so far.
''' </summary>
Public Class SupplierProductPricing
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Holds one entry per parameter numeric field, each the table-type enum for that slot or 0 for
    ''' unused. It is filled once, on the first AssignPricing call, and reused for every later
    ''' search on this instance.
    ''' </summary>
    Private _lstPricingFields As List(Of Integer)

    ''' <summary>
    ''' Create our new pricing structure
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the pricing information passed
    ''' </summary>
    ''' <param name="typPriceSearch"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSupplierProductPricing(ByVal typPriceSearch As cls_PurchasePriceSearch) As cls_SupplierProductPricingResult
        Dim ArdTableStuff() As clsPricingEffectiveDate.EnumSearchSettings
        Dim cspRes As New cls_SupplierProductPricingResult
        'Default Return unit cost =0 , Total Cost = 0, cspRes.UnitCostFound = false, Message = ""
        Try

            Dim typPriceRes As cls_PricingResult
            Dim typSearch As New cls_PricingSearch

            With typSearch
                'Decide which pricing class to use
                .PricingCodeID = clsPricingCode.GetPricingCodeID("SPP", _typConnection)
                ' Returns early with only Message set, so UnitCostFound stays False and GetPrice
                ' goes on to the group lookup.
                If .PricingCodeID < 1 Then
                    cspRes.Message = "System could not find pricing code for [" & "SPP".ToString & "]."
                    Return cspRes
                End If
            End With

            'Point Search fields to correct table fields. 
            AssignPricing(typSearch, typPriceSearch)

            For intCount As Integer = 0 To _lstPricingFields.Count - 1
                If _lstPricingFields(intCount) > 0 Then
                    ReDim Preserve ArdTableStuff(intCount)
                    ArdTableStuff(intCount) = clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero
                End If
            Next

            With typSearch
                ' Only the date part is used, so a time of day on the request does not move the
                ' effective-date match.
                .SearchDate = typPriceSearch.SearchDate.Date
                .SearchQuantity = typPriceSearch.Qty
            End With

            'Get the result
            typPriceRes = GetSupplierPricing(typSearch)

            'Do something with the result.
            With cspRes
                ' The same mapping into the result is repeated in GetSupplierProductGroupPricing.
                If typPriceRes.PriceFound Then
                    'Return it
                    .Message = "Unit Cost " & FormatCurrency(typPriceRes.VariableValue) & "."
                    .UnitCost = typPriceRes.VariableValue
                    ' For example, a unit cost of 2.50 and Qty 4 give a TotalCost of 10.00. Qty is
                    ' already non-negative when this is reached through GetPrice.
                    .TotalCost = typPriceRes.VariableValue * typPriceSearch.Qty
                    .UnitCostFound = typPriceRes.PriceFound
                    .UnitCostEffectiveDate = typPriceRes.EffectiveDate
                Else
                    'Return Price Not Found
                    .Message = "Manual Price Required!"
                    ' TotalCost is not assigned here, so it keeps its default of 0.
                    .UnitCost = 0
                    .UnitCostFound = False
                    ' Nothing assigned to a Date gives Date.MinValue, not a null date.
                    .UnitCostEffectiveDate = Nothing
                End If
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cspRes
    End Function

    ''' <summary>
    ''' Unlike the SPP lookup, this sets fixed slots: table 1 gets the supplier, table 2 the product
    ''' group and table 3 the unit of measure.
    ''' </summary>
    Private Function GetSupplierProductGroupPricing(ByVal typPriceSearch As cls_PurchasePriceSearch) As cls_SupplierProductPricingResult
        Dim cspRes As New cls_SupplierProductPricingResult
        Try
            Dim typPriceRes As cls_PricingResult
            Dim typSearch As New cls_PricingSearch

            With typSearch
                'Decide which pricing class to use
                .PricingCodeID = clsPricingCode.GetPricingCodeID("SPGP", _typConnection)
                If .PricingCodeID < 1 Then
                    cspRes.Message = "System could not find pricing code for [SPGP] Supplier Product Group Pricing."
                    Return cspRes
                Else
                    ' Table 1 is the slot that GetSupplierPricing clears on retry, so the second
                    ' attempt here matches group and unit of measure for any supplier.
                    .PricingTableID_1 = typPriceSearch.SupplierID
                    .PricingTableID_2 = typPriceSearch.ProductGroupID
                    .PricingTableID_3 = typPriceSearch.UnitOfMeasureID

                    .SearchDate = typPriceSearch.SearchDate.Date
                    .SearchQuantity = typPriceSearch.Qty
                End If
            End With

            'Get the result
            typPriceRes = GetSupplierPricing(typSearch)
            'Do something with the result.

            With cspRes
                If typPriceRes.PriceFound Then
                    'Return it
                    .Message = "Unit Cost " & FormatCurrency(typPriceRes.VariableValue) & "."
                    .UnitCost = typPriceRes.VariableValue
                    .TotalCost = typPriceRes.VariableValue * typPriceSearch.Qty
                    .UnitCostFound = typPriceRes.PriceFound
                    .UnitCostEffectiveDate = typPriceRes.EffectiveDate
                Else
                    'Return Price Not Found
                    .Message = "Manual Price Required!"
                    .UnitCost = 0
                    .UnitCostFound = False
                    .UnitCostEffectiveDate = Nothing
                End If
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cspRes
    End Function

    ''' <summary>
    ''' Returns the supplier unit cost for the passed search
    ''' </summary>
    ''' <param name="typPriceSearch"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function GetPrice(ByVal typPriceSearch As cls_PurchasePriceSearch) As cls_SupplierProductPricingResult
        ' If an exception escapes both lookups, the caller still gets a default result with
        ' UnitCostFound False.
        Dim cspRes As New cls_SupplierProductPricingResult
        Try
            'If the quantity is negative then use its absolute value
            If typPriceSearch.Qty < 0 Then
                ' For example, a Qty of -3 becomes 3, so TotalCost comes out positive. The change
                ' is written back into the caller's search object.
                typPriceSearch.Qty = Math.Abs(typPriceSearch.Qty)
            End If
            cspRes = GetSupplierProductPricing(typPriceSearch)
            ' The fallback replaces the whole result, so the SPP "Manual Price Required!" message
            ' is discarded when group pricing is tried.
            If Not cspRes.UnitCostFound Then
                'If nothing was found then use the pricing class
                cspRes = GetSupplierProductGroupPricing(typPriceSearch)
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return cspRes
    End Function

    ''' <summary>
    ''' Returns the value of the pricing of this passed structure
    ''' </summary>
    ''' <param name="typPricingSearch">The pricing to be calculated</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetSupplierPricing(ByRef typPricingSearch As cls_PricingSearch) As cls_PricingResult
        ' Must be a non-Nothing result: callers read PriceFound on the return value without a
        ' check, including when an exception is caught here.
        Dim typPriceRes As New cls_PricingResult

        Try
            'Check the pricing
            typPriceRes = clsPricing.GetPricingResult(typPricingSearch, _typConnection)

            ' The search is passed ByRef and changed in place, so after a failed first try the
            ' caller's object keeps PricingTableID_1 = 0.
            If Not typPriceRes.PriceFound Then
                'Pricing not found, so try again without the first pricing table
                typPricingSearch.PricingTableID_1 = 0
                typPriceRes = clsPricing.GetPricingResult(typPricingSearch, _typConnection)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPriceRes

    End Function

    ''' <summary>
    ''' Maps each slot index i in _lstPricingFields to the field PricingTableID_(i+1). For example,
    ''' the list [2, 31, 32, 0, ...] sets PricingTableID_1 to SupplierID, _2 to ProductID and _3 to
    ''' UnitOfMeasureID. Slots with 0 or an unlisted type are left untouched.
    ''' </summary>
    Private Sub AssignPricing(ByVal typPricingSearch As cls_PricingSearch, ByVal typPriceDetail As cls_PurchasePriceSearch)
        'This will populate typpricingsearch according to the ordering of the Pricing Code Table
        Try
            'get new enumerated values to know what order the fields are going in in
            If _lstPricingFields Is Nothing Then
                ' The layout is built from whichever pricing code reaches this first. Later
                ' searches reuse it even if they carry a different PricingCodeID.
                PopulatePricingTables(typPricingSearch.PricingCodeID)
                If _lstPricingFields Is Nothing Then Exit Sub
            End If

            For intCount As Integer = 0 To _lstPricingFields.Count - 1
                Select Case intCount
                    ' Index 9 (PricingTableID_10) is skipped here. PopulatePricingTables also
                    ' always stores 0 at that index.
                    Case 9
                        'ignore Detail INV field
                    Case Else
                        Select Case _lstPricingFields(intCount)
                            Case 31 'Product
                                SetSearchField(typPricingSearch, "PricingTableID_" & intCount + 1, typPriceDetail.ProductID)
                            Case 32 'Qty UOM
                                SetSearchField(typPricingSearch, "PricingTableID_" & intCount + 1, typPriceDetail.UnitOfMeasureID)
                            Case 2 'Customer
                            ' Type 2 is filled with the SupplierID, whatever the existing comment
                            ' calls it.
                            SetSearchField(typPricingSearch, "PricingTableID_" & intCount + 1, typPriceDetail.SupplierID)
                            Case 49
                            ' Type 49 has no comment in the code. It is filled with
                            ' ProductStyleID.
                            SetSearchField(typPricingSearch, "PricingTableID_" & intCount + 1, typPriceDetail.ProductStyleID)
                            Case 21 'Group
                                SetSearchField(typPricingSearch, "PricingTableID_" & intCount + 1, typPriceDetail.ProductGroupID)
                        End Select

                End Select

            Next
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the slot list in a local variable and assigns the field only after the loop
    ''' completes. An exception midway therefore leaves _lstPricingFields as Nothing, and
    ''' AssignPricing then exits without setting fields.
    ''' </summary>
    Private Sub PopulatePricingTables(ByVal lPricingCodeID As Long)
        Try
            Dim lstPricingFields As List(Of Integer)
            lstPricingFields = New List(Of Integer)

            'We need to work out which Related table this thing belongs to
            Dim clsPricingCode As ManageParameters.cls_Param
            Dim lTableName As Long
            Dim iTableType As Integer

            ' Returns the PRICING_CODE parameter record whose numeric fields name the pricing
            ' tables in slot order.
            clsPricingCode = _typConnection.prmParameters.GetParamClass("PRICING_CODE", lPricingCodeID)

            ' The loop runs once per numeric field the parameters define, so the list length
            ' equals that count. Numfield is 1-based, hence intCount + 1.
            For intCount As Integer = 0 To _typConnection.prmParameters.GetNumberNumFields - 1
                'Which paramater is it
                If clsPricingCode.Numfield(intCount + 1) > 0 And intCount <> 9 Then
                    'If its not a parameter then skip it.
                    lTableName = clsParamVar.GetNumericValue(_typConnection, "PRICING_TABLE", ManageParameters.ReturnTypes.ID, clsPricingCode.Numfield(intCount + 1), ManageParameters.ReturnTypes.NumField1)
                    ' Two lookups take the slot from a pricing-table parameter ID to its table
                    ' name, and from that name to the enum value that AssignPricing matches on.
                    iTableType = clsParamVar.GetEnum(_typConnection, "PRICING_TABLE_TYPE_ENUM", lTableName, ManageParameters.ReturnTypes.ID)
                    lstPricingFields.Add(iTableType)
                Else
                    ' A 0 placeholder keeps each list index aligned with its numeric field and
                    ' PricingTableID number.
                    lstPricingFields.Add(0)
                End If
            Next
            _lstPricingFields = lstPricingFields
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Sets a public field of cls_PricingSearch by name, which lets AssignPricing address
    ''' PricingTableID_1, _2 and so on by number.
    ''' </summary>
    Private Sub SetSearchField(ByVal typPricingSearch As cls_PricingSearch, ByVal sFieldName As String, ByVal lValue As Long)
        Try
            ' If no public field has this name, GetField returns Nothing and SetValue throws; the
            ' handler below catches it. The target field must accept a boxed Long.
            GetType(cls_PricingSearch).GetField(sFieldName).SetValue(typPricingSearch, lValue)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
End Namespace
