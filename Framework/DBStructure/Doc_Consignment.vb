Imports System.Text
Imports DBConnector

Namespace DBStructure

#Region " Consignment "
    ''' <summary>
    ''' A transport consignment (or quote) as the pricing and costing engines take and fill it:
    ''' the header columns of TMS_Consignment, its lines, extra charges, costs and revenue lines.
    ''' Members starting with an underscore are looked-up descriptions, not stored columns.
    ''' </summary>
    Public Class cls_TMS_Consignment
        ''' <summary>
        ''' Row key of TMS_Consignment. GetConsignment leaves it at 0 when no row matches. For a
        ''' quote the loaders match this same value against the QuoteID column of the line, extra
        ''' charge and cost tables instead of ConsignmentID.
        ''' </summary>
        Public ID As Long
        Public Consignment_Number As String = ""
        Public Consignment_Reference As String = ""
        Public Consignment_Date As Date
        Public CustomerReference As String = ""
        Public CustomerOrderID As Long
        ''' <summary>
        ''' The Customer property compares this with the ID it last loaded, so changing DebtorID
        ''' makes the next read of Customer fetch the new debtor.
        ''' </summary>
        Public DebtorID As Long
        ''' <summary>
        ''' PopulateCodes reads NumField1 of this Param row into _ChargeTypePricingCodeID.
        ''' </summary>
        Public ChargeTypeID As Long
        ''' <summary>
        ''' Key of a Param row. PopulateCodes reads its Code, NumField1 and FlagField1 into the
        ''' three _TransportMode fields.
        ''' </summary>
        Public TransportModeID As Long
        Public FreightTypeID As Long
        ''' <summary>
        ''' Drives both subcontractor lookups of Populate_TMS_Consignment: the cost calculation
        ''' method and the zone holding the receiver address.
        ''' </summary>
        Public SubcontractorID As Long
        ''' <summary>
        ''' GetDeliveryDate adds this charge zone's TransitDays to the start date, and PopulateCodes
        ''' copies its Code into _ChargeZoneCode.
        ''' </summary>
        Public ChargeZoneID As Long
        Public FinancialStatusID As Long
        Public PhysicalStatusID As Long
        ''' <summary>
        ''' If the stored row leaves this at 0, PopulateSenderArea sets it to the depot of the
        ''' sender's area. A non-zero value is never replaced by the area's depot.
        ''' </summary>
        Public PickupDepotID As Long
        ''' <summary>
        ''' If the stored row leaves this at 0, PopulateReceiverArea sets it to the depot of the
        ''' receiver's area. A non-zero value is kept.
        ''' </summary>
        Public DeliveryDepotID As Long
        Public Forwarding_OnforwarderID As Long
        Public Forwarding_PreforwarderID As Long
        Public Instructions As String = ""

        Public SenderID As Long
        Public SenderAddressID As Long
        Public SenderAddress As cls_Address
        Public SenderManAddress As YesNoType
        Public SenderName As String = ""
        Public SenderContactName As String = ""
        ''' <summary>
        ''' PopulateSenderArea looks this PickupDeliveryArea up. A value of 0 clears every sender
        ''' area, zone and depot description without querying.
        ''' </summary>
        Public SenderAreaID As Long
        Public ReceiverID As Long
        ''' <summary>
        ''' PopulateSubcontractorZone matches the postcode and suburb of this address against the
        ''' subcontractor's active zones.
        ''' </summary>
        Public ReceiverAddressID As Long
        Public ReceiverAddress As cls_Address
        Public ReceiverManAddress As YesNoType
        Public ReceiverName As String = ""
        Public ReceiverContactName As String = ""
        Public ReceiverTelephoneNo As String = ""
        ''' <summary>
        ''' The same area lookup as SenderAreaID, done by PopulateReceiverArea, which fills the
        ''' _Receiver and _To fields.
        ''' </summary>
        Public ReceiverAreaID As Long

        Public DateEntered As Date
        Public EnteredByID As String = ""
        Public LastUpdated As Date
        Public LastUserID As String = ""
        Public User As String = ""
        Public PickupDate As Date
        Public DeliveryDate As Date
        Public DeliveryTimeFrom As Date
        Public DeliveryTimeTo As Date
        Public AutoPickup As YesNoType
        Public AutoDelivery As YesNoType

        Public SubTotal As Decimal
        Public ExtraCharges As Decimal
        Public Tax As Decimal
        Public Total As Decimal
        Public OrgSubTotal As Decimal
        Public TotalWeight As Decimal
        Public TotalItems As Decimal
        Public TotalCostWeight As Decimal
        Public CubicWeight As Decimal
        Public ChargeWeight As Decimal
        Public ChargeOnForwardWeight As Decimal
        Public CubicOnForwardWeight As Decimal

        Public PricedOK As YesNoType
        Public ExtraChargesPricedOK As YesNoType
        Public OverrideSubTotal As YesNoType
        Public ConsolidatedPricingFlag As YesNoType
        Public IsConsolidatedChild As YesNoType
        Public DimensionsExceededFlag As YesNoType
        Public UsingActualDimensionsFlag As YesNoType
        Public AlwaysUseActualDimensionsFlag As YesNoType
        Public AlwaysUseDeclaredDimensionsFlag As YesNoType
        Public RevenueManuallyAdjusted As YesNoType
        Public RevenueIncompleteFlag As YesNoType
        Public ZeroCostConsignment As YesNoType

        ' Looked up or worked out, not stored.
        Public _IsQuote As Boolean
        Public _IsFromSaving As Boolean
        Public _BulkRepriceConsignment As Boolean
        Public _ShowingDeclaredValues As Boolean
        Public _UseRevenueLines As Boolean
        Public _SubTotalBeforeCalc As Decimal
        Public _OnforwardingSubTotal As Decimal
        Public _PricedWeight As Decimal
        Public _ChargeOverrideSubtotal As YesNoType
        Public _PhysicalStatusValue As eConsignOperStatus
        Public _SenderAreaCode As String = ""
        Public _SenderAreaDescription As String = ""
        ''' <summary>
        ''' Set from the area's OnforwardingFlag column, the same column that sets
        ''' _ReceiverAreaIsOnforwarding on the receiver side.
        ''' </summary>
        Public _SenderAreaIsPreforwarding As Boolean
        Public _ReceiverAreaCode As String = ""
        Public _ReceiverAreaDescription As String = ""
        Public _ReceiverAreaIsOnforwarding As Boolean
        Public _FromDeliveryZoneID As Long
        Public _FromDeliveryZoneCode As String = ""
        Public _FromDeliveryZoneDesc As String = ""
        Public _ToDeliveryZoneID As Long
        Public _ToDeliveryZoneCode As String = ""
        Public _ToDeliveryZoneDesc As String = ""
        Public _FromDepotCode As String = ""
        Public _FromDepotDesc As String = ""
        Public _ToDepotCode As String = ""
        Public _ToDepotDesc As String = ""
        Public _ChargeZoneCode As String = ""
        Public _TransportModeCode As String = ""
        ''' <summary>
        ''' NumField1 of the transport mode's Param row, or 0 when it is empty.
        ''' </summary>
        Public _TransportMode_ExtraChargeID As Long
        ''' <summary>
        ''' True only when FlagField1 of the transport mode's Param row equals YesNoType.Yes.
        ''' </summary>
        Public _TransportMode_IgnoreLinesForPricing As Boolean
        Public _ChargeTypePricingCodeID As Long
        ''' <summary>
        ''' Zero when the receiver address lies in none of the subcontractor's active zones, or when
        ''' the lookup fails.
        ''' </summary>
        Public _SubcontractorZoneID As Long
        ''' <summary>
        ''' Zero when the subcontractor row is missing or its column is NULL.
        ''' </summary>
        Public _CostCalculationMethodPID As Long

        ''' <summary>
        ''' Starts as an empty array rather than Nothing, so the total functions return 0 before any
        ''' lines are loaded. The loaders replace the whole array, and any Nothing entries in it are
        ''' skipped by the totals and kept by Clone.
        ''' </summary>
        Public ConsignmentLines As cls_TMS_ConsignmentLine() = New cls_TMS_ConsignmentLine() {}
        Public ExtraChargeLines As cls_TMS_ConsignmentExtraCharges() = New cls_TMS_ConsignmentExtraCharges() {}
        ''' <summary>
        ''' GetConsignment replaces this with the stored cost record, or with a new record that
        ''' already carries the consignment's or quote's ID, so a later save goes to the right
        ''' owner.
        ''' </summary>
        Public ConsignmentCosts As New cls_TMS_ConsignmentCost
        ''' <summary>
        ''' Clone gives the copy its own list but the same revenue objects, so editing a revenue
        ''' line through the clone also changes the original.
        ''' </summary>
        Public RevenueLines As New List(Of cls_TMS_ConsignmentRevenue)
        ''' <summary>
        ''' Clone copies this list only, so both consignments share the same child consignment
        ''' objects.
        ''' </summary>
        Public ConsolidatedConsignments As New List(Of cls_TMS_Consignment)
        Public ConsignmentExceptions As New List(Of cls_TMS_CNImportExceptions)
        ''' <summary>
        ''' Clone copies the text into a new builder, so appending on the clone leaves the
        ''' original's description unchanged.
        ''' </summary>
        Public ConsignmentCalcDescription As New StringBuilder
        Public ExtraChargeCalcDescription As New StringBuilder

        ''' <summary>The connection the consignment was loaded with (used to load its customer).</summary>
        Friend _typConnection As clsConnectionVars
        ''' <summary>
        ''' The debtor cached by Customer. Clone copies the reference, so a clone and its original
        ''' share this object until one of them changes DebtorID.
        ''' </summary>
        Private _typCustomer As cls_Debtor
        ''' <summary>
        ''' Starts at -1 and stays there while no connection is available, so Customer keeps
        ''' retrying the lookup on each read until a connection exists.
        ''' </summary>
        Private _lCustomerLoadedFor As Long = -1

        ''' <summary>True for a quote: its costs and lines are kept under the quote's ID.</summary>
        Public Property IsQuote As Boolean
            Get
                Return _IsQuote
            End Get
            Set(value As Boolean)
                _IsQuote = value
            End Set
        End Property

        ''' <summary>The debtor of DebtorID, loaded when first asked for (empty when there is none).</summary>
        Public ReadOnly Property Customer As cls_Debtor
            Get
                ' Reloads when nothing is cached or DebtorID has changed since the last load. For
                ' example, after debtor 5 is loaded, setting DebtorID to 7 makes this read fetch
                ' debtor 7.
                If _typCustomer Is Nothing OrElse _lCustomerLoadedFor <> DebtorID Then
                    Dim typConnection As clsConnectionVars = If(_typConnection, clsDocumentFunctions.DefaultConnection)
                    ' Clearing the cache first means a failed lookup cannot leave the previous
                    ' debtor in place.
                    _typCustomer = Nothing
                    ' DebtorID 0 means no debtor, so no query is run.
                    If DebtorID <> 0 AndAlso typConnection IsNot Nothing Then
                        _typCustomer = clsDebtor.GetDebtor(DebtorID, typConnection, True, False)
                    End If
                    ' Customer never returns Nothing. A missing debtor gives an empty cls_Debtor,
                    ' so callers can read its members without checking.
                    If _typCustomer Is Nothing Then _typCustomer = New cls_Debtor
                    ' Records the ID only when a lookup could be attempted, so a read made without
                    ' a connection is not cached as the answer.
                    If typConnection IsNot Nothing Then _lCustomerLoadedFor = DebtorID
                End If
                Return _typCustomer
            End Get
        End Property

        ''' <summary>Total of the lines' cubic (all lines, or those of one commodity when lCommodityID is above 0).</summary>
        Public Function GetTotalCubic(Optional ByVal lCommodityID As Long = -1) As Decimal
            ' Sums through Metrics, so a line calculated on declared values contributes
            ' DeclaredCubic. A commodity ID of 0 or less means every line.
            Return SelectLines(Nothing, lCommodityID).Sum(Function(l) l.Metrics.Cubic)
        End Function

        ''' <summary>
        ''' Total weight of lstLines (Nothing = every line), optionally one commodity only. With a
        ''' cubic conversion each line counts the larger of its weight and its cubic weight.
        ''' </summary>
        Public Function GetTotalWeight(Optional ByVal lstLines As IEnumerable(Of cls_TMS_ConsignmentLine) = Nothing, Optional ByVal decCubicConversion As Decimal = 0, Optional ByVal lCommodityID As Long = -1) As Decimal
            ' Each line counts Max(weight, cubic × conversion). For example, weight 100 and cubic
            ' 0.5 with conversion 250 counts 125, while the default conversion 0 counts the plain
            ' weight of 100. Metrics decides whether actual or declared values are used.
            Return SelectLines(lstLines, lCommodityID).Sum(Function(l) Math.Max(l.Metrics.Weight, l.Metrics.Cubic * decCubicConversion))
        End Function

        Public Function GetTotalItems() As Decimal
            ' Counts the items of every line through Metrics, with no commodity filter.
            Return SelectLines(Nothing, -1).Sum(Function(l) l.Metrics.Items)
        End Function

        Private Function SelectLines(ByVal lstLines As IEnumerable(Of cls_TMS_ConsignmentLine), ByVal lCommodityID As Long) As IEnumerable(Of cls_TMS_ConsignmentLine)
            ' With no list given, the consignment's own lines are used. If ConsignmentLines is
            ' Nothing, an empty array makes every total 0 instead of throwing.
            If lstLines Is Nothing Then lstLines = If(ConsignmentLines, New cls_TMS_ConsignmentLine() {})
            ' Commodity IDs of 0 or less select all lines, and Nothing entries are always skipped.
            ' The filter is deferred, so it runs when the caller's Sum enumerates it.
            Return lstLines.Where(Function(l) l IsNot Nothing AndAlso (lCommodityID <= 0 OrElse l.CommodityID = lCommodityID))
        End Function

        ''' <summary>For a quote, the lines' quoted dimensions become the ones priced and costed.</summary>
        Public Sub SetLineQuoteValues()
            ' Does nothing for a consignment that is not a quote, or when there are no lines.
            If Not _IsQuote OrElse ConsignmentLines Is Nothing Then Exit Sub
            For Each typLine As cls_TMS_ConsignmentLine In ConsignmentLines
                ' Only the actual fields are overwritten. A line calculated on declared values
                ' still prices on its declared measures through Metrics. Width and Height have no
                ' quoted fields and keep their values. Running this twice gives the same result.
                With typLine
                    .Items = .QtItems
                    .Weight = .QtWeight
                    .Cubic = .QtCubic
                    .Length = .QtLength
                    .Pallets = .QtPallets
                    .Density = .QtDensity
                End With
            Next
        End Sub

        ''' <summary>A copy whose lines, charges, costs, lists and descriptions are copies too.</summary>
        Public Function Clone() As cls_TMS_Consignment
            ' MemberwiseClone copies every field shallowly, including the connection and the
            ' cached customer. The lines below then replace the members that must not be shared.
            Dim typClone As cls_TMS_Consignment = DirectCast(MemberwiseClone(), cls_TMS_Consignment)
            With typClone
                ' Each line is cloned on its own, and Nothing entries stay Nothing, so positions
                ' in the array match the original's.
                If ConsignmentLines IsNot Nothing Then .ConsignmentLines = ConsignmentLines.Select(Function(l) If(l Is Nothing, Nothing, l.Clone)).ToArray
                If ExtraChargeLines IsNot Nothing Then .ExtraChargeLines = ExtraChargeLines.Select(Function(c) If(c Is Nothing, Nothing, c.Clone)).ToArray
                ' The cost record is cloned, so changing costs on the copy leaves the original's
                ' record unchanged.
                If ConsignmentCosts IsNot Nothing Then .ConsignmentCosts = ConsignmentCosts.Clone
                If RevenueLines IsNot Nothing Then .RevenueLines = New List(Of cls_TMS_ConsignmentRevenue)(RevenueLines)
                If ConsolidatedConsignments IsNot Nothing Then .ConsolidatedConsignments = New List(Of cls_TMS_Consignment)(ConsolidatedConsignments)
                If ConsignmentExceptions IsNot Nothing Then .ConsignmentExceptions = New List(Of cls_TMS_CNImportExceptions)(ConsignmentExceptions)
                ' New builders holding the same text, so later appends on either consignment stay
                ' separate.
                .ConsignmentCalcDescription = New StringBuilder(ConsignmentCalcDescription.ToString)
                .ExtraChargeCalcDescription = New StringBuilder(ExtraChargeCalcDescription.ToString)
            End With
            Return typClone
        End Function
    End Class
#End Region

#Region " Consignment line "
    ''' <summary>One freight line of a consignment: actual, declared and quoted dimensions and its charge.</summary>
    Public Class cls_TMS_ConsignmentLine
        Public ID As Long
        Public ConsignmentID As Long
        ''' <summary>
        ''' For a quote, the line loaders match this column instead of ConsignmentID.
        ''' </summary>
        Public QuoteID As Long
        Public LineNumber As Long
        Public CommodityID As Long
        Public FK_Product_ID As Long
        Public ProdAltUOMID As Long
        Public UnitQty As Decimal

        Public Items As Decimal
        Public Weight As Decimal
        Public Cubic As Decimal
        Public Length As Decimal
        Public Width As Decimal
        Public Height As Decimal
        Public Pallets As Decimal
        Public PalletSpaces As Decimal
        Public Density As Decimal
        Public StartAmount As Decimal
        Public EndAmount As Decimal
        Public ActualWeight As Decimal

        ''' <summary>
        ''' Metrics reads and writes these declared fields instead of the actual ones while
        ''' _CalculateUsingDeclared is True.
        ''' </summary>
        Public DeclaredItems As Decimal
        Public DeclaredWeight As Decimal
        Public DeclaredCubic As Decimal
        Public DeclaredLength As Decimal
        Public DeclaredWidth As Decimal
        Public DeclaredHeight As Decimal
        Public DeclaredPallets As Decimal
        Public CalculatedUsingActuals As YesNoType

        ''' <summary>
        ''' SetLineQuoteValues copies these quoted values over the actual Items, Weight, Cubic,
        ''' Length, Pallets and Density.
        ''' </summary>
        Public QtItems As Decimal
        Public QtWeight As Decimal
        Public QtCubic As Decimal
        Public QtLength As Decimal
        Public QtPallets As Decimal
        Public QtDensity As Decimal

        Public CubicWeight As Decimal
        Public CostWeight As Decimal
        Public CostPrice As Decimal
        Public ChargingMethodID As Long
        Public ChargeQuantity As Decimal
        Public ChargeRate As Decimal
        Public ChargeFixedAmt As Decimal
        Public MinChargeAmt As Decimal
        Public LineTotal As Decimal
        Public LineTax As Decimal
        Public TaxID As Long
        Public ManualPrice As Decimal
        Public UseManualPrice As Integer
        Public PricedOK As YesNoType
        Public DGFreightFlag As YesNoType

        ' Worked out while pricing, not stored.
        Public _CommodityCode As String = ""
        Public _CommodityDescription As String = ""
        ''' <summary>
        ''' GetConsignmentLines sets this to CommodityID as it was loaded, so the loaded value stays
        ''' available even if CommodityID is changed during pricing.
        ''' </summary>
        Public _OrigCommodityID As Long
        ''' <summary>
        ''' Metrics checks this on every access rather than caching it, so switching it changes at
        ''' once which set of measures every total sees.
        ''' </summary>
        Public _CalculateUsingDeclared As Boolean
        Public _CalculationMethod As Integer
        Public _CalcMethodEnum As Long
        Public _DimensionsExceeded As YesNoType
        Public _bSearchForCubicConv As Boolean
        Public _decCubicConversion As Decimal
        Public CalcDescription As New StringBuilder
        Public CommodityDetailDesc As New StringBuilder

        ''' <summary>
        ''' Created the first time Metrics is read. It holds a reference to this line, not copies of
        ''' its values.
        ''' </summary>
        Private _typMetrics As cls_TMS_ConsignmentLineMetrics

        ''' <summary>The dimensions the line is priced on: the declared ones or the actual ones.</summary>
        Public ReadOnly Property Metrics As cls_TMS_ConsignmentLineMetrics
            Get
                ' One instance per line is enough because the metrics hold no values of their own
                ' and always read the line as it is now.
                If _typMetrics Is Nothing Then _typMetrics = New cls_TMS_ConsignmentLineMetrics(Me)
                Return _typMetrics
            End Get
        End Property

        ''' <summary>A copy with its own descriptions.</summary>
        Public Function Clone() As cls_TMS_ConsignmentLine
            Dim typClone As cls_TMS_ConsignmentLine = DirectCast(MemberwiseClone(), cls_TMS_ConsignmentLine)
            ' Without this reset the clone would keep the original's metrics object, which reads
            ' and writes the original line. The clone builds its own on first use.
            typClone._typMetrics = Nothing
            typClone.CalcDescription = New StringBuilder(CalcDescription.ToString)
            typClone.CommodityDetailDesc = New StringBuilder(CommodityDetailDesc.ToString)
            Return typClone
        End Function
    End Class

    ''' <summary>
    ''' The measures of a line used for pricing: the declared values while the line is calculated
    ''' on declared values, the actual values otherwise.
    ''' </summary>
    Public Class cls_TMS_ConsignmentLineMetrics
        ''' <summary>
        ''' Every property reads and writes through this line. No measure is stored in the metrics
        ''' object itself.
        ''' </summary>
        Private ReadOnly _typLine As cls_TMS_ConsignmentLine

        Public Sub New(ByVal typLine As cls_TMS_ConsignmentLine)
            _typLine = typLine
        End Sub

        Public Property Items As Decimal
            Get
                ' For example, with _CalculateUsingDeclared True, DeclaredItems 3 and Items 5,
                ' this returns 3. With the flag False it returns 5.
                Return If(_typLine._CalculateUsingDeclared, _typLine.DeclaredItems, _typLine.Items)
            End Get
            Set(value As Decimal)
                ' The setter writes to the same side the getter reads from, and leaves the other
                ' side untouched.
                If _typLine._CalculateUsingDeclared Then _typLine.DeclaredItems = value Else _typLine.Items = value
            End Set
        End Property

        Public Property Weight As Decimal
            Get
                Return If(_typLine._CalculateUsingDeclared, _typLine.DeclaredWeight, _typLine.Weight)
            End Get
            Set(value As Decimal)
                If _typLine._CalculateUsingDeclared Then _typLine.DeclaredWeight = value Else _typLine.Weight = value
            End Set
        End Property

        Public Property Cubic As Decimal
            Get
                Return If(_typLine._CalculateUsingDeclared, _typLine.DeclaredCubic, _typLine.Cubic)
            End Get
            Set(value As Decimal)
                If _typLine._CalculateUsingDeclared Then _typLine.DeclaredCubic = value Else _typLine.Cubic = value
            End Set
        End Property

        Public Property Length As Decimal
            Get
                Return If(_typLine._CalculateUsingDeclared, _typLine.DeclaredLength, _typLine.Length)
            End Get
            Set(value As Decimal)
                If _typLine._CalculateUsingDeclared Then _typLine.DeclaredLength = value Else _typLine.Length = value
            End Set
        End Property

        ''' <summary>
        ''' Reads and writes DeclaredPallets or Pallets, chosen by the same flag as the other
        ''' measures.
        ''' </summary>
        Public Property Pallets As Decimal
            Get
                Return If(_typLine._CalculateUsingDeclared, _typLine.DeclaredPallets, _typLine.Pallets)
            End Get
            Set(value As Decimal)
                If _typLine._CalculateUsingDeclared Then _typLine.DeclaredPallets = value Else _typLine.Pallets = value
            End Set
        End Property

        ''' <summary>Pallet spaces are only measured, never declared.</summary>
        Public Property PalletSpaces As Decimal
            Get
                ' There is no declared counterpart, so both modes read and write the measured
                ' value.
                Return _typLine.PalletSpaces
            End Get
            Set(value As Decimal)
                _typLine.PalletSpaces = value
            End Set
        End Property
    End Class
#End Region

#Region " Extra charges, costs, revenue, exceptions "
    ''' <summary>An extra charge line of a consignment (TMS_ConsignmentExtraCharges).</summary>
    Public Class cls_TMS_ConsignmentExtraCharges
        Public ID As Long
        Public ConsignmentID As Long
        Public QuoteID As Long
        Public ChargeID As Long
        Public Description As String = ""
        Public Quantity As Decimal
        Public Rate As Decimal
        Public FixedAmount As Decimal
        Public Total As Decimal
        Public TaxAmount As Decimal
        Public GLAccountID As Long
        Public Override As YesNoType
        Public AutoPopulated As YesNoType
        ''' <summary>
        ''' Filled from ExtraCharge.Code by the join in GetConsignmentExtraCharges. It is empty when
        ''' the charge ID matches no row.
        ''' </summary>
        Public _ChargeCode As String = ""
        ''' <summary>
        ''' Filled from ExtraCharge.ApplyFuelLevy by the same join as _ChargeCode.
        ''' </summary>
        Public _ApplyFuelLevy As YesNoType
        Public _ChargeRequired As Boolean
        Public _PriceMessage As New StringBuilder

        Public Function Clone() As cls_TMS_ConsignmentExtraCharges
            Dim typClone As cls_TMS_ConsignmentExtraCharges = DirectCast(MemberwiseClone(), cls_TMS_ConsignmentExtraCharges)
            ' The memberwise copy would share the message builder, so the clone gets a new one
            ' holding the same text.
            typClone._PriceMessage = New StringBuilder(_PriceMessage.ToString)
            Return typClone
        End Function
    End Class

    ''' <summary>The cost record of a consignment or a quote (TMS_ConsignmentCost).</summary>
    Public Class cls_TMS_ConsignmentCost
        ''' <summary>
        ''' Zero until saved. SaveConsignmentCost first looks for a record already stored for the
        ''' owner before treating a 0 ID as new.
        ''' </summary>
        Public ID As Long
        ''' <summary>
        ''' Only the owner side chosen by the quote flag is used when the record is read or saved.
        ''' The other ID may stay 0.
        ''' </summary>
        Public ConsignmentID As Long
        Public QuoteID As Long
        Public ExtraCost As Decimal
        Public LinehaulCost As Decimal
        Public LocalCost As Decimal
        Public OnforwardCost As Decimal
        Public PreForwardCost As Decimal
        Public ShippingCost As Decimal
        Public SubContractorCost As Decimal
        Public OverrideOnforwardCost As YesNoType
        Public OverridePreforwardCost As YesNoType
        ''' <summary>
        ''' Overwritten with the current local time on every save.
        ''' </summary>
        Public LastUpdated As Date

        ''' <summary>The sum of every cost of the record.</summary>
        Public ReadOnly Property TotalCost As Decimal
            Get
                ' The plain sum of all seven cost fields. The override flags do not affect it. For
                ' example, linehaul 100, local 20 and on-forward 30 give 150. _sColumns in
                ' clsConsignmentCost names TotalCost, and this property is the only member of that
                ' name.
                Return ExtraCost + LinehaulCost + LocalCost + OnforwardCost + PreForwardCost + ShippingCost + SubContractorCost
            End Get
        End Property

        Public Function Clone() As cls_TMS_ConsignmentCost
            ' A memberwise copy is enough here because the record holds no lists or builders.
            Return DirectCast(MemberwiseClone(), cls_TMS_ConsignmentCost)
        End Function
    End Class

    ''' <summary>A revenue line of a consignment (TMS_ConsignmentRevenue): pickup, linehaul or delivery.</summary>
    Public Class cls_TMS_ConsignmentRevenue
        Public ID As Long
        Public ConsignmentID As Long
        ''' <summary>
        ''' Key of a Param row. The revenue loader adds that row's NumField1 as _LineTypeEnum and
        ''' its Description as _LineTypeDesc.
        ''' </summary>
        Public LineTypeID As Long
        Public Amount As Decimal
        Public DepotID As Long
        Public RevenueClassificationID As Long
        Public RevenueDate As Date
        Public _LineTypeEnum As Long
        Public _LineTypeDesc As String = ""
        Public _DepotDesc As String = ""
        Public _RevenueClassificationDesc As String = ""
    End Class

    ''' <summary>An exception logged against a consignment while it was imported or priced.</summary>
    Public Class cls_TMS_CNImportExceptions
        Public ID As Long
        Public ConsignmentID As Long
        Public ConsignmentImportExceptionTypeID As Long
        Public ErrorMessage As String = ""
        Public LogWhen As Date
    End Class
#End Region

End Namespace
