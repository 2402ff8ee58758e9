Imports Xunit
Imports Pricing

''' <summary>
''' The maintenance screens as a user runs them from the main window on a new database: products,
''' customers and levels typed in as business rows, then codes, dates and grid cells entered and
''' buttons clicked; each job is checked in the database and in the handler's error log.
''' </summary>
<Collection("Program")>
Public Class ScreensTests
    Implements IDisposable

    ' The rate card prints through HtmlEncode, which under Mono swaps App.config's configuration for System.Web's: put back.
    Private Shared ReadOnly fiConfigSystem As Reflection.FieldInfo = GetType(Configuration.ConfigurationManager).GetFields(Reflection.BindingFlags.Static Or Reflection.BindingFlags.NonPublic).First(Function(fi) fi.FieldType.Name = "IInternalConfigSystem")
    ''' <summary>
    ''' The configuration object as it stands when the class's shared fields are initialized; each
    ''' test's Dispose writes it back into the static field found above.
    ''' </summary>
    Private Shared ReadOnly oAppConfig As Object = fiConfigSystem.GetValue(Nothing)

    ''' <summary>
    ''' xUnit creates a new instance of the class for each test and disposes it afterwards, so every
    ''' test ends with the App.config configuration put back, whatever the rate card printing did to
    ''' it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' The field is Shared, so the instance argument is Nothing.
        fiConfigSystem.SetValue(Nothing, oAppConfig)
    End Sub

    ''' <summary>Two products of group GRP1 in EA (sales unit) and KG, a second customer and price levels LIST and TRADE (10 % default discount).</summary>
    Private Shared Function NewSession() As RatesSession
        ' The inserts below look up the units EA and KG in Param, and the asserts treat ACME as
        ' customer ID 1. So the new session's database must already hold those rows.
        Dim s As New RatesSession
        ' The product insert finds the group with a subselect that has no code filter, so it
        ' relies on this being the only PRODUCT_GROUP row.
        s.Exec("INSERT INTO Param (Param, Code, Description) VALUES ('PRODUCT_GROUP', 'GRP1', 'Group one')")
        ' Each string is spliced into the SELECT list as code and description. P1 and P2 are
        ' inserted in that order, and the asserts use them as product IDs 1 and 2.
        For Each sProduct In {"'P1', 'Widget'", "'P2', 'Gadget'"}
            ' INSERT ... SELECT over the single EA row adds one product and uses the EA ID as both
            ' its sales unit and its stock unit.
            s.Exec("INSERT INTO Product (Code, LongDescription, ProductGroupID, Sales_UOMID, SOH_UOMID) SELECT " & sProduct & ", (SELECT ID FROM Param WHERE Param = 'PRODUCT_GROUP'), ID, ID FROM Param WHERE Param = 'UNIT_OF_MEASURE' AND Code = 'EA'")
        Next
        ' This is a cross join, so each product gets both EA and KG as alternative units, four
        ' rows in all. That is why the price level grid later shows two rows for P1.
        s.Exec("INSERT INTO ProdAltUOM (ProductID, UOMID) SELECT P.ID, U.ID FROM Product P, Param U WHERE U.Param = 'UNIT_OF_MEASURE' AND U.Code IN ('EA', 'KG')")
        ' BOLT becomes customer ID 2 in the asserts. Tests use it to show that one customer's rows
        ' are kept apart from another's.
        s.Exec("INSERT INTO Debtor (DebtorNo, DebtorName) VALUES ('BOLT', 'Bolt Pty')")
        ' LIST is discount level 0 with no default discount, and TRADE is level 1 with a 10 %
        ' default. Their IDs 1 and 2 are the PriceLevelID values that the grid columns and asserts
        ' use; a group fill of 30 gives TRADE 27.
        s.Exec("INSERT INTO PriceLevel (Code, Description, DiscountLevel, DefaultDiscount, MarkUpPercent, UserID) VALUES ('LIST', 'List price', 0, 0, 0, 1), ('TRADE', 'Trade', 1, 10, 0, 1)")
        Return s
    End Function

    ''' <summary>Runs actUser while the user answers every question Yes (else OK).</summary>
    Private Shared Sub AnsweringYes(ByVal s As RatesSession, ByVal actUser As Action)
        ' A Windows Forms timer ticks on the UI thread while messages are pumped, including inside
        ' a modal box's own loop. This is how a box opened by actUser gets answered while actUser
        ' is still blocked on it.
        Dim tmrUser As New Timer With {.Interval = 100}
        AddHandler tmrUser.Tick, Sub()
                                     ' Boxes are matched by type name. ToList takes a snapshot
                                     ' first, because clicking a button closes the form and so
                                     ' changes Application.OpenForms.
                                     For Each frmBox In Application.OpenForms.Cast(Of Form).Where(Function(frm) frm.GetType.Name = "MessageBoxForm").ToList
                                         ' These are the box's buttons as RatesSession.AllControls
                                         ' yields them.
                                         Dim btnAll = RatesSession.AllControls(frmBox).OfType(Of Button)
                                         ' OrderBy puts a button reading Yes (with the & mnemonic
                                         ' removed) first, and keeps the other buttons in their
                                         ' own order. A Yes/No box is answered Yes; an OK-only box
                                         ' gets its OK clicked.
                                         If btnAll.Any Then btnAll.OrderBy(Function(btn) If(btn.Text.Replace("&", "") = "Yes", 0, 1)).First.PerformClick()
                                     Next
                                 End Sub
        ' The handler's questions must appear as real message boxes for the timer to answer. The
        ' session otherwise runs with SuppressMessages True, which Finally restores.
        s.chlHandler.SuppressMessages = False
        tmrUser.Start()
        ' If actUser throws or an assertion inside it fails, Finally still stops the timer and
        ' suppresses messages again. Otherwise later steps would have boxes clicked behind their
        ' back.
        Try
            actUser()
        Finally
            tmrUser.Stop()
            s.chlHandler.SuppressMessages = True
        End Try
    End Sub

    ''' <summary>Types a value into a grid cell (a check cell is ticked) as a user does, and leaves the grid.</summary>
    Private Shared Sub TypeCell(ByVal grdGrid As DataGridView, ByVal iRow As Integer, ByVal sField As String, ByVal sValue As String)
        ' ClickCell makes the named column's cell in row iRow current. BeginEdit(True) then
        ' selects its contents, so the new text replaces whatever the cell held.
        RatesSession.ClickCell(grdGrid, iRow, sField)
        grdGrid.BeginEdit(True)
        ' A check cell has no text editing control, so its editing value is set to True instead.
        ' sValue is ignored, which means this helper can only tick a box, never clear it.
        If TypeOf grdGrid.CurrentCell Is DataGridViewCheckBoxCell Then
            CType(grdGrid.CurrentCell, IDataGridViewEditingCell).EditingCellFormattedValue = True
        Else
            ' EditingControl is the control hosted in the cell while it is in edit mode. Setting
            ' its Text leaves the same state as a user typing.
            grdGrid.EditingControl.Text = sValue
        End If
        ' Marking the cell dirty makes EndEdit treat the edit as a change. EndEdit then commits
        ' the value through the cell to the bound row.
        grdGrid.NotifyCurrentCellDirty(True)
        grdGrid.EndEdit()
        ' Moving focus to the next control makes the grid's leave and validation events fire, just
        ' as when a user tabs out.
        grdGrid.FindForm.SelectNextControl(grdGrid, True, True, True, True)
        ' DoEvents runs the queued messages, so those handlers finish before the caller reads the
        ' grid or clicks a button.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Gets the Param ID of unit EA so tests can splice it into SQL text as a UOMID. The (0)(0)
    ''' index throws if the row is missing.
    ''' </summary>
    Private Shared Function EA(ByVal s As RatesSession) As Long
        Return CLng(s.Rows("SELECT ID FROM Param WHERE Param = 'UNIT_OF_MEASURE' AND Code = 'EA'")(0)(0))
    End Function

    ''' <summary>
    ''' Turns a query result into one string per row, with the columns joined by "|". This lets a
    ''' whole table be compared with one array.
    ''' </summary>
    Private Shared Function Cells(ByVal s As RatesSession, ByVal sSQL As String) As String()
        ' Dates are written as yyyy-MM-dd so they compare the same under any culture. Every other
        ' value goes through CStr.
        Return s.Rows(sSQL).Cast(Of DataRow).Select(Function(dr) String.Join("|", dr.ItemArray.Select(Function(o) If(TypeOf o Is Date, CDate(o).ToString("yyyy-MM-dd"), CStr(o))))).ToArray
    End Function

    ''' <summary>
    ''' Covers a special price saved from the entry screen, found again through the listing filtered
    ''' by customer, and repriced on the edit screen.
    ''' </summary>
    <Fact>
    Public Sub SpecialPriceEntrySavesAndTheListingOpensItForEdit()
        Using s = NewSession()
            ' Opens the screen behind the main window's menu item, as a user choosing it would.
            Dim frmEntry = s.frmMainWindow.GetMenuForm("mnuspecialprice_entry", True)
            RatesSession.Lookup(frmEntry, "txtCustomer", "ACME")
            RatesSession.Lookup(frmEntry, "txtProduct", "P1")
            ' After the product lookup, the unit box already shows P1's sales unit, EA.
            Assert.Equal("EA", RatesSession.Ctl(frmEntry, "txtUOM").Text)
            RatesSession.Ctl(frmEntry, "dtpStartDate").Value = #3/1/2026#
            RatesSession.Ctl(frmEntry, "dtpEndDate").Value = #3/31/2026#
            RatesSession.Ctl(frmEntry, "txtPrice").Text = "12.50"
            RatesSession.Ctl(frmEntry, "btnSave").PerformClick()
            ' The one saved row holds product 1, unit EA, customer 1 (ACME), price 12.5, the two
            ' dates and Active 1.
            Assert.Equal({"1|EA|1|12.5|2026-03-01|2026-03-31|1"}, Cells(s, "SELECT ProductID, U.Code, CustomerID, Price, StartDate, EndDate, SP.Active FROM SpecialPrice SP INNER JOIN Param U ON U.ID = SP.UOMID"))
            Dim frmListing = s.frmMainWindow.GetMenuForm("mnuspecialprice_listbox", True)
            Dim grdListing As DataGridView = RatesSession.Ctl(frmListing, "dgListing")
            ' BOLT has no special price, so an empty grid shows the listing filters by customer.
            RatesSession.Lookup(frmListing, "txtCustomer", "BOLT")
            Assert.Equal(0, grdListing.Rows.Count)
            RatesSession.Lookup(frmListing, "txtCustomer", "ACME")
            ' A row must be current before the context menu's Edit item can act on it.
            RatesSession.ClickCell(grdListing, 0, "Price")
            RatesSession.ClickMenu(grdListing, "mnuspecialprice_edit")
            ' OpenForm fetches the edit form that the menu item opened.
            Dim frmEdit = s.OpenForm("frmSpecialPrice_Edit")
            Assert.Equal({"P1", "ACME", "12.5"}, {RatesSession.Ctl(frmEdit, "txtProduct").Text, RatesSession.Ctl(frmEdit, "txtCustomer").Text, RatesSession.Ctl(frmEdit, "txtPrice").Text})
            RatesSession.Ctl(frmEdit, "txtPrice").Text = "11"
            RatesSession.Ctl(frmEdit, "btnSave").PerformClick()
            ' The price is changed in place: its own row is no overlap.
            Assert.Equal({"1|11"}, Cells(s, "SELECT ID, Price FROM SpecialPrice"))
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' Each pass saves a 30-day period: 1–31 March, then 31 March–30 April, then 1 April–1 May.
    ''' Only the second touches the first period.
    ''' </summary>
    <Fact>
    Public Sub SpecialPriceOverlappingAnotherOfTheSameCustomerProductIsRefused()
        Using s = NewSession()
            Dim frmEntry = s.frmMainWindow.GetMenuForm("mnuspecialprice_entry", True)
            ' Every field is entered again on each pass.
            For Each dteStart In {#3/1/2026#, #3/31/2026#, #4/1/2026#}
                RatesSession.Lookup(frmEntry, "txtCustomer", "ACME")
                RatesSession.Lookup(frmEntry, "txtProduct", "P1")
                RatesSession.Ctl(frmEntry, "dtpStartDate").Value = dteStart
                RatesSession.Ctl(frmEntry, "dtpEndDate").Value = dteStart.AddDays(30)
                RatesSession.Ctl(frmEntry, "txtPrice").Text = "10"
                RatesSession.Ctl(frmEntry, "btnSave").PerformClick()
            Next
            ' 31 March falls in the first period; 1 April does not.
            Assert.Equal({"2026-03-01", "2026-04-01"}, Cells(s, "SELECT StartDate FROM SpecialPrice ORDER BY StartDate"))
            ' The refused second period leaves the screen's message keyed frmSpecialPrice_2 in the
            ' handler's message log.
            Assert.Contains(s.chlHandler.GetMLMessage("frmSpecialPrice_2"), s.chlHandler.MessageLog)
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' Covers editing a special price whose unit differs from the product's sales unit, next to
    ''' another customer's rows that differ only in unit.
    ''' </summary>
    <Fact>
    Public Sub SpecialPriceInAnotherUnitThanTheSalesUnitIsEditedInPlace()
        Using s = NewSession()
            ' ACME's March price of P1 per KG (P1 sells in EA), and BOLT's one-day prices of P1 today per EA and per KG.
            s.Exec("INSERT INTO SpecialPrice (ProductID, UOMID, CustomerID, Price, StartDate, EndDate, Active, UserID) SELECT 1, ID, 1, 7, '2026-03-01', '2026-03-31', 1, 1 FROM Param WHERE Param = 'UNIT_OF_MEASURE' AND Code = 'KG'")
            For Each sUnit In {"EA", "KG"}
                ' Today is written as yyyy-MM-dd for the SQL literal. Each of BOLT's two rows
                ' starts and ends on that one day, once per unit.
                s.Exec("INSERT INTO SpecialPrice (ProductID, UOMID, CustomerID, Price, StartDate, EndDate, Active, UserID) SELECT 1, ID, 2, 9, '" & Today.ToString("yyyy-MM-dd") & "', '" & Today.ToString("yyyy-MM-dd") & "', 1, 1 FROM Param WHERE Param = 'UNIT_OF_MEASURE' AND Code = '" & sUnit & "'")
            Next
            Dim frmListing = s.frmMainWindow.GetMenuForm("mnuspecialprice_listbox", True)
            Dim grdListing As DataGridView = RatesSession.Ctl(frmListing, "dgListing")
            RatesSession.Lookup(frmListing, "txtCustomer", "ACME")
            ' Only ACME's KG row is listed, so row 0 is the one opened for edit.
            RatesSession.ClickCell(grdListing, 0, "Price")
            RatesSession.ClickMenu(grdListing, "mnuspecialprice_edit")
            Dim frmEdit = s.OpenForm("frmSpecialPrice_Edit")
            ' The edit form shows the row's own unit, KG, rather than P1's sales unit, EA.
            Assert.Equal({"P1", "KG", "ACME"}, {RatesSession.Ctl(frmEdit, "txtProduct").Text, RatesSession.Ctl(frmEdit, "txtUOM").Text, RatesSession.Ctl(frmEdit, "txtCustomer").Text})
            RatesSession.Ctl(frmEdit, "txtPrice").Text = "8"
            RatesSession.Ctl(frmEdit, "btnSave").PerformClick()
            ' ACME's KG price is changed in place; BOLT's prices are untouched.
            Assert.Equal({"KG|1|8", "EA|2|9", "KG|2|9"}, Cells(s, "SELECT U.Code, CustomerID, Price FROM SpecialPrice SP INNER JOIN Param U ON U.ID = SP.UOMID ORDER BY SP.ID"))
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' Covers a typed product cost, then a percentage fill over a whole product group, and finally
    ''' the cost listing with a product picked by browsing.
    ''' </summary>
    <Fact>
    Public Sub ProductCostsSaveTypedAndFilledCostsAndTheListingShowsThem()
        Using s = NewSession()
            Dim frmCost = s.frmMainWindow.GetMenuForm("mnuProductCost", True)
            Dim grdCost As DataGridView = RatesSession.Ctl(frmCost, "grdProductCost")
            RatesSession.Lookup(frmCost, "txtProduct", "P1")
            ' Row 0 is P1's row after the lookup. The floor cost is typed into the same row.
            TypeCell(grdCost, 0, "CostPrice", "5.25")
            TypeCell(grdCost, 0, "FloorCost", "4")
            ' Saving asks a question, which AnsweringYes answers Yes.
            AnsweringYes(s, Sub() RatesSession.Ctl(frmCost, "btnSave").PerformClick())
            ' Clearing the product lets the group listing cover both GRP1 products.
            RatesSession.Ctl(frmCost, "txtProduct").Text = ""
            RatesSession.Lookup(frmCost, "txtProductGroup", "GRP1")
            RatesSession.Ctl(frmCost, "btnListProducts").PerformClick()
            Assert.Equal(2, grdCost.Rows.Count)
            ' With percents chosen, the amount 10 means +10 % on each listed cost.
            RatesSession.Ctl(frmCost, "rdoPercents").Checked = True
            RatesSession.Ctl(frmCost, "txtAmount").Text = "10"
            ' Preview works out the filled costs in the grid, and Save writes them. Either step
            ' may ask a question, so both run inside AnsweringYes.
            AnsweringYes(s, Sub()
                                RatesSession.Ctl(frmCost, "btnPreviewResult").PerformClick()
                                RatesSession.Ctl(frmCost, "btnSave").PerformClick()
                            End Sub)
            ' 5.25 + 10% at the 4 decimals of COST_PRECISION_RESULT; P2 had no cost and stays unsaved.
            Assert.Equal({"1|5.775|4|0"}, Cells(s, "SELECT ProductID, CostPrice, FloorCost, ProvisionalFlag FROM ProductCost"))
            ' The cast gives access to SystemType, which is set before the product is browsed.
            Dim frmListing As frmProductCostListing = s.frmMainWindow.GetMenuForm("mnuProductCost_Listbox", True)
            ' Opened for the warehouse system, the product box browses every principal's products; the user picks the first, P1.
            frmListing.SystemType = DBStructure.WMS_CommonFunction.e_SystemType.WMS_System
            ' (An empty listing, or an error box, is closed so that the run goes on.)
            Using tmrUser As New Timer With {.Interval = 100}
                AddHandler tmrUser.Tick, Sub()
                                             For Each frmOpen In Application.OpenForms.Cast(Of Form).Where(Function(frm) frm.Visible AndAlso {"Listing", "MessageBoxForm"}.Contains(frm.GetType.Name)).ToList
                                                 If frmOpen.GetType.Name = "Listing" Then RatesSession.Ctl(frmOpen, "btnSelect").PerformClick()
                                                 frmOpen.Close()
                                             Next
                                         End Sub
                tmrUser.Start()
                ' Messages are unsuppressed only around the browse click, so a box it raises is
                ' really shown and then closed by the timer.
                s.chlHandler.SuppressMessages = False
                RatesSession.Ctl(frmListing, "btnBrowseProduct").PerformClick()
                s.chlHandler.SuppressMessages = True
            End Using
            ' The product box's ID holds the picked product's ID: 1 is P1.
            Assert.Equal(1L, CLng(RatesSession.Ctl(frmListing, "txtProduct").ID))
            ' The listing then holds only P1's saved cost row.
            Assert.Equal(1, CType(RatesSession.Ctl(frmListing, "dgListing"), DataGridView).Rows.Count)
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' Covers a price typed into a level column and saved for today, then a +10 % fill on the
    ''' ticked level saved with a date a week later.
    ''' </summary>
    <Fact>
    Public Sub ProductPriceLevelsSaveATypedPriceAndAPercentageOnTheChosenLevel()
        Using s = NewSession()
            Dim frmLevels = s.frmMainWindow.GetMenuForm("mnuProductPriceLevels", True)
            Dim grdPrices As DataGridView = RatesSession.Ctl(frmLevels, "grdPriceLevel")
            RatesSession.Lookup(frmLevels, "txtProduct", "P1")
            ' Two rows, one for each of P1's units; the EA assertion below shows that row 0 is EA.
            ' Columns are named by price-level ID, so column "1" is LIST.
            Assert.Equal(2, grdPrices.Rows.Count)
            TypeCell(grdPrices, 0, "1", "20")
            AnsweringYes(s, Sub() RatesSession.Ctl(frmLevels, "btnSave").PerformClick())
            ' Level LIST ticked, +10 %, saved a week later.
            TypeCell(RatesSession.Ctl(frmLevels, "grdPriceLevelSelect"), 0, "Selected", "1")
            RatesSession.Ctl(frmLevels, "txtAmount").Text = "10"
            ' A later effective date adds a second row rather than replacing today's.
            RatesSession.Ctl(frmLevels, "dtpEffectiveDate").Value = Today.AddDays(7)
            AnsweringYes(s, Sub()
                                RatesSession.Ctl(frmLevels, "btnPreviewResult").PerformClick()
                                RatesSession.Ctl(frmLevels, "btnSave").PerformClick()
                            End Sub)
            ' DATEDIFF against the current date gives 0 for today's save and 7 for the later one.
            ' The filled price is 20 + 10 % = 22.
            Assert.Equal({"0|20", "7|22"}, Cells(s, "SELECT DATEDIFF(DAY, GETDATE(), EffectiveDate), Price FROM ProductPriceLevel WHERE PriceLevelID = 1 AND UOMID = " & EA(s) & " ORDER BY EffectiveDate"))
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' Covers prices whose levels last changed on different dates showing on one grid row, and
    ''' being saved again together as today's row.
    ''' </summary>
    <Fact>
    Public Sub ProductPriceLevelsChangedOnDifferentDatesShowAndSaveOnOneRow()
        Using s = NewSession()
            ' LIST is 20 from 1 January 2024 and TRADE is 18 from 1 January 2025, both for P1 in
            ' EA.
            s.Exec("INSERT INTO ProductPriceLevel (ProductID, UOMID, EffectiveDate, PriceLevelID, Price) VALUES (1, " & EA(s) & ", '2024-01-01', 1, 20), (1, " & EA(s) & ", '2025-01-01', 2, 18)")
            Dim frmLevels = s.frmMainWindow.GetMenuForm("mnuProductPriceLevels", True)
            RatesSession.Lookup(frmLevels, "txtProduct", "P1")
            ' Nothing is typed; the save alone writes the row as loaded.
            AnsweringYes(s, Sub() RatesSession.Ctl(frmLevels, "btnSave").PerformClick())
            ' LIST last changed in 2024 and TRADE in 2025: both prices are saved again as they stand.
            Assert.Equal({"1|20", "2|18"}, Cells(s, "SELECT PriceLevelID, Price FROM ProductPriceLevel WHERE DATEDIFF(DAY, GETDATE(), EffectiveDate) = 0 AND UOMID = " & EA(s) & " ORDER BY PriceLevelID"))
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' Covers a fill with an amount but no ticked level, which must be refused with a prompt.
    ''' </summary>
    <Fact>
    Public Sub ProductPriceLevelsFillWithNoLevelTickedAsksForOne()
        Using s = NewSession()
            Dim frmLevels = s.frmMainWindow.GetMenuForm("mnuProductPriceLevels", True)
            RatesSession.Lookup(frmLevels, "txtProduct", "P1")
            RatesSession.Ctl(frmLevels, "txtAmount").Text = "10"
            ' Preview refuses and leaves the message keyed frmProductPriceLevels_1 in the log.
            RatesSession.Ctl(frmLevels, "btnPreviewResult").PerformClick()
            Assert.Contains(s.chlHandler.GetMLMessage("frmProductPriceLevels_1"), s.chlHandler.MessageLog)
            ' Both levels are still offered for ticking.
            Assert.Equal(2, CType(RatesSession.Ctl(frmLevels, "grdPriceLevelSelect"), DataGridView).Rows.Count)
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' Covers the price level listing filtered by a list-price date picked from its own dialog.
    ''' </summary>
    <Fact>
    Public Sub PriceLevelListingPicksTheListPriceDateFromItsDialog()
        Using s = NewSession()
            ' There are two list dates: 1 January, with LIST at 20 and TRADE at 18, and 1 June,
            ' with LIST alone at 22.
            s.Exec("INSERT INTO ProductPriceLevel (ProductID, UOMID, EffectiveDate, PriceLevelID, Price) VALUES (1, " & EA(s) & ", '2026-01-01', 1, 20), (1, " & EA(s) & ", '2026-01-01', 2, 18), (1, " & EA(s) & ", '2026-06-01', 1, 22)")
            ' ProductID and UOMID are set before Show, so the form opens already filtered to P1 in
            ' EA.
            Dim frmListing As frmProductPriceLevelsListing = s.frmMainWindow.GetMenuForm("mnuProductPriceLevels_Listbox", False)
            frmListing.ProductID = 1
            frmListing.UOMID = EA(s)
            frmListing.Show()
            ' OnDialog runs the given code when a form of that name opens. Row 1 of the dates grid
            ' is taken, then Select is clicked.
            RatesSession.OnDialog("frmProductListPriceDateListing", Sub(frmDates)
                                                                        Dim grdDates As DataGridView = RatesSession.Ctl(frmDates, "dgListing")
                                                                        RatesSession.ClickCell(grdDates, 1, "EffectiveDate")
                                                                        RatesSession.Ctl(frmDates, "btnSelect").PerformClick()
                                                                    End Sub)
            RatesSession.Ctl(frmListing, "btnBrowseListPrice").PerformClick()
            ' The prices of the latest list on or before the picked 1 June.
            Dim grdPrices As DataGridView = RatesSession.Ctl(frmListing, "dgListing")
            ' Only LIST's 22 is shown. TRADE's 18 and LIST's 20 both belong to the 1 January list,
            ' which the 1 June list replaces.
            Assert.Equal({"22"}, grdPrices.Rows.Cast(Of DataGridViewRow).Select(Function(row) CStr(CType(row.DataBoundItem, DataRowView)("Price"))))
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' Covers a price typed for a product group and another level filled from the typed one using
    ''' its default discount.
    ''' </summary>
    <Fact>
    Public Sub GroupPriceLevelsSaveATypedPriceAndFillALevelFromItsDefaultDiscount()
        Using s = NewSession()
            Dim frmGroup = s.frmMainWindow.GetMenuForm("mnuProductGroupPriceLevels", True)
            Dim grdPrices As DataGridView = RatesSession.Ctl(frmGroup, "grdPriceLevel")
            RatesSession.Lookup(frmGroup, "txtProductGroup", "GRP1")
            ' Lists the group rows that the price grid edits.
            RatesSession.Ctl(frmGroup, "btnListGroups").PerformClick()
            TypeCell(grdPrices, 0, "1", "30")
            ' Item 1 is the second level, TRADE, whose filled price the assertion checks.
            CType(RatesSession.Ctl(frmGroup, "lstPriceLevel"), CheckedListBox).SetItemChecked(1, True)
            AnsweringYes(s, Sub()
                                RatesSession.Ctl(frmGroup, "btnFill").PerformClick()
                                RatesSession.Ctl(frmGroup, "btnSave").PerformClick()
                            End Sub)
            ' TRADE is the list price less its default 10 %.
            Assert.Equal({"1|30", "2|27"}, Cells(s, "SELECT PriceLevelID, Price FROM ProductPriceLevel WHERE ProductGroupID > 0 AND UOMID = " & EA(s) & " ORDER BY PriceLevelID"))
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' Covers a promotion saved from the entry screen, a refused second save under the same code,
    ''' and the listing opening the promotion for edit and for view.
    ''' </summary>
    <Fact>
    Public Sub PromotionEntrySavesAndTheListingOpensItForEditAndView()
        Using s = NewSession()
            Dim frmEntry = s.frmMainWindow.GetMenuForm("mnuPromotionPricing_Entry", True)
            RatesSession.Ctl(frmEntry, "txtCode").Text = "PROMO1"
            ' Runs the code through its lookup, as a user leaving the box would. A new code finds
            ' nothing, so entry goes on.
            RatesSession.Ctl(frmEntry, "txtCode").LookupCode(False)
            RatesSession.Ctl(frmEntry, "txtDescription").Text = "Summer"
            ' The single-customer and single-product choices come before their lookups.
            RatesSession.Ctl(frmEntry, "rdoCustomer").Checked = True
            RatesSession.Lookup(frmEntry, "txtCustomer", "ACME")
            RatesSession.Ctl(frmEntry, "rdoProduct").Checked = True
            RatesSession.Lookup(frmEntry, "txtProduct", "P1")
            RatesSession.Ctl(frmEntry, "txtSalesQty").Text = "10"
            RatesSession.Ctl(frmEntry, "rdoSupplyFree").Checked = True
            RatesSession.Ctl(frmEntry, "txtFreeQty").Text = "1"
            RatesSession.Ctl(frmEntry, "btnSave").PerformClick()
            Const SQL_PROMOTION = "SELECT P.Code, P.Description, P.PriceType, P.CustomerID, P.ProductID, U.Code, T.Code, P.Qty, P.FreeQty FROM PromotionPrice P INNER JOIN Param T ON T.ID = P.PromotionTypeID INNER JOIN Param U ON U.ID = P.UOMID"
            ' The row holds price type 1, customer 1 and product 1, the sales unit EA, type
            ' SUPPLY_FREE, quantity 10 and free quantity 1.
            Assert.Equal({"PROMO1|Summer|1|1|1|EA|SUPPLY_FREE|10|1"}, Cells(s, SQL_PROMOTION))
            ' The code of an existing promotion is not taken again.
            RatesSession.Ctl(frmEntry, "txtCode").Text = "PROMO1"
            RatesSession.Ctl(frmEntry, "txtCode").LookupCode(False)
            RatesSession.Ctl(frmEntry, "btnSave").PerformClick()
            ' Exactly one logged message mentions "exists", and it is the standard code-exists
            ' message for Code.
            Assert.Equal({s.chlHandler.GetMLMessage("stdCodeExists", "Code")}, s.chlHandler.MessageLog.Where(Function(sMsg) sMsg.Contains("exists")))
            ' The refused save adds no second promotion.
            Assert.Single(s.Rows("SELECT ID FROM PromotionPrice"))
            Dim frmListing = s.frmMainWindow.GetMenuForm("mnuPromotionPricing_Listbox", True)
            Dim grdListing As DataGridView = RatesSession.Ctl(frmListing, "dgListing")
            RatesSession.ClickCell(grdListing, 0, "Code")
            RatesSession.ClickMenu(grdListing, "mnuPromotionPricing_Edit")
            Dim frmEdit = s.OpenForm("frmSalesPromotionPriceEdit")
            ' The edit form shows the customer's name rather than its code, and keeps the
            ' supply-free choice.
            Assert.Equal({"PROMO1", "Acme Pty Ltd", "True"}, {RatesSession.Ctl(frmEdit, "txtCode").Text, RatesSession.Ctl(frmEdit, "txtCustomer").Text, RatesSession.Ctl(frmEdit, "rdoSupplyFree").Checked.ToString})
            RatesSession.Ctl(frmEdit, "txtDescription").Text = "Summer sale"
            RatesSession.Ctl(frmEdit, "btnSave").PerformClick()
            Assert.Equal({"PROMO1|Summer sale|1|1|1|EA|SUPPLY_FREE|10|1"}, Cells(s, SQL_PROMOTION))
            ' After the save no record lock is left, so the row can be opened again.
            Assert.Empty(s.Rows("SELECT ID FROM RecordLock"))
            RatesSession.ClickMenu(grdListing, "mnuPromotionPricing_View")
            ' The view form opens read-only, with Save disabled.
            Assert.False(RatesSession.Ctl(s.OpenForm("frmSalesPromotionPriceView"), "btnSave").Enabled)
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' Covers a promotion for a list of customers and a list of products, saved with its lines.
    ''' </summary>
    <Fact>
    Public Sub PromotionForSeveralCustomersAndProductsSavesItsLines()
        Using s = NewSession()
            Dim frmEntry = s.frmMainWindow.GetMenuForm("mnuPurchasePromotionPrice_Entry", True)
            RatesSession.Ctl(frmEntry, "txtCode").Text = "MULTI"
            RatesSession.Ctl(frmEntry, "txtDescription").Text = "Two products"
            RatesSession.Ctl(frmEntry, "rdoMultiCustomer").Checked = True
            Dim grdCustomers As DataGridView = RatesSession.Ctl(frmEntry, "grdCustomers")
            ' Each customer code goes into its own grid row; the products below are entered the
            ' same way.
            TypeCell(grdCustomers, 0, "CustomerCode", "ACME")
            TypeCell(grdCustomers, 1, "CustomerCode", "BOLT")
            RatesSession.Ctl(frmEntry, "rdoMultiple").Checked = True
            Dim grdProducts As DataGridView = RatesSession.Ctl(frmEntry, "grdProducts")
            TypeCell(grdProducts, 0, "ProductCode", "P1")
            TypeCell(grdProducts, 1, "ProductCode", "P2")
            RatesSession.Ctl(frmEntry, "txtSalesQty").Text = "10"
            RatesSession.Ctl(frmEntry, "rdoDiscount").Checked = True
            RatesSession.Ctl(frmEntry, "txtDiscount").Text = "2.5"
            RatesSession.Ctl(frmEntry, "btnSave").PerformClick()
            ' A discount promotion has price type 2, against 1 for supply-free in the test above.
            ' Both multiple flags are 1, and the discount is 2.5.
            Assert.Equal({"MULTI|2|1|1|2.5"}, Cells(s, "SELECT Code, PriceType, MultipleProductsFlag, MultipleCustomersFlag, Discount FROM PromotionPrice"))
            ' Each product line takes that product's sales unit, EA.
            Assert.Equal({"1|EA", "2|EA"}, Cells(s, "SELECT L.ProductID, U.Code FROM PromotionPriceProduct L INNER JOIN Param U ON U.ID = L.UOMID ORDER BY L.ProductID"))
            ' Both customer lines belong to promotion 1, in the order they were typed.
            Assert.Equal({"1|ACME", "1|BOLT"}, Cells(s, "SELECT L.PromotionPriceID, D.DebtorNo FROM PromotionPriceCustomer L INNER JOIN Debtor D ON D.ID = L.CustomerID ORDER BY L.ID"))
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' Runs on a bare session, with no levels entered beforehand, so the screen starts with only
    ''' its blank new row.
    ''' </summary>
    <Fact>
    Public Sub PriceLevelsAreEnteredUpToTheMaximumNumberOfLevels()
        Using s As New RatesSession
            ' The preference that limits the number of price levels is set to 2.
            s.Exec("UPDATE ClientPreferences SET DefaultID = 2, Value = '2' WHERE PrefGroup = 'PRICE_LEVEL' AND PrefKey = 'MAX_PRICE_LEVEL'")
            Dim frmLevels = s.frmMainWindow.GetMenuForm("mnuPriceLevel", True)
            Dim grdLevels As DataGridView = RatesSession.Ctl(frmLevels, "grdPriceLevel")
            For Each sLevel In {"LIST|0|0", "TRADE|1|10"}
                Dim sPart = sLevel.Split("|"c)
                ' The last row is always the grid's blank new row; typing into it adds a level.
                Dim iRow = grdLevels.Rows.Count - 1
                TypeCell(grdLevels, iRow, "Code", sPart(0))
                TypeCell(grdLevels, iRow, "Description", sPart(0))
                TypeCell(grdLevels, iRow, "DiscountLevel", sPart(1))
                TypeCell(grdLevels, iRow, "DefaultDiscount", sPart(2))
            Next
            ' At the maximum of 2 no blank line is offered for a third level.
            Assert.Equal(2, grdLevels.Rows.Count)
            RatesSession.Ctl(frmLevels, "btnSave").PerformClick()
            ' Both levels are saved by user 1, ordered by discount level.
            Assert.Equal({"LIST|0|0|1", "TRADE|1|10|1"}, Cells(s, "SELECT Code, DiscountLevel, DefaultDiscount, UserID FROM PriceLevel ORDER BY DiscountLevel"))
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' Covers rounding rules entered for each last digit, then used by the cost screen's fill.
    ''' </summary>
    <Fact>
    Public Sub RoundingRulesAreEnteredForEachLastDigitOnANewDatabase()
        Using s As New RatesSession
            Dim frmRules = s.frmMainWindow.GetMenuForm("mnuRounding", True)
            Dim grdRules As DataGridView = RatesSession.Ctl(frmRules, "grdRounding")
            ' The grid offers ten rows, one for each last digit from 0 to 9.
            Assert.Equal(10, grdRules.Rows.Count)
            For iDigit = 0 To 9
                ' Digits 0 to 4 round down to 0, and digits 5 to 9 round up to 9.
                TypeCell(grdRules, iDigit, "DirectionCode", If(iDigit < 5, "DOWN", "UP"))
                TypeCell(grdRules, iDigit, "NearestValue", If(iDigit < 5, "0", "9"))
            Next
            RatesSession.Ctl(frmRules, "btnSave").PerformClick()
            ' Spot check of digits 0, 5 and 9, joined with the direction's code.
            Assert.Equal({"0|DOWN|0", "5|UP|9", "9|UP|9"}, Cells(s, "SELECT R.Digit, D.Code, R.NearestValue FROM Rounding R INNER JOIN Param D ON D.ID = R.DirectionID WHERE R.Digit IN (0, 5, 9) ORDER BY R.Digit"))
            ' The cost screen rounds a filled cost by the rule of its last digit: 5.25 + 10 % = 5.775, up to 5.779.
            s.Exec("INSERT INTO Product (Code, LongDescription) VALUES ('P1', 'Widget')")
            s.Exec("INSERT INTO ProductCost (ProductID, EffectiveDate, CostPrice) VALUES (1, '2026-01-01', 5.25)")
            Dim frmCost = s.frmMainWindow.GetMenuForm("mnuProductCost", True)
            RatesSession.Lookup(frmCost, "txtProduct", "P1")
            RatesSession.Ctl(frmCost, "rdoPercents").Checked = True
            RatesSession.Ctl(frmCost, "txtAmount").Text = "10"
            ' The fill applies the rounding rules only while this box is ticked.
            RatesSession.Ctl(frmCost, "chkRounding").Checked = True
            AnsweringYes(s, Sub() RatesSession.Ctl(frmCost, "btnPreviewResult").PerformClick())
            ' The previewed cost is read from the grid's data, since nothing has been saved.
            Assert.Equal(5.779D, CDec(CType(RatesSession.Ctl(frmCost, "grdProductCost").DataSource, DataView)(0)("CostPrice")))
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' Covers swapping two pricing-method priorities, then refusing a priority that leaves a gap.
    ''' </summary>
    <Fact>
    Public Sub PricingMethodPrioritiesAreReorderedAndAGapIsRefused()
        Using s As New RatesSession
            Dim frmPriority = s.frmMainWindow.GetMenuForm("mnuPricingMethodPriority", True)
            Dim grdPriority As DataGridView = RatesSession.Ctl(frmPriority, "grdPricingMethodPriority")
            ' Rows 0 and 1 swap priorities 1 and 2, so row 0's method moves to second place.
            TypeCell(grdPriority, 0, "Priority", "2")
            TypeCell(grdPriority, 1, "Priority", "1")
            RatesSession.Ctl(frmPriority, "btnSave").PerformClick()
            ' After the swap CUSTOMER_PRICE is first and SPECIAL_PRICE second.
            Assert.Equal({"CUSTOMER_PRICE", "SPECIAL_PRICE"}, Cells(s, "SELECT Code FROM PricingMethodPriority WHERE Priority IN (1, 2) ORDER BY Priority"))
            ' Priority 40 leaves a gap in the sequence, so the save is refused and nothing is
            ' written.
            TypeCell(grdPriority, 0, "Priority", "40")
            RatesSession.Ctl(frmPriority, "btnSave").PerformClick()
            Assert.Contains(s.chlHandler.GetMLMessage("frmPricingMethodPriority_1"), s.chlHandler.MessageLog)
            Assert.Empty(s.Rows("SELECT ID FROM PricingMethodPriority WHERE Priority = 40"))
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' Covers customer costs that are typed, copied from product costs, updated by a second save,
    ''' and filled with rounding under a decimal-comma culture.
    ''' </summary>
    <Fact>
    Public Sub CustomerProductCostsAreTypedOrCopiedFromTheProductCosts()
        Using s = NewSession()
            ' Only P1 has a product cost, 8; P2 has none.
            s.Exec("INSERT INTO ProductCost (ProductID, EffectiveDate, CostPrice) VALUES (1, '2026-01-01', 8)")
            ' The rounding rules: a last digit below 5 down to 0, from 5 up to 9.
            For iDigit = 0 To 9
                ' Digits 0 to 4 use the DOWN direction with nearest value 0, and digits 5 to 9 use
                ' UP with 9.
                s.Exec("INSERT INTO Rounding (Digit, DirectionID, NearestValue) SELECT " & iDigit & ", ID, " & If(iDigit < 5, "0", "9") & " FROM Param WHERE Param = 'ROUNDING_DIRECTION' AND Code = '" & If(iDigit < 5, "DOWN", "UP") & "'")
            Next
            Dim frmCost = s.frmMainWindow.GetMenuForm("mnuCustomerProductCost", True)
            Dim grdCost As DataGridView = RatesSession.Ctl(frmCost, "grdProductCost")
            RatesSession.Lookup(frmCost, "txtCustomer", "ACME")
            ' Lists the products for ACME: row 0 is P1 and row 1 is P2.
            RatesSession.Ctl(frmCost, "btnListProducts").PerformClick()
            TypeCell(grdCost, 1, "CostPrice", "6.5")
            AnsweringYes(s, Sub()
                                ' The copy replaces P1's cost with its product cost, 8. P2 has no
                                ' product cost to copy.
                                RatesSession.Ctl(frmCost, "btnCopyFromProductCost").PerformClick()
                                RatesSession.Ctl(frmCost, "btnSave").PerformClick()
                            End Sub)
            ' P1 takes its product cost; P2 has none and keeps the typed cost. A second save updates the rows, by the same user.
            Assert.Equal({"1|1|8|1", "1|2|6.5|1"}, Cells(s, "SELECT CustomerID, ProductID, CostPrice, UserID FROM CustomerProductCost ORDER BY ProductID"))
            TypeCell(grdCost, 1, "CostPrice", "7")
            AnsweringYes(s, Sub() RatesSession.Ctl(frmCost, "btnSave").PerformClick())
            Assert.Equal({"1|1|8|1", "1|2|7|1"}, Cells(s, "SELECT CustomerID, ProductID, CostPrice, UserID FROM CustomerProductCost ORDER BY ProductID"))
            ' Filled under a culture that writes a decimal comma, 8 and 7 + 10 % round on their last decimal digit, up to 9.
            EngineDb.UnderDecimalComma(Sub()
                                           RatesSession.Ctl(frmCost, "rdoPercents").Checked = True
                                           RatesSession.Ctl(frmCost, "txtAmount").Text = "10"
                                           RatesSession.Ctl(frmCost, "chkRounding").Checked = True
                                           ' 8 + 10 % = 8.8 and 7 + 10 % = 7.7. Each last digit, 8
                                           ' and 7, is 5 or more, so both round up to 9, giving
                                           ' 8.9 and 7.9.
                                           AnsweringYes(s, Sub() RatesSession.Ctl(frmCost, "btnFillPrice").PerformClick())
                                       End Sub)
            ' The filled costs are read from the grid's data, in row order P1 then P2.
            Assert.Equal({8.9D, 7.9D}, CType(grdCost.DataSource, DataView).Cast(Of DataRowView).Select(Function(drv) CDec(drv("CostPrice"))).ToArray)
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' Covers the rate card dialog refusing to print without a customer, then printing ACME's card
    ''' to a preview.
    ''' </summary>
    <Fact>
    Public Sub RateCardDialogAsksForACustomerThenPrints()
        Using s As New RatesSession
            ' Enters ACME's rate for zone SYD. Its two breaks, 0 and 100, carry the rates 0.5 and
            ' 0.4 that the card must show. The returned form is closed.
            s.EnterRate("mnuPricing_Entry", "FR", {"ACME", "SYD"}, #1/1/2025#, "10", "", New Decimal() {0, 5, 0.5D}, New Decimal() {100, 0, 0.4D}).Close()
            Dim frmPreview As Form = Nothing
            Dim sPreviewPages = ""
            Dim oArguments As Object() = Nothing
            ' The first Print, with no customer, logs the empty-customer message. The customer is
            ' then looked up, a handler is set up for the preview, the arguments are captured, and
            ' Print is clicked again.
            RatesSession.OnDialog("frmCustomerRatePrinting", Sub(frmDialog)
                                                                 RatesSession.Ctl(frmDialog, "btnPrint").PerformClick()
                                                                 RatesSession.Lookup(frmDialog, "txtCustomer", "ACME")
                                                                 RatesSession.OnDialog("Form", Sub(frm)
                                                                                                   frmPreview = frm
                                                                                                   ' The last item on the preview's tool strip gives
                                                                                                   ' the page count in the form "n page(s)".
                                                                                                   sPreviewPages = frm.Controls.OfType(Of ToolStrip).First.Items.Cast(Of ToolStripItem).Last.Text
                                                                                                   frm.Close()
                                                                                               End Sub)
                                                                 ' These arguments are captured from the dialog's
                                                                 ' chosen customer and date, so the pages can be
                                                                 ' rebuilt below. The empty array is replaced by the
                                                                 ' call.
                                                                 oArguments = {CType(frmDialog, frmCustomerRatePrinting).CustomerID, CType(frmDialog, frmCustomerRatePrinting).EffectiveDate, New String() {}, False}
                                                                 RatesSession.Ctl(frmDialog, "btnPrint").PerformClick()
                                                             End Sub)
            Dim prnRates As New DalneLix.TransportPricingPrinting(s.Connection)
            ' PrintPriceList opens the dialog, which the handler above drives, and returns True.
            Assert.True(prnRates.PrintPriceList())
            Assert.Equal("Print Preview", frmPreview?.Text)
            Assert.Contains(s.chlHandler.GetMLMessage("stdEmptyInvalid", "Customer"), s.chlHandler.MessageLog)
            ' The card previewed is ACME's on the date asked for: the preview shows its pages, which list the customer and the two breaks of zone SYD.
            Assert.True(prnRates.GetType().GetMethod("SetPrintingPages", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(prnRates, oArguments))
            ' The preview reports as many pages as SetPrintingPages built.
            Assert.Equal(CType(oArguments(2), String()).Length & " page(s)", sPreviewPages)
            ' Joins the pages, takes the text of each LABEL element with the regex, and joins the
            ' texts with "|". Empty labels show up as adjacent bars, as in "||".
            Dim sTexts = String.Join("|", Text.RegularExpressions.Regex.Matches(String.Join("", CType(oArguments(2), String())), ">([^<]*)</LABEL>").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value))
            Assert.Contains("ACME Acme Pty Ltd", sTexts)
            Assert.Contains("|SYD Sydney||0|$0.5|0|", sTexts)
            Assert.Contains("|SYD Sydney||100|$0.4|0|", sTexts)
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

End Class
