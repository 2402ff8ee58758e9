' Finds the cost of a micro lab test for a supplier, product and test on a given date. GetPrice is
' the public entry and delegates to GetMicroLabTestPricing. That method resolves the pricing code
' for the MicroLabTestPricing type and puts supplier, product and test into table IDs 1 to 3 with
' a date-only search date. GetTestPricing then queries the pricing engine and, when nothing is
' found, repeats the query with the product cleared. A found fixed value becomes both the test
' cost and the total cost. Otherwise the result carries a zero cost and a message asking for a
' manual price.
#Region "Micro Lab Pricing"

Namespace Pricing
    Public Class MicroLabTestPricing

#Region "Class Level Declarations "

        ''' <summary>
        ''' Connection used for the pricing code lookup, pricing engine queries and error reporting.
        ''' </summary>
        Private _typConnection As DBStructure.clsConnectionVars

#End Region

#Region "Constructor "

        ''' <summary> Micro Lab Test pricing constructor. </summary>
        Public Sub New(typConnection As DBStructure.clsConnectionVars)

            Try
                _typConnection = typConnection

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Sub

#End Region

#Region "Cost Calculations "

        ''' <summary> Calculate the micro lab test costs. </summary>
        Private Function GetMicroLabTestPricing(lSupplierID As Long, lProductID As Long, lLabTestID As Long, dtePricingDate As Date) As cls_MicroLabTestPricingResult

            'holds test price from the pricing engine.
            Dim typPricingResult As cls_PricingResult
            Dim typMicroLabTestPricingResult As New cls_MicroLabTestPricingResult
            Dim typPricingSearch As New cls_PricingSearch

            Try
                With typPricingSearch
                    .PricingCodeID = clsPricingCode.GetPricingCodeID(enumPricingType.MicroLabTestPricing, _typConnection)
                    ' With no pricing code, the result returns at once with this message, zero
                    ' costs and TestCostFound False.
                    If .PricingCodeID < 1 Then
                        typMicroLabTestPricingResult.Message = "System could not find pricing code for [" & enumPricingType.MicroLabTestPricing.ToString & "]."
                        Return typMicroLabTestPricingResult
                    End If

                    ' build pricing search
                    .PricingTableID_1 = lSupplierID
                    .PricingTableID_2 = lProductID
                    .PricingTableID_3 = lLabTestID

                    ' Rebuilding from year, month and day drops the time, so 5 March at 14:30 is
                    ' searched as 5 March at midnight.
                    .SearchDate = New DateTime(dtePricingDate.Year, dtePricingDate.Month, dtePricingDate.Day)
                End With

                'get test price 
                typPricingResult = GetTestPricing(typPricingSearch)

                ' transfer search data into costing object
                With typMicroLabTestPricingResult
                    If typPricingResult.PriceFound Then
                        .Message = "Test Cost " & FormatCurrency(typPricingResult.FixedValue) & "."

                        .TestCost = typPricingResult.FixedValue
                        ' The total equals the test cost because this method adds no other
                        ' charges.
                        .TotalCost = typPricingResult.FixedValue
                        .TestCostFound = typPricingResult.PriceFound
                        .TestCostEffectiveDate = typPricingResult.EffectiveDate
                    Else
                        .Message = "Manual Price Required!"

                        ' TotalCost is not set on this path and keeps the new result's initial 0.
                        .TestCost = 0
                        .TestCostFound = False
                        .TestCostEffectiveDate = Nothing
                    End If
                End With

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            ' After an exception is reported, the partly filled result is still returned, so
            ' callers get an object rather than an exception.
            GetMicroLabTestPricing = typMicroLabTestPricingResult

        End Function

        ''' <summary> Get Micro Lab Test Price for given Supplier/Product. </summary>
        Public Overridable Function GetPrice(lSupplierID As Long, lProductID As Long, lLabTestID As Long, dtePricingDate As Date) As cls_MicroLabTestPricingResult

            ' GetPrice is Overridable, so a derived class can replace this lookup; the base
            ' version only delegates and reports errors.
            Dim typMicroLabTestPricingResult As New cls_MicroLabTestPricingResult

            Try
                typMicroLabTestPricingResult = GetMicroLabTestPricing(lSupplierID, lProductID, lLabTestID, dtePricingDate)

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            Return typMicroLabTestPricingResult

        End Function

        ''' <summary> Get Test Price for the given Supplier/Product from the Pricing Engine. </summary>
        Private Function GetTestPricing(ByRef typPricingSearch As cls_PricingSearch) As cls_PricingResult

            Dim typPricingResult As New cls_PricingResult

            Try
                ' get flat testing price
                typPricingResult = clsPricing.GetPricingResult(typPricingSearch, _typConnection)

                ' retry the search without the product
                If Not typPricingResult.PriceFound Then
                    ' Fallback search without the product: supplier 12, product 345, test 7 with
                    ' no match is retried as supplier 12, product 0, test 7.
                    typPricingSearch.PricingTableID_2 = 0
                    typPricingResult = clsPricing.GetPricingResult(typPricingSearch, _typConnection)
                End If

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

            ' Returns the second search's result when the first found nothing, so PriceFound is
            ' False only when both searches fail.
            Return typPricingResult

        End Function

#End Region

    End Class
End Namespace

#End Region
