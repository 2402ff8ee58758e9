' Maps a product's price at a price level, unit of measure and effective date to the
' ProductPriceLevel table through the cls_Sync base. Field attributes mark which values sync and
' name each dependent class. Product, price level and user also name a GUID lookup table.
Imports daldeRel

Namespace Pricing
<cls_Sync.Table("ProductPriceLevel", IsSync:=True, SyncType:="daldeRel.cls_Sync")>
Public Class cls_ProductPriceLevel
    Inherits cls_Sync

    ''' <summary>
    ''' ID is the only field marked Sync:=False; every other field is synced.
    ''' </summary>
    <Field(Sync:=False)> Public ID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")> Public ProductID As Long
    <Field(Sync:=True, DependantClass:="Param.UNIT_OF_MEASURE")> Public UOMID As Long
    <Field(Sync:=True)> Public EffectiveDate As DateTime
    <Field(Sync:=True, DependantClass:="Pricing.cls_PriceLevel", GUIDLookup:=True, GUIDLookupTable:="PriceLevel")> Public PriceLevelID As Long
    <Field(Sync:=True)> Public Price As Double
    <Field(Sync:=True)> Public LastUpdated As DateTime
    <Field(Sync:=True, DependantClass:="LANTAVIA_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public UserID As Long
    <Field(Sync:=True, DependantClass:="Param.PRODUCT_GROUP")> Public ProductGroupID As Long
End Class
End Namespace
