Imports DBConnector

Namespace DBStructure

    ''' <summary>Loads consignments from TMS_Consignment and fills in their looked-up details.</summary>
    Public Class clsConsignment

        ''' <summary>
        ''' The consignment of lConsignmentID (an empty one with ID 0 when there is none). With
        ''' bLoadDetails its lines, extra charges, cost record and revenue lines are loaded too.
        ''' </summary>
        Public Shared Function GetConsignment(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bLoadDetails As Boolean = True) As cls_TMS_Consignment
            ' An empty consignment is the result whenever no row is found or loading fails, so
            ' callers test ID = 0 rather than Nothing.
            Dim typConsignment As New cls_TMS_Consignment
            Try
                Dim dstData As DataSet = clsDocumentFunctions.GetData("SELECT * FROM [TMS_Consignment] WHERE [ID] = @p0", typConnection, "GetConsignment", lConsignmentID)
                ' With no row, the empty consignment still gets the connection, so its Customer
                ' property and any later loads use the caller's connection.
                If clsDocumentFunctions.FirstRow(dstData) Is Nothing Then
                    typConsignment._typConnection = typConnection
                    Return typConsignment
                End If
                ' Always row 0, because the query matches on the primary key.
                typConsignment = Populate_TMS_Consignment(dstData, typConnection, 0)
                ' These loads take typConsignment.ID and _IsQuote from the populated consignment,
                ' so they choose between the QuoteID and ConsignmentID columns by whatever the row
                ' left in _IsQuote. Lines, extra charges and the cost record each replace the
                ' matching member.
                If bLoadDetails Then
                    clsConsignmentLine.GetConsignmentLines(typConsignment, typConnection, clsConsignmentLine.EnumConsignmentLineTable.TMS_ConsignmentLine, typConsignment._IsQuote)
                    clsConsignmentExtraCharge.GetConsignmentExtraCharges(typConsignment, typConnection, clsConsignmentExtraCharge.EnumConsignmentExtraChargesTable.TMS_ConsignmentExtraCharges, typConsignment._IsQuote)
                    typConsignment.ConsignmentCosts = clsConsignmentCost.GetTMS_ConsignmentCost(typConsignment.ID, typConsignment._IsQuote, typConnection)
                    ' Revenue lines are matched on ConsignmentID whether or not the consignment is
                    ' a quote. The ID is a Long, so the appended text is only digits.
                    typConsignment.RevenueLines = clsConsignmentRevenue.GetTMS_ConsignmentRevenueList_AllInfo("WHERE ConsignmentID = " & typConsignment.ID, typConnection)
                End If
            Catch ex As Exception
                ' After the handler reports the error, whatever was filled before the failure is
                ' returned, so a failure part-way through the details gives a partly loaded
                ' consignment.
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return typConsignment
        End Function

        ''' <summary>
        ''' A consignment from row iRow of the first table of dstData (columns named as the class
        ''' members), with its areas, zones, depots, transport mode, charge zone and subcontractor
        ''' details looked up.
        ''' </summary>
        Public Shared Function Populate_TMS_Consignment(ByVal dstData As DataSet, ByVal typConnection As clsConnectionVars, ByVal iRow As Integer) As cls_TMS_Consignment
            ' Returned even when the row cannot be read, so a bad row index gives an empty
            ' consignment after the handler is called.
            Dim typConsignment As New cls_TMS_Consignment
            Try
                ' Throws when dstData has no table or iRow is out of range, and the Catch below
                ' then reports it.
                Dim drRow As DataRow = dstData.Tables(0).Rows(iRow)
                clsDocumentFunctions.PopulateFromRow(typConsignment, drRow)
                ' Stored so that the Customer property later uses the same connection the
                ' consignment was read with.
                typConsignment._typConnection = typConnection
                ' Runs after PopulateFromRow, so the area lookups see the stored PickupDepotID and
                ' DeliveryDepotID and fill them only when those are 0. The area and subcontractor
                ' helpers have their own Try blocks, but PopulateCodes does not, so an error there
                ' skips both subcontractor lookups.
                PopulateSenderArea(typConsignment, typConnection)
                PopulateReceiverArea(typConsignment, typConnection)
                PopulateCodes(typConsignment, typConnection)
                PopulateSubcontractorCalcMethod(typConsignment, typConsignment.SubcontractorID, typConnection)
                PopulateSubcontractorZone(typConsignment, typConsignment.SubcontractorID, typConsignment.ReceiverAddressID, typConnection)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return typConsignment
        End Function

        ''' <summary>Sender area code and description, its delivery zone, depot and pre-forwarding flag.</summary>
        Public Shared Sub PopulateSenderArea(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars)
            ' Errors are handled here, so a failed area lookup does not stop the caller's
            ' remaining lookups.
            Try
                ' The sub is public, so it can be called on its own after SenderAreaID changes. It
                ' re-attaches the connection in that case too.
                typConsignment._typConnection = typConnection
                Dim drArea As DataRow = GetAreaRow(typConsignment.SenderAreaID, typConnection)
                With typConsignment
                    ' Clears every derived sender field, so no description from an earlier area
                    ' survives. PickupDepotID is left as it is.
                    If drArea Is Nothing Then
                        ._SenderAreaCode = "" : ._SenderAreaDescription = "" : ._SenderAreaIsPreforwarding = False
                        ._FromDeliveryZoneID = 0 : ._FromDeliveryZoneCode = "" : ._FromDeliveryZoneDesc = ""
                        ._FromDepotCode = "" : ._FromDepotDesc = ""
                        Exit Sub
                    End If
                    ' Str here is the class's own helper, so NULL columns become empty strings.
                    ._SenderAreaCode = Str(drArea("Code"))
                    ._SenderAreaDescription = Str(drArea("Description"))
                    ' Str turns a NULL flag into "", which Val reads as 0, so only a flag equal to
                    ' YesNoType.Yes sets this.
                    ._SenderAreaIsPreforwarding = (Val(Str(drArea("OnforwardingFlag"))) = YesNoType.Yes)
                    ' A NULL DeliveryZoneID becomes 0 through Str and Val instead of throwing in
                    ' CLng.
                    ._FromDeliveryZoneID = CLng(Val(Str(drArea("DeliveryZoneID"))))
                    ' Comes from a LEFT JOIN, so it is empty when the area has no zone or the
                    ' zone's Param row is missing.
                    ._FromDeliveryZoneCode = Str(drArea("ZoneCode"))
                    ._FromDeliveryZoneDesc = Str(drArea("ZoneDesc"))
                    ' Only an empty depot is filled. For example, PickupDepotID 0 with area depot
                    ' 12 becomes 12, while PickupDepotID 4 stays 4, even when the area is later
                    ' changed and this sub runs again.
                    If .PickupDepotID = 0 Then .PickupDepotID = CLng(Val(Str(drArea("DepotID"))))
                    ' These describe the area's depot, which can differ from PickupDepotID when
                    ' the stored depot was already non-zero.
                    ._FromDepotCode = Str(drArea("DepotCode"))
                    ._FromDepotDesc = Str(drArea("DepotName"))
                End With
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>Receiver area code and description, its delivery zone, depot and on-forwarding flag.</summary>
        Public Shared Sub PopulateReceiverArea(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars)
            Try
                typConsignment._typConnection = typConnection
                ' Area 0 returns Nothing from GetAreaRow without querying, which clears the
                ' receiver fields below.
                Dim drArea As DataRow = GetAreaRow(typConsignment.ReceiverAreaID, typConnection)
                With typConsignment
                    ' Clears every derived receiver field so no values from an earlier area
                    ' remain. DeliveryDepotID is left as it is.
                    If drArea Is Nothing Then
                        ._ReceiverAreaCode = "" : ._ReceiverAreaDescription = "" : ._ReceiverAreaIsOnforwarding = False
                        ._ToDeliveryZoneID = 0 : ._ToDeliveryZoneCode = "" : ._ToDeliveryZoneDesc = ""
                        ._ToDepotCode = "" : ._ToDepotDesc = ""
                        Exit Sub
                    End If
                    ._ReceiverAreaCode = Str(drArea("Code"))
                    ._ReceiverAreaDescription = Str(drArea("Description"))
                    ' Reads the same OnforwardingFlag column as the sender side, and only
                    ' YesNoType.Yes sets the flag.
                    ._ReceiverAreaIsOnforwarding = (Val(Str(drArea("OnforwardingFlag"))) = YesNoType.Yes)
                    ._ToDeliveryZoneID = CLng(Val(Str(drArea("DeliveryZoneID"))))
                    ._ToDeliveryZoneCode = Str(drArea("ZoneCode"))
                    ._ToDeliveryZoneDesc = Str(drArea("ZoneDesc"))
                    ' Fills DeliveryDepotID from the area only when it is 0, as on the sender
                    ' side.
                    If .DeliveryDepotID = 0 Then .DeliveryDepotID = CLng(Val(Str(drArea("DepotID"))))
                    ._ToDepotCode = Str(drArea("DepotCode"))
                    ._ToDepotDesc = Str(drArea("DepotName"))
                End With
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>The cost calculation method of the subcontractor (TMS_Subcontractor.CostCalculationMethodPID).</summary>
        Public Shared Sub PopulateSubcontractorCalcMethod(ByVal typConsignment As cls_TMS_Consignment, ByVal lSubcontractorID As Long, ByVal typConnection As clsConnectionVars)
            Try
                ' Runs even for subcontractor 0. That finds no row, and the method ends up 0.
                Dim drRow As DataRow = clsDocumentFunctions.FirstRow(clsDocumentFunctions.GetData("SELECT CostCalculationMethodPID FROM [TMS_Subcontractor] WHERE [ID] = @p0", typConnection, "PopulateSubcontractorCalcMethod", lSubcontractorID))
                ' A missing row or a NULL column both give 0.
                typConsignment._CostCalculationMethodPID = If(drRow Is Nothing, 0, CLng(Val(Str(drRow(0)))))
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' The active zone of the subcontractor that holds the postcode and suburb of the receiver
        ''' address (0 when none does).
        ''' </summary>
        Public Shared Sub PopulateSubcontractorZone(ByVal typConsignment As cls_TMS_Consignment, ByVal lSubcontractorID As Long, ByVal oReceiverAddressID As Object, ByVal typConnection As clsConnectionVars)
            Try
                ' The address joins a Postcode row only when both postcode and suburb match, and
                ' only active zones of this subcontractor count. With no ORDER BY, when several
                ' zones match, the first row the database returns is used.
                Dim sSQL As String = "SELECT SZL.SubcontractorZoneID FROM [Address] A " &
                    " INNER JOIN [Postcode] PC ON PC.Postcode = A.Postcode AND PC.Suburb = A.Suburb " &
                    " INNER JOIN [TMS_SubcontractorZoneLine] SZL ON SZL.PostCodeID = PC.ID " &
                    " INNER JOIN [TMS_SubcontractorZone] SZ ON SZ.ID = SZL.SubcontractorZoneID " &
                    " WHERE A.ID = @p0 AND SZ.SubcontractorID = @p1 AND SZ.Active = 1"
                ' The address ID arrives as an Object. Str and Val turn Nothing, DBNull or "" into
                ' 0, which matches no address and leaves the zone at 0.
                Dim drRow As DataRow = clsDocumentFunctions.FirstRow(clsDocumentFunctions.GetData(sSQL, typConnection, "PopulateSubcontractorZone", CLng(Val(Str(oReceiverAddressID))), lSubcontractorID))
                typConsignment._SubcontractorZoneID = If(drRow Is Nothing, 0, CLng(Val(Str(drRow(0)))))
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        ''' <summary>
        ''' The delivery date: the pickup date (or dteFrom when given) plus the transit days of the
        ''' consignment's charge zone.
        ''' </summary>
        Public Shared Function GetDeliveryDate(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars, ByVal dteFrom As Date) As Date
            ' Date.MinValue means no start date was given, so the consignment's PickupDate is
            ' used.
            Dim dteStart As Date = If(dteFrom = Date.MinValue, typConsignment.PickupDate, dteFrom)
            Try
                ' Only the charge zone's TransitDays is read. The result does not depend on the
                ' areas or depots.
                Dim drRow As DataRow = clsDocumentFunctions.FirstRow(clsDocumentFunctions.GetData("SELECT TransitDays FROM [ChargeZone] WHERE [ID] = @p0", typConnection, "GetDeliveryDate", typConsignment.ChargeZoneID))
                ' Val returns a Double, so fractional transit days add part of a day. For example,
                ' 3 transit days give a date three days after the start. A missing zone or NULL
                ' days leave the start date unchanged.
                If drRow IsNot Nothing Then dteStart = dteStart.AddDays(Val(Str(drRow(0))))
            Catch ex As Exception
                ' If the lookup fails, the start date is returned unchanged.
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return dteStart
        End Function

        ''' <summary>Transport mode code and settings (Param), charge zone code and charge type pricing code.</summary>
        Private Shared Sub PopulateCodes(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars)
            ' This sub has no Try, so an error here rises to Populate_TMS_Consignment's handler
            ' and skips the subcontractor lookups that come after it there.
            With typConsignment
                Dim drRow As DataRow = clsDocumentFunctions.FirstRow(clsDocumentFunctions.GetData("SELECT Code, NumField1, FlagField1 FROM [Param] WHERE [ID] = @p0", typConnection, "PopulateCodes", .TransportModeID))
                ' With no Param row, the three transport mode fields keep their earlier values,
                ' which are the defaults on a newly created consignment.
                If drRow IsNot Nothing Then
                    ._TransportModeCode = Str(drRow("Code"))
                    ._TransportMode_ExtraChargeID = CLng(Val(Str(drRow("NumField1"))))
                    ._TransportMode_IgnoreLinesForPricing = (Val(Str(drRow("FlagField1"))) = YesNoType.Yes)
                End If
                ' Reads the charge type's Param row and keeps only NumField1 as the pricing code
                ' ID.
                drRow = clsDocumentFunctions.FirstRow(clsDocumentFunctions.GetData("SELECT NumField1 FROM [Param] WHERE [ID] = @p0", typConnection, "PopulateCodes", .ChargeTypeID))
                If drRow IsNot Nothing Then ._ChargeTypePricingCodeID = CLng(Val(Str(drRow(0))))
                ' Fills _ChargeZoneCode only when the charge zone row exists.
                drRow = clsDocumentFunctions.FirstRow(clsDocumentFunctions.GetData("SELECT Code FROM [ChargeZone] WHERE [ID] = @p0", typConnection, "PopulateCodes", .ChargeZoneID))
                If drRow IsNot Nothing Then ._ChargeZoneCode = Str(drRow(0))
            End With
        End Sub

        Private Shared Function GetAreaRow(ByVal lAreaID As Long, ByVal typConnection As clsConnectionVars) As DataRow
            ' Area 0 means no area. Both area subs treat the Nothing result as a signal to clear
            ' their fields.
            If lAreaID = 0 Then Return Nothing
            ' The LEFT JOINs still return the area row when its zone or depot is missing, with
            ' NULL zone and depot columns that Str turns into "".
            Dim sSQL As String = "SELECT PDA.Code, PDA.Description, PDA.DepotID, PDA.DeliveryZoneID, PDA.OnforwardingFlag, " &
                " DZ.Code AS ZoneCode, DZ.Description AS ZoneDesc, D.Code AS DepotCode, D.Name AS DepotName " &
                " FROM [PickupDeliveryArea] PDA LEFT JOIN [Param] DZ ON DZ.ID = PDA.DeliveryZoneID " &
                " LEFT JOIN [TMS_Depot] D ON D.ID = PDA.DepotID WHERE PDA.ID = @p0"
            Return clsDocumentFunctions.FirstRow(clsDocumentFunctions.GetData(sSQL, typConnection, "GetAreaRow", lAreaID))
        End Function

        ''' <summary>
        ''' Its name hides the Visual Basic runtime's Str inside this class, so every Str call here
        ''' turns Nothing or DBNull into "" rather than formatting a number.
        ''' </summary>
        Private Shared Function Str(ByVal oValue As Object) As String
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
            Return oValue.ToString
        End Function
    End Class

    ''' <summary>Loads the lines of a consignment (or quote) from one of the line tables.</summary>
    Public Class clsConsignmentLine
        ''' <summary>Which table the lines come from: the current lines, the contractor's lines or the lines as first entered.</summary>
        Public Enum EnumConsignmentLineTable
            TMS_ConsignmentLine = 0
            ContractorLine = 1
            Original = 2
        End Enum

        ''' <summary>
        ''' The table name is always one of three fixed strings. Any other enum value reads
        ''' TMS_ConsignmentLine.
        ''' </summary>
        Public Shared Function GetTableName(ByVal eTable As EnumConsignmentLineTable) As String
            Select Case eTable
                Case EnumConsignmentLineTable.ContractorLine : Return "TMS_ConsignmentContractorLine"
                Case EnumConsignmentLineTable.Original : Return "TMS_ConsignmentLineOriginal"
                Case Else : Return "TMS_ConsignmentLine"
            End Select
        End Function

        ''' <summary>
        ''' The lines of consignment (or, with bIsQuote, quote) lConsignmentID in line order, with
        ''' their commodity code and description (Param).
        ''' </summary>
        Public Shared Function GetConsignmentLines(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars, ByVal eTable As EnumConsignmentLineTable, ByVal bIsQuote As Boolean) As cls_TMS_ConsignmentLine()
            Dim lstLines As New List(Of cls_TMS_ConsignmentLine)
            Try
                ' Only the table and the key column vary in the text, and the ID itself is a
                ' parameter. Lines are ordered by LineNumber and then by ID, so lines sharing a
                ' number come back in ID order.
                Dim sSQL As String = "SELECT L.*, P.Code AS _CommodityCode, P.Description AS _CommodityDescription FROM [" & GetTableName(eTable) & "] L " &
                    " LEFT JOIN [Param] P ON P.ID = L.CommodityID WHERE L." & If(bIsQuote, "QuoteID", "ConsignmentID") & " = @p0 ORDER BY L.LineNumber, L.ID"
                Dim dstData As DataSet = clsDocumentFunctions.GetData(sSQL, typConnection, "GetConsignmentLines", lConsignmentID)
                ' A missing DataSet gives an empty array, never Nothing.
                If dstData Is Nothing Then Return lstLines.ToArray
                For Each drRow As DataRow In dstData.Tables(0).Rows
                    Dim typLine As New cls_TMS_ConsignmentLine
                    ' The commodity code and description columns are aliased to the member names
                    ' _CommodityCode and _CommodityDescription, so this fill sets them too.
                    clsDocumentFunctions.PopulateFromRow(typLine, drRow)
                    ' The line tables name pallet spaces "PalletsSpaces".
                    If drRow.Table.Columns.Contains("PalletsSpaces") AndAlso Not IsDBNull(drRow("PalletsSpaces")) Then typLine.PalletSpaces = CDec(drRow("PalletsSpaces"))
                    ' Records the commodity as loaded, before pricing can change CommodityID.
                    typLine._OrigCommodityID = typLine.CommodityID
                    lstLines.Add(typLine)
                Next
            Catch ex As Exception
                ' A failure part-way through the rows returns only the lines read before it.
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return lstLines.ToArray
        End Function

        ''' <summary>Loads the lines of typConsignment into its ConsignmentLines and returns them.</summary>
        Public Shared Function GetConsignmentLines(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars, ByVal eTable As EnumConsignmentLineTable, ByVal bIsQuote As Boolean) As cls_TMS_ConsignmentLine()
            ' Replaces the consignment's lines even when none are found, so earlier lines are not
            ' kept.
            typConsignment.ConsignmentLines = GetConsignmentLines(typConsignment.ID, typConnection, eTable, bIsQuote)
            Return typConsignment.ConsignmentLines
        End Function
    End Class

    ''' <summary>Loads the extra charge lines of a consignment (or quote).</summary>
    Public Class clsConsignmentExtraCharge
        ''' <summary>
        ''' Has no value 1. Any value other than Original reads the main TMS_ConsignmentExtraCharges
        ''' table.
        ''' </summary>
        Public Enum EnumConsignmentExtraChargesTable
            TMS_ConsignmentExtraCharges = 0
            Original = 2
        End Enum

        ''' <summary>
        ''' Loads the extra charges of typConsignment into its ExtraChargeLines, with each charge's
        ''' code (ExtraCharge.Code), and returns them.
        ''' </summary>
        Public Shared Function GetConsignmentExtraCharges(ByVal typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars, ByVal eTable As EnumConsignmentExtraChargesTable, ByVal bIsQuote As Boolean) As cls_TMS_ConsignmentExtraCharges()
            Dim lstCharges As New List(Of cls_TMS_ConsignmentExtraCharges)
            Try
                Dim sTable As String = If(eTable = EnumConsignmentExtraChargesTable.Original, "TMS_ConsignmentExtraChargesOriginal", "TMS_ConsignmentExtraCharges")
                ' The columns are aliased to the member names, so PopulateList fills the charge
                ' code and fuel levy flag along with the stored columns.
                Dim sSQL As String = "SELECT X.*, EC.Code AS _ChargeCode, EC.ApplyFuelLevy AS _ApplyFuelLevy FROM [" & sTable & "] X " &
                    " LEFT JOIN [ExtraCharge] EC ON EC.ID = X.ChargeID WHERE X." & If(bIsQuote, "QuoteID", "ConsignmentID") & " = @p0 ORDER BY X.ID"
                Dim dstData As DataSet = clsDocumentFunctions.GetData(sSQL, typConnection, "GetConsignmentExtraCharges", typConsignment.ID)
                ' A missing DataSet leaves the empty list.
                If dstData IsNot Nothing Then lstCharges = clsDocumentFunctions.PopulateList(Of cls_TMS_ConsignmentExtraCharges)(dstData)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            ' Assigned even after an error, so the consignment's previous extra charges are always
            ' replaced, by an empty array when the read failed.
            typConsignment.ExtraChargeLines = lstCharges.ToArray
            Return typConsignment.ExtraChargeLines
        End Function
    End Class

    ''' <summary>Reads and saves the cost record of a consignment or quote (TMS_ConsignmentCost).</summary>
    Public Class clsConsignmentCost
        ''' <summary>The cost fields of the record. A carrier's cost is the subcontractor cost, a
        ''' contractor's on-forwarding cost the on-forward cost.</summary>
        Public Enum CostDetail
            ''' <summary>
            ''' Carrier_Cost and Contractor_On_Forwarding_Cost share the numbers 7 and 4 with
            ''' CostSubcontractor and CostOnforward, so code comparing values cannot tell them
            ''' apart.
            ''' </summary>
            CostExtraCharge = 1
            CostLinehaul = 2
            CostLocal = 3
            CostOnforward = 4
            CostPreforward = 5
            CostShipping = 6
            CostSubcontractor = 7
            Carrier_Cost = CostSubcontractor
            Contractor_On_Forwarding_Cost = CostOnforward
        End Enum

        ''' <summary>
        ''' The columns handed to SaveRow. ID is not listed because SaveRow receives it separately.
        ''' </summary>
        Private Shared ReadOnly _sColumns() As String = {"ConsignmentID", "QuoteID", "ExtraCost", "LinehaulCost", "LocalCost", "OnforwardCost",
            "PreForwardCost", "ShippingCost", "SubContractorCost", "TotalCost", "OverrideOnforwardCost", "OverridePreforwardCost", "LastUpdated"}

        ''' <summary>The stored cost record of consignment (or quote) lID; a new empty one for it when none is stored.</summary>
        Public Shared Function GetTMS_ConsignmentCost(ByVal lID As Long, ByVal bIsQuote As Boolean, ByVal typConnection As clsConnectionVars) As cls_TMS_ConsignmentCost
            Dim typCost As New cls_TMS_ConsignmentCost
            Try
                ' When several records exist for the owner, ORDER BY ID makes FirstRow take the
                ' one with the lowest ID.
                Dim sSQL As String = "SELECT * FROM [TMS_ConsignmentCost] WHERE " & If(bIsQuote, "QuoteID", "ConsignmentID") & " = @p0 ORDER BY ID"
                Dim drRow As DataRow = clsDocumentFunctions.FirstRow(clsDocumentFunctions.GetData(sSQL, typConnection, "GetTMS_ConsignmentCost", lID))
                ' With no stored record, the new one carries the owner ID on the side chosen by
                ' bIsQuote, so a later SaveConsignmentCost inserts it for the right consignment or
                ' quote.
                If drRow IsNot Nothing Then
                    clsDocumentFunctions.PopulateFromRow(typCost, drRow)
                ElseIf bIsQuote Then
                    typCost.QuoteID = lID
                Else
                    typCost.ConsignmentID = lID
                End If
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return typCost
        End Function

        ''' <summary>
        ''' Inserts the record (ID 0, or none stored yet for its consignment or quote) or updates
        ''' the stored one. The new record's ID is set on typCost.
        ''' </summary>
        Public Shared Function SaveConsignmentCost(ByVal typCost As cls_TMS_ConsignmentCost, ByVal bIsQuote As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
            Try
                ' For example, with bIsQuote True this is typCost.QuoteID, and ConsignmentID is
                ' ignored.
                Dim lOwnerID As Long = If(bIsQuote, typCost.QuoteID, typCost.ConsignmentID)
                ' A record with ID 0 first picks up the ID of any record already stored for the
                ' owner, so saving updates that record instead of adding a second one.
                If typCost.ID = 0 Then
                    Dim drRow As DataRow = clsDocumentFunctions.FirstRow(clsDocumentFunctions.GetData("SELECT ID FROM [TMS_ConsignmentCost] WHERE " & If(bIsQuote, "QuoteID", "ConsignmentID") & " = @p0 ORDER BY ID", typConnection, "SaveConsignmentCost", lOwnerID))
                    If drRow IsNot Nothing Then typCost.ID = CLng(drRow(0))
                End If
                ' Set on the object before saving, so the caller's record shows the saved time
                ' even if SaveRow fails.
                typCost.LastUpdated = Now
                ' Decided after the lookup above, so a record that found an existing row counts as
                ' an update.
                Dim bInsert As Boolean = (typCost.ID = 0)
                ' On failure the ID is left unchanged and False is returned.
                If Not clsDocumentFunctions.SaveRow("TMS_ConsignmentCost", typCost, typCost.ID, _sColumns, typConnection, "SaveConsignmentCost") Then Return False
                ' Identity is read straight after the insert, before any other statement runs on
                ' this connection.
                If bInsert Then typCost.ID = typConnection.dbcConnector.Identity
                Return True
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                ' Errors report through the handler and return False. Any lookup already done may
                ' have set typCost.ID.
                Return False
            End Try
        End Function
    End Class

    ''' <summary>Reads the revenue lines of consignments (TMS_ConsignmentRevenue).</summary>
    Public Class clsConsignmentRevenue
        ''' <summary>
        ''' The revenue lines matching sWhere (a WHERE clause on TMS_ConsignmentRevenue columns),
        ''' with the revenue type's enum and description, the depot name and the classification.
        ''' </summary>
        Public Shared Function GetTMS_ConsignmentRevenueList_AllInfo(ByVal sWhere As String, ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_ConsignmentRevenue)
            Try
                ' The joined query is wrapped as the derived table REV, so sWhere can name plain
                ' column names, including the aliased ones. sWhere is appended as given and must
                ' include the WHERE keyword. For example, "WHERE ConsignmentID = 42" selects one
                ' consignment's lines, and "" selects every revenue line.
                Dim sSQL As String = "SELECT * FROM (SELECT R.*, LT.NumField1 AS _LineTypeEnum, LT.Description AS _LineTypeDesc, D.Name AS _DepotDesc, " &
                    " RC.Description AS _RevenueClassificationDesc FROM [TMS_ConsignmentRevenue] R " &
                    " LEFT JOIN [Param] LT ON LT.ID = R.LineTypeID LEFT JOIN [TMS_Depot] D ON D.ID = R.DepotID " &
                    " LEFT JOIN [Param] RC ON RC.ID = R.RevenueClassificationID) AS REV " & sWhere
                ' No parameters are passed, because any values are already written into sWhere.
                Dim dstData As DataSet = clsDocumentFunctions.GetData(sSQL, typConnection, "GetTMS_ConsignmentRevenueList_AllInfo")
                Return clsDocumentFunctions.PopulateList(Of cls_TMS_ConsignmentRevenue)(dstData)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                ' An error gives an empty list instead of Nothing, so callers can enumerate the
                ' result without checking.
                Return New List(Of cls_TMS_ConsignmentRevenue)
            End Try
        End Function
    End Class

End Namespace
