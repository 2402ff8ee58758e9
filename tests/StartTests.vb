Imports Xunit

''' <summary>The program's start, as Sub Main runs it.</summary>
<Collection("Program")>
Public Class StartTests

    ''' <summary>
    ''' Deleting any existing pricing.db first means CreateMainWindow must create the database
    ''' itself, so the checks after it test a fresh start rather than a database left over from an
    ''' earlier run.
    ''' </summary>
    <Fact>
    Public Sub StartBuildsANewDatabaseAndEveryMenuEntryOpensItsScreen()
        Dim sFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pricing.db")
        If IO.File.Exists(sFile) Then IO.File.Delete(sFile)
        Using frmMainWindow As Pricing.frmMain = Pricing.modStart.CreateMainWindow()
            Dim chlHandler As CentralHandlerLibrary.Handler = frmMainWindow.Handler
            ' Errors are then read from ErrorLog after each menu click, instead of being waited
            ' on.
            chlHandler.SuppressMessages = True
            Assert.Same(frmMainWindow, chlHandler.ApplicationObject)
            Assert.Equal("1", chlHandler.UserID)
            Assert.True(IO.File.Exists(sFile))
            ' Exactly one seeded GF row under PRICING_CODE must exist after start, so a missing or
            ' doubled seed fails here.
            Assert.Equal(1, chlHandler.DatabaseObject.GetDataTable("SELECT ID FROM Param WHERE Param = 'PRICING_CODE' AND Code = 'GF'").Rows.Count)
            frmMainWindow.Show()

            ' The menu holds each screen a user opens directly: a rate screen and listing per rate pricing type, and the rest.
            Dim mnuPricing = CType(frmMainWindow.MainMenuStrip.Items(0), ToolStripMenuItem)
            ' Each rate screen name gives two keys, for example "mnuCosting" gives
            ' "mnuCosting_Entry" and "mnuCosting_Listing", so the 10 names make 20 keys, and with
            ' the 18 listed after them the menu must hold 38.
            Dim sRateScreens = {"mnuPricing", "mnuCosting", "mnuWMSPricing", "mnuWMSCosting", "mnuIMSCustomerPricing", "mnuIMSVolumePricing",
                                "mnuIMSCostPlusPricing", "mnuSupplierProductPricing", "mnuBasicProductPricing", "mnuMicroLabTestPricing"}
            Dim sKeys = sRateScreens.SelectMany(Function(sScreen) {sScreen & "_Entry", sScreen & "_Listing"}).Concat({
                "mnuPriceLevel", "mnuPricingMethodPriority", "mnuRounding", "mnuProductPriceLevels_Entry", "mnuProductPriceLevels_Listbox",
                "mnuProductGroupPriceLevels", "mnuProductCost_Entry", "mnuProductCost_Enquiry", "mnuProductCost_Listbox", "mnuCustomerProductCost_Entry",
                "mnuCustomerProductCost_Enquiry", "mnuPromotionPricing_Entry", "mnuPromotionPricing_Listbox", "mnuPurchasePromotionPrice_Entry",
                "mnuPurchasePromotionPrice_Listbox", "mnuSpecialPrice_Entry", "mnuSpecialPrice_Listbox", "mnuCustomerPriceList"})
            ' Except leaves only the keys absent from the menu, so the test fails on a missing
            ' entry but lets extra entries through.
            Assert.Empty(sKeys.Except(mnuPricing.DropDownItems.Cast(Of ToolStripItem).Select(Function(itm) itm.Name)))

            ' Each entry chosen as a user chooses it opens a visible screen with its buttons in reach, and no error.
            For Each mnuEntry As ToolStripItem In mnuPricing.DropDownItems
                Dim frmDialog As Form = Nothing
                Dim bDialogVisible As Boolean
                ' The customer price list opens a dialog rather than a new screen, so the callback
                ' records the dialog and whether it was visible, then closes it so the loop can go
                ' on.
                If mnuEntry.Name = "mnuCustomerPriceList" Then RatesSession.OnDialog("frmCustomerPriceListPrinting", Sub(frmOpen)
                                                                                                                        frmDialog = frmOpen
                                                                                                                        bDialogVisible = frmOpen.Visible
                                                                                                                        frmOpen.Close()
                                                                                                                    End Sub)
                ' This snapshot lets Except find the form the click opened, and Single fails if
                ' the click opened no form or more than one.
                Dim frmsBefore = Application.OpenForms.Cast(Of Form).ToList
                mnuEntry.PerformClick()
                ' DoEvents processes the pending window messages, so the new form's visibility and
                ' bounds are current before they are checked.
                Application.DoEvents()
                If frmDialog IsNot Nothing Then
                    Assert.True(bDialogVisible, mnuEntry.Name)
                Else
                    Using frmScreen As Form = Application.OpenForms.Cast(Of Form).Except(frmsBefore).Single
                        Assert.True(frmScreen.Visible, mnuEntry.Name)
                        Assert.True(Screen.FromControl(frmScreen).WorkingArea.Contains(frmScreen.Bounds), mnuEntry.Name & " " & frmScreen.Bounds.ToString)
                        ' On a scrolling form a button is reachable anywhere in the scrollable
                        ' display area, otherwise only inside the client area.
                        Dim sizReach As Size = If(frmScreen.AutoScroll, frmScreen.DisplayRectangle.Size, frmScreen.ClientSize)
                        For Each btnButton In RatesSession.AllControls(frmScreen).OfType(Of Button).Where(Function(btn) btn.Visible)
                            Dim recButton As Rectangle = frmScreen.RectangleToClient(btnButton.RectangleToScreen(btnButton.ClientRectangle))
                            ' AutoScrollPosition is zero or negative, so subtracting it shifts the
                            ' button back to unscrolled coordinates; for example, with the form
                            ' scrolled down by 100, a button at client Y 20 is tested at Y 120.
                            recButton.Offset(-frmScreen.AutoScrollPosition.X, -frmScreen.AutoScrollPosition.Y)
                            Assert.True(New Rectangle(Point.Empty, sizReach).Contains(recButton), mnuEntry.Name & " " & btnButton.Name & " " & recButton.ToString)
                        Next
                    End Using
                End If
                ' ErrorLog must still be empty after every entry, and the message lists its
                ' contents when it is not.
                Assert.True(chlHandler.ErrorLog.Count = 0, mnuEntry.Name & ": " & String.Join("; ", chlHandler.ErrorLog))
            Next
            ' An unknown key returns Nothing rather than throwing.
            Assert.Null(frmMainWindow.GetMenuForm("mnuNoSuchScreen", False))

            ' The engines' alerts show on the main window's status bar.
            chlHandler.ShowMsgOnStatusBar("No rate for GF")
            ' The text must land in the first item of the window's only StatusStrip.
            Assert.Equal("No rate for GF", frmMainWindow.Controls.OfType(Of StatusStrip).Single.Items(0).Text)
        End Using
    End Sub

    <Fact>
    Public Sub RateScreenOpensInTheModeOfItsKey()
        Using s As New RatesSession(False)
            For Each eMode In {ICS_Enums.enumFormOpeningMode.Entry, ICS_Enums.enumFormOpeningMode.Edit, ICS_Enums.enumFormOpeningMode.View}
                ' The key's suffix is the mode's enum name, for example
                ' "mnuBasicProductPricing_Edit", and the opened form must report that same mode.
                Using frmRate As Pricing.frmPricing = s.frmMainWindow.GetMenuForm("mnuBasicProductPricing_" & eMode.ToString, False)
                    Assert.Equal(eMode, frmRate.Mode)
                End Using
            Next
        End Using
    End Sub

End Class
