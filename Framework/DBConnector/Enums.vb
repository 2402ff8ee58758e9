Namespace DBConnector
    Public Enum TrueFalseErrorType
        [False] = 0
        [True] = 1
        [Error] = 2
    End Enum
End Namespace
