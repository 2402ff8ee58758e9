' Defines a product cost record for the ProductCost table: a cls_Sync subclass whose public fields
' carry attributes that configure synchronisation and lookups for each column.
Imports daldeRel
Imports DBConnector

Namespace Pricing

    <cls_Sync.Table("ProductCost", IsSync:=True, SyncType:="daldeRel.cls_Sync")> _
    Public Class cls_ProductCost : Inherits cls_Sync
        ''' <summary>
        ''' ID is the only field excluded from sync; every other field here sets Sync:=True.
        ''' </summary>
        <cls_Sync.Field(Sync:=False)> Public ID As Long
        ''' <summary>
        ''' ProductID and UserID name a dependent class and a GUID lookup table, so they hold keys
        ''' into Product and User rows.
        ''' </summary>
        <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")> Public ProductID As Long
        <cls_Sync.Field(Sync:=True)> Public EffectiveDate As Date
        <cls_Sync.Field(Sync:=True)> Public CostPrice As Double
        <cls_Sync.Field(Sync:=True)> Public LastUpdated As Date
        <cls_Sync.Field(Sync:=True, DependantClass:="LANTAVIA_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public UserID As Long
        <cls_Sync.Field(Sync:=True)> Public LabourCost As Double
        <cls_Sync.Field(Sync:=True)> Public OverheadCost As Double
        <cls_Sync.Field(Sync:=True)> Public MaterialCost As Double
        <cls_Sync.Field(Sync:=True)> Public ExternalProcCost As Double
        <cls_Sync.Field(Sync:=True)> Public PackagingCost As Double
        ''' <summary>
        ''' Defaults to No, so a newly created cost is non-provisional unless set.
        ''' </summary>
        <cls_Sync.Field(Sync:=True)> Public ProvisionalFlag As YesNoType = YesNoType.No
        <cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PRODUCT_COST_TYPE", LookupTableName:="Param.PRODUCT_COST_TYPE", LookupTableFieldName:="ID", LookupReferenceTableFieldName:="NumField2")> Public ReferenceTypeID As Long
        ''' <summary>
        ''' Its lookup field is ReferenceTypeID and validation is skipped, so what this ID refers to
        ''' depends on the ReferenceTypeID value.
        ''' </summary>
        <cls_Sync.Field(Sync:=True, LookUpFieldName:="ReferenceTypeID", IgnoreValidation:=True)> Public ReferenceID As Long
        <cls_Sync.Field(Sync:=True)> Public FloorCost As Double
        <cls_Sync.Field(Sync:=True)> Public ReasonID As Long
    End Class

End Namespace
