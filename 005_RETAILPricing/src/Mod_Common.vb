Imports CommonLibrary

Public Module Mod_Common
    ''' <summary>
    ''' One shared instance for the whole namespace, created on first use of the module.
    ''' </summary>
    Public gcmlFunction As New CommonFunctions

    ''' <summary>gcmlFunction.RoundNumber, for the callers that import this module to call it unqualified.</summary>
    Public Function RoundNumber(ByVal decValue As Decimal, Optional ByVal iDecimals As Integer = -1) As Decimal
        Return gcmlFunction.RoundNumber(decValue, iDecimals)
    End Function
End Module
