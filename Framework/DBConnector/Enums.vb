Namespace DBConnector

    ''' <summary>A flag as the tables hold it (INTEGER 0/1); NotSet = not read yet.</summary>
    Public Enum YesNoType
        NotSet = -1
        No = 0
        Yes = 1
    End Enum

    ''' <summary>A Boolean as the tables hold it (INTEGER 0/1).</summary>
    Public Enum TrueFalseType
        [False] = 0
        [True] = 1
    End Enum

    ''' <summary>
    ''' A three-way answer: True / False, or Error when it could not be told. DatasetIsEmpty answers
    ''' True for a data set without rows, False for one with rows, Error when the query failed.
    ''' </summary>
    Public Enum TrueFalseErrorType
        [False] = 0
        [True] = 1
        [Error] = 2
    End Enum

    Public Class clsConnector
        ''' <summary>Whether a data set is empty, in DatasetIsEmpty's numbers.</summary>
        Public Enum Enum_DatasetEmpty
            Empty_No = TrueFalseErrorType.False
            Empty_Yes = TrueFalseErrorType.True
            Empty_Error = TrueFalseErrorType.Error
        End Enum
    End Class

End Namespace
