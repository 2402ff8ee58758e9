' Defines one pricing method priority record as a row of the PricingMethodPriority table. Every
' field except ID is marked for sync. UserID also carries GUID lookup settings that name the User
' table.
Option Explicit On
Imports daldeRel.cls_Sync

Namespace Pricing
<Table("PricingMethodPriority", IsSync:=True, SyncType:="daldeRel.cls_Sync")>
Public Class cls_PricingMethodPriority
    Inherits daldeRel.cls_Sync
    ''' <summary>
    ''' ID is the only field with Sync set to False.
    ''' </summary>
    <Field(Sync:=False)>
    Public ID As Long
    <Field(Sync:=True)>
    Public Code As String = ""
    <Field(Sync:=True)>
    Public Description As String = ""
    <Field(Sync:=True)>
    Public Priority As Long
    <Field(Sync:=True)>
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    <Field(Sync:=True)>
    Public LastUpdated As Date
    <Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")>
    Public UserID As Long
    <Field(Sync:=True)>
    Public EnumID As EnumPricingMethodPriority = EnumPricingMethodPriority.ListPrice
End Class
End Namespace
