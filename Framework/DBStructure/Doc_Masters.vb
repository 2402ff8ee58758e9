Imports DBConnector

Namespace DBStructure
    ' The master records the documents refer to, one class per table row (columns named as the
    ' members; see clsDocumentFunctions.PopulateFromRow). Their loaders are the clsX classes.

    Public Class cls_Product
        ''' <summary>
        ''' Each public field here is filled by clsDocumentFunctions.PopulateFromRow when the row
        ''' has a column of the same name. Columns with no matching field are ignored. Fields with
        ''' no matching column keep their initial value.
        ''' </summary>
        Public ID As Long
        ''' <summary>
        ''' The "" initializer matters because a NULL or missing Code column leaves the field
        ''' untouched. Callers therefore see an empty string rather than Nothing.
        ''' </summary>
        Public Code As String = ""
        Public LongDescription As String = ""
        Public ProductGroupID As Long
        Public ProductStyleID As Long
        Public Sales_UOMID As Long
        Public SOH_UOMID As Long
        Public CustomerID As Long
        Public PrincipalID As Long
        ''' <summary>
        ''' Enum fields are set through [Enum].ToObject after Convert.ToInt64. The column must hold
        ''' a number or numeric text, and SaveRow and Value2SQL write the enum back as its Int64
        ''' value.
        ''' </summary>
        Public Active As YesNoType

        ''' <summary>
        ''' Returns a fresh instance even when drRow is Nothing, because PopulateFromRow then exits
        ''' at once and every field keeps its default. The reflected member list of the type is
        ''' cached on the first call and reused afterwards.
        ''' </summary>
        Public Shared Function Populate(ByVal drRow As DataRow) As cls_Product
            Dim typItem As New cls_Product
            clsDocumentFunctions.PopulateFromRow(typItem, drRow)
            Return typItem
        End Function
    End Class

    Public Class cls_Debtor
        Public ID As Long
        Public DebtorNo As String = ""
        Public DebtorName As String = ""
        Public ParentID As Long
        Public CustomGroupID As Long
        Public PricingCodeID As Long
        Public DebtorPricingMethod As Long
        Public ConsignmentPricingMethod As Long
        Public InsuranceChargeType As Long
        Public ApplyDGRateChargeType As Long
        ''' <summary>
        ''' A NULL column leaves this as the default Date value. A text column is converted with
        ''' CDate, which follows the current culture, unlike the invariant Convert.ChangeType path
        ''' used for other types.
        ''' </summary>
        Public FixedPricingDate As Date
        Public TaxExemptFlag As YesNoType
        Public UseDebtorRateOnlyFlag As YesNoType
        Public AllowConsolidatedPricing As YesNoType
        Public RequireEPGFlag As YesNoType
        Public Active As YesNoType

        Public Shared Function Populate(ByVal drRow As DataRow) As cls_Debtor
            Dim typItem As New cls_Debtor
            clsDocumentFunctions.PopulateFromRow(typItem, drRow)
            Return typItem
        End Function
    End Class

    ''' <summary>
    ''' This class and those below have no Populate of their own. Their implicit parameterless
    ''' constructor lets clsDocumentFunctions.PopulateList(Of T) or PopulateFromRow fill them
    ''' directly.
    ''' </summary>
    Public Class cls_Creditor
        Public ID As Long
        Public Code As String = ""
        Public Name As String = ""
        Public HourlyRate As Decimal
        Public Active As YesNoType
    End Class

    Public Class cls_Principal
        Public ID As Long
        Public CustomerID As Long
    End Class

    Public Class cls_SenderReceiver
        Public ID As Long
        Public Code As String = ""
        Public Name As String = ""
        Public Active As YesNoType
    End Class

    Public Class cls_SenderReceiverDepot
        Public ID As Long
        Public SenderReceiverID As Long
        Public PickupDeliveryAreaID As Long
        Public DepotID As Long
        ''' <summary>
        ''' A numeric column of another type, such as decimal, is converted here through
        ''' Convert.ChangeType with the invariant culture.
        ''' </summary>
        Public Distance As Double
    End Class

    Public Class cls_SenderReceiverDefault
        Public ID As Long
        Public SenderID As Long
        Public ReceiverID As Long
        Public DebtorID As Long
    End Class

    Public Class cls_Address
        Public ID As Long
        Public Address As String = ""
        Public Suburb As String = ""
        Public Postcode As String = ""
    End Class

    Public Class cls_PostcodeToDeliveryArea
        Public ID As Long
        Public Postcode As String = ""
        Public Suburb As String = ""
        Public CustomerID As Long
        Public CustomGroupID As Long
        Public PickupDeliveryAreaID As Long
    End Class

    Public Class cls_ChargeZone
        Public ID As Long
        Public Code As String = ""
        Public Description As String = ""
        Public FromDepotID As Long
        Public ToDepotID As Long
        Public FromDeliveryZoneID As Long
        Public ToDeliveryZoneID As Long
        Public TransitDays As Double
        Public Active As YesNoType
    End Class

    Public Class cls_PickupDeliveryArea
        Public ID As Long
        Public Code As String = ""
        Public Description As String = ""
        Public DepotID As Long
        Public DeliveryZoneID As Long
        Public DepotFlag As YesNoType
        Public OnforwardingFlag As YesNoType
        ''' <summary>
        ''' Unlike the YesNoType flags beside it, this is a plain Boolean. A text column goes
        ''' through CBool and other column types through Convert.ChangeType, while SaveRow writes it
        ''' as 1 or 0.
        ''' </summary>
        Public MetroLocationFlag As Boolean
        Public Active As YesNoType
    End Class

    Public Class cls_AreaToArea
        Public ID As Long
        Public FromAreaID As Long
        Public ToAreaID As Long
        Public DebtorID As Long
        Public ChargeZoneID As Long
    End Class

    Public Class cls_ExtraCharge
        Public ID As Long
        Public Code As String = ""
        Public Description As String = ""
        Public GLAccountID As Long
        Public PricingCodePID As Long
        Public ApplyFuelLevy As YesNoType
        Public ApplyToMinimum As YesNoType
        Public Active As YesNoType
    End Class

    Public Class cls_ProdAltUOM
        Public ID As Long
        Public ProductID As Long
        Public UOMID As Long
        Public CommodityID As Long
        Public ConversionQty As Decimal
        Public Weight As Decimal
        Public Volume As Decimal
        Public Length As Decimal
        Public Width As Decimal
        Public Height As Decimal
        Public Saleable As YesNoType
        Public IsAltSalesUOM As YesNoType
        Public Active As YesNoType

        ''' <summary>The volume of one unit: the stored volume, else length x width x height.</summary>
        Public ReadOnly Property GetVolume As Decimal
            Get
                ' Falls back to the product of the three dimensions only when Volume is exactly 0.
                ' For example, Volume 0, Length 2, Width 3 and Height 0.5 give 3, while Volume 4
                ' returns 4 whatever the dimensions are.
                Return If(Volume <> 0, Volume, Length * Width * Height)
            End Get
        End Property
    End Class

    Public Class cls_ProdAltUOM_Conversion
        Public SOH_UOMID As Long
        Public SOH_ConversionValue As Double
        Public SOH_Quantity As Double
    End Class

    Public Class cls_PrincipalDefault
        Public ID As Long
        Public PrincipalID As Long
        Public WarehouseID As Long
        Public ProductGroupID As Long
        Public CustOrderChargingUOM As Long
        Public StockOrderChargingUOM As Long
    End Class

    Public Class cls_WMS_Warehouse
        Public ID As Long
        Public Code As String = ""
        Public Description As String = ""
        Public DepotID As Long
        Public AddressID As Long
        ''' <summary>
        ''' Class-typed members are never set by PopulateFromRow, so a row fills only AddressID. The
        ''' New initializer keeps Address non-null until it is loaded separately.
        ''' </summary>
        Public Address As New cls_Address
        Public ContactPerson As String = ""
        Public ParentWarehouseID As Long
        Public Active As YesNoType
    End Class

    Public Class cls_TMS_Depot
        Public ID As Long
        Public Code As String = ""
        Public Name As String = ""
        Public Active As YesNoType
    End Class

    Public Class cls_TMS_Driver
        Public ID As Long
        Public EmployeeNo As String = ""
        Public Name As String = ""
        Public HourlyRate As Decimal
        Public Active As YesNoType
    End Class

    Public Class cls_TMS_Subcontractor
        Public ID As Long
        Public CreditorID As Long
        Public CostCalculationMethodPID As Long
        ''' <summary>
        ''' As with Address on the warehouse, only CreditorID comes from the row. Creditor starts as
        ''' an empty cls_Creditor and must be filled on its own.
        ''' </summary>
        Public Creditor As New cls_Creditor
    End Class

    Public Class cls_TMS_SubcontractorZone
        Public ID As Long
        Public SubcontractorID As Long
        Public Code As String = ""
        Public Description As String = ""
        Public Active As YesNoType
    End Class

    Public Class cls_RouteHeader
        Public ID As Long
        Public Code As String = ""
        Public Description As String = ""
        Public IsShipping As YesNoType
        Public TotalKm As Decimal
        Public Active As YesNoType
    End Class

#Region " Manifest "
    ''' <summary>A transport manifest (TMS_Manifest) with its extra costs, as manifest costing takes it.</summary>
    Public Class cls_TMS_Manifest
        Public ID As Long
        Public DateEntered As Date
        Public DebtorID As Long
        Public SubcontractorID As Long
        Public CarrierID As Long
        Public DriverID As Long
        Public RouteCodeID As Long
        Public LoadTypeID As Long
        Public VehicleTypeID As Long
        Public FromDepotID As Long
        Public ToDepotID As Long
        Public ChargedHours As Decimal
        Public ManifestHours As Decimal
        Public SubcontractorCost As Decimal
        Public CarrierCost As Decimal
        Public OverrideSubCost As YesNoType
        Public OverrideCarrierCost As YesNoType
        ''' <summary>
        ''' Underscore-prefixed fields are still public instance members, so PopulateFromRow fills
        ''' them if the query returns a column of exactly that name. SaveRow and GetSQL_Save touch
        ''' them only when they are listed in sColumns.
        ''' </summary>
        Public _LoadType_SpecifyQtyRequired As Boolean
        Public _TotalWeight As Decimal
        Public _TotalCubic As Decimal
        ''' <summary>
        ''' A List is not a simple type, so row filling skips it. It starts empty and the extra-cost
        ''' rows have to be added to it separately.
        ''' </summary>
        Public ManifestExtraCosts As New List(Of cls_TMS_ManifestExtraCost)
    End Class

    Public Class cls_TMS_ManifestExtraCost
        Public ID As Long
        Public ManifestID As Long
        Public ChargeID As Long
        Public Description As String = ""
        Public Quantity As Decimal
        Public Rate As Decimal
        Public Total As Decimal
        Public UOMID As Long
        Public Override As YesNoType
        ''' <summary>
        ''' Like the other underscore fields, these are set only when the query returns columns with
        ''' these names. Otherwise they keep "" or their default.
        ''' </summary>
        Public _ChargeCode As String = ""
        Public _UOMCode As String = ""
        Public _ApplyFuelLevy As YesNoType
        Public _PricingCodeID As Long
    End Class

    ''' <summary>A manifest extra cost type (TMS_ExtraCost).</summary>
    Public Class cls_TMS_ExtraCost
        Public ID As Long
        Public Code As String = ""
        Public Description As String = ""
        Public DefaultUOMID As Long
        Public PricingCodeID As Long
        Public ApplyFuelLevy As YesNoType
        Public Active As YesNoType
    End Class
#End Region

#Region " Product costs "
    ''' <summary>A manufacturing cost update (MFG_CostUpdate) with one line per product.</summary>
    Public Class cls_MFG_CostUpdate
        Public ID As Long
        Public CustomerID As Long
        Public CostDate As Date
        Public CustomerCostFlag As YesNoType
        Public FormulaFlag As YesNoType
        Public LastUserID As String = ""
        ''' <summary>
        ''' An Integer, not an enum, so a NULL column leaves it 0 and a value is converted through
        ''' Convert.ChangeType.
        ''' </summary>
        Public DefaultMethod As Integer
        Public ShowTheoryCols As YesNoType
        Public ShowVarianceCols As YesNoType
        Public ShowLabour As YesNoType
        Public ShowMaterial As YesNoType
        Public ShowOverhead As YesNoType
        Public ShowPackaging As YesNoType
        Public ShowExternal As YesNoType
        Public ShowTotal As YesNoType
        ''' <summary>
        ''' Starts as a zero-length array rather than Nothing, so code can loop over or count it
        ''' before any lines are attached. PopulateFromRow never fills it because arrays are not
        ''' simple types.
        ''' </summary>
        Public MFGCostUpdateLines As cls_MFG_CostUpdateLine() = New cls_MFG_CostUpdateLine() {}
    End Class

    Public Class cls_MFG_CostUpdateLine
        Public ID As Long
        Public CostUpdateID As Long
        Public ProductID As Long
        ''' <summary>
        ''' Kept as a plain Integer, unlike the YesNoType flags on the header, so any whole number
        ''' from the column is stored as it is.
        ''' </summary>
        Public UpdateFlag As Integer
        Public RecommMaterialCost As Decimal
        Public RecommLabourCost As Decimal
        Public RecommOverheadCost As Decimal
        Public RecommPackagingCost As Decimal
        Public RecommExternalCost As Decimal
        Public RecommTotalCost As Decimal
    End Class

    ''' <summary>The products whose cost changes and whether the user cancelled the save.</summary>
    Public Class cls_UpdateProductCost
        ''' <summary>
        ''' Starts empty and is not a simple type, so it is never filled from a row. The list has to
        ''' be built in code.
        ''' </summary>
        Public ProductIDs As New List(Of Long)
        ''' <summary>
        ''' Being an enum, this is filled from a numeric column through [Enum].ToObject, like the
        ''' YesNoType fields.
        ''' </summary>
        Public DocumentType As eUpdateDocumentType
        Public EffectiveDate As Date
        ''' <summary>
        ''' A plain Boolean defaulting to False. A text column would be read through CBool.
        ''' </summary>
        Public CancelSave As Boolean
    End Class

    ''' <summary>A stock revaluation of a product after its cost changed (WMS_StockRevaluation).</summary>
    Public Class cls_WMS_StockRevaluation
        Public ID As Long
        Public ProductID As Long
        Public WarehouseID As Long
        Public UpdatedDate As Date
        Public UpdatedBy As String = ""
        ''' <summary>
        ''' Both cost prices are Decimal, so numeric columns of other types are converted
        ''' invariantly through Convert.ChangeType. NULL leaves 0.
        ''' </summary>
        Public PrevCostPrice As Decimal
        Public NewCostPrice As Decimal
    End Class
#End Region

End Namespace
