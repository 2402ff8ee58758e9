Namespace DBStructure
    ' The enums of the DBStructure library. Where an enum stands for the rows of a Param table, its
    ' value is the row's NumField1 (the "enum value" of the row), so that clsParamVar.GetEnum/GetID
    ' translate between the two.

    ''' <summary>How a commodity is charged (Param COMMODITY_CHARGE_METHOD, NumField1).</summary>
    Public Enum eCommodityChargeMethodType
        Unit = 1
        Cubic = 2
        Weight = 3
        Length = 4
        Spaces = 5
    End Enum

    ''' <summary>How a fuel delivery is priced (Param PRICING_CALC_METHOD, NumField1).</summary>
    Public Enum eFuelDeliveryCalcMethod
        Metres = 1
        VolumeLE15DN = 2
        VolumeLECommon = 3
        VolumeLRDN = 4
    End Enum

    ''' <summary>What a unit of measure measures (Param UNIT_OF_MEASURE, NumField1).</summary>
    Public Enum eUOMType
        Quantity = 1
        Weight = 2
        Volume = 3
        PerLine = 4
        PalletItems = 5
        Pallets_Blackwood_ASL = 6
        Pallets_EUR_Pricing_Layout = 7
    End Enum

    ''' <summary>How a value-added charge is added to the freight (Param VALUE_ADD_CALC_TYPE, NumField1).</summary>
    Public Enum enumValueAddCalcType
        Undefined = 0
        AddPercentage = 1
        AddFlatRate = 2
    End Enum

    ''' <summary>The PricingEffectiveDate / PricingQuantityBreak columns that a bulk price update changes (combined, read by HasFlag).</summary>
    <Flags>
    Public Enum enumPricingUpdateTargets
        FixedValue = 1
        MinimumValue = 2
        ValuePerUnit = 4
    End Enum

    ''' <summary>Whether a bulk price change is a percentage or an amount.</summary>
    Public Enum ePercentageAmountType
        Percentage = 1
        Amount = 2
    End Enum

    ''' <summary>The freight dimension that an actual value is checked against its declared value on.</summary>
    Public Enum eFreightdimensionType
        Length = 1
        Width = 2
        Height = 3
        Weight = 4
        Cubic = 5
        Items = 6
        Pallets = 7
    End Enum

    ''' <summary>Date intervals (Param INTERVAL_TYPE, NumField1).</summary>
    Public Enum EnumIntervalType
        Day = 1
        Week = 2
        Month = 3
        Year = 4
    End Enum

    ''' <summary>The kind of a warehouse service code (Param SERVICE_CODE_TYPE, NumField1).</summary>
    Public Enum enumWMS_ServicePricingType
        Warehouse_Services = 1
        Transport_Services = 2
    End Enum

    ''' <summary>What put an automatic extra charge on a warehouse document.</summary>
    Public Enum enumWMSExtraChargePopulatedByContext
        ChargeType = 1
        AutoPopulatedChargeType = 2
    End Enum

    ''' <summary>Physical (operational) status of a consignment (Param CONSIGN_OPER_STATUS, NumField1).</summary>
    Public Enum eConsignOperStatus
        eConsignEntered = 1
        eBooked = 2
        Ready_For_Import = 3
        Pricing_Failure = 4
        Already_Invoiced = 5
    End Enum

    ''' <summary>Operational statuses of a consignment read by their enum value (Param CONSIGN_OPER_STATUS).</summary>
    Public Enum enumConsignmentOperationalStatus
        In_Saleroom = 6
    End Enum

    ''' <summary>Financial status of a consignment (Param CONSIGN_FIN_STATUS, NumField1).</summary>
    Public Enum eConsignFinStatus
        Uninvoiced = 1
        Invoiced = 2
        Paid = 3
        Credit = 4
    End Enum

    ''' <summary>Where a consignment's revenue stays (Param REVENUE_CLASSIFICATION, NumField1).</summary>
    Public Enum enumRevenueClassification
        Unknown = 0
        Local = 1
        Regional = 2
        Interstate = 3
    End Enum

    ''' <summary>The leg a revenue line is for (Param REVENUE_TYPE, NumField1).</summary>
    Public Enum enumRevenueType
        Pickup = 1
        LineHaul = 2
        Delivery = 3
    End Enum

    ''' <summary>The data types a typed text is read as (CommonFunctions.GetValue).</summary>
    Public Enum senDBDataTypes
        DB_Int = 1
        DB_Dbl = 2
    End Enum

    ''' <summary>How a subcontractor's cost is calculated (Param SUBCON_COST_CALC_METHOD, NumField1).</summary>
    Public Enum eSubcontractorCostCalculationMethod
        FlatRate = 1
        Weightbased = 2
        ProportionOfCost = 3
        CostVariantByTariffClass = 4
        CostVariantBySubcontractorZone = 5
        CostVariantByInWardsCalcMethod = 6
    End Enum

    ''' <summary>Rounding direction (Param ROUNDING_DIRECTION, NumField1).</summary>
    Public Enum enumRoundingDirection
        Null = 0
        Up = 1
        Down = 2
    End Enum

    ''' <summary>Kinds of promotion (Param PROMOTION_TYPE, NumField1).</summary>
    Public Enum PromotionTypes
        SupplyFree = 1
        Discount = 2
        SupplyAlt = 3
    End Enum

    ''' <summary>Outcome of a check query, compared with DatasetIsEmpty's result (TrueFalseErrorType).</summary>
    Public Enum TriStateResponses
        Success = 1
        Empty = 0
        [Error] = 2
    End Enum

    ''' <summary>The job a manifest line does (TMS_ManifestLine.ManifestType).</summary>
    Public Enum e_ManifestJobType
        Pickup = 1
        Delivery = 2
        Linehaul = 3
    End Enum

    ''' <summary>How a product's cost is displayed (Param COST_DISPLAY_METHOD, NumField1).</summary>
    Public Enum EnumCostDiplayMethod
        COST_DISPLAY_LASTPURCHASECOST = 2
    End Enum

    ''' <summary>Physical state of a sales order (Param SALES_ORDER_PHYSICAL_STATUS, NumField1).</summary>
    Public Enum ePhysicalState
        Cancelled = 1
    End Enum

    ''' <summary>Kind of a service code (Param SERVICE_CODE_TYPE, NumField1): line haul is a transport service (enumWMS_ServicePricingType.Transport_Services).</summary>
    Public Enum eServiceCodeType
        Linehaul = 2
    End Enum

    ''' <summary>The document a product cost change is carried into.</summary>
    Public Enum eUpdateDocumentType
        ProductCost = 1
    End Enum
End Namespace
