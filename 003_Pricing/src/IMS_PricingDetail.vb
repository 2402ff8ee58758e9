' Holds the inputs to a price lookup: customer and group keys, product, unit of measure, pricing
' date, quantity, and product, debtor, location, delivery and receiver keys. It has only public
' fields and no logic, and every numeric field starts at 0.
Namespace Pricing
Public Class IMS_PricingDetail

    Public CustomerID As Long
    Public CustomerGroupID As Long
    Public AltCustomerGroupID As Long
    Public ParentID As Long = 0
    Public ProductID As Long
    Public UnitOfMeasureID As Long = 0
    Public _UnitOfMeasureDesc As String = ""
    Public PricingDate As DateTime
    Public Qty As Decimal = 0
    Public ProductGroupID As Long = 0
    Public ProductStyleID As Long = 0
    Public DebtorPricingGroupID As Long = 0
    Public DebtorFixedPricingDate As DateTime
    Public PickupDeliveryAreaID As Long = 0
    Public WarehouseID As Long = 0
    Public IncotermsID As Long = 0
    Public PackageTypeID As Long = 0
    Public ReceiverID As Long = 0


End Class
End Namespace
