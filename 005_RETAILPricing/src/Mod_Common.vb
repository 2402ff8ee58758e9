Imports CommonLibrary

Public Module Mod_Common
    ''' <summary>
    ''' One shared instance for the whole namespace, created on first use of the module.
    ''' </summary>
    Public gcmlFunction As New CommonFunctions
End Module
