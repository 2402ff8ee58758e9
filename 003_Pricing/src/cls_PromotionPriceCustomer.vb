' Maps one PromotionPriceCustomer row, which holds a customer, customer group and delivery run for
' the promotion named by PromotionPriceID.
Imports daldeRel

Namespace Pricing
<cls_Sync.Table("PromotionPriceCustomer", IsSync:=True, SyncType:="daldeRel.cls_Sync")> _
Public Class cls_PromotionPriceCustomer
    Inherits daldeRel.cls_Sync

    <cls_Sync.Field(Sync:=False)> Public ID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="Pricing.cls_PromotionPrice", GUIDLookup:=True, GUIDLookupTable:="PromotionPrice")> Public PromotionPriceID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="DBStructure.cls_Debtor", GUIDLookup:=True, GUIDLookupTable:="Debtor")> Public CustomerID As Int64
    <cls_Sync.Field(Sync:=True, dependantclass:="Param.CUSTOMER_GROUP")> Public CustomerGroupID As Int64
    ''' <summary>
    ''' DeliveryRunID is marked Sync:=False despite its GUID lookup, matching the exclusion class,
    ''' which has an identical field set.
    ''' </summary>
    <cls_Sync.Field(Sync:=False, dependantclass:="DBStructure.cls_DeliveryRun", GUIDLookup:=True, GUIDLookupTable:="DeliveryRun")> Public DeliveryRunID As Int64

End Class
End Namespace
