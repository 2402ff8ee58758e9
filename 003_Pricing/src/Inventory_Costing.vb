' Applies default delivery and rebate costs to sales order lines by asking the pricing engine for
' a value per line. The constructor loads the "COSTING" default-value set. ApplyLineCosts reads
' two pricing code IDs from it, links each line back to its order, and calls CalculateCosts once
' per charge. CalculateCosts loads the pricing variables for the code and fills the table IDs from
' the line and its order. It then searches as of the delivery date and, on a True result, writes
' the value into the named line field by reflection. Each method sends exceptions to the
' connection's error handler instead of rethrowing.
Namespace Pricing
Public Class Inventory_Costing

#Region "Class Level Declarations"

    ''' <summary>
    ''' Default values for the "COSTING" category, created in the constructor; ApplyLineCosts reads
    ''' its pricing code IDs from here.
    ''' </summary>
    Private _typDefaultVar_Costing As DBStructure.clsDefaultValueVar
    Private _typConnection As DBStructure.clsConnectionVars

#End Region

#Region "Constructor"

    ''' <summary> Inventory Costing constructor. </summary>
    Public Sub New(typConnection As DBStructure.clsConnectionVars)

        Try
            _typConnection = typConnection
            _typDefaultVar_Costing = New DBStructure.clsDefaultValueVar(_typConnection, "COSTING")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


#End Region

#Region "Sales Orders"
    ''' <summary> Applies default costs to the built-in charge lines on a Sales Order. </summary>
    Public Sub ApplyLineCosts(typConnection As DBStructure.clsConnectionVars, ByRef typSalesOrder As DBStructure.cls_SalesOrder)

        Dim lDeliveryCost As Long
        Dim lRebateCost As Long

        Try
            ' Each default value is used as a pricing code ID; CalculateCosts does nothing for an
            ' ID below 1, so an unset default leaves the line unchanged.
            lDeliveryCost = _typDefaultVar_Costing.GetValue_DefaultValue("SALES_ORDER_LINE_DELIVERY_COST")
            lRebateCost = _typDefaultVar_Costing.GetValue_DefaultValue("SALES_ORDER_LINE_REBATE_COST")

            For Each typSalesOrderLine As DBStructure.cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                ' The back-reference is needed before CalculateCosts, which reads the customer,
                ' destination, incoterm and delivery date through the line's parent order.
                typSalesOrderLine._SalesOrder = typSalesOrder

                ' assign charges
                CalculateCosts(typConnection, typSalesOrderLine, lDeliveryCost, "DeliveryUnitCost")
                ' The last argument names a public field on the line; CalculateCosts writes the
                ' found value into that field by reflection, so the name must match exactly.
                CalculateCosts(typConnection, typSalesOrderLine, lRebateCost, "RebateUnitCost")
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary> Calculate the costs. </summary>
    Public Sub CalculateCosts(typConnection As DBStructure.clsConnectionVars, ByRef typSalesOrderLine As DBStructure.cls_SalesOrderLine, PricingCodeID As Long, ResultField As String)
        Try
            Dim typIMSCostingResult As New IMS_CostingResult
            Dim typPricingSearch As New cls_PricingSearch
            Dim typPricingCodeVars As clsNewPricingCodeVariables

            'Get the pricing variables for this code/pricing type that may exist within the code.
            typPricingCodeVars = clsPricingCode.GetPricingCodeVars(PricingCodeID, typConnection.chlHandler, typConnection.prmParameters, False)

            ' get params for current code
            With typPricingSearch
                .PricingCodeID = PricingCodeID
                ' Codes of 0 or less stop here before any table IDs are set, leaving the result
                ' field untouched.
                If .PricingCodeID < 1 Then
                    typIMSCostingResult.Message = "Invalid Pricing Code."
                    Exit Sub
                End If


                'Assign the relevant IDs for the base table and any dependent tables.
                typPricingCodeVars.SetPricingTableID(enumPricingTableType.Debtor, typSalesOrderLine._SalesOrder.CustomerID)
                typPricingCodeVars.SetPricingTableID(enumPricingTableType.InventoryProduct, typSalesOrderLine.ProductID)
                typPricingCodeVars.SetPricingTableID(enumPricingTableType.Receiver, typSalesOrderLine._SalesOrder.DestinationID)
                typPricingCodeVars.SetPricingTableID(enumPricingTableType.PackageType, typSalesOrderLine.PackageTypeID)
                typPricingCodeVars.SetPricingTableID(enumPricingTableType.Incoterms, typSalesOrderLine._SalesOrder.IncotermID)
                typPricingCodeVars.SetPricingTableID(enumPricingTableType.UnitOfMeasure, typSalesOrderLine._ParamUOMID)

                ' The order's delivery date becomes the date the search runs against.
                typPricingCodeVars.AssignToPricingSearch(typPricingSearch, typSalesOrderLine._SalesOrder.DeliveryDate, (enumPricingTableType.None))

                ' Only a True result updates the line; any other outcome keeps the field's current
                ' value.
                Dim oPricingResult As DBConnector.TrueFalseErrorType = typPricingCodeVars.SearchPricingValues(typPricingSearch, True, True, False)

                If oPricingResult = DBConnector.TrueFalseErrorType.[True] Then
                    ' GetField finds a public instance field by name and the value is converted to
                    ' Decimal. If the name is not found, GetField returns Nothing and SetValue
                    ' throws, which the handler below reports.
                    typSalesOrderLine.GetType.GetField(ResultField).SetValue(typSalesOrderLine, CDec(typPricingSearch.VariableValue))
                End If
            End With


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region
End Class
End Namespace
