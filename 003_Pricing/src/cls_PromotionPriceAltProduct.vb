' Maps one row of the PromotionPriceAltProduct table, an alternative product entry that belongs to
' a promotion through PromotionPriceID, declared with a GUID lookup against PromotionPrice. It can
' name a product, product group, unit of measure and product style, and only ID is marked
' Sync:=False.
Imports daldeRel

Namespace Pricing
<cls_Sync.Table("PromotionPriceAltProduct", IsSync:=True, SyncType:="daldeRel.cls_Sync")> _
Public Class cls_PromotionPriceAltProduct
    Inherits daldeRel.cls_Sync

    <cls_Sync.Field(Sync:=False)> Public ID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="Pricing.cls_PromotionPrice", GUIDLookup:=True, GUIDLookupTable:="PromotionPrice")> Public PromotionPriceID As Int64

    <cls_Sync.Field(Sync:=True, dependantclass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")> Public ProductID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="Param.PRODUCT_GROUP")> Public ProductGroupID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="Param.UNIT_OF_MEASURE")> Public UOMID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="DBStructure.cls_ProductStyle", GUIDLookup:=True, GUIDLookupTable:="ProductStyle")> Public ProductStyleID As Int64
End Class
End Namespace
