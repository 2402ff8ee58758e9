#Region "Enumurations"
Namespace Pricing
''' <summary>
''' Kind of criteria table a pricing code line uses. The value is the NumField1 of the
''' PRICING_TABLE_TYPE_ENUM parameter row (PRICING_TABLE rows point at it); None (0) is no table. The numbers the
''' code compares as literals are kept: frmPricing.TableFilters (1, 18, 19, 39, 42), DynamicSupplierSalesPrice (2, 21, 31, 32, 49).
''' </summary>
Public Enum enumPricingTableType
    None = 0
    Debtor = 1
    Creditor = 2
    CustomerGroup = 3
    Principal = 4
    InventoryProduct = 5
    PricingGroup = 6
    ProductType = 7
    PackageType = 8
    Incoterms = 9
    ChargeZone = 10
    FromZone = 11
    ToZone = 12
    DeliveryZone = 13
    SenderArea = 14
    ReceiverArea = 15
    FromDepot = 16
    ToDepot = 17
    SubContractorZone = 18
    TransportContractor = 19
    ReciprocalPricing = 20
    ProductGroup = 21
    Sender = 22
    Receiver = 23
    ChargeType = 24
    ChargeItem = 25
    ExtraCharge = 26
    CalculationMethod = 27
    FlatOrCumulative = 28
    ValueAddingType = 29
    FuelPriceRange = 30
    Product = 31
    UnitOfMeasure = 32
    ServiceCode = 33
    Warehouse = 34
    BinClass = 35
    BinLocationType = 36
    PalletType = 37
    Driver = 38
    TotalCubicRange = 39
    VehicleType = 40
    LoadType = 41
    TotalItemRange = 42
    FreightType = 43
    TransportMode = 44
    SubcontractorChargeAccount = 45
    Carrier = 46
    RouteCode = 47
    DeliveryCondition = 48
    ProductStyle = 49
    OversizeDimension = 50
    SalesGroup = 51
    MicroLabTest = 52
End Enum
''' <summary>
''' Pricing code family; the value is the one the PRICINGCODE_TYPE parameter rows hold.
''' </summary>
Public Enum enumPricingType
    Undefined = 0
    TMS_Pricing = 1
    TMS_Costing = 2
    WMS_Pricing = 3
    WMS_Costing = 4
    IMS_Customer_Pricing = 5
    IMS_Volume_Pricing = 6
    IMS_CostPlus_Pricing = 7
    SupplierProductPricing = 8
    BasicProductPricing = 9
    MicroLabTestPricing = 10
    ServiceFee = 11
    CombinedPricingItems = 12
    SOPPricingItems = 13
    GeneralInfoPricing = 14
    JbCard = 15
    JbCategory = 16
    JbSubCategory = 17
End Enum
''' <summary>
''' How the basic charge of a weight priced consignment is taken, as set on the debtor
''' (clsTransportPricingCommon.DetermineDebtorBasedRules).
''' </summary>
Public Enum enumWeightBasicChargeMethod
    Undefined = 0
    PerConsignment = 1
    PerLine = 2
End Enum
''' <summary>
''' Direction of a rounding rule: NumField1 of the ROUNDING_DIRECTION parameter row.
''' </summary>
Public Enum enumRoundingDirection
    Null = 0
    Up = 1
    Down = 2
End Enum
Partial Public Class clsNewPricingCodeVariables
    ''' <summary>
    ''' NumField1 of the FlatOrCumulative table's value (GetFeedBackEnum): flat or cumulative charging.
    ''' </summary>
    Public Enum enumFieldMasterPricingChargeApply
        Undefined = 0
        Flat = 1
        Cumulative = 2
    End Enum
End Class
End Namespace
#End Region
