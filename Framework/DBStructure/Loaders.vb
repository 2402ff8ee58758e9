Namespace DBStructure
    ' Loaders of the master and setting records the pricing engines read. A loader returns an empty
    ' record (ID 0) when nothing matches, so that callers can read its fields without a check.

    ''' <summary>Extra charges (table ExtraCharge): the charge lines a pricing item puts on a document.</summary>
    Public Class clsExtraCharge
        Public Shared Function GetExtraCharge_Code(ByVal sCode As String, ByVal typConnection As clsConnectionVars) As cls_ExtraCharge
            Return clsMasterDetails.Load(Of cls_ExtraCharge)("SELECT * FROM ExtraCharge WHERE Code = @p0", typConnection, "GetExtraCharge_Code", False, {sCode})
        End Function

        Public Shared Function GetExtraCharge_ID(ByVal lExtraChargeID As Long, ByVal typConnection As clsConnectionVars) As cls_ExtraCharge
            Return clsMasterDetails.Load(Of cls_ExtraCharge)("SELECT * FROM ExtraCharge WHERE ID = " & lExtraChargeID, typConnection, "GetExtraCharge_ID")
        End Function

        Public Shared Function Populate_ExtraCharge(ByVal dtrRow As DataRow, ByVal typConnection As clsConnectionVars) As cls_ExtraCharge
            Dim typCharge As New cls_ExtraCharge
            clsDocumentFunctions.PopulateFromRow(typCharge, dtrRow)
            Return typCharge
        End Function

        ''' <summary>Whether the fuel levy charge (code FL) counts towards the minimum charges.</summary>
        Public Shared Function Is_FuelLevy_ApplyToMin(ByVal typConnection As clsConnectionVars) As Boolean
            Dim dtrRow As DataRow = clsMasterDetails.GetFirstRow("SELECT ApplyToMinimum FROM ExtraCharge WHERE Code = 'FL'", typConnection, "Is_FuelLevy_ApplyToMin")
            Return dtrRow IsNot Nothing AndAlso Not IsDBNull(dtrRow(0)) AndAlso CInt(dtrRow(0)) = 1
        End Function
    End Class

    ''' <summary>Charge zones (table ChargeZone): a pair of depots or delivery zones that freight is priced between.</summary>
    Public Class clsChargeZone
        Inherits clsMasterDetails

        Public Sub New()
            MyBase.New("ChargeZone", "ID", "Code", "Description", "Active")
        End Sub

        Public Shared Function GetChargeZone(ByVal lChargeZoneID As Long, ByVal typConnection As clsConnectionVars) As cls_ChargeZone
            Return Load(Of cls_ChargeZone)("SELECT * FROM ChargeZone WHERE ID = " & lChargeZoneID, typConnection, "GetChargeZone")
        End Function

        ''' <summary>The active charge zone from one depot to another.</summary>
        Public Shared Function GetChargeZoneByDepot(ByVal lFromDepotID As Long, ByVal lToDepotID As Long, ByVal typConnection As clsConnectionVars) As cls_ChargeZone
            Return Load(Of cls_ChargeZone)("SELECT * FROM ChargeZone WHERE FromDepotID = " & lFromDepotID & " AND ToDepotID = " & lToDepotID & " AND Active = 1 ORDER BY ID", typConnection, "GetChargeZoneByDepot")
        End Function

        Public Shared Function Populate_ChargeZone(ByVal dtrRow As DataRow, ByVal typConnection As clsConnectionVars) As cls_ChargeZone
            Dim typZone As New cls_ChargeZone
            clsDocumentFunctions.PopulateFromRow(typZone, dtrRow)
            Return typZone
        End Function
    End Class

    ''' <summary>Pickup and delivery areas (table PickupDeliveryArea).</summary>
    Public Class clsPickupDeliveryArea
        Inherits clsMasterDetails

        Public Sub New()
            MyBase.New("PickupDeliveryArea", "ID", "Code", "Description", "Active")
        End Sub

        Public Shared Function GetPickupDeliveryArea(ByVal lAreaID As Long, ByVal typConnection As clsConnectionVars) As cls_PickupDeliveryArea
            Return Load(Of cls_PickupDeliveryArea)("SELECT * FROM PickupDeliveryArea WHERE ID = " & lAreaID, typConnection, "GetPickupDeliveryArea")
        End Function

        ''' <summary>The first area that meets a WHERE clause (e.g. "WHERE DepotID = 3 AND DepotFlag = 1").</summary>
        Public Shared Function GetPickupDeliveryArea(ByVal sWhere As String, ByVal typConnection As clsConnectionVars) As cls_PickupDeliveryArea
            Dim sCondition As String = sWhere.Trim
            If Not sCondition.StartsWith("WHERE", StringComparison.OrdinalIgnoreCase) Then sCondition = "WHERE " & sCondition
            Return Load(Of cls_PickupDeliveryArea)("SELECT * FROM PickupDeliveryArea " & sCondition, typConnection, "GetPickupDeliveryArea")
        End Function
    End Class

    ''' <summary>Which pickup/delivery area a suburb and postcode belong to (table PostcodeToDeliveryArea).</summary>
    Public Class clsPostcodeToDeliveryArea
        ''' <summary>
        ''' The area of a suburb and postcode for a customer: a row for the customer wins over a row
        ''' for its customer group, which wins over the general row (CustomerID and CustomerGroupID 0).
        ''' </summary>
        Public Shared Function GetPostCodeToDeliveryArea_Customer(ByVal sSuburb As String, ByVal sPostcode As String, ByVal lCustomerID As Long, ByVal lCustomerGroupID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bShowError As Boolean = False) As cls_PostcodeToDeliveryArea
            Dim strSQL As String = "SELECT * FROM PostcodeToDeliveryArea WHERE Postcode = @p0 AND Suburb = @p1" &
                " AND (CustomerID = " & lCustomerID & " OR CustomerID = 0) AND (CustomGroupID = " & lCustomerGroupID & " OR CustomGroupID = 0)" &
                " ORDER BY CustomerID DESC, CustomGroupID DESC"
            Return clsMasterDetails.Load(Of cls_PostcodeToDeliveryArea)(strSQL, typConnection, "GetPostCodeToDeliveryArea_Customer", bShowError, {sPostcode, sSuburb})
        End Function
    End Class

    ''' <summary>Addresses (table Address).</summary>
    Public Class clsAddress
        ''' <summary>Fills typAddress with address lAddressID (a new one when it is Nothing).</summary>
        Public Shared Sub GetAddress(ByVal typConnection As clsConnectionVars, ByVal lAddressID As Long, ByRef typAddress As cls_Address)
            Try
                If typAddress Is Nothing Then typAddress = New cls_Address
                clsDocumentFunctions.PopulateFromRow(typAddress, clsMasterDetails.GetFirstRow("SELECT * FROM Address WHERE ID = " & lAddressID, typConnection, "GetAddress"))
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub
    End Class

    ''' <summary>Charge zones set for one pair of areas, for a debtor or for everyone (table AreaToArea, DebtorID 0 = everyone).</summary>
    Public Class clsAreaToArea
        Public Shared Function GetAreaToArea(ByVal lFromAreaID As Long, ByVal lToAreaID As Long, ByVal lDebtorID As Long, ByVal bShowError As Boolean, ByVal typConnection As clsConnectionVars) As cls_AreaToArea
            Return clsMasterDetails.Load(Of cls_AreaToArea)("SELECT * FROM AreaToArea WHERE FromAreaID = " & lFromAreaID & " AND ToAreaID = " & lToAreaID &
                " AND (DebtorID = " & lDebtorID & " OR DebtorID = 0) ORDER BY DebtorID DESC", typConnection, "GetAreaToArea", bShowError)
        End Function
    End Class

    ''' <summary>A principal's defaults per warehouse and product group (table WMS_PrincipalDefault, 0 = any).</summary>
    Public Class clsPrincipalDefault
        Public Shared Function GetPrincipalDefault(ByVal lPrincipalID As Long, ByVal lWarehouseID As Long, ByVal lProductGroupID As Long, ByVal typConnection As clsConnectionVars) As cls_PrincipalDefault
            Return clsMasterDetails.Load(Of cls_PrincipalDefault)("SELECT * FROM WMS_PrincipalDefault WHERE PrincipalID = " & lPrincipalID &
                " AND (WarehouseID = " & lWarehouseID & " OR WarehouseID = 0) AND (ProductGroupID = " & lProductGroupID & " OR ProductGroupID = 0)" &
                " ORDER BY WarehouseID DESC, ProductGroupID DESC", typConnection, "GetPrincipalDefault")
        End Function
    End Class

    ''' <summary>Transport subcontractors (table TMS_Subcontractor, code and name from its Creditor).</summary>
    Public Class clsSubcontractor
        Inherits clsMasterDetails

        Public Sub New()
            MyBase.New("TMS_Subcontractor INNER JOIN Creditor ON Creditor.ID = TMS_Subcontractor.CreditorID", "TMS_Subcontractor.ID", "Creditor.Code", "Creditor.Name", "Creditor.Active")
        End Sub

        ''' <summary>The subcontractor with its creditor record.</summary>
        Public Shared Function GetSubcontractor(ByVal lSubcontractorID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_Subcontractor
            Dim typSubcontractor As cls_TMS_Subcontractor = Load(Of cls_TMS_Subcontractor)("SELECT * FROM TMS_Subcontractor WHERE ID = " & lSubcontractorID, typConnection, "GetSubcontractor")
            typSubcontractor.Creditor = Load(Of cls_Creditor)("SELECT * FROM Creditor WHERE ID = " & typSubcontractor.CreditorID, typConnection, "GetSubcontractor")
            Return typSubcontractor
        End Function

        ''' <summary>The creditor record of a subcontractor.</summary>
        Public Shared Function GetCreditor(ByVal lSubcontractorID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bShowError As Boolean = False) As cls_Creditor
            Return Load(Of cls_Creditor)("SELECT Creditor.* FROM Creditor INNER JOIN TMS_Subcontractor ON TMS_Subcontractor.CreditorID = Creditor.ID WHERE TMS_Subcontractor.ID = " & lSubcontractorID, typConnection, "GetCreditor", bShowError)
        End Function
    End Class

    ''' <summary>A subcontractor's delivery zones (table TMS_SubcontractorZone; its postcodes in TMS_SubcontractorZoneLine).</summary>
    Public Class clsTMS_SubcontractorZone
        Inherits clsMasterDetails

        Public Sub New()
            MyBase.New("TMS_SubcontractorZone", "ID", "Code", "Description", "Active", "SubcontractorID")
        End Sub

        Public Shared Function GetTMS_SubcontractorZone(ByVal lZoneID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_SubcontractorZone
            Return Load(Of cls_TMS_SubcontractorZone)("SELECT * FROM TMS_SubcontractorZone WHERE ID = " & lZoneID, typConnection, "GetTMS_SubcontractorZone")
        End Function

        ''' <summary>The active zone of the subcontractor that holds the suburb and postcode.</summary>
        Public Shared Function GetSubcontractorZone(ByVal lSubcontractorID As Long, ByVal sSuburb As String, ByVal sPostcode As String, ByVal typConnection As clsConnectionVars) As cls_TMS_SubcontractorZone
            Return Load(Of cls_TMS_SubcontractorZone)(ZoneSQL(lSubcontractorID) & " AND PC.Postcode = @p0 AND PC.Suburb = @p1", typConnection, "GetSubcontractorZone", False, {sPostcode, sSuburb})
        End Function

        ''' <summary>The active zone of the subcontractor that holds the suburb and postcode of an address.</summary>
        Public Shared Function GetSubcontractorZone(ByVal lSubcontractorID As Long, ByVal lAddressID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_SubcontractorZone
            Return Load(Of cls_TMS_SubcontractorZone)(ZoneSQL(lSubcontractorID) & " AND EXISTS (SELECT 1 FROM Address A WHERE A.ID = " & lAddressID &
                " AND A.Postcode = PC.Postcode AND A.Suburb = PC.Suburb)", typConnection, "GetSubcontractorZone")
        End Function

        Private Shared Function ZoneSQL(ByVal lSubcontractorID As Long) As String
            Return "SELECT SZ.* FROM TMS_SubcontractorZone SZ INNER JOIN TMS_SubcontractorZoneLine SZL ON SZL.SubcontractorZoneID = SZ.ID" &
                " INNER JOIN Postcode PC ON PC.ID = SZL.PostCodeID WHERE SZ.Active = 1 AND SZ.SubcontractorID = " & lSubcontractorID
        End Function
    End Class

    ''' <summary>The depot that serves a sender/receiver in an area (table SenderReceiverDepot).</summary>
    Public Class clsSenderReceiverDepot
        Public Shared Function GetSenderReceiverDepot_byArea(ByVal lSenderReceiverID As Long, ByVal lAreaID As Long, ByVal typConnection As clsConnectionVars) As cls_SenderReceiverDepot
            Return clsMasterDetails.Load(Of cls_SenderReceiverDepot)("SELECT * FROM SenderReceiverDepot WHERE SenderReceiverID = " & lSenderReceiverID &
                " AND PickupDeliveryAreaID = " & lAreaID, typConnection, "GetSenderReceiverDepot_byArea")
        End Function
    End Class

    ''' <summary>
    ''' Defaults for freight between a sender and a receiver for a debtor (table SenderReceiverDefault,
    ''' 0 = any); the most specific row wins (debtor, then receiver, then sender).
    ''' </summary>
    Public Class clsSenderReceiverDefault
        Public Shared Function GetSenderReceiverDefault(ByVal lSenderID As Long, ByVal lReceiverID As Long, ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As cls_SenderReceiverDefault
            Return clsMasterDetails.Load(Of cls_SenderReceiverDefault)("SELECT * FROM SenderReceiverDefault WHERE (SenderID = " & lSenderID & " OR SenderID = 0)" &
                " AND (ReceiverID = " & lReceiverID & " OR ReceiverID = 0) AND (DebtorID = " & lDebtorID & " OR DebtorID = 0)" &
                " ORDER BY DebtorID DESC, ReceiverID DESC, SenderID DESC", typConnection, "GetSenderReceiverDefault")
        End Function
    End Class

    ''' <summary>The units of measure a product is handled in (table ProdAltUOM; UOMID is a UNIT_OF_MEASURE row).</summary>
    Public Class clsProdAltUOM
        Public Shared Function GetProdAltUOM(ByVal lProdAltUOMID As Long, ByVal typConnection As clsConnectionVars) As cls_ProdAltUOM
            Return clsMasterDetails.Load(Of cls_ProdAltUOM)("SELECT * FROM ProdAltUOM WHERE ID = " & lProdAltUOMID, typConnection, "GetProdAltUOM")
        End Function

        ''' <summary>The active unit lUOMID of a product (of the principal's products when lPrincipalID is above 0).</summary>
        Public Shared Function GetProdAltUOM(ByVal typConnection As clsConnectionVars, ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal lUOMID As Long) As cls_ProdAltUOM
            Return clsMasterDetails.Load(Of cls_ProdAltUOM)(GetSQL_ProdAltUOM(lPrincipalID, lProductID, False) & " AND ProdAltUOM.UOMID = " & lUOMID, typConnection, "GetProdAltUOM")
        End Function

        ''' <summary>The active units of a product (only the saleable ones when bSaleableOnly; lPrincipalID -1 = any principal).</summary>
        Public Shared Function GetProdAltUOM(ByVal typConnection As clsConnectionVars, ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal bSaleableOnly As Boolean) As DataSet
            Return clsDocumentFunctions.GetData(GetSQL_ProdAltUOM(lPrincipalID, lProductID, bSaleableOnly) & " ORDER BY ProdAltUOM.ID", typConnection, "GetProdAltUOM")
        End Function

        Private Shared Function GetSQL_ProdAltUOM(ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal bSaleableOnly As Boolean) As String
            Dim strSQL As String = "SELECT ProdAltUOM.* FROM ProdAltUOM INNER JOIN Product ON Product.ID = ProdAltUOM.ProductID WHERE ProdAltUOM.Active = 1 AND ProdAltUOM.ProductID = " & lProductID
            If lPrincipalID > 0 Then strSQL &= " AND Product.PrincipalID = " & lPrincipalID
            If bSaleableOnly Then strSQL &= " AND ProdAltUOM.Saleable = 1"
            Return strSQL
        End Function

        ''' <summary>The product's alternative sales unit other than lUOMID (0 when it has none).</summary>
        Public Shared Function GetAltSalesParamUOMID(ByVal lProductID As Long, ByVal lUOMID As Long, ByVal typConnection As clsConnectionVars) As Long
            Try
                Dim dtrRow As DataRow = clsMasterDetails.GetFirstRow("SELECT UOMID FROM ProdAltUOM WHERE ProductID = " & lProductID & " AND UOMID <> " & lUOMID &
                    " AND IsAltSalesUOM = 1 AND Active = 1 ORDER BY ID", typConnection, "GetAltSalesParamUOMID")
                If dtrRow IsNot Nothing AndAlso Not IsDBNull(dtrRow(0)) Then Return CLng(dtrRow(0))
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return 0
        End Function
    End Class

    ''' <summary>A quantity in some unit of a product expressed in the product's stock-on-hand unit.</summary>
    Public Class clsProdAltUOM_Conversion
        ''' <param name="lProdAltUOMID">The ProdAltUOM row of the unit, or -1 to take lUOMID of the product.</param>
        Public Shared Function GetProdAltUOM_Conversion(ByVal decQty As Decimal, ByVal lProdAltUOMID As Long, ByVal lProductID As Long, ByVal lUOMID As Long, ByVal typConnection As clsConnectionVars) As cls_ProdAltUOM_Conversion
            Dim typConversion As New cls_ProdAltUOM_Conversion
            Try
                If lProdAltUOMID > 0 Then lUOMID = clsProdAltUOM.GetProdAltUOM(lProdAltUOMID, typConnection).UOMID
                typConversion.SOH_UOMID = clsProduct.GetProductSOH_UOMID(lProductID, typConnection)
                Dim decSOH As Decimal = clsUnitOfMeasure.GetConversionQty(lProductID, typConversion.SOH_UOMID, typConnection)
                Dim decUnit As Decimal = clsUnitOfMeasure.GetConversionQty(lProductID, lUOMID, typConnection)
                typConversion.SOH_ConversionValue = If(decSOH = 0, 1, decUnit / decSOH)
                typConversion.SOH_Quantity = decQty * typConversion.SOH_ConversionValue
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return typConversion
        End Function
    End Class

    ''' <summary>Transport extra costs (table TMS_ExtraCost), one per pricing code.</summary>
    Public Class clsExtraCost
        Public Shared Function GetTMS_ExtraCostPricingCodeID(ByVal lPricingCodeID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_ExtraCost
            Return clsMasterDetails.Load(Of cls_TMS_ExtraCost)("SELECT * FROM TMS_ExtraCost WHERE PricingCodeID = " & lPricingCodeID & " ORDER BY ID", typConnection, "GetTMS_ExtraCostPricingCodeID")
        End Function
    End Class

    ''' <summary>Warehouse service charges (table WMS_ServiceCharge, lines in WMS_ServiceChargeLine).</summary>
    Public Class clsServiceCharge
        Public Shared Function GetWMS_ServiceCharge(ByVal lServiceChargeID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bLoadLines As Boolean = True) As cls_WMS_ServiceCharge
            Dim typCharge As cls_WMS_ServiceCharge = clsMasterDetails.Load(Of cls_WMS_ServiceCharge)("SELECT SC.*, W.ParentWarehouseID AS [_ParentWarehouseID] FROM WMS_ServiceCharge SC" &
                " LEFT JOIN WMS_Warehouse W ON W.ID = SC.WarehouseID WHERE SC.ID = " & lServiceChargeID, typConnection, "GetWMS_ServiceCharge")
            If bLoadLines AndAlso lServiceChargeID > 0 Then
                ' The charge type is a SERVICE_CODE row (FlagField2: fuel levy applies), the unit a UNIT_OF_MEASURE row.
                typCharge.ServiceChargeLines = clsDocumentFunctions.PopulateList(Of cls_WMS_ServiceChargeLine)(clsDocumentFunctions.GetData(
                    "SELECT L.*, CT.Code AS [_ChargeTypeCode], CT.Description AS [_ChargeTypeDesc], CT.FlagField2 AS [_ApplyFuelLevy], U.Code AS [_UOMCode]" &
                    " FROM WMS_ServiceChargeLine L LEFT JOIN Param CT ON CT.ID = L.ChargeTypeID LEFT JOIN Param U ON U.ID = L.UOMID" &
                    " WHERE L.ServiceChargeID = " & lServiceChargeID & " ORDER BY L.ID", typConnection, "GetWMS_ServiceCharge")).ToArray
            End If
            Return typCharge
        End Function
    End Class
End Namespace
