Imports Xunit
Imports DBStructure

' The engines keep shared caches (pricing preferences, pricing code IDs, the default connection): tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A caller's session on a new database file made from the Database folder: the handler (messages
''' suppressed, errors kept), the connector, the parameters and the connection, plus plain SQL for
''' the business rows a test needs (customers, products, rates through the pricing tables).
''' </summary>
Public Class EngineDb
    ''' <summary>
    ''' The engines that take a handler get this one object, so errors they log land in its
    ''' ErrorLog, which AssertNoErrors checks at the end of each test.
    ''' </summary>
    Public ReadOnly chlHandler As CentralHandlerLibrary.Handler
    Public ReadOnly dbcConnector As DBConnector.clsDBConnector
    ''' <summary>
    ''' The connection variables the other engines take; their prmParameters also go to the
    ''' promotion and cost calls.
    ''' </summary>
    Public ReadOnly typConnection As clsConnectionVars

    Public Sub New()
        ' A new folder per instance, named by a fresh GUID, so each EngineDb starts on a database
        ' file of its own and tests never see each other's rows.
        Dim sFolder = IO.Path.Combine(IO.Path.GetTempPath(), "engines_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(sFolder)
        ' The SQL Server provider works on a file data source (pricing.db) in that new folder.
        dbcConnector = New DBConnector.clsDBConnector("SqlServer", "Data Source=" & IO.Path.Combine(sFolder, "pricing.db"))
        ' The database is built from the scripts before the handler and the connection variables
        ' exist, so both are made on a complete schema; on failure the connector's own error
        ' exception is thrown, so the test fails with its message.
        If Not dbcConnector.RunScriptFolder(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Database")) Then Throw dbcConnector.GetErrorException
        chlHandler = New CentralHandlerLibrary.Handler With {.UserID = "1", .UserName = "admin", .SuppressMessages = True, .DatabaseObject = dbcConnector}
        Dim prmParameters As New ManageParameters.clsManageParameters With {.CentralHandler = chlHandler}
        typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, dbcConnector, chlHandler.MultiLingualObject, prmParameters)
        ' As a program started on this database: the engines keep the preference groups they read once per run.
        For Each fiPreferences In GetType(Pricing.clsTransportPricingInfo).Assembly.GetTypes.SelectMany(Function(t) t.GetFields(Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)).Where(Function(fi) fi.FieldType Is GetType(clsDefaultValueVar))
            fiPreferences.SetValue(Nothing, Nothing)
        Next
    End Sub

    ''' <summary>Runs one statement; for an INSERT returns the new row's ID.</summary>
    Public Function Exec(ByVal sSQL As String) As Long
        ' The statement is the failure message, so a failing insert shows its own SQL.
        Assert.True(dbcConnector.ExecSQL(sSQL), sSQL)
        ' The prefix check is case-sensitive: only statements written exactly as "INSERT INTO "
        ' get an ID back, all others give 0.
        If Not sSQL.StartsWith("INSERT INTO ") Then Return 0
        ' The table name is the third space-separated word, so a space must follow it: "INSERT
        ' INTO Debtor (DebtorNo, ..." gives Debtor, and MAX(ID) of that table is the row just
        ' inserted as long as IDs only grow.
        Return CLng(dbcConnector.GetDataTable("SELECT MAX(ID) FROM " & sSQL.Split(" "c)(2)).Rows(0)(0))
    End Function

    Public Function ParamID(ByVal sParam As String, ByVal sCode As String) As Long
        ' Rows(0) requires the Param/Code pair to exist, either among the shipped Param rows or
        ' among those the test inserted; with no match the call throws instead of returning 0.
        Return CLng(dbcConnector.GetDataTable("SELECT ID FROM Param WHERE Param = '" & sParam & "' AND Code = '" & sCode & "'").Rows(0)(0))
    End Function

    ''' <summary>The user's choice lID (an entry's ID) for the shipped client preference sKey of group sGroup.</summary>
    Public Sub Preference(ByVal sGroup As String, ByVal sKey As String, ByVal lID As Long)
        ' Assert.Single makes sure the group and key name exactly one shipped preference, so the
        ' update that follows changes one row and not zero.
        Assert.Single(dbcConnector.GetDataTable("SELECT ID FROM ClientPreferences WHERE PrefGroup = '" & sGroup & "' AND PrefKey = '" & sKey & "'").Rows)
        ' Both DefaultID and the text Value are set to the chosen entry's ID, so the engines find
        ' the choice whichever of the two they read.
        Exec("UPDATE ClientPreferences SET DefaultID = " & lID & ", Value = '" & lID & "' WHERE PrefGroup = '" & sGroup & "' AND PrefKey = '" & sKey & "'")
    End Sub

    Public Function Customer() As Long
        ' Each call adds a debtor numbered C1; tests that need a debtor with a pricing code or a
        ' second debtor insert their own Debtor rows instead.
        Return Exec("INSERT INTO Debtor (DebtorNo, DebtorName) VALUES ('C1', 'Customer one')")
    End Function

    Public Function Product(ByVal sCode As String) As Long
        ' The description is "Product " and the code, which the price-list test expects back as
        ' "Product P1".
        Return Exec("INSERT INTO Product (Code, LongDescription) VALUES ('" & sCode & "', 'Product " & sCode & "')")
    End Function

    ''' <summary>
    ''' A rate of pricing code sCode for the table IDs of slots 1.. from dteEffective: the effective
    ''' date's fixed and minimum values, and quantity breaks {from, to, fixed, per unit}.
    ''' </summary>
    Public Sub AddRate(ByVal sCode As String, ByVal lTableIDs() As Long, ByVal dteEffective As Date, ByVal decFixed As Decimal, ByVal decMinimum As Decimal, ByVal ParamArray decBreaks()() As Decimal)
        ' Each slot also keeps the pricing table of the code's slot (NumField1..9, 11..13), as the rate screen saves it.
        Dim lCodeID = ParamID("PRICING_CODE", sCode)
        ' sColumns and sValues grow one slot at a time, so the header holds exactly as many
        ' PricingTableID_n/PricingTableTypeID_n pairs as lTableIDs has entries.
        Dim sColumns = "", sValues = ""
        For iSlot = 0 To lTableIDs.Length - 1
            sColumns &= ", PricingTableID_" & (iSlot + 1) & ", PricingTableTypeID_" & (iSlot + 1)
            ' The slot index maps to NumField1..9 and then skips NumField10: slot index 8 reads
            ' NumField9, slot index 9 reads NumField11; ISNULL gives 0 when the code leaves that
            ' field empty.
            sValues &= ", " & lTableIDs(iSlot) & ", (SELECT ISNULL(NumField" & If(iSlot < 9, iSlot + 1, iSlot + 2) & ", 0) FROM Param WHERE ID = " & lCodeID & ")"
        Next
        ' GETDATE() runs on the database side; the header ID that Exec returns links the
        ' effective-date row.
        Dim lHeaderID = Exec("INSERT INTO PricingHeader (PricingCodeID, LastUpdated" & sColumns & ") VALUES (" & lCodeID & ", GETDATE()" & sValues & ")")
        ' The effective date goes in as yyyy-MM-dd text, while the end and review dates lie far
        ' past every pricing date the tests use, so the rate stays in force for them; the fixed
        ' and minimum values sit on this row.
        Dim lEffectiveID = Exec("INSERT INTO PricingEffectiveDate (PricingHeaderID, EffectiveDate, EndDate, ReviewDate, FixedValue, MinimumValue, Active, CreatedByID, DateCreated, UpdatedByID, DateUpdated) VALUES (" &
                                lHeaderID & ", '" & dteEffective.ToString("yyyy-MM-dd") & "', '2099-12-31', '2099-12-31', " & decFixed & ", " & decMinimum & ", 1, 1, GETDATE(), 1, GETDATE())")
        ' Each break is {QtyFrom, QtyTo, FixedValue, ValuePerUnit} by position; rates given
        ' without breaks (CUBIC, SR, MIN and the like) carry their value only in the effective
        ' date's FixedValue.
        For Each decBreak In decBreaks
            Exec("INSERT INTO PricingQuantityBreak (PricingEffectiveDateID, QtyFrom, QtyTo, FixedValue, ValuePerUnit) VALUES (" & lEffectiveID & ", " & decBreak(0) & ", " & decBreak(1) & ", " & decBreak(2) & ", " & decBreak(3) & ")")
        Next
    End Sub

    ''' <summary>A consignment of the customer on 1 June 2025 with one line (items, kg, m3), loaded as a caller loads it.</summary>
    Public Function Consignment(ByVal lCustomerID As Long, ByVal lChargeZoneID As Long, ByVal decWeight As Decimal, ByVal decCubic As Decimal, Optional ByVal lSenderAreaID As Long = 0, Optional ByVal lReceiverAreaID As Long = 0, Optional ByVal lFinancialStatusID As Long = 0) As cls_TMS_Consignment
        ' Area and status IDs default to 0, so a consignment has no sender or receiver area unless
        ' a test passes them; every rate these tests add starts before this consignment date.
        Dim lID = Exec("INSERT INTO TMS_Consignment (Consignment_Number, Consignment_Date, PickupDate, DebtorID, ChargeZoneID, SenderAreaID, ReceiverAreaID, FinancialStatusID) VALUES ('CN1', '2025-06-01', '2025-06-01', " &
                       lCustomerID & ", " & lChargeZoneID & ", " & lSenderAreaID & ", " & lReceiverAreaID & ", " & lFinancialStatusID & ")")
        ' One line of 2 items carries the whole weight and cubic.
        Exec("INSERT INTO TMS_ConsignmentLine (ConsignmentID, LineNumber, Items, Weight, Cubic) VALUES (" & lID & ", 1, 2, " & decWeight & ", " & decCubic & ")")
        ' The consignment is read back through the same calls other modules use, and its lines are
        ' loaded separately and attached, since the engines price ConsignmentLines; tests that add
        ' lines afterwards reload that list themselves.
        Dim typConsignment = clsConsignment.GetConsignment(lID, typConnection, False)
        typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(lID, typConnection, clsConsignmentLine.EnumConsignmentLineTable.TMS_ConsignmentLine, False)
        Return typConsignment
    End Function

    ''' <summary>A customer variant picked as the ERP picks it: its assembly loaded from the program folder, the class created by name.</summary>
    Public Function LoadVariant(ByVal sAssembly As String, ByVal sClass As String, ByVal oArgument As Object) As Object
        ' The assembly is loaded by file name from the test's output folder, so each variant DLL
        ' must be copied there.
        Dim asmVariant = Reflection.Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sAssembly & ".dll"))
        ' As a program started on this database: the variant's shared costing object is made anew on its first use.
        For Each fiCosting In asmVariant.GetTypes.SelectMany(Function(t) t.GetFields(Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic)).Where(Function(fi) fi.FieldType Is GetType(Pricing.Transport_Costing))
            fiCosting.SetValue(Nothing, Nothing)
        Next
        ' ignoreCase is False, so sClass must match the type's full name exactly; oArgument is
        ' passed to the one-argument constructor, and a class that is not found gives Nothing.
        Return asmVariant.CreateInstance(sClass, False, Reflection.BindingFlags.Default, Nothing, New Object() {oArgument}, Nothing, Nothing)
    End Function

    Public Sub AssertNoErrors()
        ' Every test ends here, so an error an engine only logged, while still returning True,
        ' also fails the test.
        Assert.Empty(chlHandler.ErrorLog)
    End Sub

    ''' <summary>Runs actAction as on a system that writes a decimal comma (de-DE), then puts the culture back.</summary>
    Public Shared Sub UnderDecimalComma(ByVal actAction As Action)
        ' The thread's culture is saved before de-DE is set so the Finally block can restore it
        ' even when actAction throws; CurrentUICulture is left unchanged.
        Dim ciSystem = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            actAction()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = ciSystem
        End Try
    End Sub
End Class

''' <summary>The pricing engines and customer variants, called as other modules of the ERP call them.</summary>
Public Class EnginesTests

    <Fact>
    Public Sub ConsignmentIsPricedByItsWeightBreakAndTaxed()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lZoneID = db.Exec("INSERT INTO ChargeZone (Code, Description) VALUES ('Z1', 'Zone one')")
        ' Slots 1 and 2 are the customer and the zone; breaks 0-500 at 0.50 a kg and 500-999999 at
        ' 0.40, with no fixed or minimum value.
        db.AddRate("GF", {lCustomerID, lZoneID}, #1/1/2024#, 0D, 0D, {0D, 500D, 0D, 0.5D}, {500D, 999999D, 0D, 0.4D})
        ' One engine prices all three consignments and the call by ID below.
        Dim engPricing As New Pricing.Consignment(db.chlHandler)

        Dim typLight = db.Consignment(lCustomerID, lZoneID, 100D, 0D)
        Assert.True(engPricing.Calculate(typLight))
        ' 100 kg falls in the first break: 100 x 0.50 = 50.00.
        Assert.Equal(50D, typLight.SubTotal)
        ' Tax is expected at 10%: 50.00 x 0.10 = 5.00, so the total is 55.00.
        Assert.Equal(5D, typLight.Tax)
        Assert.Equal(55D, typLight.Total)
        Assert.Equal(DBConnector.YesNoType.Yes, typLight.PricedOK)

        Dim typHeavy = db.Consignment(lCustomerID, lZoneID, 600D, 0D)
        Assert.True(engPricing.Calculate(typHeavy))
        ' 600 kg falls in the second break and the whole weight takes its rate: 600 x 0.40 =
        ' 240.00, not 500 x 0.50 + 100 x 0.40 = 290.00.
        Assert.Equal(240D, typHeavy.SubTotal)

        ' An invoiced consignment is left as it is.
        Dim typInvoiced = db.Consignment(lCustomerID, lZoneID, 100D, 0D, lFinancialStatusID:=db.ParamID("CONSIGN_FIN_STATUS", "INVOICED"))
        Assert.True(engPricing.Calculate(typInvoiced))
        ' Calculate still returns True for the invoiced consignment, but its subtotal stays 0.
        Assert.Equal(0D, typInvoiced.SubTotal)
        ' Pricing by ID reads the first consignment back from the database and must also succeed.
        Assert.True(engPricing.CalculateID(typLight.ID))
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub ConsignmentPricedInTonnesAddsTheFixedValueOnce()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lZoneID = db.Exec("INSERT INTO ChargeZone (Code, Description) VALUES ('Z1', 'Zone one')")
        ' The YES entry's ID is stored as the preference value; EngineDb cleared the cached
        ' preference groups, so the engine reads this choice.
        db.Preference("PRICING", "USE_TONNES_FOR_WEIGHT_CALC", clsYesNoVar.Yes(db.typConnection))
        ' One break for any weight with a fixed 10.00 and 500.00 per unit, the unit being a tonne
        ' under this preference.
        db.AddRate("GF", {lCustomerID, lZoneID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 10D, 500D})
        Dim typConsignment = db.Consignment(lCustomerID, lZoneID, 100D, 0D)

        ' 0.1 t x 500 plus the fixed 10.
        Assert.True(New Pricing.Consignment(db.chlHandler).Calculate(typConsignment))
        Assert.Equal(60D, typConsignment.SubTotal)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub ConsignmentLineThatFindsNoRateCarriesItsFailureReason()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lZoneID = db.Exec("INSERT INTO ChargeZone (Code, Description) VALUES ('Z1', 'Zone one')")
        ' No AddRate call: the customer and zone have no GF rate at all.
        Dim typConsignment = db.Consignment(lCustomerID, lZoneID, 100D, 0D)

        ' The customer has no general freight rate: the line is not priced and says why.
        Call New Pricing.Consignment(db.chlHandler).Calculate(typConsignment)
        Dim typLine = typConsignment.ConsignmentLines(0)
        Assert.Equal(DBConnector.YesNoType.No, typLine.PricedOK)
        ' CalcDescription is turned to text before the substring is looked for.
        Assert.Contains("Pricing not found", typLine.CalcDescription.ToString)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub ConsignmentCommodityLineIsPricedByItsCommodityChargeMethodBesideTheWeightLine()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lZoneID = db.Exec("INSERT INTO ChargeZone (Code, Description) VALUES ('Z1', 'Zone one')")
        ' The user's commodity, charged by weight.
        Dim lPalletID = db.Exec("INSERT INTO Param (Param, Code, Description, NumField1) VALUES ('COMMODITY', 'PAL', 'Pallet', " & db.ParamID("COMMODITY_CHARGE_METHOD", "WEIGHT") & ")")
        db.AddRate("GF", {lCustomerID, lZoneID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 0D, 0.5D})
        Dim typConsignment = db.Consignment(lCustomerID, lZoneID, 100D, 0D)
        ' A second line, with the pallet commodity: 2 items, 80 kg, 0.1 m3.
        db.Exec("INSERT INTO TMS_ConsignmentLine (ConsignmentID, LineNumber, CommodityID, Items, Weight, Cubic) VALUES (" & typConsignment.ID & ", 2, " & lPalletID & ", 2, 80, 0.1)")
        ' The lines are read again so the in-memory consignment includes the line just inserted.
        typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(typConsignment.ID, db.typConnection, clsConsignmentLine.EnumConsignmentLineTable.TMS_ConsignmentLine, False)

        ' The plain line by weight 100 x 0.50, the pallet line by its commodity's weight 80 x 0.50.
        Assert.True(New Pricing.Consignment(db.chlHandler).Calculate(typConsignment))
        ' Line totals in line order: the plain line's 50.00 and the commodity line's 40.00.
        Assert.Equal({50D, 40D}, typConsignment.ConsignmentLines.Select(Function(ln) CDec(ln.LineTotal)))
        ' 50.00 + 40.00 = 90.00; both lines were priced, so the consignment is PricedOK.
        Assert.Equal(90D, typConsignment.SubTotal)
        Assert.Equal(DBConnector.YesNoType.Yes, typConsignment.PricedOK)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub PalletLineIsRaisedToTheRatesMinimum()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lZoneID = db.Exec("INSERT INTO ChargeZone (Code, Description) VALUES ('Z1', 'Zone one')")
        ' An alternate unit of measure of type PAL_EUR with ProductID 0; the pallet line refers to
        ' it through ProdAltUOMID.
        Dim lAltUOMID = db.Exec("INSERT INTO ProdAltUOM (ProductID, UOMID) VALUES (0, " & db.ParamID("UNIT_OF_MEASURE", "PAL_EUR") & ")")
        ' Minimum 50.00 and 10.00 per unit for any quantity.
        db.AddRate("GF", {lCustomerID, lZoneID}, #1/1/2024#, 0D, 50D, {0D, 999999D, 0D, 10D})
        Dim typConsignment = db.Consignment(lCustomerID, lZoneID, 100D, 0D)
        db.Exec("INSERT INTO TMS_ConsignmentLine (ConsignmentID, LineNumber, Items, Weight, Pallets, ProdAltUOMID) VALUES (" & typConsignment.ID & ", 2, 2, 300, 2, " & lAltUOMID & ")")
        typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(typConsignment.ID, db.typConnection, clsConsignmentLine.EnumConsignmentLineTable.TMS_ConsignmentLine, False)

        ' 2 pallets x 10 is below the minimum of 50; the consignment is the 100 kg line at 10 a kg and the pallet line.
        Assert.True(New Pricing.Consignment(db.chlHandler).Calculate(typConsignment))
        Assert.Equal(50D, CDec(typConsignment.ConsignmentLines(1).LineTotal))
        ' The first line's 100 x 10.00 = 1000.00 is above the minimum and stays; adding the pallet
        ' line's raised 50.00 gives 1050.00, so the 300 kg of the pallet line is not charged by
        ' weight.
        Assert.Equal(1050D, typConsignment.SubTotal)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub ConsignmentUnderAZoneMainCodeIsPricedAsGeneralFreight()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lZoneID = db.Exec("INSERT INTO ChargeZone (Code, Description) VALUES ('Z1', 'Zone one')")
        ' The user makes the shipped zone pricing code the main consignment pricing and enters its rate.
        Dim lCodeID = db.ParamID("PRICING_CODE", "ZONE")
        db.Preference("PRICING", "MAIN_CONSIGNMENT_PRICING", lCodeID)
        db.AddRate("ZONE", {lCustomerID, lZoneID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 0D, 0.5D})
        Dim typConsignment = db.Consignment(lCustomerID, lZoneID, 100D, 0D)
        Assert.True(New Pricing.Consignment(db.chlHandler).Calculate(typConsignment))
        ' 100 kg x 0.50 = 50.00 from the ZONE rate, with no GF rate added.
        Assert.Equal(50D, typConsignment.SubTotal)
        Assert.Equal(DBConnector.YesNoType.Yes, typConsignment.PricedOK)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub ConsignmentUnderSeveralMainCodesSumsTheirChargesAndKeepsTheManualLine()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lZoneID = db.Exec("INSERT INTO ChargeZone (Code, Description) VALUES ('Z1', 'Zone one')")
        ' The user lists two main pricing codes, each with its rate.
        db.Preference("PRICING", "USE_MULTIPLE_MAIN_CODES", clsYesNoVar.Yes(db.typConnection))
        For Each sCode In {"GF", "ZONE"}
            ' Each row's NumField1 is the ID of the pricing code it lists.
            db.Exec("INSERT INTO Param (Param, Code, Description, NumField1) VALUES ('MAIN_PRICING_CODES', '" & sCode & "', '" & sCode & "', " & db.ParamID("PRICING_CODE", sCode) & ")")
        Next
        db.AddRate("GF", {lCustomerID, lZoneID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 0D, 0.5D})
        db.AddRate("ZONE", {lCustomerID, lZoneID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 0D, 0.3D})
        Dim typConsignment = db.Consignment(lCustomerID, lZoneID, 100D, 0D)
        ' A manual line: UseManualPrice 1 with a ManualPrice of 20 on 80 kg.
        db.Exec("INSERT INTO TMS_ConsignmentLine (ConsignmentID, LineNumber, Items, Weight, UseManualPrice, ManualPrice) VALUES (" & typConsignment.ID & ", 2, 1, 80, 1, 20)")
        typConsignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(typConsignment.ID, db.typConnection, clsConsignmentLine.EnumConsignmentLineTable.TMS_ConsignmentLine, False)

        ' The priced line 100 x 0.50 + 100 x 0.30, the manual line at its price.
        Assert.True(New Pricing.Consignment(db.chlHandler).Calculate(typConsignment))
        ' The priced line is 50.00 + 30.00 = 80.00; the manual line stays at its 20.00 and its 80
        ' kg is not priced by either code.
        Assert.Equal({80D, 20D}, typConsignment.ConsignmentLines.Select(Function(ln) CDec(ln.LineTotal)))
        ' 80.00 + 20.00 = 100.00.
        Assert.Equal(100D, typConsignment.SubTotal)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub FuelDeliveryExtraChargeLinesCountInTheExtraChargesAndTheTotal()
        Dim db As New EngineDb
        ' A line that takes fuel levy and one that does not, beside the consignment's 100.00.
        Dim typConsignment As New cls_TMS_Consignment With {.SubTotal = 100D, .ExtraChargeLines = {
            New cls_TMS_ConsignmentExtraCharges With {.ChargeID = db.Exec("INSERT INTO ExtraCharge (Code, Description) VALUES ('DEL', 'Delivery')"), .Quantity = 2, .Rate = 12.5D, .Total = 25D, ._ApplyFuelLevy = DBConnector.YesNoType.Yes},
            New cls_TMS_ConsignmentExtraCharges With {.ChargeID = db.Exec("INSERT INTO ExtraCharge (Code, Description) VALUES ('WAIT', 'Waiting')"), .Quantity = 1, .Rate = 5D, .Total = 5D}}}
        ' The consignment lives only in memory, with only the extra charges' ChargeIDs in the
        ' database; empty calculation variables and an empty code list are passed.
        Pricing.clsTransportPricing_FuelDelivery.CalcAndDescribeExtraCharges(typConsignment, New Pricing.cls_FD_CalcVariables, New List(Of Pricing.clsNewPricingCodeVariables), "", db.typConnection)
        ' Both lines count whatever their levy flag: ExtraCharges 25 + 5 = 30, and Total 100 + 30
        ' = 130.
        Assert.Equal({30D, 130D}, {typConsignment.ExtraCharges, typConsignment.Total})
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub CubicIsConvertedToWeightByTheCustomersRate()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lZoneID = db.Exec("INSERT INTO ChargeZone (Code, Description) VALUES ('Z1', 'Zone one')")
        ' No breaks: the fixed value 250 is the kilograms per cubic metre for this customer and
        ' zone.
        db.AddRate("CUBIC", {lCustomerID, lZoneID}, #1/1/2024#, 250D, 0D)
        Dim engPricing As New Pricing.Consignment(db.chlHandler)
        ' 2 m3 x 250 = 500 kg.
        Assert.Equal(500D, engPricing.GetCubicConversion(lCustomerID, #6/1/2025#, 2, lZoneID, False))
        ' Zero cubic converts to zero weight.
        Assert.Equal(0D, engPricing.GetCubicConversion(lCustomerID, #6/1/2025#, 0, lZoneID, False))
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub CustomerOrderLinesArePricedWithTheLineMinimum()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lWarehouseID = db.Exec("INSERT INTO WMS_Warehouse (Code, Description) VALUES ('W1', 'Warehouse one')")
        ' Slots are the customer and the warehouse; 1.50 per unit with a line minimum of 5.00.
        db.AddRate("SR", {lCustomerID, lWarehouseID}, #1/1/2024#, 1.5D, 5D)
        Dim typOrder As New cls_CustomerOrder With {.OrderDate = #6/1/2025#, .CustomerID = lCustomerID, .WarehouseID = lWarehouseID}
        ' ProductIDs 1 and 2 have no Product rows; the SR rate's slots name only the customer and
        ' the warehouse.
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.ProductID = 1, .QtyOrdered = 10})
        typOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.ProductID = 2, .QtyOrdered = 2})

        Assert.True(New Pricing.CustomerOrder(db.typConnection).Calculate(typOrder))
        ' 10 x 1.50 = 15.00.
        Assert.Equal(15D, typOrder.CustomerOrderLines(0).LineTotal)
        ' 2 x 1.50 = 3.00 is raised to the 5.00 minimum.
        Assert.Equal(5D, typOrder.CustomerOrderLines(1).LineTotal)
        Assert.Equal(20D, typOrder.SubTotal)
        ' Tax at 10% of 20.00 is 2.00, so the total is 22.00.
        Assert.Equal(2D, typOrder.Tax)
        Assert.Equal(22D, typOrder.TotalAmount)

        ' A kit of 2 picked on two components charged per unit: 2 x 1.50 each, though the kit line is charged per line.
        db.Preference("PRICING", "PRICE_KIT_PICKS_ON_COMPONENT_LINE", db.ParamID("YES_NO", "YES"))
        Dim typKitOrder As New cls_CustomerOrder With {.OrderDate = #6/1/2025#, .CustomerID = lCustomerID, .WarehouseID = lWarehouseID}
        ' The kit line itself is charged per LINE, while each component below is charged per EA.
        Dim typKit As New cls_CustomerOrderLine With {.ProductID = 3, .QtyOrdered = 2, .ChargingUOMID = db.ParamID("UNIT_OF_MEASURE", "LINE"), ._IsKitProduct = True, ._IsKitPick = True}
        For Each sComponent In {"C1", "C2"}
            typKit.BatchDetailLines.Add(New cls_CustomerOrderBatchDetail With {.ProductID = db.Product(sComponent), .ChargingUOMID = db.ParamID("UNIT_OF_MEASURE", "EA")})
        Next
        typKitOrder.CustomerOrderLines.Add(typKit)
        Assert.True(New Pricing.CustomerOrder(db.typConnection).Calculate(typKitOrder))
        ' Each component is picked twice (the kit quantity): 2 x 1.50 + 2 x 1.50 = 6.00.
        Assert.Equal(6D, typKitOrder.CustomerOrderLines(0).LineTotal)
        ' Components charged by volume each take their own unit's volume: 2 x 2.5 m3 and 2 x 1 m3 at 1.50.
        Dim lVolumeID = db.ParamID("UNIT_OF_MEASURE", "M3")
        ' The same kit line and order are priced again with volume-charged components in place of
        ' the two EA ones.
        typKit.BatchDetailLines.Clear()
        For Each oComponent In {({"C3", "2.5"}), ({"C4", "1"})}
            Dim lComponentID = db.Product(oComponent(0))
            typKit.BatchDetailLines.Add(New cls_CustomerOrderBatchDetail With {.ProductID = lComponentID, .ChargingUOMID = lVolumeID,
                .ProductUOMID = db.Exec("INSERT INTO ProdAltUOM (ProductID, UOMID, Volume) VALUES (" & lComponentID & ", " & lVolumeID & ", " & oComponent(1) & ")")})
        Next
        Assert.True(New Pricing.CustomerOrder(db.typConnection).Calculate(typKitOrder))
        ' 2 x 2.5 x 1.50 = 7.50 plus 2 x 1 x 1.50 = 3.00 gives 10.50.
        Assert.Equal(10.5D, typKitOrder.CustomerOrderLines(0).LineTotal)

        ' A fuel levy of 10% on the subtotal of 10 x 1.50 counts in the extra charges, the tax and the total.
        WarehouseFuelLevy(db, lCustomerID, "APPLY_WMS_FUEL_LEVY_TO_CUSTOMERORDER_SUBTOTAL")
        Dim typLevyOrder As New cls_CustomerOrder With {.OrderDate = #6/1/2025#, .CustomerID = lCustomerID, .WarehouseID = lWarehouseID}
        typLevyOrder.CustomerOrderLines.Add(New cls_CustomerOrderLine With {.ProductID = 1, .QtyOrdered = 10})
        Assert.True(New Pricing.CustomerOrder(db.typConnection).Calculate(typLevyOrder))
        ' Levy 10% of 15.00 is 1.50; tax 10% of 15.00 + 1.50 = 16.50 is 1.65; total 16.50 + 1.65 =
        ' 18.15.
        Assert.Equal({15D, 1.5D, 1.65D, 18.15D}, {typLevyOrder.SubTotal, typLevyOrder.TotalExtraCharges, typLevyOrder.Tax, typLevyOrder.TotalAmount})
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub StockOrderIsPricedAtTheWarehouseRate()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lWarehouseID = db.Exec("INSERT INTO WMS_Warehouse (Code, Description) VALUES ('W1', 'Warehouse one')")
        ' The principal links the stock order to the customer whose SR rate applies.
        Dim lPrincipalID = db.Exec("INSERT INTO WMS_Principal (CustomerID) VALUES (" & lCustomerID & ")")
        ' 2.00 per unit with no minimum.
        db.AddRate("SR", {lCustomerID, lWarehouseID}, #1/1/2024#, 2D, 0D)
        Dim typOrder As New cls_StockOrder With {.OrderDate = #6/1/2025#, .PrincipalID = lPrincipalID, ._DebtorID = lCustomerID, .WarehouseID = lWarehouseID,
            .FinancialStatusID = db.ParamID("STOCK_ORDER_FIN_STATUS", "ENTERED")}
        typOrder.StockOrderLines = {New cls_StockOrderLine With {.ProductID = 1, .QtyOrdered = 7}}

        Assert.True(New Pricing.StockOrder(db.typConnection).Calculate(typOrder))
        Assert.Equal(14D, typOrder.StockOrderLines(0).LineTotal)
        Assert.Equal(14D, typOrder.SubTotal)
        ' 14.00 plus 10% tax of 1.40.
        Assert.Equal(15.4D, typOrder.TotalAmount)

        ' Priced again for 10 with a fuel levy of 10% on the new subtotal, counted in the extra charges, the tax and the total.
        WarehouseFuelLevy(db, lCustomerID, "APPLY_WMS_FUEL_LEVY_TO_STOCKORDER_SUBTOTAL")
        ' The same order object is priced again with the new quantity.
        typOrder.StockOrderLines(0).QtyOrdered = 10
        Assert.True(New Pricing.StockOrder(db.typConnection).Calculate(typOrder))
        ' One extra charge, FUEL, of 10% of 20.00 = 2; "0.##" drops the trailing zeros.
        Assert.Equal({"FUEL 2"}, typOrder.StockOrderExtraCharges.Select(Function(ec) ec._ChargeCode & " " & ec.ChargeTotal.ToString("0.##")))
        ' Tax is 10% of 20.00 + 2.00 = 22.00, i.e. 2.20, and the total is 24.20.
        Assert.Equal({20D, 2D, 2.2D, 24.2D}, {typOrder.SubTotal, typOrder.TotalExtraCharges, typOrder.Tax, typOrder.TotalAmount})
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub WarehouseServiceChargeAppliesTheMinimum()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lWarehouseID = db.Exec("INSERT INTO WMS_Warehouse (Code, Description) VALUES ('W1', 'Warehouse one')")
        ' The service code is a new Param row; the SR rate's slots are the customer and warehouse
        ' only.
        Dim lServiceID = db.Exec("INSERT INTO Param (Param, Code, Description) VALUES ('SERVICE_CODE', 'PICK', 'Picking')")
        ' 0.80 per unit with a minimum of 10.00.
        db.AddRate("SR", {lCustomerID, lWarehouseID}, #1/1/2024#, 0.8D, 10D)
        Dim engPricing As New Pricing.WMS_ServiceRate_Pricing(db.typConnection)
        ' Each call builds a fresh pricing detail but reuses the one engine.
        Dim fnCharge = Function(decQty As Decimal) engPricing.Calculate(New Pricing.WMS_PricingDetail With {.CustomerID = lCustomerID, .WarehouseID = lWarehouseID, .ServiceCodeID = lServiceID, .PricingDate = #6/1/2025#, .Qty = decQty})

        Dim typTwenty = fnCharge(20D)
        Assert.Equal(0.8D, typTwenty.UnitRate)
        ' 20 x 0.80 = 16.00 is above the minimum.
        Assert.Equal(16D, typTwenty.TotalAmount)
        ' 5 x 0.80 = 4.00 is below the minimum of 10.00.
        Assert.Equal(10D, fnCharge(5D).TotalAmount)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub InventoryPriceTakesTheQuantityBreakAndTheRuleOfHighestPriority()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lProductID = db.Product("P1")
        Dim lSpecialID = db.Product("P2")
        Dim lUOMID = db.ParamID("UNIT_OF_MEASURE", "EA")
        ' Slots are customer, product and unit; the breaks' fixed values are unit prices: 12.00
        ' below 10 units, 10.00 from 10.
        db.AddRate("CUST_PRICE", {lCustomerID, lProductID, lUOMID}, #1/1/2024#, 0D, 0D, {0D, 10D, 12D, 0D}, {10D, 999999D, 10D, 0D})
        ' The second product's contract price is 20.00 for any quantity.
        db.AddRate("CUST_PRICE", {lCustomerID, lSpecialID, lUOMID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 20D, 0D})
        ' The customer's special price of 17.50 runs over a span that includes the pricing date.
        db.Exec("INSERT INTO SpecialPrice (ProductID, UOMID, CustomerID, Price, StartDate, EndDate, Active) VALUES (" & lSpecialID & ", " & lUOMID & ", " & lCustomerID & ", 17.5, '2025-01-01', '2025-12-31', 1)")
        Dim engPricing As New Pricing.Inventory_Pricing(db.typConnection)
        Dim fnPrice = Function(lID As Long, decQty As Decimal) engPricing.GetPrice(New Pricing.IMS_PricingDetail With {.CustomerID = lCustomerID, .ProductID = lID, .UnitOfMeasureID = lUOMID, .PricingDate = #6/1/2025#, .Qty = decQty})

        Dim typSmall = fnPrice(lProductID, 3D)
        Assert.True(typSmall.UnitPriceFound)
        Assert.Equal(12D, typSmall.UnitPrice)
        ' 3 units at 12.00 = 36.00.
        Assert.Equal(36D, typSmall.TotalAmount)
        ' 12 units fall in the second break.
        Assert.Equal(10D, fnPrice(lProductID, 12D).UnitPrice)
        ' The special price ranks above the customer's contract price.
        Assert.Equal(17.5D, fnPrice(lSpecialID, 2D).UnitPrice)
        ' A price without a customer takes the price for all customers, not the customer's own.
        db.Exec("INSERT INTO SpecialPrice (ProductID, UOMID, CustomerID, Price, StartDate, EndDate, Active) VALUES (" & lSpecialID & ", " & lUOMID & ", 0, 19, '2025-01-01', '2025-12-31', 1)")
        ' No CustomerID is set on the detail.
        Assert.Equal(19D, engPricing.GetPrice(New Pricing.IMS_PricingDetail With {.ProductID = lSpecialID, .UnitOfMeasureID = lUOMID, .PricingDate = #6/1/2025#, .Qty = 2D}).UnitPrice)
        ' A parent's fixed pricing date (before the special prices began) prices the customer's line.
        Dim lParentID = db.Exec("INSERT INTO Debtor (DebtorNo, DebtorName, FixedPricingDate) VALUES ('P', 'Parent', '2024-06-01')")
        ' The parent's fixed date comes before both special prices start, so neither applies and
        ' the 20.00 contract price is expected.
        Assert.Equal(20D, engPricing.GetPrice(New Pricing.IMS_PricingDetail With {.CustomerID = lCustomerID, .ParentID = lParentID, .ProductID = lSpecialID, .UnitOfMeasureID = lUOMID, .PricingDate = #6/1/2025#, .Qty = 2D}).UnitPrice)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub CostPlusPriceIsTheCustomersCostPlusTheMarkupLessTheGroupDiscount()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lUOMID = db.ParamID("UNIT_OF_MEASURE", "EA")
        ' The product's stock unit is EA, the same unit the rates use.
        Dim lProductID = db.Exec("INSERT INTO Product (Code, LongDescription, SOH_UOMID) VALUES ('P1', 'Product P1', " & lUOMID & ")")
        ' CostPrice 4 and the parts 2 + 0.5 + 1.5 = 4 agree.
        db.Exec("INSERT INTO CustomerProductCost (CustomerID, ProductID, EffectiveDate, CostPrice, LastUpdated, UserID, MaterialCost, PackagingCost, ExternalProcCost) VALUES (" & lCustomerID & ", " & lProductID & ", '2024-01-01', 4, '2024-01-01', 1, 2, 0.5, 1.5)")
        ' The break's per-unit value of 1.00 is the markup.
        db.AddRate("CPLUS", {lCustomerID, lProductID, lUOMID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 0D, 1D})
        ' The middle slot is 0; the fixed value 10 is the discount percentage.
        db.AddRate("GRP_PERC_DISC", {lCustomerID, 0, lProductID}, #1/1/2024#, 10D, 0D)
        ' Cost 2.00 + 0.50 + 1.50 plus the markup of 1.00 is 5.00, less the group's 10% discount.
        Dim typPrice = New Pricing.Inventory_Pricing(db.typConnection).GetPrice(New Pricing.IMS_PricingDetail With {.CustomerID = lCustomerID, .ProductID = lProductID, .UnitOfMeasureID = lUOMID, .PricingDate = #6/1/2025#, .Qty = 10D})
        Assert.True(typPrice.UnitPriceFound)
        ' SystemPrice 5.00, less 10% is 4.50 a unit, and 10 units make 45.00.
        Assert.Equal({5D, 4.5D, 45D}, {CDec(typPrice.SystemPrice), CDec(typPrice.UnitPrice), CDec(typPrice.TotalAmount)})
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub VolumePriceIsTheLevelPriceLessTheCustomersVolumeDiscount()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lProductID = db.Product("P1")
        Dim lUOMID = db.ParamID("UNIT_OF_MEASURE", "EA")
        Dim lListID = db.Exec("INSERT INTO PriceLevel (Code, Description, DiscountLevel, UserID, LastUpdated) VALUES ('LIST', 'List price', 0, 1, '2024-01-01')")
        db.Exec("INSERT INTO ProductPriceLevel (ProductID, UOMID, EffectiveDate, PriceLevelID, Price) VALUES (" & lProductID & ", " & lUOMID & ", '2024-01-01', " & lListID & ", 20)")
        ' The breaks' per-unit values are percentages: 5% below 10 units, 15% from 10.
        db.AddRate("VOLPRI", {lCustomerID, lProductID, lUOMID}, #1/1/2024#, 0D, 0D, {0D, 10D, 0D, 5D}, {10D, 999999D, 0D, 15D})
        ' 12 units take the 15% break: 20.00 less 15% is 17.00.
        Dim typPrice = New Pricing.Inventory_Pricing(db.typConnection).GetPrice(New Pricing.IMS_PricingDetail With {.CustomerID = lCustomerID, .ProductID = lProductID, .UnitOfMeasureID = lUOMID, .PricingDate = #6/1/2025#, .Qty = 12D})
        Assert.True(typPrice.UnitPriceFound, typPrice.Message)
        ' 12 x 17.00 = 204.00.
        Assert.Equal({15D, 204D}, {CDec(typPrice.DiscountPerc), CDec(typPrice.TotalAmount)})
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub PurchasePromotionDiscountBecomesADiscountLineWhileItRuns()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lProductID = db.Product("P1")
        Dim lDiscountProductID = db.Product("PROMO")
        Dim lUOMID = db.ParamID("UNIT_OF_MEASURE", "EA")
        ' PriceType 2, a percentage discount of 10 per unit of quantity 1, for this customer,
        ' product and unit, running only within its effective and end dates.
        Dim lPromotionID = db.Exec("INSERT INTO PromotionPrice (Code, Description, EffectiveDate, EndDate, EnteredDate, LastUpdated, EnteredByID, LastUpdatedByID, Active, PromotionTypeID, PriceType, IsPercentageDiscount, Discount, Qty, CustomerID, ProductID, UOMID) VALUES ('TEN', 'Ten percent off', '2025-01-01', '2025-12-31', '2025-01-01', '2025-01-01', 1, 1, 1, " &
                                   db.ParamID("PROMOTION_TYPE", "DISCOUNT") & ", 2, 1, 10, 1, " & lCustomerID & ", " & lProductID & ", " & lUOMID & ")")
        Dim fnOrder = Function(dteDate As Date)
                          Dim typOrder As New Pricing.cls_GetPromoPriceHeader With {.PriceDate = dteDate, .OrderDate = dteDate, .CustomerID = lCustomerID, .PromoProductID = lDiscountProductID}
                          typOrder.Lines.Add(New Pricing.cls_GetPromoPriceLine With {.ID = 1, .ProductID = lProductID, .ParamUOMID = lUOMID, .Qty = 5, .UnitPrice = 20, .ListPrice = 20})
                          ' The promotion calculator is static and takes the handler and the
                          ' parameters.
                          Return Pricing.clsGetPromoPrice.CalcPromoPrice(typOrder, db.chlHandler, db.typConnection.prmParameters)
                      End Function

        ' A purchase order's promotion (PriceType 2): 10% of 5 x 20.00 comes back as one discount line of -10.00.
        Dim typJune = fnOrder(#6/1/2025#)
        Assert.True(typJune.PricedOK)
        Dim typLine = Assert.Single(typJune.NewLines)
        Assert.Equal(lDiscountProductID, typLine.ProductID)
        ' 10% of 5 x 20.00 = 100.00 is 10.00, as a negative unit price.
        Assert.Equal(-10D, CDec(typLine.UnitPrice))
        ' The discount line names the promotion it came from.
        Assert.Equal(lPromotionID, typLine.PromotionPriceID)
        ' A date after the promotion's end date gives no discount line.
        Assert.Empty(fnOrder(#1/15/2026#).NewLines)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub BestSalesOrderPriceTakesThePromotionOnlyWhenItIsCheaper()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lProductID = db.Product("P1")
        Dim lDiscountProductID = db.Product("PROMO")
        Dim lUOMID = db.ParamID("UNIT_OF_MEASURE", "EA")
        Dim lListID = db.Exec("INSERT INTO PriceLevel (Code, Description, DiscountLevel, UserID, LastUpdated) VALUES ('LIST', 'List price', 0, 1, '2024-01-01')")
        db.Exec("INSERT INTO ProductPriceLevel (ProductID, UOMID, EffectiveDate, PriceLevelID, Price) VALUES (" & lProductID & ", " & lUOMID & ", '2024-01-01', " & lListID & ", 25)")
        ' The contract price of 20.00 for any quantity.
        db.AddRate("CUST_PRICE", {lCustomerID, lProductID, lUOMID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 20D, 0D})
        ' PriceType 1 with 30% off.
        db.Exec("INSERT INTO PromotionPrice (Code, Description, EffectiveDate, EndDate, EnteredDate, LastUpdated, EnteredByID, LastUpdatedByID, Active, PromotionTypeID, PriceType, IsPercentageDiscount, Discount, Qty, CustomerID, ProductID, UOMID) VALUES ('THIRTY', 'Thirty percent off', '2025-01-01', '2025-12-31', '2025-01-01', '2025-01-01', 1, 1, 1, " &
                db.ParamID("PROMOTION_TYPE", "DISCOUNT") & ", 1, 1, 30, 1, " & lCustomerID & ", " & lProductID & ", " & lUOMID & ")")
        Dim engPricing As New Pricing.Inventory_Pricing(db.typConnection)
        Dim fnBest = Function(bUsePromotions As Boolean)
                         Dim typOrder As New Pricing.cls_GetPromoPriceHeader With {.PriceDate = #6/1/2025#, .OrderDate = #6/1/2025#, .CustomerID = lCustomerID, .PromoProductID = lDiscountProductID, .IsSalesOrder = True}
                         ' No UnitPrice or ListPrice is given: the best-price call finds them
                         ' itself.
                         typOrder.Lines.Add(New Pricing.cls_GetPromoPriceLine With {.ID = 1, .ProductID = lProductID, .ParamUOMID = lUOMID, .Qty = 5})
                         Return engPricing.GetBestSalesOrderPricing(typOrder, bUsePromotions)
                     End Function

        ' Without promotions the contract price 20.00 beats the list price 25.00.
        Dim typRegular = fnBest(False)
        Assert.Empty(typRegular.NewLines)
        ' One other pricing result, at the contract price.
        Assert.Equal(20D, Assert.Single(typRegular.OtherPricingResults).UnitPrice)
        ' 5 x 25.00 less 30% (87.50) beats 5 x 20.00: the line goes at list price with a discount line of -37.50.
        Dim typPromotion = fnBest(True)
        ' 30% of 5 x 25.00 = 125.00 is 37.50.
        Assert.Equal(-37.5D, CDec(Assert.Single(typPromotion.NewLines).UnitPrice))
        Assert.Equal(25D, Assert.Single(typPromotion.OtherPricingResults).UnitPrice)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub PromotionDiscountOnSeveralLinesCoversEachLineOnceAndTaxesItOnce()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lAID = db.Product("A")
        Dim lBID = db.Product("B")
        Dim lDiscountProductID = db.Product("PROMO")
        Dim lUOMID = db.ParamID("UNIT_OF_MEASURE", "EA")
        Dim lListID = db.Exec("INSERT INTO PriceLevel (Code, Description, DiscountLevel, UserID, LastUpdated) VALUES ('LIST', 'List price', 0, 1, '2024-01-01')")
        ' 25% off A and B for the customer, one unit at a time.
        Dim lPromotionID = db.Exec("INSERT INTO PromotionPrice (Code, Description, EffectiveDate, EndDate, EnteredDate, LastUpdated, EnteredByID, LastUpdatedByID, Active, PromotionTypeID, PriceType, IsPercentageDiscount, Discount, Qty, CustomerID, MultipleProductsFlag) VALUES ('AB25', 'A and B less 25%', '2025-01-01', '2025-12-31', '2025-01-01', '2025-01-01', 1, 1, 1, " &
                                   db.ParamID("PROMOTION_TYPE", "DISCOUNT") & ", 1, 1, 25, 1, " & lCustomerID & ", 1)")
        ' Each pair is a product and its list price, 40 for A and 30 for B.
        For Each oProduct In {({lAID, 40}), ({lBID, 30})}
            db.Exec("INSERT INTO PromotionPriceProduct (PromotionPriceID, ProductID, UOMID) VALUES (" & lPromotionID & ", " & oProduct(0) & ", " & lUOMID & ")")
            db.Exec("INSERT INTO ProductPriceLevel (ProductID, UOMID, EffectiveDate, PriceLevelID, Price) VALUES (" & oProduct(0) & ", " & lUOMID & ", '2024-01-01', " & lListID & ", " & oProduct(1) & ")")
        Next
        ' A tax ID of 0 means the lines carry no tax.
        Dim fnOrder = Function(lTaxID As Long)
                          Dim typOrder As New Pricing.cls_GetPromoPriceHeader With {.PriceDate = #6/1/2025#, .OrderDate = #6/1/2025#, .CustomerID = lCustomerID, .PromoProductID = lDiscountProductID, .IsSalesOrder = True}
                          typOrder.Lines.Add(New Pricing.cls_GetPromoPriceLine With {.ID = 1, .ProductID = lAID, .ParamUOMID = lUOMID, .Qty = 2, .UnitPrice = 40, .ListPrice = 40, .TaxID = lTaxID})
                          typOrder.Lines.Add(New Pricing.cls_GetPromoPriceLine With {.ID = 2, .ProductID = lBID, .ParamUOMID = lUOMID, .Qty = 3, .UnitPrice = 30, .ListPrice = 30, .TaxID = lTaxID})
                          Return typOrder
                      End Function

        ' 25% of 2 x 40.00 + 3 x 30.00 = 170.00 is one discount line of -42.50; with 10% GST on each line, -46.75.
        Assert.Equal(-42.5D, CDec(Assert.Single(Pricing.clsGetPromoPrice.CalcPromoPrice(fnOrder(0), db.chlHandler, db.typConnection.prmParameters).NewLines).UnitPrice))
        ' With GST the discount is 42.50 x 1.10 = 46.75.
        Assert.Equal(-46.75D, CDec(Assert.Single(Pricing.clsGetPromoPrice.CalcPromoPrice(fnOrder(db.ParamID("TAX", "GST")), db.chlHandler, db.typConnection.prmParameters).NewLines).UnitPrice))
        ' The best order price carries the same discount: 170.00 less 42.50 beats the list prices.
        Dim typBest = New Pricing.Inventory_Pricing(db.typConnection).GetBestSalesOrderPricing(fnOrder(0), True)
        Assert.Equal(-42.5D, CDec(Assert.Single(typBest.NewLines).UnitPrice))
        ' The available promotion holds the positive discount total, the discount line its
        ' negative.
        Assert.Equal(42.5D, CDec(Assert.Single(typBest.AvailPromotions)._TotalDiscount))
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub ProductPriceLevelGivesTheCustomersLevelAndTheListPriceInEffect()
        Dim db As New EngineDb
        Dim lProductID = db.Product("P1")
        Dim lUOMID = db.ParamID("UNIT_OF_MEASURE", "EA")
        ' DiscountLevel 0 is the list level and 1 the trade level.
        Dim lListID = db.Exec("INSERT INTO PriceLevel (Code, Description, DiscountLevel) VALUES ('LIST', 'List price', 0)")
        Dim lTradeID = db.Exec("INSERT INTO PriceLevel (Code, Description, DiscountLevel) VALUES ('TRADE', 'Trade price', 1)")
        ' The customer's pricing code points at the trade level through NumField1.
        Dim lCodeID = db.Exec("INSERT INTO Param (Param, Code, Description, NumField1) VALUES ('DEBTOR_PRICING_CODE', 'TRADE', 'Trade customers', " & lTradeID & ")")
        Dim lCustomerID = db.Exec("INSERT INTO Debtor (DebtorNo, DebtorName, PricingCodeID) VALUES ('C1', 'Customer one', " & lCodeID & ")")
        ' Rows are {level, effective date, price}: list 50 and trade 40 from the earliest date,
        ' list 60 from a date after the first pricing date.
        For Each oRow In {({lListID, "2024-01-01", 50}), ({lTradeID, "2024-01-01", 40}), ({lListID, "2025-07-01", 60})}
            db.Exec("INSERT INTO ProductPriceLevel (ProductID, UOMID, EffectiveDate, PriceLevelID, Price) VALUES (" & lProductID & ", " & lUOMID & ", '" & oRow(1) & "', " & oRow(0) & ", " & oRow(2) & ")")
        Next
        Dim engPricing As New Pricing.ProductPricing(db.typConnection)

        Dim typJune = engPricing.GetPrice(New Pricing.ProductPriceDetail With {.CustomerID = lCustomerID, .ProductID = lProductID, .UOMID = lUOMID, .PricingDate = #6/1/2025#, .Qty = 1})
        Assert.True(typJune.PriceFound)
        ' The pricing date precedes the list's later row, so trade 40.00 and list 50.00.
        Assert.Equal(40D, typJune.UnitPrice)
        Assert.Equal(50D, typJune.ListPrice)
        ' At the later date, with no customer, the list price is the later 60.00.
        Assert.Equal(60D, engPricing.GetListPrice(New Pricing.ProductPriceDetail With {.ProductID = lProductID, .UOMID = lUOMID, .PricingDate = #8/1/2025#, .Qty = 1}).UnitPrice)
        ' The trade level changed on a later date than the list level: both latest prices still come back together.
        db.Exec("INSERT INTO ProductPriceLevel (ProductID, UOMID, EffectiveDate, PriceLevelID, Price) VALUES (" & lProductID & ", " & lUOMID & ", '2025-03-01', " & lTradeID & ", 35)")
        Dim typMarch = engPricing.GetPrice(New Pricing.ProductPriceDetail With {.CustomerID = lCustomerID, .ProductID = lProductID, .UOMID = lUOMID, .PricingDate = #6/1/2025#, .Qty = 1})
        ' The newer trade row of 35.00 comes back with the list's older 50.00.
        Assert.Equal({35D, 50D}, {typMarch.UnitPrice, typMarch.ListPrice})
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub ProductCostsAreTheOnesInEffectOnTheDate()
        Dim db As New EngineDb
        Dim lProductID = db.Product("P1")
        ' Three costs, each with labour 3: 8 from the first date, 9 from a later one, 11 from one
        ' after the pricing date.
        For Each oRow In {({"2024-01-01", 8}), ({"2025-03-01", 9}), ({"2025-09-01", 11})}
            db.Exec("INSERT INTO ProductCost (ProductID, EffectiveDate, CostPrice, LabourCost, UserID, LastUpdated) VALUES (" & lProductID & ", '" & oRow(0) & "', " & oRow(1) & ", 3, 1, '2024-01-01')")
        Next
        Dim typCost = Pricing.clsProductCost.GetProductCost(#6/1/2025#, lProductID, db.chlHandler, db.typConnection.prmParameters)
        ' The latest row on or before the pricing date gives 9, and its own effective date comes
        ' back with it.
        Assert.Equal(9D, CDec(typCost.CostPrice))
        Assert.Equal(#3/1/2025#, typCost.EffectiveDate)

        ' The customer's own cost, by the same rule.
        Dim lCustomerID = db.Customer()
        For Each oRow In {({"2025-01-01", 7.25}), ({"2025-08-01", 7.75})}
            db.Exec("INSERT INTO CustomerProductCost (CustomerID, ProductID, EffectiveDate, CostPrice, UserID, LastUpdated) VALUES (" & lCustomerID & ", " & lProductID & ", '" & oRow(0) & "', " & oRow(1) & ", 1, '2025-01-01')")
        Next
        ' The customer's first row applies; its second starts after the pricing date.
        Assert.Equal(7.25D, CDec(Pricing.clsCustomerProductCost.GetCustomerProductCost(#6/1/2025#, lCustomerID, lProductID, db.typConnection).CostPrice))

        ' A sundry product's cost is split from its sale price by the percentages of its SUNDRY_PRODUCT_COSTING row.
        db.Exec("INSERT INTO Param (Param, Code, Description, NumField1, NumField2, NumField3, NumField4, NumField5, NumField6) VALUES ('SUNDRY_PRODUCT_COSTING', 'P1', 'Sundry P1', " & lProductID & ", 40, 10, 50, 0, 0)")
        Dim typSundry = Pricing.clsProductCost.GetSundryProductCost(200D, lProductID, db.typConnection)
        ' 40% of 200.00 = 80.00.
        Assert.Equal(80D, CDec(typSundry.LabourCost))
        ' 50% of 200.00 = 100.00.
        Assert.Equal(100D, CDec(typSundry.MaterialCost))
        ' The cost price is the whole sale price of 200.00.
        Assert.Equal(200D, CDec(typSundry.CostPrice))
        db.AssertNoErrors()
    End Sub

    ''' <summary>The user's warehouse fuel levy: 10% for the customer (pricing code WMS_FL, charge FUEL), its base taking the order's subtotal under sSubtotalKey.</summary>
    Private Sub WarehouseFuelLevy(ByVal db As EngineDb, ByVal lCustomerID As Long, ByVal sSubtotalKey As String)
        ' A new pricing code whose first slot is the CUSTOMER table; AddRate copies that NumField1
        ' into PricingTableTypeID_1, and the code's ID becomes the preference.
        db.Preference("PRICING", "WMS_FUEL_LEVY_PRICING", db.Exec("INSERT INTO Param (Param, Code, Description, TextField3, NumField1) VALUES ('PRICING_CODE', 'WMS_FL', 'Warehouse fuel levy', '3', " & db.ParamID("PRICING_TABLE", "CUSTOMER") & ")"))
        ' The fixed value 10 is the levy's percentage.
        db.AddRate("WMS_FL", {lCustomerID}, #1/1/2024#, 10D, 0D)
        ' The FUEL service code is the charge the levy is booked under, as the stock order's extra
        ' charge shows.
        db.Preference("PRICING", "FUEL_LEVY_CHARGE", db.Exec("INSERT INTO Param (Param, Code, Description) VALUES ('SERVICE_CODE', 'FUEL', 'Fuel levy')"))
        db.Preference("PRICING", sSubtotalKey, db.ParamID("YES_NO", "YES"))
    End Sub

    ''' <summary>A consignment of 100 kg / 0.2 m3 from SYD to MEL in zone Z1, with line-haul, area-to-area and cubic rates.</summary>
    Private Function TransportRates(ByVal db As EngineDb, ByRef lCustomerID As Long, ByRef lZoneID As Long, ByRef lFromID As Long, ByRef lToID As Long) As Boolean
        lCustomerID = db.Customer()
        lZoneID = db.Exec("INSERT INTO ChargeZone (Code, Description) VALUES ('Z1', 'Zone one')")
        lFromID = db.Exec("INSERT INTO PickupDeliveryArea (Code, Description) VALUES ('SYD', 'Sydney')")
        lToID = db.Exec("INSERT INTO PickupDeliveryArea (Code, Description) VALUES ('MEL', 'Melbourne')")
        ' Slots are customer, zone and pricing item KGS; minimum 30.00; 5.00 + 0.40 a kg up to
        ' 500, 0.30 above.
        db.AddRate("FR", {lCustomerID, lZoneID, db.ParamID("PRICING_ITEM", "KGS")}, #1/1/2024#, 0D, 30D, {0D, 500D, 5D, 0.4D}, {500D, 999999D, 0D, 0.3D})
        ' Slots are customer, sender area and receiver area; minimum 30.00; 7.00 + 0.60 a kg.
        db.AddRate("FRAA", {lCustomerID, lFromID, lToID}, #1/1/2024#, 0D, 30D, {0D, 999999D, 7D, 0.6D})
        ' 250 kg per cubic metre for the customer and zone.
        db.AddRate("CUBIC", {lCustomerID, lZoneID}, #1/1/2024#, 250D, 0D)
        ' Always True; callers read the IDs from the ByRef arguments.
        Return True
    End Function

    <Theory>
    <InlineData("ZalteLor", "ZalteLor.Consignment")>
    <InlineData("RETAILPricing", "RETAIL_Pricing.Consignment")>
    Public Sub AreaToAreaVariantPricesTheConsignmentWhenLoadedByName(ByVal sAssembly As String, ByVal sClass As String)
        Dim db As New EngineDb
        Dim lCustomerID, lZoneID, lFromID, lToID As Long
        TransportRates(db, lCustomerID, lZoneID, lFromID, lToID)
        ' Each variant is loaded by file and class name and handed the handler.
        Dim engPricing As Pricing.Consignment = db.LoadVariant(sAssembly, sClass, db.chlHandler)
        ' The object made is the named variant class, not the base engine.
        Assert.Equal(sClass, engPricing.GetType.FullName)

        ' 100 kg x 0.60 + 7.00 from the area-to-area rate; the cubic weight 0.2 x 250 = 50 kg is less.
        Dim typConsignment = db.Consignment(lCustomerID, lZoneID, 100D, 0.2D, lFromID, lToID)
        ' The variant is called through the pricing interface, as other modules call it.
        Assert.True(CType(engPricing, Pricing.IConsignmentPricingInterface).Calculate(typConsignment))
        Assert.Equal(67D, typConsignment.SubTotal)
        ' 10% tax: 6.70, so the total is 73.70.
        Assert.Equal(6.7D, typConsignment.Tax)
        Assert.Equal(73.7D, typConsignment.Total)
        ' CubicWeight is compared as a Double.
        Assert.Equal(50.0, typConsignment.CubicWeight)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub VariantChargesTheCustomersBasicChargeOnTheConsignment()
        Dim db As New EngineDb
        Dim lCustomerID, lZoneID, lFromID, lToID As Long
        TransportRates(db, lCustomerID, lZoneID, lFromID, lToID)
        ' The basic charge is a fixed 5.00 keyed on the customer alone.
        db.AddRate("BC", {lCustomerID}, #1/1/2024#, 5D, 0D)
        Dim engPricing As Pricing.Consignment = db.LoadVariant("RETAILPricing", "RETAIL_Pricing.Consignment", db.chlHandler)

        ' The 67.00 freight plus the basic charge line of 5.00, taxed; the fuel levy line stays at 0.00 (the customer has no levy rate).
        Dim typConsignment = db.Consignment(lCustomerID, lZoneID, 100D, 0.2D, lFromID, lToID)
        Assert.True(CType(engPricing, Pricing.IConsignmentPricingInterface).Calculate(typConsignment))
        ' Extra charge lines in order, code and total: the basic charge, then the fuel levy.
        Assert.Equal({"BC 5", "FL 0"}, typConsignment.ExtraChargeLines.Select(Function(ln) ln._ChargeCode & " " & CDec(ln.Total)))
        ' (67.00 + 5.00) x 1.10 = 79.20.
        Assert.Equal(79.2D, typConsignment.Total)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub LineHaulVariantChargesTheGreaterOfDeadAndCubicWeight()
        Dim db As New EngineDb
        Dim lCustomerID, lZoneID, lFromID, lToID As Long
        TransportRates(db, lCustomerID, lZoneID, lFromID, lToID)
        Dim engPricing As Pricing.Consignment = db.LoadVariant("DalneLix", "DalneLix.Consignment", db.chlHandler)

        ' Dead weight: 100 kg in the 0-500 break, 5.00 + 100 x 0.40.
        Dim typDead = db.Consignment(lCustomerID, lZoneID, 100D, 0.2D)
        Assert.True(engPricing.Calculate(typDead))
        Assert.Equal(45D, typDead.SubTotal)
        ' 45.00 plus 10% tax.
        Assert.Equal(49.5D, typDead.Total)
        ' Cubic weight: 0.6 m3 x 250 = 150 kg is charged, 5.00 + 150 x 0.40.
        Dim typCubic = db.Consignment(lCustomerID, lZoneID, 100D, 0.6D)
        Assert.True(engPricing.Calculate(typCubic))
        Assert.Equal(65D, typCubic.SubTotal)
        ' ChargeWeight is the cubic weight, compared as a Double.
        Assert.Equal(150.0, typCubic.ChargeWeight)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub LineHaulVariantRaisesTheConsignmentToTheCustomersMinimumInvoiceValue()
        Dim db As New EngineDb
        Dim lCustomerID, lZoneID, lFromID, lToID As Long
        TransportRates(db, lCustomerID, lZoneID, lFromID, lToID)
        ' The minimum invoice value is a fixed 60.00 keyed on the customer.
        db.AddRate("MIN", {lCustomerID}, #1/1/2024#, 60D, 0D)
        Dim engPricing As Pricing.Consignment = db.LoadVariant("DalneLix", "DalneLix.Consignment", db.chlHandler)

        ' 25 kg: 5.00 + 25 x 0.40 = 15.00 is raised to the FR minimum 30.00, then to the minimum invoice value 60.00.
        Dim typSmall = db.Consignment(lCustomerID, lZoneID, 25D, 0D)
        Assert.True(engPricing.Calculate(typSmall))
        Assert.Equal(60D, typSmall.SubTotal)
        ' 60.00 plus 10% tax.
        Assert.Equal(66D, typSmall.Total)
        ' 200 kg: 5.00 + 200 x 0.40 = 85.00 is above the minimum and stays.
        Dim typLarge = db.Consignment(lCustomerID, lZoneID, 200D, 0D)
        Assert.True(engPricing.Calculate(typLarge))
        ' 5.00 + 200 x 0.40 = 85.00.
        Assert.Equal(85D, typLarge.SubTotal)
        db.AssertNoErrors()
    End Sub

    <Theory>
    <InlineData("DalneLix", "DalneLix.Consignment")>
    <InlineData("RETAILPricing", "RETAIL_Pricing.Consignment")>
    Public Sub VariantCostsEachForwardingLegOnItsOwnAreasCubicWeight(ByVal sAssembly As String, ByVal sClass As String)
        Dim db As New EngineDb
        Dim lCustomerID, lZoneID, lFromID, lToID As Long
        TransportRates(db, lCustomerID, lZoneID, lFromID, lToID)
        ' Only the sender's area converts forwarded cubic: 0.6 m3 x 250 = 150 kg there, none at the receiver's.
        db.AddRate("OCUB", {lCustomerID, lFromID}, #1/1/2024#, 250D, 0D)
        ' Two subcontractors with no creditor, one per forwarding leg.
        Dim lPreforwarderID = db.Exec("INSERT INTO TMS_Subcontractor (CreditorID) VALUES (0)")
        Dim lOnforwarderID = db.Exec("INSERT INTO TMS_Subcontractor (CreditorID) VALUES (0)")
        ' Slots are subcontractor, 0, 0, area and the KG unit: the onforwarder costs 1.00 a kg in
        ' the receiver's area.
        db.AddRate("ONF_COST", {lOnforwarderID, 0, 0, lToID, db.ParamID("UNIT_OF_MEASURE", "KG")}, #1/1/2024#, 0D, 0D, {0D, 999999D, 0D, 1D})
        ' The preforwarder costs 2.00 a kg in the sender's area.
        db.AddRate("ONF_COST", {lPreforwarderID, 0, 0, lFromID, db.ParamID("UNIT_OF_MEASURE", "KG")}, #1/1/2024#, 0D, 0D, {0D, 999999D, 0D, 2D})
        Dim engPricing As Pricing.Consignment = db.LoadVariant(sAssembly, sClass, db.chlHandler)

        Dim typConsignment = db.Consignment(lCustomerID, lZoneID, 100D, 0.6D, lFromID, lToID)
        ' The forwarders are set on the loaded consignment in memory only.
        typConsignment.Forwarding_PreforwarderID = lPreforwarderID
        typConsignment.Forwarding_OnforwarderID = lOnforwarderID
        Assert.True(engPricing.Calculate(typConsignment))
        ' Onforwarding on the 100 kg actual weight at 1.00, preforwarding on the sender's 150 kg at 2.00.
        Assert.Equal({100D, 300D}, {typConsignment.ConsignmentCosts.OnforwardCost, typConsignment.ConsignmentCosts.PreForwardCost})
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub RetailInventoryVariantTakesTheCatalogueVolumePriceWhenItIsLower()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lProductID = db.Product("P1")
        Dim lUOMID = db.ParamID("UNIT_OF_MEASURE", "EA")
        ' The customer's own price: 10.00 per unit for any quantity.
        db.AddRate("CPV", {lCustomerID, lProductID, lUOMID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 0D, 10D})
        ' Customer slot 0 makes this a catalogue price for everyone: 11.00 below 10 units, 9.50
        ' from 10.
        db.AddRate("CPPV", {0, lProductID, lUOMID}, #1/1/2024#, 0D, 0D, {0D, 10D, 0D, 11D}, {10D, 999999D, 0D, 9.5D})
        ' The inventory variant takes the connection variables, not the handler.
        Dim engPricing As Pricing.Inventory_Pricing = db.LoadVariant("RETAILPricing", "RETAIL_Pricing.Inventory_Pricing", db.typConnection)
        Dim fnPrice = Function(decQty As Decimal) engPricing.GetPrice(New Pricing.IMS_PricingDetail With {.CustomerID = lCustomerID, .ProductID = lProductID, .UnitOfMeasureID = lUOMID, .PricingDate = #6/1/2025#, .Qty = decQty})

        ' 5 at the customer's 10.00 (50) beats the catalogue's 11.00 (55); 12 at the catalogue's 9.50 (114) beats 120.
        Dim typFive = fnPrice(5D)
        Assert.Equal(10D, typFive.UnitPrice)
        Assert.Equal(50D, typFive.TotalAmount)
        Dim typTwelve = fnPrice(12D)
        Assert.Equal(9.5D, typTwelve.UnitPrice)
        Assert.Equal(114D, typTwelve.TotalAmount)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub RetailInventoryVariantTakesTheCatalogueVolumePriceOverTheCustomersPriceLevel()
        Dim db As New EngineDb
        Dim lProductID = db.Product("D")
        Dim lUOMID = db.ParamID("UNIT_OF_MEASURE", "EA")
        Dim lListID = db.Exec("INSERT INTO PriceLevel (Code, Description, DiscountLevel, UserID, LastUpdated) VALUES ('LIST', 'List price', 0, 1, '2024-01-01')")
        Dim lTradeID = db.Exec("INSERT INTO PriceLevel (Code, Description, DiscountLevel, UserID, LastUpdated) VALUES ('TRADE', 'Trade price', 1, 1, '2024-01-01')")
        Dim lCodeID = db.Exec("INSERT INTO Param (Param, Code, Description, NumField1) VALUES ('DEBTOR_PRICING_CODE', 'TRADE', 'Trade customers', " & lTradeID & ")")
        Dim lCustomerID = db.Exec("INSERT INTO Debtor (DebtorNo, DebtorName, PricingCodeID) VALUES ('C1', 'Customer one', " & lCodeID & ")")
        ' Each pair is a level and its price: list 12.00, trade 10.80.
        For Each oRow In {({lListID, 12D}), ({lTradeID, 10.8D})}
            db.Exec("INSERT INTO ProductPriceLevel (ProductID, UOMID, EffectiveDate, PriceLevelID, Price) VALUES (" & lProductID & ", " & lUOMID & ", '2024-01-01', " & oRow(0) & ", " & oRow(1) & ")")
        Next
        ' The catalogue price is 9.00 for any quantity.
        db.AddRate("CPPV", {0, lProductID, lUOMID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 0D, 9D})
        Dim engPricing As Pricing.Inventory_Pricing = db.LoadVariant("RETAILPricing", "RETAIL_Pricing.Inventory_Pricing", db.typConnection)

        ' 4 at the catalogue's 9.00 (36.00) beats 4 at the trade level's 10.80 (43.20).
        Dim typResult = engPricing.GetPrice(New Pricing.IMS_PricingDetail With {.CustomerID = lCustomerID, .ProductID = lProductID, .UnitOfMeasureID = lUOMID, .PricingDate = #6/1/2025#, .Qty = 4D})
        Assert.Equal(9D, typResult.UnitPrice)
        Assert.Equal(36D, typResult.TotalAmount)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub SubcontractorCostIsTheItemRateRaisedToTheContractorMinimum()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lCreditorID = db.Exec("INSERT INTO Creditor (Code, Name) VALUES ('T1', 'Trucks')")
        ' The subcontractor's cost calculation method is PROPORTION.
        Dim lSubcontractorID = db.Exec("INSERT INTO TMS_Subcontractor (CreditorID, CostCalculationMethodPID) VALUES (" & lCreditorID & ", " & db.ParamID("SUBCON_COST_CALC_METHOD", "PROPORTION") & ")")
        ' 4.00 fixed plus 0.25 per item.
        db.AddRate("CON_COST", {lSubcontractorID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 4D, 0.25D})
        ' The contractor minimum is a fixed 10.00.
        db.AddRate("CON_MINIMUM", {lSubcontractorID}, #1/1/2024#, 10D, 0D)
        ' Each call adds a new consignment, numbered by its item count, with one 100 kg line.
        Dim fnCost = Function(iItems As Integer)
                         Dim lID = db.Exec("INSERT INTO TMS_Consignment (Consignment_Number, Consignment_Date, DateEntered, DeliveryDate, DebtorID, SubcontractorID) VALUES ('CN" & iItems & "', '2025-06-01', '2025-06-01', '2025-06-02', " & lCustomerID & ", " & lSubcontractorID & ")")
                         db.Exec("INSERT INTO TMS_ConsignmentLine (ConsignmentID, LineNumber, Items, Weight) VALUES (" & lID & ", 1, " & iItems & ", 100)")
                         ' The consignment is set on the costing object before its lines are
                         ' attached.
                         Dim clsCosting As New Pricing.clsTransportMainCosting(db.typConnection) With {.Consignment = clsConsignment.GetConsignment(lID, db.typConnection, False)}
                         clsCosting.Consignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(lID, db.typConnection, clsConsignmentLine.EnumConsignmentLineTable.TMS_ConsignmentLine, False)
                         Assert.True(clsCosting.Calculate())
                         ' The cost the object reports must equal the SubContractorCost saved for
                         ' the consignment.
                         Assert.Equal(clsCosting.CarrierCost, CDec(db.dbcConnector.GetDataTable("SELECT SubContractorCost FROM TMS_ConsignmentCost WHERE ConsignmentID = " & lID).Rows(0)(0)))
                         Return clsCosting.CarrierCost
                     End Function

        ' 4.00 + 40 items x 0.25 = 14.00; 4.00 + 2 x 0.25 = 4.50 is raised to the minimum of 10.00.
        Assert.Equal(14D, fnCost(40))
        Assert.Equal(10D, fnCost(2))
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub CheapestOfSeveralCarriersIsChosenByEachCarriersCost()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        ' The user costs consignments by the cheapest carrier, compares them by their CON_COST rates and lets the cheapest be chosen.
        db.Preference("COSTING", "MAIN_CONSIGNMENT_COSTING", db.ParamID("PRICING_CODE", "CON_CHEAPEST"))
        db.Preference("COSTING", "CON_CHEAPEST_CARRIER_COST", db.ParamID("PRICING_CODE", "CON_COST"))
        db.Preference("COSTING", "CON_AUTOSELECT_SUBCONTRACTOR", clsYesNoVar.Yes(db.typConnection))
        Dim lProportionID = db.ParamID("SUBCON_COST_CALC_METHOD", "PROPORTION")
        ' The inner Exec inserts the creditor first; its ID goes into the subcontractor row.
        Dim lKestrelID = db.Exec("INSERT INTO TMS_Subcontractor (CreditorID, CostCalculationMethodPID) VALUES (" & db.Exec("INSERT INTO Creditor (Code, Name) VALUES ('KESTREL', 'Kestrel')") & ", " & lProportionID & ")")
        Dim lOspreyID = db.Exec("INSERT INTO TMS_Subcontractor (CreditorID, CostCalculationMethodPID) VALUES (" & db.Exec("INSERT INTO Creditor (Code, Name) VALUES ('OSPREY', 'Osprey')") & ", " & lProportionID & ")")
        db.AddRate("CON_COST", {lKestrelID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 4D, 0.25D})
        ' Osprey has a minimum of 12.00 and 2.00 + 0.20 per item.
        db.AddRate("CON_COST", {lOspreyID}, #1/1/2024#, 0D, 12D, {0D, 999999D, 2D, 0.2D})
        Dim fnCheapest = Function(iItems As Integer)
                             Dim lID = db.Exec("INSERT INTO TMS_Consignment (Consignment_Number, Consignment_Date, DateEntered, DeliveryDate, DebtorID) VALUES ('CN" & iItems & "', '2025-06-01', '2025-06-01', '2025-06-02', " & lCustomerID & ")")
                             db.Exec("INSERT INTO TMS_ConsignmentLine (ConsignmentID, LineNumber, Items, Weight) VALUES (" & lID & ", 1, " & iItems & ", 100)")
                             Dim clsCosting As New Pricing.clsTransportMainCosting(db.typConnection) With {.Consignment = clsConsignment.GetConsignment(lID, db.typConnection, False)}
                             clsCosting.Consignment.ConsignmentLines = clsConsignmentLine.GetConsignmentLines(lID, db.typConnection, clsConsignmentLine.EnumConsignmentLineTable.TMS_ConsignmentLine, False)
                             Assert.True(clsCosting.Calculate())
                             ' ReturnObject holds one cost detail per candidate carrier, Kestrel
                             ' first.
                             Dim lstMatches As List(Of Pricing.clsTransportCostingCommon.clsContractorCostDetail) = clsCosting.ReturnObject
                             ' The result is each candidate's total cost, then the chosen
                             ' subcontractor and the carrier cost.
                             Return lstMatches.Select(Function(m) m.Consignment.ConsignmentCosts.TotalCost).Concat({clsCosting.Consignment.SubcontractorID, clsCosting.CarrierCost})
                         End Function

        ' 20 items: Kestrel 4.00 + 5.00 = 9.00 against Osprey's minimum 12.00; 80 items: Kestrel 24.00 against Osprey 2.00 + 16.00 = 18.00.
        Assert.Equal({9D, 12D, lKestrelID, 9D}, fnCheapest(20))
        Assert.Equal({24D, 18D, lOspreyID, 18D}, fnCheapest(80))
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub ManifestPickupDeliveryCostUsesTheGreaterOfWeightAndLoadingMetresAndTheMinimum()
        Dim db As New EngineDb
        Dim lRouteID = db.Exec("INSERT INTO RouteHeader (Code, Description) VALUES ('R1', 'Route one')")
        ' Slot 1 is 0 and slot 2 the route; minimum 50.00 at 0.10 per unit.
        db.AddRate("PUD_COST", {0, lRouteID}, #1/1/2024#, 0D, 50D, {0D, 999999D, 0D, 0.1D})
        Dim fnCost = Function(decWeight As Decimal, decCubic As Decimal)
                         ' The manifest exists only in memory; its totals are set directly.
                         Dim typManifest As New cls_TMS_Manifest With {.ID = 1, .DateEntered = #6/1/2025#, .RouteCodeID = lRouteID, ._TotalWeight = decWeight, ._TotalCubic = decCubic}
                         Assert.True(New Pricing.Transport_Costing(db.typConnection).GetCost(typManifest))
                         ' Exactly one extra cost is expected, the pickup and delivery cost.
                         Return Assert.Single(typManifest.ManifestExtraCosts)
                     End Function

        ' 800 kg against 0.5 m3 x 1000 = 500: 800 x 0.10 = 80.00.
        Dim typHeavy = fnCost(800D, 0.5D)
        ' The quantity is the greater of 800 kg and 500.
        Assert.Equal(800D, CDec(typHeavy.Quantity))
        Assert.Equal(80D, CDec(typHeavy.Total))
        ' 0.2 m3 gives 200 against 100 kg: 200 x 0.10 = 20.00, raised to the minimum of 50.00.
        Dim typLight = fnCost(100D, 0.2D)
        Assert.Equal(200D, CDec(typLight.Quantity))
        Assert.Equal(50D, CDec(typLight.Total))
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub ManifestLineHaulCostIsTheRoutesDistanceAtTheVehicleRateRaisedToTheMinimum()
        Dim db As New EngineDb
        ' The route is 160 km long.
        Dim lRouteID = db.Exec("INSERT INTO RouteHeader (Code, Description, TotalKm) VALUES ('R1', 'Route one', 160)")
        Dim lVehicleID = db.Exec("INSERT INTO TMS_VehicleType (Code, Description) VALUES ('SEMI', 'Semi trailer')")
        ' 2.10 per km with a minimum of 400.00, keyed on the vehicle type.
        db.AddRate("LH_COST", {lVehicleID}, #1/1/2024#, 2.1D, 400D)
        ' Depot 1 to depot 2 over 160 km: 160 x 2.10 = 336.00 is raised to the minimum of 400.00.
        Dim typManifest As New cls_TMS_Manifest With {.ID = 1, .DateEntered = #6/1/2025#, .RouteCodeID = lRouteID, .VehicleTypeID = lVehicleID, .FromDepotID = 1, .ToDepotID = 2}
        Assert.True(New Pricing.Transport_Costing(db.typConnection).GetCost(typManifest))
        Dim typCost = Assert.Single(typManifest.ManifestExtraCosts)
        ' The one extra cost is LH_COST at the minimum.
        Assert.Equal("LH_COST 400", typCost._ChargeCode & " " & CDec(typCost.Total))
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub ManifestShippingCostCarriesTheCarriersFuelSurcharge()
        Dim db As New EngineDb
        ' IsShipping 1 marks the route as a sea crossing.
        Dim lRouteID = db.Exec("INSERT INTO RouteHeader (Code, Description, IsShipping) VALUES ('BASS', 'Bass Strait', 1)")
        Dim lCarrierID = db.Exec("INSERT INTO Creditor (Code, Name) VALUES ('SHIPCO', 'Ship Co')")
        ' A flat 500.00 for this carrier and route.
        db.AddRate("SHIP_COST", {lCarrierID, lRouteID}, #1/1/2024#, 500D, 0D)
        ' The carrier's fuel surcharge percentage: 10.
        db.AddRate("FL_COST", {lCarrierID}, #1/1/2024#, 10D, 0D)
        ' The carrier's flat rate for the crossing, and its fuel surcharge of 10% on the shipping cost.
        Dim typManifest As New cls_TMS_Manifest With {.DateEntered = #6/1/2025#, .RouteCodeID = lRouteID, .CarrierID = lCarrierID, .FromDepotID = 1, .ToDepotID = 1}
        Assert.True(New Pricing.Transport_Costing(db.typConnection).GetCost(typManifest))
        ' Shipping first, then fuel at 10% of 500 = 50; "0.##" drops the decimals.
        Assert.Equal({"SHIP_COST 500", "FL_COST 50"}, typManifest.ManifestExtraCosts.Select(Function(ec) ec._ChargeCode & " " & CDec(ec.Total).ToString("0.##")))
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub CustomerPriceListIsLaidOutAndPreviewed()
        Dim db As New EngineDb
        Dim lProductID = db.Product("P1")
        Dim lOtherID = db.Product("P2")
        Dim lListID = db.Exec("INSERT INTO PriceLevel (Code, Description, DiscountLevel, UserID, LastUpdated) VALUES ('LIST', 'List price', 0, 1, '2024-01-01')")
        Dim lTradeID = db.Exec("INSERT INTO PriceLevel (Code, Description, DiscountLevel, UserID, LastUpdated) VALUES ('TRADE', 'Trade price', 1, 1, '2024-01-01')")
        Dim lCodeID = db.Exec("INSERT INTO Param (Param, Code, Description, NumField1) VALUES ('DEBTOR_PRICING_CODE', 'TRADE', 'Trade customers', " & lTradeID & ")")
        Dim lCustomerID = db.Exec("INSERT INTO Debtor (DebtorNo, DebtorName, PricingCodeID) VALUES ('C1', 'Customer one', " & lCodeID & ")")
        ' Adds a price row in EA for a product, date, level and price text.
        Dim actPrice = Sub(lProduct As Long, sDate As String, lLevel As Long, sPrice As String) db.Exec("INSERT INTO ProductPriceLevel (ProductID, UOMID, EffectiveDate, PriceLevelID, Price) VALUES (" &
                                                                                                       lProduct & ", " & db.ParamID("UNIT_OF_MEASURE", "EA") & ", '" & sDate & "', " & lLevel & ", " & sPrice & ")")
        ' The customer's level: P1 40 from 2024 and 45 from July 2025, P2 12.50; P1 and a third product at the list level.
        actPrice(lProductID, "2024-01-01", lTradeID, "40")
        actPrice(lProductID, "2025-07-01", lTradeID, "45")
        actPrice(lOtherID, "2024-01-01", lTradeID, "12.5")
        actPrice(lProductID, "2024-01-01", lListID, "50")
        ' The third product has a list price only, so it is not on the customer's list.
        actPrice(db.Product("P3"), "2024-01-01", lListID, "60")
        ' The main window is the owner the previews draw for; Using disposes it after the test.
        Using frmMainWindow As New Pricing.frmMain(db.chlHandler, New CommonLibrary.CommonFunctions, db.typConnection.prmParameters)
            db.chlHandler.ApplicationObject = frmMainWindow
            ' The preview is modal: its page count and first page as drawn are read, and it is closed, from inside its own message loop.
            Dim bmpPages As New List(Of Bitmap)
            ' The first preview's page goes to bmpPages(0); fnPages gives its page count text.
            Dim fnPages = ServicesTests.OnPreview(bmpPages)
            Assert.True(New Pricing.CustomerPricingPrinting(db.typConnection).PrintPriceList(lCustomerID, #6/1/2025#, #6/1/2025#, #6/30/2025#, True, True, True, 0))
            ' One page: only the customer's two products are listed.
            Assert.Equal("1 page(s)", fnPages())
            ' The same report drawn from the lines expected by hand: the customer's prices in force on 1 June 2025.
            Dim dtExpected As New DataTable
            For Each sColumn In {"PRODUCT_CODE", "PRODUCT_DESC", "UOM"}
                dtExpected.Columns.Add(sColumn)
            Next
            dtExpected.Columns.Add("PRICE", GetType(Decimal))
            ' P1 at 40.00: the later 45.00 starts after the list's date and the list level's 50.00
            ' is not the customer's.
            dtExpected.Rows.Add("P1", "Product P1", "EA", 40D)
            dtExpected.Rows.Add("P2", "Product P2", "EA", 12.5D)
            Dim dsExpected As New DataSet
            dsExpected.Tables.Add(dtExpected)
            ' The same stored report layout the price list prints with.
            Dim sReport = CStr(db.dbcConnector.GetDataTable("SELECT ReportXML FROM PrintReport WHERE ReportName = 'PRICING_CUSTOMER_RATES'").Rows(0)(0))
            ' The second preview's page goes to bmpPages(1).
            ServicesTests.OnPreview(bmpPages)
            Call New Print_Preview.PrintPreview(False).PrintPreview(sReport, dsExpected, frmMainWindow, New Hashtable, Nothing)
            ' Below the header (10 mm margin and 32 mm), four lines of 6 mm at the preview's 96 dpi: the same, pixel for pixel.
            Dim fnLines = Function(bmpPage As Bitmap) String.Concat(From iY In Enumerable.Range(CInt(42 / 25.4 * 96), CInt(24 / 25.4 * 96)) From iX In Enumerable.Range(0, bmpPage.Width)
                                                                    Select If(bmpPage.GetPixel(iX, iY).GetBrightness < 0.5, "#", "."))
            ' The drawn page must have ink, so two blank strips cannot count as equal.
            Assert.Contains("#", fnLines(bmpPages(1)))
            Assert.True(fnLines(bmpPages(0)) = fnLines(bmpPages(1)), "The list's lines differ from P1 40.00 and P2 12.50.")
        End Using
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub SalesOrderLinesGetTheDeliveryAndRebateCostsOfTheConfiguredCodes()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lProductID = db.Product("P1")
        Dim lOtherID = db.Product("P2")
        ' Delivery cost of 1.25 a unit for this customer and P1 only.
        db.AddRate("SO_DELIVERY_COST", {lCustomerID, lProductID}, #1/1/2024#, 1.25D, 0D)
        ' Rebate cost of 0.50 a unit for the same pair.
        db.AddRate("SO_REBATE_COST", {lCustomerID, lProductID}, #1/1/2024#, 0.5D, 0D)
        Dim typOrder As New cls_SalesOrder With {.CustomerID = lCustomerID, .OrderDate = #6/1/2025#, .DeliveryDate = #6/2/2025#}
        typOrder.SalesOrderLines = New List(Of cls_SalesOrderLine) From {New cls_SalesOrderLine With {.ProductID = lProductID, .Qty = 3}, New cls_SalesOrderLine With {.ProductID = lOtherID, .Qty = 3}}

        Call New Pricing.Inventory_Costing(db.typConnection).ApplyLineCosts(db.typConnection, typOrder)
        Assert.Equal(1.25D, typOrder.SalesOrderLines(0).DeliveryUnitCost)
        Assert.Equal(0.5D, typOrder.SalesOrderLines(0).RebateUnitCost)
        ' P2 has no rate, so its delivery cost is 0.
        Assert.Equal(0D, typOrder.SalesOrderLines(1).DeliveryUnitCost)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub MicroLabTestCostFallsBackToTheLabsRateForAnyProduct()
        Dim db As New EngineDb
        Dim lLabID = db.Exec("INSERT INTO Creditor (Code, Name) VALUES ('L1', 'Lab one')")
        Dim lProductID = db.Product("P1")
        Dim lOtherID = db.Product("P2")
        ' The test ID is a plain number; no row names it.
        Const lTestID As Long = 7
        ' The lab's own rate for P1 and test 7: 25.00.
        db.AddRate("LAB_COST", {lLabID, lProductID, lTestID}, #1/1/2024#, 25D, 0D)
        ' Product slot 0 is the lab's rate for test 7 on any product: 30.00.
        db.AddRate("LAB_COST", {lLabID, 0, lTestID}, #1/1/2024#, 30D, 0D)
        Dim engPricing As New Pricing.MicroLabTestPricing(db.typConnection)

        Dim typOwn = engPricing.GetPrice(lLabID, lProductID, lTestID, #6/1/2025#)
        Assert.True(typOwn.TestCostFound)
        Assert.Equal(25D, typOwn.TestCost)
        Assert.Equal(30D, engPricing.GetPrice(lLabID, lOtherID, lTestID, #6/1/2025#).TestCost)
        ' Test 8 has no rate at all.
        Assert.False(engPricing.GetPrice(lLabID, lProductID, lTestID + 1, #6/1/2025#).TestCostFound)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub SupplierCostIsTheProductsRateElseTheProductGroupsRate()
        Dim db As New EngineDb
        Dim lSupplierID = db.Exec("INSERT INTO Creditor (Code, Name) VALUES ('S1', 'Supplier one')")
        Dim lProductID = db.Product("P1")
        Dim lOtherID = db.Product("P2")
        Dim lGroupID = db.Exec("INSERT INTO Param (Param, Code, Description) VALUES ('PRODUCT_GROUP', 'G1', 'Group one')")
        Dim lEachID = db.ParamID("UNIT_OF_MEASURE", "EA")
        ' The supplier's own rate for P1 in EA: 2.50 a unit.
        db.AddRate("SPP", {lSupplierID, lProductID, lEachID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 0D, 2.5D})
        ' The product group's rate: 3.00 a unit.
        db.AddRate("SPGP", {lSupplierID, lGroupID, lEachID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 0D, 3D})
        Dim engPricing As New Pricing.SupplierProductPricing(db.typConnection)

        ' The search gives supplier, product, group, unit, quantity and date.
        Dim typOwn = engPricing.GetPrice(New Pricing.cls_PurchasePriceSearch(lSupplierID, lProductID, lGroupID, lEachID, 4D, #6/1/2025#))
        Assert.True(typOwn.UnitCostFound)
        Assert.Equal(2.5D, typOwn.UnitCost)
        ' 4 x 2.50 = 10.00.
        Assert.Equal(10D, typOwn.TotalCost)
        ' P2 has no rate of its own, so its group's 3.00 applies.
        Assert.Equal(3D, engPricing.GetPrice(New Pricing.cls_PurchasePriceSearch(lSupplierID, lOtherID, lGroupID, lEachID, 2D, #6/1/2025#)).UnitCost)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub RoundingMovesTheLastDigitsToTheNearestValueInTheirDirection()
        Dim db As New EngineDb
        ' ROUND_DIGITS is 1: the last digit of the amount is looked up (one rule per digit, as frmRounding keeps them).
        For Each oRow In {({3, "UP", 5}), ({7, "DOWN", 5}), ({8, "UP", 0})}
            db.Exec("INSERT INTO Rounding (Digit, DirectionID, NearestValue) VALUES (" & oRow(0) & ", " & db.ParamID("ROUNDING_DIRECTION", oRow(1)) & ", " & oRow(2) & ")")
        Next
        Dim clsRound As New Pricing.clsRounding(db.typConnection)
        ' Digit 3 goes up to 5: 12.43 becomes 12.45.
        Assert.Equal(12.45D, clsRound.Rounding(12.43D))
        ' Digit 7 goes down to 5: 12.47 becomes 12.45.
        Assert.Equal(12.45D, clsRound.Rounding(12.47D))
        ' Digit 8 goes up to 0, which carries into the tenths: 12.48 becomes 12.50.
        Assert.Equal(12.5D, clsRound.Rounding(12.48D))
        ' Digit 1 has no rule, so the amount stays.
        Assert.Equal(12.41D, clsRound.Rounding(12.41D))
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub CustomerPricingIsCopiedToAnotherCustomerAndDeleted()
        Dim db As New EngineDb
        Dim lFromID = db.Customer()
        Dim lToID = db.Exec("INSERT INTO Debtor (DebtorNo, DebtorName) VALUES ('C2', 'Customer two')")
        Dim lProductID = db.Product("P1")
        Dim lUOMID = db.ParamID("UNIT_OF_MEASURE", "EA")
        Dim lCodeID = db.ParamID("PRICING_CODE", "CUST_PRICE")
        db.AddRate("CUST_PRICE", {lFromID, lProductID, lUOMID}, #1/1/2024#, 0D, 0D, {0D, 10D, 12D, 0D}, {10D, 999999D, 10D, 0D})
        Dim clsCopy As New Pricing.clsCopyCustomerPricing(db.typConnection)

        ' The rate is copied to the second customer under a new, later effective date, with notes
        ' "Copied".
        Assert.True(clsCopy.CopyPricingToCustomer(lCodeID, lFromID, lToID, #1/1/2024#, True, #7/1/2025#, Nothing, Nothing, "Copied", True))
        ' Each effective date of the second customer's headers, with its notes and its break
        ' count.
        Dim dtbCopy = db.dbcConnector.GetDataTable("SELECT PED.EffectiveDate, PED.Notes, (SELECT COUNT(*) FROM PricingQuantityBreak Q WHERE Q.PricingEffectiveDateID = PED.ID) AS Breaks FROM PricingHeader PH INNER JOIN PricingEffectiveDate PED ON PED.PricingHeaderID = PH.ID WHERE PH.PricingTableID_1 = " & lToID)
        Assert.Equal(1, dtbCopy.Rows.Count)
        ' The copy takes the new effective date.
        Assert.Equal(#7/1/2025#, CDate(dtbCopy.Rows(0)("EffectiveDate")))
        ' Both quantity breaks are copied.
        Assert.Equal(2, CInt(dtbCopy.Rows(0)("Breaks")))
        Dim engPricing As New Pricing.Inventory_Pricing(db.typConnection)
        ' 12 units after the new date take the copied 10.00 break.
        Assert.Equal(10D, engPricing.GetPrice(New Pricing.IMS_PricingDetail With {.CustomerID = lToID, .ProductID = lProductID, .UnitOfMeasureID = lUOMID, .PricingDate = #8/1/2025#, .Qty = 12}).UnitPrice)

        ' The same rates copied again to a third customer, keeping their own date: the copy is made from them as stored.
        Dim lThirdID = db.Exec("INSERT INTO Debtor (DebtorNo, DebtorName) VALUES ('C3', 'Customer three')")
        ' With no new date the copy keeps the source's own effective date.
        Assert.True(clsCopy.CopyPricingToCustomer(lCodeID, lFromID, lThirdID, #1/1/2024#, True, Nothing, Nothing, Nothing, "Copied", True))
        ' A date before the second customer's new date still finds the third customer's copy.
        Assert.Equal(10D, engPricing.GetPrice(New Pricing.IMS_PricingDetail With {.CustomerID = lThirdID, .ProductID = lProductID, .UnitOfMeasureID = lUOMID, .PricingDate = #3/1/2025#, .Qty = 12}).UnitPrice)
        ' A customer without rates has nothing to copy: the customer it is copied to keeps its one rate.
        Dim lEmptyID = db.Exec("INSERT INTO Debtor (DebtorNo, DebtorName) VALUES ('C4', 'Customer four')")
        Assert.True(clsCopy.CopyPricingToCustomer(lCodeID, lEmptyID, lThirdID, #1/1/2024#, True, #7/1/2025#, Nothing, Nothing, "Copied", True))
        ' The third customer still has its one header.
        Assert.Equal(1, CInt(db.dbcConnector.GetDataTable("SELECT COUNT(*) FROM PricingHeader WHERE PricingTableID_1 = " & lThirdID).Rows(0)(0)))
        ' A fractional amount copied where the decimal separator is a comma.
        db.Exec("UPDATE PricingQuantityBreak SET FixedValue = 9.5 WHERE FixedValue = 10")
        ' The copy runs under a decimal comma.
        EngineDb.UnderDecimalComma(Sub() Assert.True(clsCopy.CopyPricingToCustomer(lCodeID, lFromID, lEmptyID, #1/1/2024#, True, Nothing, Nothing, Nothing, "Copied", True)))
        ' The fraction survives the copy: 9.50.
        Assert.Equal(9.5D, engPricing.GetPrice(New Pricing.IMS_PricingDetail With {.CustomerID = lEmptyID, .ProductID = lProductID, .UnitOfMeasureID = lUOMID, .PricingDate = #3/1/2025#, .Qty = 12}).UnitPrice)

        ' Only the second customer's rates under this code are deleted.
        Assert.True(clsCopy.DeletePricingForCustomer(lToID, lCodeID))
        Assert.Equal(0, CInt(db.dbcConnector.GetDataTable("SELECT COUNT(*) FROM PricingHeader WHERE PricingTableID_1 = " & lToID).Rows(0)(0)))
        ' The source keeps its one header.
        Assert.Equal(1, CInt(db.dbcConnector.GetDataTable("SELECT COUNT(*) FROM PricingHeader WHERE PricingTableID_1 = " & lFromID).Rows(0)(0)))
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub CustomerPricingIsCopiedWhereTheCustomerIsNotTheCodesFirstTable()
        Dim db As New EngineDb
        Dim lFromID = db.Customer()
        Dim lToID = db.Exec("INSERT INTO Debtor (DebtorNo, DebtorName) VALUES ('C2', 'Customer two')")
        Dim lProductID = db.Product("P1")
        ' A new code whose slot 1 is PRODUCT and slot 2 CUSTOMER, with TextField3 '5' and
        ' FlagField1 1.
        Dim lCodeID = db.Exec("INSERT INTO Param (Param, Code, Description, TextField3, FlagField1, NumField1, NumField2) VALUES ('PRICING_CODE', 'PROD_CUST', 'Product customer price', '5', 1, " &
                              db.ParamID("PRICING_TABLE", "PRODUCT") & ", " & db.ParamID("PRICING_TABLE", "CUSTOMER") & ")")
        ' The rate's slots are the product, then the source customer.
        db.AddRate("PROD_CUST", {lProductID, lFromID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 12D, 0D})

        Assert.True(New Pricing.clsCopyCustomerPricing(db.typConnection).CopyPricingToCustomer(lCodeID, lFromID, lToID, #1/1/2024#, True, Nothing, Nothing, Nothing, "Copied", True))
        ' The copy keeps the product in slot 1 and puts the new customer in slot 2.
        Assert.Equal(1, CInt(db.dbcConnector.GetDataTable("SELECT COUNT(*) FROM PricingHeader WHERE PricingTableID_1 = " & lProductID & " AND PricingTableID_2 = " & lToID).Rows(0)(0)))
        db.AssertNoErrors()
    End Sub

End Class
