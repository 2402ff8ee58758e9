Imports Xunit

''' <summary>The program's start, as Sub Main runs it.</summary>
<Collection("Program")>
Public Class StartTests

    <Fact>
    Public Sub StartMakesTheMainWindowTheApplicationObject()
        Using frmMainWindow As Pricing.frmMain = Pricing.modStart.CreateMainWindow()
            Dim chlHandler As CentralHandlerLibrary.Handler = frmMainWindow.Handler
            Assert.Same(frmMainWindow, chlHandler.ApplicationObject)
            Assert.Equal("1", chlHandler.UserID)
            Assert.Null(frmMainWindow.GetMenuForm("mnuNoSuchScreen", False))
        End Using
    End Sub

End Class
