Imports System.Configuration

Namespace Pricing
    ''' <summary>
    ''' The program's start: reads App.config, creates the handler, the database connection, the
    ''' parameters and the common functions, and runs the main window.
    ''' </summary>
    Public Module modStart

        Public Sub Main()
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            Application.Run(CreateMainWindow())
        End Sub

        ''' <summary>
        ''' Builds the real objects of a session as App.config names them; the main window becomes the
        ''' handler's application object.
        ''' </summary>
        Public Function CreateMainWindow() As frmMain
            Dim chlHandler As New CentralHandlerLibrary.Handler
            chlHandler.UserID = ConfigurationManager.AppSettings("UserID")
            chlHandler.UserName = ConfigurationManager.AppSettings("UserName")
            chlHandler.DatabaseObject = OpenDatabase()

            Dim prmParameters As New ManageParameters.clsManageParameters
            prmParameters.CentralHandler = chlHandler

            Dim frmMainWindow As New frmMain(chlHandler, New CommonLibrary.CommonFunctions, prmParameters)
            chlHandler.ApplicationObject = frmMainWindow
            Return frmMainWindow
        End Function

        ''' <summary>
        ''' Connects to the database that App.config's connection string "Pricing" names (through its
        ''' provider); a database file that is absent is created by running the DatabaseScripts folder.
        ''' </summary>
        Public Function OpenDatabase() As DBConnector.clsDBConnector
            Dim cssPricing = ConfigurationManager.ConnectionStrings("Pricing")
            Dim csbConnection As New Common.DbConnectionStringBuilder With {.ConnectionString = cssPricing.ConnectionString}
            Dim sFile = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, CStr(csbConnection("Data Source")))
            csbConnection("Data Source") = sFile
            Dim bCreate = Not IO.File.Exists(sFile)
            Dim dbcConnector As New DBConnector.clsDBConnector(cssPricing.ProviderName, csbConnection.ConnectionString)
            If bCreate AndAlso Not dbcConnector.RunScriptFolder(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings("DatabaseScripts"))) Then
                Dim excError = dbcConnector.GetErrorException
                IO.File.Delete(sFile)
                Throw excError
            End If
            Return dbcConnector
        End Function

    End Module
End Namespace
