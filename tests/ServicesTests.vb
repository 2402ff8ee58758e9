Imports Xunit
Imports DBStructure

''' <summary>The module's other public services, called as a host screen or another module of the ERP calls them.</summary>
Public Class ServicesTests
    Implements IDisposable

    ' Under Mono, the first HtmlEncode (rate cards) in a test's application domain puts System.Web's configuration in
    ' place of App.config's, which the program reads again for every main window: App.config's is put back after each test.
    Private Shared ReadOnly fiConfigSystem As Reflection.FieldInfo = GetType(Configuration.ConfigurationManager).GetFields(Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).First(Function(fi) fi.FieldType.Name = "IInternalConfigSystem")
    ''' <summary>
    ''' Read once, when the class is first used and before any test body runs, so it holds
    ''' App.config's configuration system and not the one the first HtmlEncode puts in place.
    ''' </summary>
    Private Shared ReadOnly oAppConfig As Object = fiConfigSystem.GetValue(Nothing)

    ''' <summary>
    ''' xUnit makes a new instance for each test and disposes it after that test, so this runs after
    ''' every test in the class.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The field is Shared, so Nothing is the target. Putting the saved object back makes the
        ' next main window read App.config again.
        fiConfigSystem.SetValue(Nothing, oAppConfig)
    End Sub

    ''' <summary>A right-click on a grid as Mono makes it (the strip learns its source control), then a click on menu item sItem.</summary>
    Private Shared Sub RightClickMenu(ByVal grdGrid As Control, ByVal sItem As String)
        ' SetSourceControl is non-public. Invoking it gives the strip the grid as its
        ' SourceControl, as a real right-click would, so the item's handler can find the grid it
        ' acts on. Without it the strip has never been opened and has no source.
        GetType(ContextMenuStrip).GetMethod("SetSourceControl", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(grdGrid.ContextMenuStrip, {grdGrid})
        ' Items is looked up by the item's Name, such as "mnuPricing_Edit", not by its displayed
        ' text.
        grdGrid.ContextMenuStrip.Items(sItem).PerformClick()
        ' Lets the messages posted by the click's action run before the caller asserts on the grid
        ' or the database.
        Application.DoEvents()
    End Sub

    ''' <summary>Clicks a menu item whose action asks first, answering Yes.</summary>
    Private Shared Sub RightClickConfirmed(ByVal db As EngineDb, ByVal grdGrid As Control, ByVal sItem As String)
        ' With messages suppressed the question would not show as a box. Turning suppression off
        ' makes the box appear so the handler registered next can answer it. Suppression is turned
        ' back on after the click.
        db.chlHandler.SuppressMessages = False
        ' Registered before the click, because the box is modal and the click does not return
        ' until it closes. The "&" of a mnemonic is dropped before the text is compared.
        RatesSession.OnDialog("MessageBoxForm", Sub(frmBox) RatesSession.AllControls(frmBox).OfType(Of Button).First(Function(btn) btn.Text.Replace("&", "") = "Yes").PerformClick())
        RightClickMenu(grdGrid, sItem)
        db.chlHandler.SuppressMessages = True
    End Sub

    ''' <summary>
    ''' Builds a customer's rate card fixture and returns a print-rates manager for it. Zone one
    ''' gets two general-freight breaks (0 to 500 at 0.5, 500 and over at 0.4, minimum 10). Zone two
    ''' gets one break at 0.7 with minimum 12. A tail-lift extra charge has a fixed 25. The
    ''' customer's ID comes back through lCustomerID. The caller owns the shown host form and
    ''' disposes it through OwnerForm.
    ''' </summary>
    Private Shared Function RateCard(ByVal db As EngineDb, ByRef lCustomerID As Long) As Pricing.clsManagePrintRates
        lCustomerID = db.Customer()
        ' Exec returns the new row's ID, which becomes the criteria value of the rates below.
        Dim lZoneID = db.Exec("INSERT INTO ChargeZone (Code, Description) VALUES ('Z1', 'Zone one')")
        Dim lZone2ID = db.Exec("INSERT INTO ChargeZone (Code, Description) VALUES ('Z2', 'Zone two')")
        ' The arguments after the date are the period's fixed and minimum values, then one array
        ' per break. Each break array holds from, to, a fixed amount and a value per unit, as the
        ' later asserts show.
        db.AddRate("GF", {lCustomerID, lZoneID}, #1/1/2024#, 0D, 10D, {0D, 500D, 0D, 0.5D}, {500D, 999999D, 0D, 0.4D})
        db.AddRate("GF", {lCustomerID, lZone2ID}, #1/1/2024#, 0D, 12D, {0D, 999999D, 0D, 0.7D})
        ' Periods are numbered in the order added: 1 is zone one's, 2 is zone two's and 3 is the
        ' tail lift's. The menu test relies on these IDs.
        db.AddRate("VALUE_ADD", {lCustomerID, db.Exec("INSERT INTO ExtraCharge (Code, Description) VALUES ('TAIL', 'Tail lift')")}, #1/1/2024#, 25D, 0D)
        ' A pricing main window is set as the handler's application object, as a host would set
        ' it, before any card screen is made.
        db.chlHandler.ApplicationObject = New Pricing.frmMain(db.chlHandler, New CommonLibrary.CommonFunctions, db.typConnection.prmParameters)
        Dim frmHost As New Form
        Dim tabRates As New DevExpress.XtraTab.XtraTabControl With {.Dock = DockStyle.Fill}
        frmHost.Controls.Add(tabRates)
        ' The host is shown so that the tab control, and the grids later added to its pages, are
        ' created on a live form.
        frmHost.Show()
        ' The effective date, 1 June 2025, falls inside the periods that start on 1 January 2024.
        ' IncludeAssociatedPricingCode brings in the extra-charge code, which gets its own tab.
        Return New Pricing.clsManagePrintRates(db.typConnection) With {.PricingCodeID = db.ParamID("PRICING_CODE", "GF"), .MainCriteriaID = lCustomerID,
            .MainCriteriaCode = "C1", .MainCriteriaDesc = "Customer one", .EffectiveDate = #6/1/2025#, .TabControl = tabRates, .OwnerForm = frmHost, .IncludeAssociatedPricingCode = True}
    End Function

    <Fact>
    Public Sub RateCardListsTheCustomersRatesExportsAndPrintsThem()
        Dim db As New EngineDb
        Dim lCustomerID As Long
        ' Disposing the manager at the end of the Using block comes after the host form is
        ' disposed inside it.
        Using mgrRates = RateCard(db, lCustomerID)
            ' Returns True once the grids for the main code and each associated code are built on
            ' their tabs.
            Assert.True(mgrRates.GetAllGridsRelatedToPricingCode())
            ' The main code's tab, then one per extra-charge code the customer has rates of.
            Assert.Equal({"General freight", "Value added charges"}, mgrRates.TabControl.TabPages.Cast(Of DevExpress.XtraTab.XtraTabPage).Select(Function(tp) tp.Text))
            ' The export shows each break with its dates in the user's date format (the end date is the last day).
            Dim sFile = IO.Path.GetTempFileName()
            ' The CSV is written over the empty temp file that GetTempFileName creates.
            Assert.True(mgrRates.ExportToCSV(sFile))
            Dim sLines = IO.File.ReadAllLines(sFile)
            ' Three break rows, two for zone one and one for zone two, make four lines with the
            ' line that comes before them.
            Assert.Equal(4, sLines.Length)
            ' The zone-one break from 500: minimum 10, fixed 0, 0.4 a unit, up to 999999, then its
            ' effective and end dates.
            Assert.Equal("""Z1"",""Zone one"",10,0,0.4,999999,500,""01/01/2024"",""31/12/2099"",""30/12/2099"",0,""Infinite""", sLines(2))
            Assert.True(mgrRates.DoesDebtorHaveRates())
            ' A manager with only a code, a criteria ID and a date is enough for this check. The
            ' next customer ID has no rates, so it returns False.
            Assert.False(New Pricing.clsManagePrintRates(db.typConnection) With {.PricingCodeID = mgrRates.PricingCodeID, .MainCriteriaID = lCustomerID + 1, .EffectiveDate = #6/1/2025#}.DoesDebtorHaveRates())
            ' Called before the pages are built and before printing to file.
            Assert.True(mgrRates.InitialisePrinting())
            ' What is printed: the card's pages list the customer, each zone's breaks and the tail-lift charge, and the PDF holds those pages.
            Dim oArguments As Object() = {New String() {}}
            ' SetPrintingPages is private and fills a ByRef String array. Invoke writes the ByRef
            ' result back into oArguments(0), so the pages are read from that array and not from
            ' the array first put there.
            Assert.True(GetType(Pricing.clsManagePrintRates).GetMethod("SetPrintingPages", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(mgrRates, oArguments))
            ' Takes the text of every element that ends in </LABEL> across all pages, in order,
            ' and joins them with "|". Asserts can then match runs of neighbouring labels.
            Dim sTexts = String.Join("|", Text.RegularExpressions.Regex.Matches(String.Join("", CType(oArguments(0), String())), ">([^<]*)</LABEL>").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value))
            ' The bars on each side make each item match a whole label, so "C1" cannot match
            ' inside a longer code.
            Assert.Contains("|C1|Debtor Desc|Customer one|General freight|", sTexts)
            ' Each break row repeats its zone code and description, then the minimum, fixed value,
            ' value per unit and from-quantity. Zone one is 0.50 from 0 and 0.40 from 500; zone
            ' two is 0.70 from 0.
            Assert.Contains("|Z1|Zone one|10.00|0.00|0.50|0|Z1|Zone one|10.00|0.00|0.40|500|Z2|Zone two|12.00|0.00|0.70|0|Value added charges|", sTexts)
            Assert.Contains("|TAIL|Tail lift|0.00|0.00|Infinite|25.00|", sTexts)
            ' The PDF is written over the same temp file that held the CSV.
            Assert.True(mgrRates.PrintPriceListToFile(sFile))
            Dim sPdf = IO.File.ReadAllText(sFile)
            Assert.StartsWith("%PDF", sPdf)
            ' The trailing " /" keeps "/Type /Pages" from matching, so only page objects are
            ' counted. Each string from SetPrintingPages must give exactly one PDF page.
            Assert.Equal(CType(oArguments(0), String()).Length, Text.RegularExpressions.Regex.Matches(sPdf, "/Type /Page /").Count)
            mgrRates.OwnerForm.Dispose()
        End Using
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub RateCardMenusEditDeactivateAndDeleteTheChosenRate()
        Dim db As New EngineDb
        Dim lCustomerID As Long
        Using mgrRates = RateCard(db, lCustomerID)
            mgrRates.GetAllGridsRelatedToPricingCode()
            ' The first tab is the general-freight one, and its only control is the rates grid.
            Dim grdRates As ICSGrid.XtraDBGrid = mgrRates.TabControl.TabPages(0).Controls(0)
            Dim gdvRates As ICSGrid.XtraDBGridView = grdRates.MainView
            ' Edit opens the rate screen on the zone-two rate.
            gdvRates.FocusedRowHandle = 2
            RightClickMenu(grdRates, "mnuPricing_Edit")
            ' Last takes the most recently opened edit form if more than one is open.
            Dim frmEdit = Application.OpenForms.Cast(Of Form).Last(Function(frm) frm.Name = "frmPricing_Edit")
            ' 12 is zone two's minimum value, which shows that the focused row's period was
            ' opened.
            Assert.Equal("12", RatesSession.Ctl(frmEdit, "txtMinimumValue").Text)
            frmEdit.Close()
            ' Made inactive, it leaves the active-only card and is logged.
            gdvRates.ClearSelection()
            gdvRates.SelectRow(2)
            RightClickConfirmed(db, grdRates, "mnuPricing_Inactive")
            ' Period 2 is zone two's.
            Assert.Equal(0L, CLng(db.dbcConnector.GetDataTable("SELECT Active FROM PricingEffectiveDate WHERE ID = 2").Rows(0)(0)))
            ' The card shows active rates only, so the grid's three rows drop to two.
            Assert.Equal(2, CType(grdRates.DataSource, DataView).Count)
            Assert.Equal(1, db.dbcConnector.GetDataTable("SELECT ID FROM PricingAuditLog").Rows.Count)
            ' Deleting a break row deletes its whole period (period 3 is the extra charge's).
            gdvRates.ClearSelection()
            ' Row 0 is now zone one's 0-to-500 break.
            gdvRates.SelectRow(0)
            RightClickConfirmed(db, grdRates, "mnuPricing_Delete")
            ' Period 1 is removed with both of its breaks. Period 2 stays, although inactive, and
            ' so does period 3.
            Assert.Equal({2L, 3L}, db.dbcConnector.GetDataTable("SELECT ID FROM PricingEffectiveDate").Rows.Cast(Of DataRow).Select(Function(dr) CLng(dr(0))))
            ' Both zone-one rows are gone, and zone two's row was already hidden as inactive, so
            ' the grid is empty.
            Assert.Equal(0, CType(grdRates.DataSource, DataView).Count)
            mgrRates.OwnerForm.Dispose()
        End Using
        db.AssertNoErrors()
    End Sub

    ''' <summary>
    ''' Returns the chosen columns of each row, ordered by ID, joined with "|". Dates are written as
    ''' yyyy-MM-dd so the expected strings do not depend on the culture's date format.
    ''' </summary>
    Private Shared Function Rates(ByVal db As EngineDb, ByVal sTable As String, ByVal sColumns As String) As String()
        Return db.dbcConnector.GetDataTable("SELECT " & sColumns & " FROM " & sTable & " ORDER BY ID").Rows.Cast(Of DataRow).Select(Function(dr) String.Join("|", dr.ItemArray.Select(Function(o) If(TypeOf o Is Date, CDate(o).ToString("yyyy-MM-dd"), CStr(o))))).ToArray
    End Function

    <Fact>
    Public Sub BulkUpdateChangesRatesInPlaceOrFromANewPeriod()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lZoneID = db.Exec("INSERT INTO ChargeZone (Code, Description) VALUES ('Z1', 'Zone one')")
        db.AddRate("GF", {lCustomerID, lZoneID}, #1/1/2024#, 0D, 10D, {0D, 500D, 0D, 0.5D}, {500D, 999999D, 0D, 0.4D})
        ' Period 1 is the general-freight one with two breaks. Period 2 is a cubic rate with fixed
        ' 250 and minimum 20 and no breaks.
        db.AddRate("CUBIC", {lCustomerID, lZoneID}, #1/1/2024#, 250D, 20D)
        ' An empty date edit, passed for both of the SQL builder's date-edit arguments.
        Dim dtpNone As New ICS_DX_Controls.ICS_DX_DateEdit With {.EditValue = Nothing}
        ' The bulk-pricing form that ran this SQL is not in the program: it runs as the program runs its other changes
        ' of chosen rates (clsPricing.PricingMarkActive), in one transaction on the connection's connector.
        Dim fnRun = Sub(dteFrom As Date, lID As Long, eMethod As Pricing.enumEffectiveDateUpdateMethod, eTargets As enumPricingUpdateTargets, decAmount As Decimal, eType As ePercentageAmountType, bBreaks As Boolean)
                        ' Builds the update SQL for the one period ID given, then runs it in its
                        ' own transaction. Each step is asserted, so a failed begin, exec or
                        ' commit fails the test.
                        Dim sbSQL = New Pricing.clsPricingEffectiveDate().GetSQL_UpdatePricing_BulkPricing(dteFrom, dtpNone, dtpNone, New List(Of Long) From {lID}, eMethod, eTargets, decAmount, eType, bBreaks, 2, db.typConnection, False)
                        Assert.True(db.typConnection.dbcConnector.BeginTransaction())
                        Assert.True(db.typConnection.dbcConnector.ExecTransaction(sbSQL.ToString))
                        Assert.True(db.typConnection.dbcConnector.CommitTransaction())
                    End Sub
        ' From the period's own date: its breaks' per-unit values go up 10% in place, and 100 kg are priced at 0.55.
        fnRun(#1/1/2024#, 1, Pricing.enumEffectiveDateUpdateMethod.IncreaseBy, enumPricingUpdateTargets.ValuePerUnit, 10D, ePercentageAmountType.Percentage, True)
        ' The from-date equals period 1's own date, so its breaks change in place: 0.5 x 1.1 =
        ' 0.55 and 0.4 x 1.1 = 0.44, still under period 1.
        Assert.Equal({"1|0.55", "1|0.44"}, Rates(db, "PricingQuantityBreak", "PricingEffectiveDateID, ValuePerUnit"))
        Dim typConsignment = db.Consignment(lCustomerID, lZoneID, 100D, 0D)
        Assert.True(New Pricing.Consignment(db.chlHandler).Calculate(typConsignment))
        ' 100 kg fall in the 0-to-500 break: 100 x 0.55 = 55, which is above the minimum of 10.
        Assert.Equal(55D, typConsignment.SubTotal)
        ' From a later date: a new period takes the changed values and the old one ends there.
        fnRun(#7/1/2025#, 1, Pricing.enumEffectiveDateUpdateMethod.DecreaseBy, enumPricingUpdateTargets.ValuePerUnit Or enumPricingUpdateTargets.MinimumValue, 0.1D, ePercentageAmountType.Amount, True)
        ' For the cubic period, the fixed value is set to 300 in a new period 4. Its minimum of 20
        ' is carried over.
        fnRun(#7/1/2025#, 2, Pricing.enumEffectiveDateUpdateMethod.SetAmountTo, enumPricingUpdateTargets.FixedValue, 300D, ePercentageAmountType.Amount, False)
        ' The old periods now end on the new periods' start date. The new periods end a hundred
        ' years from today.
        Assert.Equal({"1|2024-01-01|2025-07-01|0|10", "2|2024-01-01|2025-07-01|250|20", "1|2025-07-01|" & Today.AddYears(100).ToString("yyyy-MM-dd") & "|0|9.9", "2|2025-07-01|" & Today.AddYears(100).ToString("yyyy-MM-dd") & "|300|20"},
                     Rates(db, "PricingEffectiveDate", "PricingHeaderID, EffectiveDate, EndDate, FixedValue, MinimumValue"))
        ' The old breaks stay under period 1, and the changed copies belong to period 3.
        Assert.Equal({"1|0.55", "1|0.44", "3|0.45", "3|0.34"}, Rates(db, "PricingQuantityBreak", "PricingEffectiveDateID, ValuePerUnit"))
        ' One audit row for each of the three runs.
        Assert.Equal(3, db.dbcConnector.GetDataTable("SELECT ID FROM PricingAuditLog").Rows.Count)
        ' Where the decimal separator is a comma, a fractional amount is applied as it is.
        EngineDb.UnderDecimalComma(Sub() fnRun(#7/1/2025#, 4, Pricing.enumEffectiveDateUpdateMethod.IncreaseBy, enumPricingUpdateTargets.MinimumValue, 2.5D, ePercentageAmountType.Amount, False))
        Assert.Equal(22.5D, CDec(db.dbcConnector.GetDataTable("SELECT MinimumValue FROM PricingEffectiveDate WHERE ID = 4").Rows(0)(0)))
        db.AssertNoErrors()
    End Sub

    ''' <summary>
    ''' Closes the modal print preview once it shows; the function returned gives its page count. With bmpPages,
    ''' the preview's first page as drawn is added to it.
    ''' </summary>
    Friend Shared Function OnPreview(Optional ByVal bmpPages As List(Of Bitmap) = Nothing) As Func(Of String)
        Dim sPages As String = ""
        Dim tmrWait As New Timer With {.Interval = 100}
        AddHandler tmrWait.Tick, Sub()
                                     Dim frmPreview = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(frm) frm.Text = "Print Preview")
                                     If frmPreview Is Nothing Then Exit Sub
                                     tmrWait.Stop()
                                     Dim tsTools = frmPreview.Controls.OfType(Of ToolStrip).First
                                     ' The last item of the preview's tool strip holds the page
                                     ' count text, such as "1 page(s)".
                                     sPages = tsTools.Items(tsTools.Items.Count - 1).Text
                                     ' The first page's image is copied into a new bitmap, which
                                     ' does not depend on the preview's picture box being kept.
                                     bmpPages?.Add(New Bitmap(frmPreview.Controls.OfType(Of FlowLayoutPanel).First.Controls.OfType(Of PictureBox).First.Image))
                                     frmPreview.Close()
                                 End Sub
        tmrWait.Start()
        ' The closure reads sPages when it is called, so call it after the print returns. It gives
        ' an empty string if no preview was found.
        Return Function() sPages
    End Function

    <Fact>
    Public Sub TransportVariantPrintsTheCustomersRateCard()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        ' The card's heading reads this office row.
        db.Exec("INSERT INTO OfficeDetails (Name, Address, ABN) VALUES ('Carrier Co', '1 Main St', '12 345')")
        Dim lZoneID = db.Exec("INSERT INTO ChargeZone (Code, Description) VALUES ('Z1', 'Zone one')")
        db.AddRate("FR", {lCustomerID, lZoneID}, #1/1/2024#, 0D, 10D, {0D, 500D, 0D, 0.5D}, {500D, 999999D, 0D, 0.4D})
        db.AddRate("CUBIC", {lCustomerID, lZoneID}, #1/1/2024#, 250D, 0D)
        db.AddRate("MIN", {lCustomerID, lZoneID}, #1/1/2024#, 35D, 0D)
        ' Each fee's criteria is the customer alone. Each entry is the code, then the fixed value,
        ' then the minimum. Overlength has fixed 3 and minimum 20.
        For Each oFee In {New Object() {"CF", 4.5D, 0D}, New Object() {"DW", 2D, 0D}, New Object() {"POD", 1.5D, 0D}, New Object() {"OV", 3D, 20D}}
            db.AddRate(oFee(0), {lCustomerID}, #1/1/2024#, oFee(1), oFee(2))
        Next
        ' A later period at 0.9 a unit. It is not in force on 1 June 2025, so 0.9 must not appear
        ' on the card.
        db.AddRate("FR", {lCustomerID, lZoneID}, #1/1/2026#, 0D, 10D, {0D, 999999D, 0D, 0.9D})
        db.chlHandler.ApplicationObject = New Pricing.frmMain(db.chlHandler, New CommonLibrary.CommonFunctions, db.typConnection.prmParameters)
        Dim prnRates As Pricing.TransportPricingPrinting = db.LoadVariant("DalneLix", "DalneLix.TransportPricingPrinting", db.typConnection)
        ' The card of 1 June 2025: the line-haul breaks then in force with the zone's cubic allowance, then the fees: consignment fee, minimum charge, damage waiver, non-online POD, overlength minimum and over.
        Dim oArguments As Object() = {lCustomerID, #6/1/2025#, New String() {}, True}
        Assert.True(prnRates.GetType().GetMethod("SetPrintingPages", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(prnRates, oArguments))
        Dim sCard = String.Join("", CType(oArguments(2), String()))
        ' The filter keeps the customer label, the zone labels and every number except "$0", so
        ' zero fixed values drop out. Each break gives its from-quantity, its per-unit price and
        ' the zone's cubic allowance of 250. The fees follow as listed above.
        Assert.Equal({"C1 Customer one", "Z1 Zone one", "0", "$0.5", "250", "Z1 Zone one", "500", "$0.4", "250", "$4.5", "$35", "$2", "$1.5", "$20", "$3"},
                     Text.RegularExpressions.Regex.Matches(sCard, ">([^<]+)</LABEL>").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value).
                         Where(Function(sText) sText.Contains("Customer one") OrElse sText.StartsWith("Z1") OrElse (IsNumeric(sText.TrimStart("$"c)) AndAlso sText <> "$0")).ToArray)
        ' As the user asks for it: customer and date on the print dialog, then the preview.
        Dim fnPages = OnPreview()
        ' The customer is chosen through its lookup by code, and the date is set before Print is
        ' clicked.
        RatesSession.OnDialog("frmCustomerRatePrinting", Sub(frmAsk)
                                                             RatesSession.Lookup(frmAsk, "txtCustomer", "C1")
                                                             RatesSession.Ctl(frmAsk, "dtePriceListDate").Value = #6/1/2025#
                                                             RatesSession.Ctl(frmAsk, "btnPrint").PerformClick()
                                                         End Sub)
        ' Returns only after the dialog is answered and the preview has been closed by the timer.
        prnRates.PrintPriceList()
        Assert.Equal("1 page(s)", fnPages())
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub MainPricingAndCostingAreReadFromThePreferences()
        Dim db As New EngineDb
        ' The user prices consignments by their value-added costs, costs them by the cheapest carrier and compares the carriers by CON_COST.
        Dim lPricingID = db.ParamID("PRICING_CODE", "VALUE_ADD")
        Dim lCostingID = db.ParamID("PRICING_CODE", "CON_CHEAPEST")
        Dim lCarrierID = db.ParamID("PRICING_CODE", "CON_COST")
        db.Preference("PRICING", "MAIN_CONSIGNMENT_PRICING", lPricingID)
        db.Preference("COSTING", "MAIN_CONSIGNMENT_COSTING", lCostingID)
        db.Preference("COSTING", "CON_CHEAPEST_CARRIER_COST", lCarrierID)
        Assert.Equal(lPricingID, Pricing.clsTransportPricingInfo.GetMainPricingCode(db.typConnection))
        ' Under these preferences the main pricing code does not calculate each line but does
        ' require costing, as the next two asserts show.
        Assert.False(Pricing.clsTransportPricingInfo.DoesMainPricingCalculateEachLine(db.typConnection))
        Assert.True(Pricing.clsTransportPricingInfo.DoesMainPricingRequireCosting(db.typConnection))
        Assert.Equal(lCostingID, Pricing.clsTransportPricingInfo.GetMainCostingCode(db.typConnection))
        ' The consignment context's cheapest-of-many setting resolves to the carrier comparison
        ' code held in CON_CHEAPEST_CARRIER_COST.
        Dim eCheapest = Pricing.clsTransportPricingInfo.GetCheapestOfManyMatchingContext(Pricing.clsTransportPricingInfo.enumMainCostingContext.Consignment, db.typConnection)
        Assert.Equal(lCarrierID, Pricing.clsTransportPricingInfo.GetMainCostingCode(eCheapest, db.typConnection))
        Assert.True(Pricing.clsTransportPricingInfo.DoesMainCostingDisplayMutlipleCarriers(db.typConnection))
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub CostsAreSavedPerKindAndFreightChargesKeptOnTheSalesOrder()
        Dim db As New EngineDb
        Dim tc = db.typConnection
        Dim lCustomerID = db.Customer()
        ' Zone 0 is passed: these costing calls do not use a charge zone.
        Dim typConsignment = db.Consignment(lCustomerID, 0, 100D, 0.5D)
        Assert.Equal(DBConnector.TrueFalseErrorType.True, Pricing.clsTransportCostingCommon.SaveCostingResult(typConsignment, 120D, clsConsignmentCost.CostDetail.CostLinehaul, True, tc))
        Dim typCost As cls_TMS_ConsignmentCost = Nothing
        ' Costs are kept per kind on one row for the consignment. The second save leaves linehaul
        ' at 120, adds onforward 30, and gives a total of 150 in the cost passed back.
        Assert.Equal(DBConnector.TrueFalseErrorType.True, Pricing.clsTransportCostingCommon.SaveCostingResult(typConsignment, 30D, clsConsignmentCost.CostDetail.CostOnforward, True, tc, typCost))
        Assert.Equal({120D, 30D, 150D}, {typCost.LinehaulCost, typCost.OnforwardCost, typCost.TotalCost})
        ' Without saving, only the returned cost changes.
        Pricing.clsTransportCostingCommon.SaveCostingResult(typConsignment, 99D, clsConsignmentCost.CostDetail.CostLocal, False, tc, typCost)
        Assert.Equal(99D, typCost.LocalCost)
        Assert.Equal({"1|120|30|0|150"}, Rates(db, "TMS_ConsignmentCost", "ConsignmentID, LinehaulCost, OnforwardCost, LocalCost, TotalCost"))

        ' The freight charge goes on the order once, rounded and taxed at its tax code's rate, and comes off again.
        Dim lFreightID = db.Exec("INSERT INTO Param (Param, Code, Description, NumField1) VALUES ('SALES_EXTRA_CHARGES', 'FRT', 'Freight', " & db.ParamID("TAX", "GST") & ")")
        Dim typOrder As New cls_SalesOrder With {.ID = 5, .OrderNo = "SO1", .BackOrderNo = 2, .CustomerID = lCustomerID, .OrderDate = #6/1/2025#, .DeliveryDate = #6/3/2025#, .SalesOrderExtraCharges = {}}
        Assert.True(Pricing.clsTransportCostingCommon.AddChargeToSalesOrder(typOrder, lFreightID, True, 45.678D, tc))
        ' Adding the same charge again replaces the first one, so the order keeps one freight line
        ' of 50. The 45.678 is not added to it.
        Assert.True(Pricing.clsTransportCostingCommon.AddChargeToSalesOrder(typOrder, lFreightID, True, 50D, tc))
        ' Tax 5.00 is a tenth of the 50 charge, at the test database's GST rate.
        Assert.Equal({"FRT 50 5.00"}, typOrder.SalesOrderExtraCharges.Select(Function(ec) ec._ChargeCode & " " & CDec(ec.ChargeTotal) & " " & CDec(ec.Tax).ToString("0.00")))
        Assert.True(Pricing.clsTransportCostingCommon.RemoveChargeFromSalesOrder(typOrder, lFreightID, tc))
        Assert.Empty(typOrder.SalesOrderExtraCharges)

        ' The carrier's cubic conversion.
        Dim lCarrierID = db.Exec("INSERT INTO TMS_Subcontractor (CreditorID) VALUES (" & db.Exec("INSERT INTO Creditor (Code, Name) VALUES ('TRUCKCO', 'Truck Co')") & ")")
        db.AddRate("CON_CUBIC", {lCarrierID}, #1/1/2024#, 333D, 0D)
        typOrder.SubcontractorID = lCarrierID
        ' The conversion comes from the carrier's cubic rate, the fixed value 333 of its period.
        Assert.Equal(333D, Pricing.clsTransportCostingCommon.GetCubicConversionUnit(typOrder, tc))

        ' A consignment from the order: sender the warehouse of its lines, zone by the depots, one line of the order's weight and volume.
        Dim lDepotID = db.Exec("INSERT INTO Param (Param, Code, Description) VALUES ('DEPOT', 'SYD', 'Sydney depot')")
        Dim lWarehouseID = db.Exec("INSERT INTO WMS_Warehouse (Code, Description, DepotID, AddressID) VALUES ('W1', 'Warehouse one', " & lDepotID & ", " & db.Exec("INSERT INTO Address (Address, Suburb, Postcode) VALUES ('1 Dock Rd', 'Port', '2000')") & ")")
        ' DepotFlag marks the sender area as its depot's own area. The consignment's sender is
        ' found through the warehouse's depot.
        Dim lSenderAreaID = db.Exec("INSERT INTO PickupDeliveryArea (Code, Description, DepotID, DepotFlag) VALUES ('SYDA', 'Sydney area', " & lDepotID & ", 1)")
        typOrder.DestinationAreaID = db.Exec("INSERT INTO PickupDeliveryArea (Code, Description, DepotID) VALUES ('MELA', 'Melbourne area', 99)")
        ' The zone runs from the warehouse's depot to depot 99, the destination area's depot, so
        ' it is the zone chosen.
        Dim lZoneID = db.Exec("INSERT INTO ChargeZone (Code, Description, FromDepotID, ToDepotID, TransitDays) VALUES ('SM', 'Sydney-Melbourne', " & lDepotID & ", 99, 1)")
        Dim lProductID = db.Product("P1")
        Dim lUnitID = db.Exec("INSERT INTO ProdAltUOM (ProductID, UOMID, Weight, Volume) VALUES (" & lProductID & ", " & db.ParamID("UNIT_OF_MEASURE", "EA") & ", 2.5, 0.01)")
        typOrder.SalesOrderLines = New List(Of cls_SalesOrderLine) From {New cls_SalesOrderLine With {.ProductID = lProductID, .Qty = 4, .WarehouseID = lWarehouseID, .ProductUOMID = lUnitID}}
        Dim typNew As cls_TMS_Consignment = Nothing
        Assert.True(Pricing.clsTransportCostingCommon.CreateConsignmentFromSalesOrder(typOrder, typNew, tc))
        ' The reference joins the order number and back-order number with a dash.
        Assert.Equal({"SO1-2", lCustomerID, lSenderAreaID, typOrder.DestinationAreaID, lZoneID}, {typNew.Consignment_Reference, typNew.DebtorID, typNew.SenderAreaID, typNew.ReceiverAreaID, typNew.ChargeZoneID})
        ' The order's date is before today plus the zone's transit day, so delivery is worked out from today.
        Assert.Equal(Today.AddDays(1), typNew.DeliveryDate.Date)
        ' Four units of 2.5 kg and 0.01 cubic make one GEN line of 10 kg, 0.04 cubic and one item.
        Assert.Equal({"GEN 10 0.04 1"}, typNew.ConsignmentLines.Select(Function(ln) ln._CommodityCode & " " & CDec(ln.Weight).ToString("0.##") & " " & CDec(ln.Cubic).ToString("0.##") & " " & ln.Metrics.Items))
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub ProductCostChangeAsksAboutTheOpenSalesOrderLinesThroughTheHandler()
        Dim db As New EngineDb
        Dim lProductID = db.Product("P1")
        ' One open order line holds the product at a unit cost of 4.
        db.Exec("INSERT INTO SalesOrderLine (SalesOrderID, ProductID, UnitCost) VALUES (" & db.Exec("INSERT INTO SalesOrder (CustomerID, OrderDate) VALUES (" & db.Customer() & ", '2025-06-01')") & ", " & lProductID & ", 4)")
        ' Messages are suppressed: a box that shows all the same is answered No, so that the run is not held.
        Dim tmrUser As New Timer With {.Interval = 100}
        ' Clicks No on every message box open at each tick. A box that shows gets an answer
        ' different from the default Yes, which the assert on CancelSave would reveal.
        AddHandler tmrUser.Tick, Sub()
                                     For Each frmBox In Application.OpenForms.Cast(Of Form).Where(Function(frm) frm.GetType.Name = "MessageBoxForm").ToList
                                         RatesSession.AllControls(frmBox).OfType(Of Button).First(Function(btn) btn.Text.Replace("&", "") = "No").PerformClick()
                                     Next
                                 End Sub
        tmrUser.Start()
        Dim typUpdate As cls_UpdateProductCost
        Try
            typUpdate = clsUpdateProductCosts.GetProductsToUpdate(New List(Of Long) From {lProductID}, eUpdateDocumentType.ProductCost, True, #6/1/2025#, db.typConnection)
        Finally
            ' Stopped in Finally so the timer cannot click boxes in later tests, even when the
            ' call throws.
            tmrUser.Stop()
        End Try
        ' The question is kept and answered by its default button, Yes.
        Assert.Equal({"1 sales order lines will take the new cost. Continue?"}, db.chlHandler.MessageLog)
        ' The logged question took its default Yes, so the save goes ahead.
        Assert.False(typUpdate.CancelSave)
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub CustomerOrderDeliveryCostIsTheCarriersRatePerCommodityToppedUpToItsMinimumWithFuelLevy()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        ' A carrier costed by subcontractor zone, its Sydney zone, two commodities (each costing code's service code is shipped).
        Dim lCarrierID = db.Exec("INSERT INTO TMS_Subcontractor (CreditorID, CostCalculationMethodPID) VALUES (" & db.Exec("INSERT INTO Creditor (Code, Name) VALUES ('TRUCKCO', 'Truck Co')") & ", " & db.ParamID("SUBCON_COST_CALC_METHOD", "SUBCON_ZONE") & ")")
        Dim lZoneID = db.Exec("INSERT INTO TMS_SubcontractorZone (SubcontractorID, Code, Description) VALUES (" & lCarrierID & ", 'METRO', 'Metro')")
        db.Exec("INSERT INTO TMS_SubcontractorZoneLine (SubcontractorZoneID, PostCodeID) VALUES (" & lZoneID & ", " & db.Exec("INSERT INTO Postcode (Postcode, Suburb) VALUES ('2000', 'Sydney')") & ")")
        Dim lPalletID = db.Exec("INSERT INTO Param (Param, Code, Description) VALUES ('COMMODITY', 'PAL', 'Pallet')")
        Dim lCartonID = db.Exec("INSERT INTO Param (Param, Code, Description) VALUES ('COMMODITY', 'CTN', 'Carton')")
        ' Pallet break: fixed 10 plus 2.5 a unit. Carton break: 1 a unit. The minimum is a fixed
        ' 50. The fuel levy's break gives 10 a unit, which is charged as 10% of the line haul.
        db.AddRate("WMS_FREIGHT_COST", {lCarrierID, lZoneID, lPalletID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 10D, 2.5D})
        db.AddRate("WMS_FREIGHT_COST", {lCarrierID, lZoneID, lCartonID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 0D, 1D})
        db.AddRate("WMS_FREIGHT_COST_MIN", {lCarrierID, lZoneID}, #1/1/2024#, 50D, 0D)
        db.AddRate("WMS_FREIGHT_COST_FUEL_LEVY", {lCarrierID}, #1/1/2024#, 0D, 0D, {0D, 999999D, 0D, 10D})
        Dim typOrder As New cls_CustomerOrder With {.ID = 7, .CustomerID = lCustomerID, .DeliveryDate = #6/1/2025#, .SubcontractorID = lCarrierID,
            .DestinationAddressID = db.Exec("INSERT INTO Address (Address, Suburb, Postcode) VALUES ('1 George St', 'Sydney', '2000')")}
        ' Suburb and postcode are set on the order's address object, matching zone METRO's
        ' postcode line for 2000.
        typOrder.DestinationAddress.Suburb = "Sydney"
        typOrder.DestinationAddress.Postcode = "2000"
        typOrder.CustomerOrderShipmentDetails = New List(Of cls_CustomerOrderShipmentDetail) From {
            New cls_CustomerOrderShipmentDetail With {._CommodityID = lPalletID, ._CommodityCode = "PAL", .Qty = 4, .TotalWeight = 400},
            New cls_CustomerOrderShipmentDetail With {._CommodityID = lCartonID, ._CommodityCode = "CTN", .Qty = 6, .TotalWeight = 30}}

        Assert.True(New Pricing.CustomerOrderCosting(db.typConnection).Calculate(typOrder))
        ' Pallets 10 + 4 x 2.50, cartons 6 x 1.00; the minimum 50 tops up the 26 by 24; fuel 10% of the 26 line haul.
        Assert.Equal({"WMS_FREIGHT_COST 20", "WMS_FREIGHT_COST 6", "WMS_FREIGHT_COST_MIN 24", "WMS_FREIGHT_COST_FUEL_LEVY 2.6"},
                     typOrder.CustomerOrderExtraCharges.Select(Function(ec) ec._ChargeCode & " " & CDec(ec.ChargeTotal).ToString("0.##")))
        ' The line haul is the subtotal, the other charges the extra charges; tax is on both.
        Assert.Equal({26D, 26.6D, 5.26D, 57.86D}, {CDec(typOrder.SubTotal), CDec(typOrder.TotalExtraCharges), CDec(typOrder.Tax), CDec(typOrder.TotalAmount)})
        ' A carrier without a rate for the order fails the costing.
        typOrder.SubcontractorID = db.Exec("INSERT INTO TMS_Subcontractor (CreditorID, CostCalculationMethodPID) VALUES (0, " & db.ParamID("SUBCON_COST_CALC_METHOD", "SUBCON_ZONE") & ")")
        Assert.False(New Pricing.CustomerOrderCosting(db.typConnection).Calculate(typOrder))
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub StockOrderIsCostedAtTheWarehouseCostRate()
        Dim db As New EngineDb
        Dim lCustomerID = db.Customer()
        Dim lWarehouseID = db.Exec("INSERT INTO WMS_Warehouse (Code, Description) VALUES ('W1', 'Warehouse one')")
        ' The criteria are 0 in the first place and the warehouse in the second. The fixed 1.25 is
        ' charged per unit ordered.
        db.AddRate("TSR", {0, lWarehouseID}, #1/1/2024#, 1.25D, 0D)
        Dim typOrder As New cls_StockOrder With {.OrderDate = #6/1/2025#, .PrincipalID = db.Exec("INSERT INTO WMS_Principal (CustomerID) VALUES (" & lCustomerID & ")"), ._DebtorID = lCustomerID,
            .WarehouseID = lWarehouseID, .FinancialStatusID = db.ParamID("STOCK_ORDER_FIN_STATUS", "ENTERED"), .StockOrderLines = {New cls_StockOrderLine With {.ProductID = 1, .QtyOrdered = 8}}}
        Assert.True(New Pricing.clsWarehouseMainCosting(db.typConnection).Calculate(typOrder))
        ' 8 x 1.25 = 10 for the line. The order total is 11, which is the 10 plus a tenth.
        Assert.Equal({10D, 11D}, {CDec(typOrder.StockOrderLines(0).LineTotal), CDec(typOrder.TotalAmount)})
        db.AssertNoErrors()
    End Sub

    <Fact>
    Public Sub GridIsExportedAsTabDelimitedTextToTheChosenFile()
        Dim db As New EngineDb
        ' The description holds double quotes, to show how the export quotes text. The row has no
        ' Markup Percent value, and it exports as 0.00.
        db.Exec("INSERT INTO PriceLevel (Code, Description, DiscountLevel, DefaultDiscount, UserID, LastUpdated, Active) VALUES ('TRADE', 'Trade ""A"" price', 1, 12.5, 1, '2024-01-01', 1)")
        Using frmMainWindow As New Pricing.frmMain(db.chlHandler, New CommonLibrary.CommonFunctions, db.typConnection.prmParameters)
            db.chlHandler.ApplicationObject = frmMainWindow
            Dim frmLevels As Object = frmMainWindow.GetMenuForm("mnuPriceLevel", True)
            Dim grdLevels As ICSGrid.XtraDBGrid = RatesSession.Ctl(frmLevels, "grdPriceLevel")
            ' The grid's columns are set up by Initialise only if the form has not already done
            ' so.
            If grdLevels.TableStyles.Count = 0 Then frmLevels.Initialise()
            ' The save dialog offers the screen's name without its "(2)"; the user saves it under another name.
            Dim sFile = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".csv")
            Dim sOffered = ""
            ' The save dialog's file name box is the combo whose text ends in ".csv". Its offered
            ' name is kept, then replaced by the full path before Save is clicked.
            RatesSession.OnDialog("DialogForm", Sub(frmSave)
                                                    Dim cboName = RatesSession.AllControls(frmSave).OfType(Of ComboBox).First(Function(cbo) cbo.Text.EndsWith(".csv"))
                                                    sOffered = cboName.Text
                                                    cboName.Text = sFile
                                                    RatesSession.AllControls(frmSave).OfType(Of Button).First(Function(btn) btn.Text = "Save").PerformClick()
                                                End Sub)
            ' The title is given with " (2)" to show that the offered name drops it and leaves the
            ' space before ".csv".
            Pricing.clsExportClass.ExportFile(grdLevels, frmLevels.Text & " (2)", db.typConnection)
            Assert.Equal("Price Levels .csv", sOffered)
            ' The file is written as UTF-16, so it is read with Unicode encoding.
            Dim sLines = IO.File.ReadAllLines(sFile, Text.Encoding.Unicode)
            Assert.Equal("Code" & vbTab & "Description" & vbTab & "Level" & vbTab & "Default Discount" & vbTab & "Markup Percent", sLines(0))
            ' Text fields are quoted with inner quotes doubled. Numbers carry two decimals, as
            ' 12.5 becomes 12.50.
            Assert.Equal("""TRADE""" & vbTab & """Trade """"A"""" price""" & vbTab & "1" & vbTab & "12.50" & vbTab & "0.00", sLines(1))
            frmLevels.Close()
        End Using
        db.AssertNoErrors()
    End Sub

End Class
