Imports daldeRel.cls_Sync.Field
Imports daldeRel.cls_Sync.Table

Namespace Pricing
''' <summary>
''' Maps the class to the PriceLevel table and enables synchronisation through
''' daldeRel.cls_Sync.
''' </summary>
<daldeRel.cls_Sync.Table("PriceLevel", IsSync:=True, SyncType:="daldeRel.cls_Sync")> Public Class cls_PriceLevel
    Inherits daldeRel.cls_Sync

    ''' <summary>
    ''' ID is the only field marked Sync:=False. Every other field is synced.
    ''' </summary>
    <Field(Sync:=False)> Public ID As Long
    <Field(sync:=True)> Public Code As String = ""
    <Field(sync:=True)> Public Description As String = ""
    <Field(sync:=True)> Public DiscountLevel As Long
    <Field(sync:=True)> Public DefaultDiscount As Double
    <Field(sync:=True)> Public MarkUpPercent As Decimal = 0
    <Field(sync:=True)> Public Active As DBConnector.YesNoType = 1
    <Field(sync:=True)> Public LastUpdated As DateTime
    ''' <summary>
    ''' Resolved by GUID lookup in the User table, depending on LANTAVIA_Security.cls_User.
    ''' </summary>
    <Field(sync:=True, DependantClass:="LANTAVIA_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public UserID As Long
    <Field(sync:=True)> Public Editable As DBConnector.YesNoType = 0

End Class
End Namespace
