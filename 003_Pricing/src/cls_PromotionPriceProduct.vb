' Maps one PromotionPriceProduct row, the per-product entry of a promotion linked back by
' PromotionPriceID. It holds product, group, unit-of-measure and style references plus Multiplier,
' MinOrderDays and Quantity.
Imports daldeRel

Namespace Pricing
<cls_Sync.Table("PromotionPriceProduct", IsSync:=True, SyncType:="daldeRel.cls_Sync")> _
Public Class cls_PromotionPriceProduct
    Inherits daldeRel.cls_Sync

    <cls_Sync.Field(Sync:=False)> Public ID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="Pricing.cls_PromotionPrice", GUIDLookup:=True, GUIDLookupTable:="PromotionPrice")> Public PromotionPriceID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")> Public ProductID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="Param.PRODUCT_GROUP")> Public ProductGroupID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="Param.UNIT_OF_MEASURE")> Public UOMID As Int64
    ''' <summary>
    ''' Multiplier and Quantity are Decimal and MinOrderDays is an Integer; among this class's
    ''' fields only ID is marked Sync:=False.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)> Public Multiplier As Decimal
    <cls_Sync.Field(Sync:=True)> Public MinOrderDays As Integer
    <cls_Sync.Field(Sync:=True)> Public Quantity As Decimal
    <cls_Sync.Field(Sync:=True, dependantclass:="DBStructure.cls_ProductStyle", GUIDLookup:=True, GUIDLookupTable:="ProductStyle")> Public ProductStyleID As Int64

End Class
End Namespace
