Namespace CommonLibrary
    ''' <summary>Shared definitions of the common library.</summary>
    Public NotInheritable Class LibCommon
        ''' <summary>The outcome of a query, as DatasetIsEmpty reports it.</summary>
        Public Enum ExecuteSQL
            DataReturned = DBConnector.TrueFalseErrorType.False
            NoDataReturned = DBConnector.TrueFalseErrorType.True
            ErrorOnExecute = DBConnector.TrueFalseErrorType.Error
        End Enum
    End Class
End Namespace
