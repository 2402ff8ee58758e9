Imports Xunit

''' <summary>The program's start, as Sub Main runs it.</summary>
<Collection("Program")>
Public Class StartTests

    <Fact>
    Public Sub StartBuildsANewDatabaseAndEveryMenuEntryOpensItsScreen()
        Dim sFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pricing.db")
        If IO.File.Exists(sFile) Then IO.File.Delete(sFile)
        Using frmMainWindow As Pricing.frmMain = Pricing.modStart.CreateMainWindow()
            Dim chlHandler As CentralHandlerLibrary.Handler = frmMainWindow.Handler
            chlHandler.SuppressMessages = True
            Assert.Same(frmMainWindow, chlHandler.ApplicationObject)
            Assert.Equal("1", chlHandler.UserID)
            Assert.True(IO.File.Exists(sFile))
            Assert.Equal(1, chlHandler.DatabaseObject.GetDataTable("SELECT ID FROM Param WHERE Param = 'PRICING_CODE' AND Code = 'GF'").Rows.Count)

            For iScreen As Integer = 0 To Pricing.frmMain.MenuScreens.GetUpperBound(0)
                Using frmScreen As Form = frmMainWindow.GetMenuForm(Pricing.frmMain.MenuScreens(iScreen, 0), True)
                    Assert.NotNull(frmScreen)
                    Assert.True(frmScreen.Visible, Pricing.frmMain.MenuScreens(iScreen, 0))
                End Using
            Next
            Assert.Null(frmMainWindow.GetMenuForm("mnuNoSuchScreen", False))
            Assert.Empty(chlHandler.ErrorLog)
        End Using
    End Sub

End Class
