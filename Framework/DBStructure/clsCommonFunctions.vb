Namespace DBStructure
    ''' <summary>Shared helpers of the module: the connection, the screen controls and SQL pieces.</summary>
    Partial Public Class clsCommonFunctions

        Public Shared Function InitialiseConnectionVar(ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal dbcConnector As DBConnector.iDatabaseInterface, ByVal mlpProcessor As Object, ByVal prmParameters As ManageParameters.clsManageParameters) As clsConnectionVars
            Dim typConnection As New clsConnectionVars
            typConnection.chlHandler = chlHandler
            typConnection.dbcConnector = If(dbcConnector, If(chlHandler Is Nothing, Nothing, chlHandler.DatabaseObject))
            typConnection.mlpProcessor = mlpProcessor
            typConnection.prmParameters = prmParameters
            Return typConnection
        End Function

    End Class
End Namespace
