' Two plain data holders for warehouse pricing. WMS_PricingDetail carries the inputs of one
' pricing request: customer, warehouse, zone, service, product group, unit of measure, date,
' quantities and subcontractor keys. WMS_PricingResult carries back the rate, tax, discount,
' total, charge unit and a message.
Namespace Pricing
Public Class WMS_PricingDetail
    Public CustomerID As Long = 0
    Public WarehouseID As Long = 0
    Public ChargeZoneID As Long = 0
    Public ServiceCodeID As Long = 0
    Public ProductGroupID As Long = 0
    Public UnitOfMeasureID As Long = 0
    Public _UnitOfMeasureDesc As String = ""
    ''' <summary>
    ''' Has no initializer, so it keeps the Date default until a caller sets it.
    ''' </summary>
    Public PricingDate As Date
    Public Qty As Decimal = 0
    Public Cubic As Double = 0
    Public Weight As Double = 0
    Public ParentWarehouseID As Long = 0
    Public ParentDebtorID As Long = 0
    Public ChargeTypeID As Long = 0
    Public _bDeriveUOMFromPricing As Boolean = False

    'Additional fields for pricing lines
    Public TotalItems As Integer
    Public TotalCubic As Decimal
    Public PrincipalID As Long = 0
    Public BinClassID As Long = 0
    Public PackageTypeID As Long
    Public PalletTypeID As Long

    Public SubcontractorID As Long = 0
    Public SubcontractorChargeAccountID As Long = 0
    Public SubcontractorZoneID As Long = 0
    Public CommodityID As Long = 0
End Class

''' <summary>
''' Every amount starts at zero and Message and ChargeUOMCode start empty, so a result that is never
''' filled reads as zeros rather than Nothing.
''' </summary>
Public Class WMS_PricingResult
    Public UnitRate As Decimal = 0.0
    Public TaxAmount As Decimal = 0.0
    Public TaxRate As Decimal = 0.0
    Public TotalAmount As Decimal = 0.0
    Public Message As String = ""
    Public Discount As Decimal = 0.0
    Public ChargeUOMID As Long = 0
    Public ChargeUOMCode As String = ""
End Class
End Namespace
