' Describes one promotion price record, mapped to the PromotionPrice table through cls_Sync
' attributes, with scalar fields grouped into partner criteria, product criteria and the discount,
' free quantity and alternative-supply terms. References to DBStructure and security classes carry
' a dependantclass plus a GUIDLookup table name, while Param references carry only the
' dependantclass. Four lists hold child rows whose own PromotionPriceID points back to this
' record. The lists, the ID and the underscore working values are all marked Sync:=False. Most
' flag fields use YesNoType with explicit defaults.
Imports System.Collections.Generic
Imports daldeRel
Imports DBConnector

Namespace Pricing
''' <summary>
''' The table-level attribute names the PromotionPrice table and sets IsSync, with SyncType naming
''' the inherited base class; each field still carries its own Sync setting.
''' </summary>
<cls_Sync.Table("PromotionPrice", IsSync:=True, SyncType:="daldeRel.cls_Sync")> _
Public Class cls_PromotionPrice
    Inherits daldeRel.cls_Sync

    ''' <summary>
    ''' ID is marked Sync:=False, as are SupplierCreditClaimID, the child lists and the underscore
    ''' values; every other field is marked Sync:=True.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public ID As Int64
    <cls_Sync.Field(Sync:=True)> Public Code As String
    <cls_Sync.Field(Sync:=True)> Public EffectiveDate As Date
    <cls_Sync.Field(Sync:=True)> Public EndDate As Date
    <cls_Sync.Field(Sync:=True)> Public Description As String = ""
    ''' <summary>
    ''' The two user references, EnteredByID and LastUpdatedByID, are the only fields here with
    ''' IgnoreValidation:=True, set alongside a GUID lookup against the User table.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, dependantclass:="LANTAVIA_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User", IgnoreValidation:=True)> Public EnteredByID As Int64
    <cls_Sync.Field(Sync:=True)> Public EnteredDate As Date
    <cls_Sync.Field(Sync:=True)> Public LastUpdated As Date
    <cls_Sync.Field(Sync:=True, dependantclass:="LANTAVIA_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User", IgnoreValidation:=True)> Public LastUpdatedByID As Int64
    ''' <summary>
    ''' Defaults to YesNoType.Yes, so a newly constructed promotion starts with Active set to Yes.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)> Public Active As YesNoType = YesNoType.Yes
    ' *** Partner Priorities ***
    <cls_Sync.Field(Sync:=True, dependantclass:="Param.CUSTOMER_GROUP")> Public CustomerGroupID As Int64
    ''' <summary>
    ''' The customer and creditor IDs use GUID lookups against Debtor and Creditor, while their
    ''' group IDs point only at Param classes.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, dependantclass:="DBStructure.cls_Debtor", GUIDLookup:=True, GUIDLookupTable:="Debtor")> Public CustomerID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="DBStructure.cls_Creditor", GUIDLookup:=True, GUIDLookupTable:="Creditor")> Public CreditorID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="Param.CREDITOR_GROUP")> Public CreditorGroupID As Int64
    '*** Product Priorities ***
    <cls_Sync.Field(Sync:=True)> Public PriceType As ePromotionPriceType
    <cls_Sync.Field(Sync:=True, dependantclass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")> Public ProductID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="Param.PRODUCT_GROUP")> Public ProductGroupID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="DBStructure.cls_ProductStyle", GUIDLookup:=True, GUIDLookupTable:="ProductStyle")> Public ProductStyleID As Int64
    ''' <summary>
    ''' Qty is a Double, whereas cls_PromotionPriceProduct.Quantity and the result line Qty are
    ''' Decimal.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)> Public Qty As Double
    <cls_Sync.Field(Sync:=True, dependantclass:="Param.UNIT_OF_MEASURE")> Public UOMID As Int64
    ''' <summary>
    ''' LimitRepeatFlag is an Integer rather than YesNoType, unlike the other flag fields in this
    ''' class.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)> Public LimitRepeatFlag As Integer
    <cls_Sync.Field(Sync:=True)> Public MaxRepeats As Integer
    ''' <summary>
    ''' This is the only field with filter settings, giving FilterName WarehouseId and
    ''' FilterIncludeUnlinked:=True alongside the WMS_Warehouse GUID lookup.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, dependantclass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse", FilterName:="WarehouseId", FilterIncludeUnlinked:=True)> Public WarehouseID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="Param.PROMOTION_TYPE")> Public PromotionTypeID As Int64
    '*** Products ***
    <cls_Sync.Field(Sync:=True)> Public FreeQty As Double
    <cls_Sync.Field(Sync:=True)> Public Discount As Double
    ''' <summary>
    ''' Defaults to No, whereas SupplyAltDiscountPercFlag defaults to Yes, so the main and
    ''' alternative discounts start with opposite percentage settings.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)> Public IsPercentageDiscount As YesNoType = YesNoType.No
    <cls_Sync.Field(Sync:=True, dependantclass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")> Public SupplyAltProductID As Int64 ' *** (replacement qty for primary product - only one record)
    <cls_Sync.Field(Sync:=True, dependantclass:="Param.PRODUCT_GROUP")> Public SupplyAltProdGroupID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="DBStructure.cls_ProductStyle", GUIDLookup:=True, GUIDLookupTable:="ProductStyle")> Public SupplyAltProductStyleID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="Param.UNIT_OF_MEASURE")> Public SupplyAltUOMID As Int64
    <cls_Sync.Field(Sync:=True)> Public SupplyAltPrice As Double ' *** (in terms of SupplyAltQty this is how much piece of replacement product will costs)
    <cls_Sync.Field(Sync:=True)> Public SupplyAltDiscount As Double ' *** (will be reverse applied if the whole promotion reaches its MIN QTY to reduce the price of Alt Product)
    <cls_Sync.Field(Sync:=True)> Public SupplyAltDiscountPercFlag As YesNoType = YesNoType.Yes
    <cls_Sync.Field(Sync:=True)> Public SupplyAltQty As Double ' *** (the quantity to offer as an alternative to the primary deficit product)
    ' *** now any number (can be multiple) of alt products can be represented in different db table (see below)
    <cls_Sync.Field(Sync:=True)> Public SupplierInitiatedFlag As YesNoType = YesNoType.No
    <cls_Sync.Field(Sync:=True, dependantclass:="DBStructure.cls_Creditor", GUIDLookup:=True, GUIDLookupTable:="Creditor")> Public SupplierID As Int64
    ''' <summary>
    ''' Unlike SupplierID, this creditor-invoice reference is marked Sync:=False even though it
    ''' keeps its GUIDLookup setting.
    ''' </summary>
    <cls_Sync.Field(Sync:=False, dependantclass:="DBStructure.cls_FMS_CreditorInvoice", GUIDLookup:=True, GUIDLookupTable:="FMS_CreditorInvoice")> Public SupplierCreditClaimID As Int64
    <cls_Sync.Field(Sync:=True)> Public MultipleProductsFlag As YesNoType = YesNoType.No
    <cls_Sync.Field(Sync:=True)> Public MultipleCustomersFlag As YesNoType = YesNoType.No
    <cls_Sync.Field(Sync:=True)> Public MultipleAltProductsFlag As YesNoType = YesNoType.No
    <cls_Sync.Field(Sync:=True)> Public AllProductsFlag As YesNoType = YesNoType.No
    ' *** Listings ***
    <cls_Sync.Field(Sync:=False)> Public Customers As List(Of cls_PromotionPriceCustomer) = New List(Of cls_PromotionPriceCustomer)
    <cls_Sync.Field(Sync:=False)> Public CustExclusions As List(Of cls_PromotionPriceCustExclusion) = New List(Of cls_PromotionPriceCustExclusion)
    <cls_Sync.Field(Sync:=False)> Public Products As List(Of cls_PromotionPriceProduct) = New List(Of cls_PromotionPriceProduct)
    <cls_Sync.Field(Sync:=False)> Public AltProducts As List(Of cls_PromotionPriceAltProduct) = New List(Of cls_PromotionPriceAltProduct)
    ''' <summary>
    ''' The underscore working values are all marked Sync:=False; the two totals are Decimal and the
    ''' two state flags are Boolean, unlike the YesNoType flags above.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)> Public _TotalDiscount As Decimal
    <cls_Sync.Field(Sync:=False)> Public _TotalTax As Decimal
    <cls_Sync.Field(Sync:=False)> Public _IsValid As Boolean
    <cls_Sync.Field(Sync:=False)> Public _SufficientQty As Boolean

End Class
End Namespace
