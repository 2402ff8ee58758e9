Namespace DBStructure
    ''' <summary>
    ''' What every class of the module works through: the central handler, the database connector,
    ''' the parameters and the multilingual processor (formats numbers and dates for the user).
    ''' </summary>
    Public Class clsConnectionVars
        Public chlHandler As CentralHandlerLibrary.Handler
        Public dbcConnector As DBConnector.iDatabaseInterface
        Public prmParameters As ManageParameters.clsManageParameters
        Private _mlpProcessor As Multilingual.MLProcessor

        ''' <summary>The multilingual processor; the handler's when none was given (a connection built with New).</summary>
        Public Property mlpProcessor As Multilingual.MLProcessor
            Get
                If _mlpProcessor Is Nothing AndAlso chlHandler IsNot Nothing Then Return chlHandler.MultiLingualObject
                Return _mlpProcessor
            End Get
            Set(ByVal value As Multilingual.MLProcessor)
                _mlpProcessor = value
            End Set
        End Property

        ''' <summary>The database the connection reads and writes (the connector).</summary>
        Public ReadOnly Property DBase As DBConnector.iDatabaseInterface
            Get
                Return dbcConnector
            End Get
        End Property

        Public Function GetDataView(ByVal sSQL As String) As DataView
            Return dbcConnector.GetDataView(sSQL)
        End Function
    End Class
End Namespace
