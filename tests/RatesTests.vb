Imports Xunit
Imports Pricing

''' <summary>
''' The program as a user runs it on a new database (the pricing.db beside the tests, deleted first):
''' the main window of CreateMainWindow, screens opened by menu key, controls set and buttons clicked.
''' </summary>
Public Class RatesSession
    Implements IDisposable

    ''' <summary>
    ''' The main window built by modStart.CreateMainWindow. Every screen in these tests is opened
    ''' through its GetMenuForm, and Dispose releases it when the session ends.
    ''' </summary>
    Public frmMainWindow As frmMain
    ''' <summary>
    ''' The handler taken from the main window. Tests read its ErrorLog and MessageLog after each
    ''' step, and switch SuppressMessages off and on around steps that must show a real dialog.
    ''' </summary>
    Public chlHandler As CentralHandlerLibrary.Handler

    ''' <summary>
    ''' Pass bFreshDatabase = True to delete pricing.db from the test binary folder before the
    ''' window is built, so the program starts on a new database. Pass False to keep the file, so a
    ''' second session opened inside another sees the rows already written, for example after a test
    ''' changes the super-user flag. Seed rows are inserted only on a fresh start.
    ''' </summary>
    Public Sub New(Optional ByVal bFreshDatabase As Boolean = True)
        Dim sFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pricing.db")
        If bFreshDatabase AndAlso IO.File.Exists(sFile) Then IO.File.Delete(sFile)
        frmMainWindow = modStart.CreateMainWindow()
        chlHandler = frmMainWindow.Handler
        ' Messages are suppressed before the window is shown. The tests then read refusals from
        ' MessageLog instead of answering a message box. The delete and browse steps turn this off
        ' only around the click that must raise a real dialog.
        chlHandler.SuppressMessages = True
        frmMainWindow.Show()
        ' Seeds one row in each table the rate screens look up: debtor ACME, charge zone SYD,
        ' creditor TRUCKCO, a subcontractor with its zone METRO, and warehouse WH1. The tests
        ' expect each of these to get ID 1 on the new database; for example, the first test
        ' asserts PricingTableID_1 = 1 for ACME.
        If bFreshDatabase Then
            Exec("INSERT INTO Debtor (DebtorNo, DebtorName) VALUES ('ACME', 'Acme Pty Ltd')")
            Exec("INSERT INTO ChargeZone (Code, Description) VALUES ('SYD', 'Sydney')")
            Exec("INSERT INTO Creditor (Code, Name) VALUES ('TRUCKCO', 'Truck Co')")
            ' CreditorID 1 refers to the TRUCKCO row inserted just above, so this insert must come
            ' after it.
            Exec("INSERT INTO TMS_Subcontractor (CreditorID) VALUES (1)")
            ' SubcontractorID 1 refers to the subcontractor row just inserted, so the order of
            ' these inserts matters.
            Exec("INSERT INTO TMS_SubcontractorZone (SubcontractorID, Code, Description) VALUES (1, 'METRO', 'Metro')")
            Exec("INSERT INTO WMS_Warehouse (Code, Description) VALUES ('WH1', 'Main warehouse')")
        End If
    End Sub

    ''' <summary>
    ''' The connection the pricing services need is read by reflection from the main window's
    ''' non-public field _typConnection, because the window does not expose it.
    ''' </summary>
    Public ReadOnly Property Connection As DBStructure.clsConnectionVars
        Get
            Return Ctl(frmMainWindow, "_typConnection")
        End Get
    End Property

    ''' <summary>
    ''' The SQL text is the assert message, so a failing statement names itself in the test output.
    ''' </summary>
    Public Sub Exec(ByVal sSQL As String)
        Assert.True(chlHandler.DatabaseObject.ExecSQL(sSQL), sSQL)
    End Sub

    ''' <summary>
    ''' Returns the rows of the query's DataTable. Callers index row 0 directly, so a query that
    ''' returns nothing fails at that index.
    ''' </summary>
    Public Function Rows(ByVal sSQL As String) As DataRowCollection
        Return chlHandler.DatabaseObject.GetDataTable(sSQL).Rows
    End Function

    ''' <summary>A control (or field) of a screen by name.</summary>
    Public Shared Function Ctl(ByVal oForm As Object, ByVal sName As String) As Object
        ' Searches the runtime type first, then each base type in turn. DeclaredOnly limits each
        ' search to one level, so a control declared on a base form is found when the walk reaches
        ' that base. At each level a property wins over a field of the same name. If no level has
        ' the member, MissingMemberException names it. The result is Object, so callers use it
        ' late-bound.
        Dim typType As Type = oForm.GetType()
        Const eFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly
        While typType IsNot Nothing
            Dim pInfo = typType.GetProperty(sName, eFlags)
            ' GetValue with Nothing as the index arguments reads a property that takes no
            ' parameters.
            If pInfo IsNot Nothing Then Return pInfo.GetValue(oForm, Nothing)
            Dim fInfo = typType.GetField(sName, eFlags)
            If fInfo IsNot Nothing Then Return fInfo.GetValue(oForm)
            typType = typType.BaseType
        End While
        Throw New MissingMemberException(sName)
    End Function

    ''' <summary>Types a code into a look-up box and leaves it.</summary>
    Public Shared Sub Lookup(ByVal oForm As Object, ByVal sBox As String, ByVal sCode As String)
        ' The box is used late-bound: any control with Text, LookupCode and ID will do. An ID
        ' greater than 0 shows the code matched a record. The assert message names the box and the
        ' code, for example "txtPricingCode GF".
        Dim txtBox = Ctl(oForm, sBox)
        txtBox.Text = sCode
        txtBox.LookupCode(False)
        Assert.True(txtBox.ID > 0, sBox & " " & sCode)
    End Sub

    ''' <summary>Clicks a cell of a grid (row index, column field).</summary>
    Public Shared Sub ClickCell(ByVal grdGrid As DataGridView, ByVal iRow As Integer, ByVal sField As String)
        ' Finds the column by its DataPropertyName, not its Name. For example, "MinimumValue"
        ' finds the column bound to that field whatever the column is called. First throws if no
        ' column is bound to sField. Setting CurrentCell moves the selection as a click would, and
        ' DoEvents then handles pending messages so the screen reacts before the next step.
        grdGrid.CurrentCell = grdGrid.Rows(iRow).Cells(grdGrid.Columns.Cast(Of DataGridViewColumn).First(Function(col) col.DataPropertyName = sField).Index)
        Application.DoEvents()
    End Sub

    Public Shared Sub ClickMenu(ByVal grdGrid As Control, ByVal sMenu As String)
        ' Clicks the context-menu item by its item name, so the grid's ContextMenuStrip must
        ' contain an item with exactly that name. DoEvents lets the screen finish processing
        ' before the caller checks the result.
        grdGrid.ContextMenuStrip.Items(sMenu).PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>Runs actDialog on the dialog of type sType once it shows (a modal dialog the next step opens).</summary>
    Public Shared Sub OnDialog(ByVal sType As String, ByVal actDialog As Action(Of Form))
        ' This must be called before the step that opens the dialog, because ShowDialog blocks
        ' that step until the dialog closes. The WinForms timer ticks on the UI thread inside the
        ' dialog's own message loop. Every 100 ms it looks for a visible open form whose type name
        ' equals sType, and runs actDialog once it finds one.
        Dim tmrWait As New Timer With {.Interval = 100}
        AddHandler tmrWait.Tick, Sub()
                                     Dim frmDialog = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(frm) frm.GetType().Name = sType AndAlso frm.Visible)
                                     If frmDialog Is Nothing Then Exit Sub
                                     ' The timer is stopped before the action runs. Otherwise a
                                     ' slow action, or a second dialog the action opens, could
                                     ' meet another tick and run the action again.
                                     tmrWait.Stop()
                                     actDialog(frmDialog)
                                 End Sub
        tmrWait.Start()
    End Sub

    ''' <summary>
    ''' Walks depth first: each child comes just before its own descendants, at any depth. The
    ''' parent itself is not included. This lets a button inside a panel of a message box be found
    ''' by its text.
    ''' </summary>
    Public Shared Function AllControls(ByVal ctlParent As Control) As IEnumerable(Of Control)
        Return ctlParent.Controls.Cast(Of Control).SelectMany(Function(ctl) {ctl}.Concat(AllControls(ctl)))
    End Function

    ''' <summary>
    ''' Application.OpenForms lists forms in the order they opened, so Last returns the newest
    ''' screen with that Name. For example, when the edit screen is opened a second time, the second
    ''' one is returned. Last throws if no open form has the name.
    ''' </summary>
    Public Function OpenForm(ByVal sName As String) As Form
        Return Application.OpenForms.Cast(Of Form).Last(Function(frm) frm.Name = sName)
    End Function

    ''' <summary>
    ''' Enters a rate on the entry screen of sMenuKey: code, criteria, effective date, minimum, and the
    ''' fixed value or the quantity breaks {from, fixed, per unit}; then Save as New. Returns the screen.
    ''' </summary>
    Public Function EnterRate(ByVal sMenuKey As String, ByVal sCode As String, ByVal sCriteria() As String, ByVal dteEffective As Date,
                              ByVal sMinimum As String, ByVal sFixed As String, ByVal ParamArray decBreaks()() As Decimal) As Form
        ' The rate screen for the menu key is opened ready to type into. Each later step fills its
        ' boxes by control name through Ctl.
        Dim frmRate As Form = frmMainWindow.GetMenuForm(sMenuKey, True)
        Lookup(frmRate, "txtPricingCode", sCode)
        ' Criteria slots are numbered from 1, matching the box names txtPricingTable_1,
        ' txtPricingTable_2 and so on. An empty criterion is skipped, which leaves its box blank;
        ' the refusal test relies on this to leave out the charge zone.
        For iSlot = 1 To sCriteria.Length
            If sCriteria(iSlot - 1) <> "" Then Lookup(frmRate, "txtPricingTable_" & iSlot, sCriteria(iSlot - 1))
        Next
        ' Picked as a user picks it in the date box.
        CType(Ctl(frmRate, "dtpEffectiveDate"), DateTimePicker).Value = dteEffective
        ' A code whose rates are closed by date asks for the end date: a year on.
        Dim dtpEnd As DateTimePicker = Ctl(frmRate, "dtpEndDate")
        ' The end date is set only when the screen shows the end-date box. It is set to one year
        ' after the start, for example #7/1/2026# gives 1 July 2027. It is also checked, so the
        ' value is taken into account.
        If dtpEnd.Visible Then
            dtpEnd.Value = dteEffective.AddYears(1)
            dtpEnd.Checked = True
        End If
        Ctl(frmRate, "txtMinimumValue").Text = sMinimum
        ' The fixed value is typed only when its box is visible. Screens that take quantity breaks
        ' instead get their values from decBreaks.
        If Ctl(frmRate, "txtFixedValue").Visible Then Ctl(frmRate, "txtFixedValue").Text = sFixed
        ' Break cells are written through the grid view gdvQtyBreak, but visibility is read from
        ' the grid control grdQtyBreak. When the grid is hidden the loop runs to -1, so no breaks
        ' are entered. Row 0 already exists, so a new row is added only from the second break
        ' onward. Each break is {QtyFrom, FixedValue, ValuePerUnit}.
        Dim gdvBreaks = Ctl(frmRate, "gdvQtyBreak")
        For iBreak = 0 To If(Ctl(frmRate, "grdQtyBreak").Visible, decBreaks.Length - 1, -1)
            If iBreak > 0 Then gdvBreaks.AddNewRow()
            gdvBreaks.SetRowCellValue(iBreak, "QtyFrom", decBreaks(iBreak)(0))
            gdvBreaks.SetRowCellValue(iBreak, "FixedValue", decBreaks(iBreak)(1))
            gdvBreaks.SetRowCellValue(iBreak, "ValuePerUnit", decBreaks(iBreak)(2))
        Next
        ' Save as New is clicked, and the screen is returned so tests can check its title and what
        ' it shows after saving.
        Ctl(frmRate, "btnSaveAsNew").PerformClick()
        Return frmRate
    End Function

    ''' <summary>Opens the listing of sMenuKey and clicks the first criteria row, which lists its effective dates.</summary>
    Public Function OpenListing(ByVal sMenuKey As String, ByVal sCriteriaField As String) As Form
        ' Clicking the criteria column of the first row in grdTables fills the listing's
        ' effective-date grid for that row. Tests then work with grdEffectiveDate.
        Dim frmListing As Form = frmMainWindow.GetMenuForm(sMenuKey, True)
        ClickCell(Ctl(frmListing, "grdTables"), 0, sCriteriaField)
        Return frmListing
    End Function

    ''' <summary>
    ''' Only the window is disposed. The database file stays, so a nested session opened with False
    ''' can go on using it until a fresh session deletes it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        frmMainWindow.Dispose()
    End Sub
End Class

''' <summary>The pricing rates: entry, edit, listing, effective-date pick and change log, and the rate services.</summary>
<Collection("Program")>
Public Class RatesTests

    ''' <summary>
    ''' Two breaks, typed out of order: {from 100, fixed 5, per unit 1.2} and then {from 0, fixed
    ''' 10, per unit 1.5}. The first test expects them stored as 0-100 and 100-2147483647, the
    ''' largest Integer value standing as the open top end.
    ''' </summary>
    Private Shared ReadOnly GF_1 As Decimal()() = {New Decimal() {100, 5, 1.2D}, New Decimal() {0, 10, 1.5D}}

    <Fact>
    Public Sub EntrySavesARateWithItsQuantityBreaksInOrder()
        Using s As New RatesSession
            ' VB date literals are month/day/year, so #7/1/2026# is 1 July 2026. Minimum 25, no
            ' fixed value, and the two breaks of GF_1.
            Dim frmRate = s.EnterRate("mnuPricing_Entry", "GF", {"ACME", "SYD"}, #7/1/2026#, "25", "", GF_1)
            Assert.Equal("TMS Pricing", frmRate.Text)
            Dim drRate = s.Rows("SELECT PH.PricingTypeID, PH.PricingTableID_1, PH.PricingTableID_2, PED.* FROM PricingHeader PH INNER JOIN PricingEffectiveDate PED ON PED.PricingHeaderID = PH.ID")(0)
            ' PricingTypeID 1 is what the TMS pricing entry screen saves. Both criteria IDs are
            ' the seeded ACME and SYD rows. Active is stored as 1.
            Assert.Equal({1L, 1L, 1L, 25D, 1L}, {CLng(drRate("PricingTypeID")), CLng(drRate("PricingTableID_1")), CLng(drRate("PricingTableID_2")), CDec(drRate("MinimumValue")), CLng(drRate("Active"))})
            Assert.Equal(#7/1/2026#, CDate(drRate("EffectiveDate")))
            ' Breaks typed out of order are stored in order, each running to the next one's start.
            Assert.Equal({"0-100:10/1.5", "100-2147483647:5/1.2"}, s.Rows("SELECT * FROM PricingQuantityBreak ORDER BY ID").Cast(Of DataRow).Select(Function(dr) dr("QtyFrom") & "-" & dr("QtyTo") & ":" & CDec(dr("FixedValue")) & "/" & CDec(dr("ValuePerUnit"))))
            ' The screen clears for the next rate.
            Assert.Equal("", RatesSession.Ctl(frmRate, "txtPricingTable_1").Text)
            ' Every test ends by checking that the handler logged no error during its steps.
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    ''' <summary>
    ''' One case for each of the other entry screens. The case gives the pricing code, the two
    ''' criteria the screen expects (creditor and subcontractor zone, debtor and warehouse, or
    ''' creditor and warehouse), the expected PricingTypeID and the window title.
    ''' </summary>
    <Theory>
    <InlineData("mnuCosting_Entry", "CON_COST", "TRUCKCO", "METRO", 2, "TMS Costing")>
    <InlineData("mnuWMSPricing_Entry", "SR", "ACME", "WH1", 3, "WMS Pricing")>
    <InlineData("mnuWMSCosting_Entry", "TSR", "TRUCKCO", "WH1", 4, "WMS Costing")>
    Public Sub EntrySavesARateOfEachPricingType(ByVal sMenuKey As String, ByVal sCode As String, ByVal sCriteria1 As String, ByVal sCriteria2 As String, ByVal iType As Integer, ByVal sTitle As String)
        Using s As New RatesSession
            ' The value 3.5 is given both as the fixed value and as a single break {0, 3.5, 0}.
            ' This way the rate carries 3.5 whichever of the box or the grid the screen shows.
            Dim frmRate = s.EnterRate(sMenuKey, sCode, {sCriteria1, sCriteria2}, #7/1/2026#, "5", "3.5", New Decimal() {0, 3.5D, 0})
            Assert.Equal(sTitle, frmRate.Text)
            ' Amount adds the period's FixedValue to the sum of its break FixedValues, with ISNULL
            ' giving 0 when there are no breaks. A fixed box of 3.5 with no breaks gives 3.5 + 0 =
            ' 3.5. So does a break of 3.5 with a zero fixed value. Had both been stored, the sum
            ' would be 7, so the test also shows that only one of them holds the value.
            Dim drRate = s.Rows("SELECT PH.PricingTypeID, PH.PricingTableID_2, PED.FixedValue + ISNULL((SELECT SUM(FixedValue) FROM PricingQuantityBreak WHERE PricingEffectiveDateID = PED.ID), 0) AS Amount FROM PricingHeader PH INNER JOIN PricingEffectiveDate PED ON PED.PricingHeaderID = PH.ID")(0)
            ' PricingTableID_2 of 1 is the seeded METRO or WH1 row, depending on the case.
            Assert.Equal({CLng(iType), 1L}, {CLng(drRate("PricingTypeID")), CLng(drRate("PricingTableID_2"))})
            Assert.Equal(3.5D, CDec(drRate("Amount")))
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    <Fact>
    Public Sub EditSavesTheChangeAndLogsIt()
        Using s As New RatesSession
            s.EnterRate("mnuPricing_Entry", "GF", {"ACME", "SYD"}, #7/1/2026#, "25", "", GF_1)
            ' The edit screen is fetched without showing it and set up before Show: pricing type,
            ' Edit mode, then header 1 with its effective date set to 1 July 2026 so that period
            ' is loaded.
            Dim frmEdit As frmPricing = s.frmMainWindow.GetMenuForm("mnupricing_edit", False)
            frmEdit.PricingType = enumPricingType.TMS_Pricing
            frmEdit.Mode = ICS_Enums.enumFormOpeningMode.Edit
            Dim typHeader = clsPricing.GetPricingHeader(1, s.Connection)
            typHeader.PricingEffectiveDate.EffectiveDate = #7/1/2026#
            frmEdit.PricingHeader = typHeader
            frmEdit.Show()
            ' The screen is named frmPricing_Edit, and its boxes show the saved code, customer and
            ' minimum.
            Assert.Equal({"frmPricing_Edit", "GF", "ACME", "25"}, {frmEdit.Name, RatesSession.Ctl(frmEdit, "txtPricingCode").Text, RatesSession.Ctl(frmEdit, "txtPricingTable_1").Text, RatesSession.Ctl(frmEdit, "txtMinimumValue").Text})
            RatesSession.Ctl(frmEdit, "txtMinimumValue").Text = "30"
            RatesSession.Ctl(frmEdit, "btnSave").PerformClick()
            ' The change updates period 1 in place. The count below confirms no second period row
            ' was added.
            Assert.Equal(30D, CDec(s.Rows("SELECT MinimumValue FROM PricingEffectiveDate WHERE ID = 1")(0)(0)))
            Assert.Equal(1, s.Rows("SELECT ID FROM PricingEffectiveDate").Count)
            ' The edit writes one change-log row for header 1 by user 1. Its description starts
            ' with the changed field and its old value.
            Dim drLog = s.Rows("SELECT * FROM PricingAuditLog")(0)
            Assert.Equal({1L, 1L}, {CLng(drLog("PricingHeaderID")), CLng(drLog("UserID"))})
            Assert.StartsWith("Minimum Value from", drLog("Description").ToString)
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    <Fact>
    Public Sub NewRatesEnteredOneAfterAnotherOnOneScreenWriteNoChangeLog()
        Using s As New RatesSession
            Dim frmRate = s.EnterRate("mnuPricing_Entry", "GF", {"ACME", "SYD"}, #3/1/2026#, "18.5", "", GF_1)
            ' Another period of the same customer and zone, typed on the same screen.
            Dim actPeriod = Sub(dteEffective As Date, sMinimum As String)
                                ' Retypes the code, customer and zone, because the screen clears
                                ' after each save. Then it sets the date and the minimum for
                                ' another period.
                                RatesSession.Lookup(frmRate, "txtPricingCode", "GF")
                                RatesSession.Lookup(frmRate, "txtPricingTable_1", "ACME")
                                RatesSession.Lookup(frmRate, "txtPricingTable_2", "SYD")
                                CType(RatesSession.Ctl(frmRate, "dtpEffectiveDate"), DateTimePicker).Value = dteEffective
                                RatesSession.Ctl(frmRate, "txtMinimumValue").Text = sMinimum
                            End Sub
            ' A 1 January 2027 period with minimum 22 and a first-break fixed value of 12, saved
            ' as a new rate.
            actPeriod(#1/1/2027#, "22")
            RatesSession.Ctl(frmRate, "gdvQtyBreak").SetRowCellValue(0, "FixedValue", 12D)
            RatesSession.Ctl(frmRate, "btnSaveAsNew").PerformClick()
            ' The 2026 rate looked up, then the screen cleared for a new 2028 rate.
            actPeriod(#3/1/2026#, "")
            ' With the 1 March 2026 date typed and the minimum left empty, Rate Search loads the
            ' saved 2026 period, so its minimum 18.5 appears.
            RatesSession.Ctl(frmRate, "btnRateSearch").PerformClick()
            Assert.Equal("18.5", RatesSession.Ctl(frmRate, "txtMinimumValue").Text)
            ' Clear drops the loaded 2026 period before the 2028 rate is typed. The 2028 rate is
            ' therefore saved as new and not as a change to 2026.
            RatesSession.Ctl(frmRate, "btnClear").PerformClick()
            actPeriod(#1/1/2028#, "30")
            RatesSession.Ctl(frmRate, "gdvQtyBreak").SetRowCellValue(0, "FixedValue", 14D)
            RatesSession.Ctl(frmRate, "btnSaveAsNew").PerformClick()
            ' Three periods (2026, 2027 and 2028) now exist, and none of them wrote a change-log
            ' row. The descriptions are selected so a failure shows their text.
            Assert.Equal(3, s.Rows("SELECT ID FROM PricingEffectiveDate").Count)
            Assert.Empty(s.Rows("SELECT Description FROM PricingAuditLog").Cast(Of DataRow).Select(Function(dr) dr(0).ToString))
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    <Fact>
    Public Sub ListingShowsRatesOpensOneAndDeletesOne()
        Using s As New RatesSession
            s.EnterRate("mnuPricing_Entry", "GF", {"ACME", "SYD"}, #7/1/2026#, "25", "", GF_1)
            ' A second period from 1 January 2027, with minimum 40 and one break of fixed 12 and
            ' per unit 2.
            s.EnterRate("mnuPricing_Entry", "GF", {"ACME", "SYD"}, #1/1/2027#, "40", "", New Decimal() {0, 12, 2})
            Dim frmListing = s.OpenListing("mnuPricing_Listing", "ChargeZone_Code")
            Dim grdDates = RatesSession.Ctl(frmListing, "grdEffectiveDate")
            Assert.Equal("ACME", RatesSession.Ctl(frmListing, "grdTables").Item(0, "Debtor_No"))
            ' Two effective dates are listed for the row. The break grid shows 2 rows, the number
            ' of breaks in GF_1.
            Assert.Equal(2, grdDates.Rows_Count)
            Assert.Equal(2, RatesSession.Ctl(frmListing, "grdQtyBreak").Rows_Count)
            ' Customer rates of ACME.
            RatesSession.Ctl(frmListing, "rdoCustomer").Checked = True
            RatesSession.Lookup(frmListing, "txtPricingRef", "ACME")
            Assert.Equal(1, RatesSession.Ctl(frmListing, "grdPricingCode").Rows_Count)
            ' Edit opens the rate screen on the chosen period.
            RatesSession.ClickCell(RatesSession.Ctl(frmListing, "grdTables"), 0, "ChargeZone_Code")
            ' Row 1 of the date grid is the 2027 period, as the minimum of 40 on the opened edit
            ' screen confirms.
            RatesSession.ClickCell(grdDates, 1, "MinimumValue")
            RatesSession.ClickMenu(grdDates, "mnuPricing_Edit")
            Dim frmEdit = s.OpenForm("frmPricing_Edit")
            ' Visible is turned into a string so it can be compared in the same array as the
            ' minimum.
            Assert.Equal({"40", "True"}, {RatesSession.Ctl(frmEdit, "txtMinimumValue").Text, RatesSession.Ctl(frmEdit, "btnSave").Visible.ToString})
            frmEdit.Close()
            ' Delete the 2027 period, confirmed.
            s.chlHandler.SuppressMessages = False
            RatesSession.OnDialog("MessageBoxForm", Sub(frmBox) RatesSession.AllControls(frmBox).OfType(Of Button).First(Function(btn) btn.Text.Replace("&", "") = "Yes").PerformClick())
            RatesSession.ClickMenu(grdDates, "mnuPricing_Delete")
            s.chlHandler.SuppressMessages = True
            ' Only the 2026 period remains, with its date written as MM/dd/yyyy. Period 2's breaks
            ' are gone, but the header stays because it still has a period, and the date grid
            ' drops to one row.
            Assert.Equal({"07/01/2026"}, s.Rows("SELECT EffectiveDate FROM PricingEffectiveDate").Cast(Of DataRow).Select(Function(dr) CDate(dr(0)).ToString("MM/dd/yyyy")))
            Assert.Empty(s.Rows("SELECT ID FROM PricingQuantityBreak WHERE PricingEffectiveDateID = 2"))
            Assert.Equal(1, s.Rows("SELECT ID FROM PricingHeader").Count)
            Assert.Equal(1, grdDates.Rows_Count)
            ' An inactive rate is listed only with Active Only cleared.
            s.Exec("UPDATE PricingEffectiveDate SET Active = 0")
            RatesSession.Ctl(frmListing, "chkActiveOnly").Checked = False
            Assert.Equal(1, RatesSession.Ctl(frmListing, "grdTables").Rows_Count)
            RatesSession.Ctl(frmListing, "chkActiveOnly").Checked = True
            Assert.Equal(0, RatesSession.Ctl(frmListing, "grdTables").Rows_Count)
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    <Fact>
    Public Sub RateSearchWithoutADatePicksAPeriodFromTheList()
        Using s As New RatesSession
            s.EnterRate("mnuPricing_Entry", "GF", {"ACME", "SYD"}, #7/1/2026#, "25", "", GF_1)
            Dim frmRate = s.EnterRate("mnuPricing_Entry", "GF", {"ACME", "SYD"}, #1/1/2027#, "40", "", New Decimal() {0, 12, 2})
            ' Code, customer and zone are typed again because the screen cleared after the second
            ' save. No effective date is set.
            RatesSession.Lookup(frmRate, "txtPricingCode", "GF")
            RatesSession.Lookup(frmRate, "txtPricingTable_1", "ACME")
            RatesSession.Lookup(frmRate, "txtPricingTable_2", "SYD")
            ' Starts at -1 so the asserts show whether the dialog handler ran at all.
            Dim iListed As Integer = -1
            ' Row 1 of the effective-date list is the 2027 period. Choosing it loads that period's
            ' date and its minimum of 40.
            RatesSession.OnDialog("frmEffectiveDate_Listbox", Sub(frmList)
                                                                 Dim grdList = RatesSession.Ctl(frmList, "grdEffectiveDate")
                                                                 iListed = grdList.Rows_Count
                                                                 RatesSession.ClickCell(grdList, 1, "DateFrom")
                                                                 RatesSession.Ctl(frmList, "btnSelect").PerformClick()
                                                             End Sub)
            ' The click opens the modal list and returns only after the handler has pressed
            ' Select. So the asserts below see the chosen period.
            RatesSession.Ctl(frmRate, "btnRateSearch").PerformClick()
            Assert.Equal(2, iListed)
            Assert.Equal(#1/1/2027#, RatesSession.Ctl(frmRate, "dtpEffectiveDate").Value)
            Assert.Equal("40", RatesSession.Ctl(frmRate, "txtMinimumValue").Text)
            Assert.True(RatesSession.Ctl(frmRate, "btnSave").Visible)
            RatesSession.Ctl(frmRate, "btnClear").PerformClick()
            ' After Clear the code box is empty and the date picker is unchecked. Checked is
            ' turned into a string so both can be compared in one array.
            Assert.Equal({"", "False"}, {RatesSession.Ctl(frmRate, "txtPricingCode").Text, RatesSession.Ctl(frmRate, "dtpEffectiveDate").Checked.ToString})
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    <Fact>
    Public Sub ChangeLogEntryIsShownOnlyWithThePermission()
        Using s As New RatesSession
            s.EnterRate("mnuPricing_Entry", "GF", {"ACME", "SYD"}, #7/1/2026#, "25", "", GF_1)
            Dim frmListing = s.OpenListing("mnuPricing_Listing", "ChargeZone_Code")
            Dim grdDates = RatesSession.Ctl(frmListing, "grdEffectiveDate")
            ' No date row is clicked here. With a single period, Edit acts on the only row in the
            ' date grid.
            RatesSession.ClickMenu(grdDates, "mnuPricing_Edit")
            Dim frmEdit = s.OpenForm("frmPricing_Edit")
            RatesSession.Ctl(frmEdit, "txtMinimumValue").Text = "30"
            RatesSession.Ctl(frmEdit, "btnSave").PerformClick()
            ' The edit screen is opened again after saving. OpenForm returns this newest copy,
            ' whose change-log grid now holds the edit's entry.
            RatesSession.ClickMenu(grdDates, "mnuPricing_Edit")
            frmEdit = s.OpenForm("frmPricing_Edit")
            Dim grdLog = RatesSession.Ctl(frmEdit, "grdPricingAuditLog")
            Assert.True(grdLog.Visible)
            Dim sShown As String = Nothing
            ' View Detail opens a modal dialog. The handler reads its description box and then
            ' closes it.
            RatesSession.OnDialog("frmPricingAuditLogDialogue", Sub(frmDetail)
                                                                   sShown = RatesSession.Ctl(frmDetail, "txtAuditDesc").Text
                                                                   frmDetail.Close()
                                                               End Sub)
            RatesSession.ClickMenu(grdLog, "mnuViewDetail")
            Assert.StartsWith("Minimum Value from", sShown)
            Assert.Empty(s.chlHandler.ErrorLog)
            ' Another user without the permission sees no change log.
            s.Exec("UPDATE SystemUser SET IsSuperUser = 0")
            Using sUser As New RatesSession(False)
                frmListing = sUser.OpenListing("mnuPricing_Listing", "ChargeZone_Code")
                RatesSession.ClickMenu(RatesSession.Ctl(frmListing, "grdEffectiveDate"), "mnuPricing_Edit")
                Assert.False(RatesSession.Ctl(sUser.OpenForm("frmPricing_Edit"), "grdPricingAuditLog").Visible)
                Assert.Empty(sUser.chlHandler.ErrorLog)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CriteriaBoxesBrowseTheirRecords()
        Using s As New RatesSession
            s.Exec("INSERT INTO Product (Code, LongDescription) VALUES ('P1', 'Product one')")
            ' Each case is {menu key, pricing code, criteria slot, the text expected in that box}.
            ' Slot 2 of the IMS customer pricing screen browses products, so a product row is
            ' inserted first.
            For Each oCase In {New Object() {"mnuPricing_Entry", "GF", 1, "ACME"}, New Object() {"mnuPricing_Entry", "GF", 2, "SYD"},
                               New Object() {"mnuWMSPricing_Entry", "SR", 2, "WH1"}, New Object() {"mnuIMSCustomerPricing_Entry", "CUST_PRICE", 2, "P1"}}
                Dim frmRate As Form = s.frmMainWindow.GetMenuForm(oCase(0), True)
                RatesSession.Lookup(frmRate, "txtPricingCode", oCase(1))
                Dim txtBox = RatesSession.Ctl(frmRate, "txtPricingTable_" & oCase(2))
                ' The browse button opens the listing of the box's records; the user picks the one listed.
                Dim iListed As Integer = -1
                ' The browse dialog's form type is named Listing. Each table holds one seeded
                ' record, so the list shows 1 row, and Select puts that record's code into the
                ' box.
                RatesSession.OnDialog("Listing", Sub(frmList)
                                                     iListed = RatesSession.Ctl(frmList, "dgListing").Rows_Count
                                                     RatesSession.Ctl(frmList, "btnSelect").PerformClick()
                                                 End Sub)
                s.chlHandler.SuppressMessages = False
                RatesSession.Ctl(frmRate, "btnPricingTable_" & oCase(2)).PerformClick()
                s.chlHandler.SuppressMessages = True
                ' The count and the box text are compared as strings in one array, so a failure
                ' shows both.
                Assert.Equal({"1", oCase(3)}, {iListed.ToString, txtBox.Text})
                frmRate.Close()
            Next
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    <Fact>
    Public Sub StorageRateIsSavedWithTheEndDateTyped()
        Using s As New RatesSession
            Dim frmRate As Form = s.frmMainWindow.GetMenuForm("mnuWMSPricing_Entry", True)
            RatesSession.Lookup(frmRate, "txtPricingCode", "SR")
            RatesSession.Lookup(frmRate, "txtPricingTable_1", "ACME")
            RatesSession.Lookup(frmRate, "txtPricingTable_2", "WH1")
            ' The storage rate SR shows an end-date box, which the test fills by hand here instead
            ' of using EnterRate's one-year end date.
            CType(RatesSession.Ctl(frmRate, "dtpEffectiveDate"), DateTimePicker).Value = #7/1/2026#
            ' The rate runs to 31 March 2027, stored as the first day it no longer applies.
            Dim dtpEnd As DateTimePicker = RatesSession.Ctl(frmRate, "dtpEndDate")
            Assert.True(dtpEnd.Visible)
            ' #3/31/2027# is 31 March 2027. The save stores 1 April 2027, the first day the rate
            ' no longer applies.
            dtpEnd.Value = #3/31/2027#
            dtpEnd.Checked = True
            ' Only a fixed value of 9.5 is given. No breaks are entered.
            RatesSession.Ctl(frmRate, "txtFixedValue").Text = "9.5"
            RatesSession.Ctl(frmRate, "btnSaveAsNew").PerformClick()
            Assert.Equal(#4/1/2027#, CDate(s.Rows("SELECT EndDate FROM PricingEffectiveDate")(0)(0)))
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    <Fact>
    Public Sub RateWithoutItsDateOrCriteriaIsRefused()
        Using s As New RatesSession
            Dim frmRate As Form = s.frmMainWindow.GetMenuForm("mnuPricing_Entry", True)
            RatesSession.Lookup(frmRate, "txtPricingCode", "GF")
            RatesSession.Lookup(frmRate, "txtPricingTable_1", "ACME")
            RatesSession.Lookup(frmRate, "txtPricingTable_2", "SYD")
            ' No effective date was set, so Save as New is refused with a message and no header
            ' row is written.
            RatesSession.Ctl(frmRate, "btnSaveAsNew").PerformClick()
            Assert.Contains("Please enter the effective date.", s.chlHandler.MessageLog)
            Assert.Empty(s.Rows("SELECT ID FROM PricingHeader"))
            Assert.Empty(s.chlHandler.ErrorLog)
            ' A user who is not a super user cannot save a rate without its charge zone.
            s.Exec("UPDATE SystemUser SET IsSuperUser = 0")
            Using sUser As New RatesSession(False)
                ' The empty second criterion leaves the charge zone blank. For a user who is not a
                ' super user this refuses the save, and no header is written.
                sUser.EnterRate("mnuPricing_Entry", "GF", {"ACME", ""}, #7/1/2026#, "25", "", GF_1)
                Assert.Contains("Charge Zone must be entered." & vbNewLine, sUser.chlHandler.MessageLog)
                Assert.Empty(sUser.Rows("SELECT ID FROM PricingHeader"))
                Assert.Empty(sUser.chlHandler.ErrorLog)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LookupsPickThePeriodInForceAndTheBreakHoldingTheQuantity()
        Using s As New RatesSession
            s.EnterRate("mnuPricing_Entry", "GF", {"ACME", "SYD"}, #7/1/2026#, "25", "", GF_1)
            s.EnterRate("mnuPricing_Entry", "GF", {"ACME", "SYD"}, #1/1/2027#, "40", "", New Decimal() {0, 12, 2})
            ' The new period ends the one before it.
            Assert.Equal(#1/1/2027#, CDate(s.Rows("SELECT EndDate FROM PricingEffectiveDate WHERE ID = 1")(0)(0)))
            Dim typConnection = s.Connection
            Dim lCodeID = clsPricingCode.GetPricingCodeID("GF", typConnection)
            ' Each case is {date, quantity, expected fixed value, expected per-unit value}. 1
            ' August 2026 with quantity 50 falls in the 2026 break 0-100, giving 10 and 1.5.
            ' Quantity 150 falls in the break from 100, giving 5 and 1.2. 1 February 2027 falls in
            ' the 2027 period, giving 12 and 2. 1 June 2026 is before any period, so nothing is
            ' found and both values stay 0.
            For Each oCase In {New Object() {#8/1/2026#, 50.0, 10.0, 1.5}, New Object() {#8/1/2026#, 150.0, 5.0, 1.2}, New Object() {#2/1/2027#, 50.0, 12.0, 2.0}, New Object() {#6/1/2026#, 50.0, 0.0, 0.0}}
                ' Every case that finds a rate has a fixed value above 0, so a fixed value of 0
                ' marks the not-found case.
                Dim bFound As Boolean = CDbl(oCase(2)) > 0
                Dim typSearch As New cls_PricingSearch With {.PricingCodeID = lCodeID, .PricingTableID_1 = 1, .PricingTableID_2 = 1, .SearchDate = oCase(0), .SearchQuantity = oCase(1)}
                ' The first of three lookups is expected to agree: by code and criteria IDs with
                ' the connection. The second is the debtor lookup through the handler and
                ' parameters. The third goes through the pricing code's own search.
                Assert.Equal(bFound, clsPricing.GetPricingValues(typSearch, typConnection) = DBConnector.TrueFalseErrorType.True)
                Assert.Equal({CDbl(oCase(2)), CDbl(oCase(3))}, {typSearch.FixedValue, typSearch.VariableValue})
                Dim typDebtorSearch As New cls_PricingSearch With {.PricingCodeID = lCodeID, .PricingTableID_1 = 1, .PricingTableID_2 = 1, .SearchDate = oCase(0), .SearchQuantity = oCase(1)}
                Assert.Equal(bFound, clsPricing.GetDebtorPricingValues(typDebtorSearch, s.chlHandler, typConnection.prmParameters) = DBConnector.TrueFalseErrorType.True)
                Assert.Equal(CDbl(oCase(2)), typDebtorSearch.FixedValue)
                Dim typCode = clsPricingCode.GetPricingCodeVars(lCodeID, s.chlHandler, typConnection.prmParameters)
                ' Criteria are set by table type: debtor ACME and charge zone SYD are both ID 1 in
                ' the seeded data. The code then fills the search for the case's date before
                ' searching.
                typCode.SetPricingTableID(enumPricingTableType.Debtor, 1)
                typCode.SetPricingTableID(enumPricingTableType.ChargeZone, 1)
                Dim typCodeSearch As New cls_PricingSearch With {.SearchQuantity = oCase(1)}
                typCode.AssignToPricingSearch(typCodeSearch, oCase(0))
                Assert.Equal(bFound, typCode.SearchPricingValues(typCodeSearch) = DBConnector.TrueFalseErrorType.True)
                Assert.Equal(CDbl(oCase(3)), typCodeSearch.VariableValue)
            Next
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    <Fact>
    Public Sub MarkingAPeriodInactiveReopensTheOneBeforeAndIsLogged()
        Using s As New RatesSession
            s.EnterRate("mnuPricing_Entry", "GF", {"ACME", "SYD"}, #7/1/2026#, "25", "", GF_1)
            s.EnterRate("mnuPricing_Entry", "GF", {"ACME", "SYD"}, #1/1/2027#, "40", "", New Decimal() {0, 12, 2})
            ' Header 1 is loaded with its effective date set to 1 January 2027, which selects
            ' period 2. The table maps period ID 2 to that header, and False marks the period
            ' inactive.
            Dim typHeader = clsPricing.GetPricingHeader(1, s.Connection)
            typHeader.PricingEffectiveDate.EffectiveDate = #1/1/2027#
            Assert.True(clsPricing.PricingMarkActive(s.Connection, New Hashtable From {{2L, typHeader}}, False))
            ' After period 2 is made inactive, period 1 is active again and both periods end in
            ' the year Now.Year + 100. This far-off year is the end date the code stores for a
            ' period with no later one in force.
            Assert.Equal({"1|" & (Now.Year + 100), "0|" & (Now.Year + 100)}, s.Rows("SELECT Active, EndDate FROM PricingEffectiveDate ORDER BY ID").Cast(Of DataRow).Select(Function(dr) dr(0) & "|" & CDate(dr(1)).Year))
            ' Making period 2 active again restores period 1's end to 1 January 2027. Each change
            ' adds one line to the change log.
            Assert.True(clsPricing.PricingMarkActive(s.Connection, New Hashtable From {{2L, typHeader}}, True))
            Assert.Equal(#1/1/2027#, CDate(s.Rows("SELECT EndDate FROM PricingEffectiveDate WHERE ID = 1")(0)(0)))
            Assert.Equal({"Active from 1 to 0", "Active from 0 to 1"}, s.Rows("SELECT Description FROM PricingAuditLog ORDER BY ID").Cast(Of DataRow).Select(Function(dr) dr(0).ToString))
            ' Two periods in a row made inactive at once: the period before them runs on over both.
            s.EnterRate("mnuPricing_Entry", "GF", {"ACME", "SYD"}, #7/1/2027#, "50", "", New Decimal() {0, 14, 2.5D})
            Dim typThird = clsPricing.GetPricingHeader(1, s.Connection)
            typThird.PricingEffectiveDate.EffectiveDate = #7/1/2027#
            Assert.True(clsPricing.PricingMarkActive(s.Connection, New Hashtable From {{2L, typHeader}, {3L, typThird}}, False))
            Assert.Equal(Now.Year + 100, CDate(s.Rows("SELECT EndDate FROM PricingEffectiveDate WHERE ID = 1")(0)(0)).Year)
            Assert.Empty(s.chlHandler.ErrorLog)
        End Using
    End Sub

    <Fact>
    Public Sub IntegrityChecksFindPeriodsWithoutBreaksAndMisalignedHeaders()
        Using s As New RatesSession
            s.EnterRate("mnuPricing_Entry", "GF", {"ACME", "SYD"}, #7/1/2026#, "25", "", GF_1)
            Dim lCodeID = clsPricingCode.GetPricingCodeID("GF", s.Connection)
            ' The check passes while the active period has its breaks, and fails with a message
            ' naming the code and the count of active dates that have none.
            Assert.True(clsPricingCode.CheckPricingCodeIntegrity(lCodeID, False, True, s.Connection))
            s.Exec("DELETE FROM PricingQuantityBreak")
            Assert.False(clsPricingCode.CheckPricingCodeIntegrity(lCodeID, False, True, s.Connection))
            Assert.Contains("Pricing code GF uses quantity breaks, but 1 active effective dates have none.", s.chlHandler.MessageLog)
            ' A header whose table types no longer match its code is found and realigned.
            s.Exec("UPDATE PricingHeader SET PricingTableTypeID_2 = 0")
            Dim typCheck As New clsCheckPricingCode(s.Connection)
            Assert.Equal(1, typCheck.GetAlignmentProblemsDataset().Rows.Count)
            Assert.True(typCheck.CorrectTableTypeCriteria())
            ' The realignment writes one entry to ErrorLog. So, unlike the other tests, this one
            ' expects exactly one logged entry instead of none.
            Assert.Equal(0, typCheck.GetAlignmentProblemsDataset().Rows.Count)
            ' The realignment is noted in the log, and nothing else.
            Assert.StartsWith("clsCheckPricingCode.CorrectTableTypeCriteria: Realigned pricing headers: Pricing code: GF - 1 rows", Assert.Single(s.chlHandler.ErrorLog))
        End Using
    End Sub

End Class
