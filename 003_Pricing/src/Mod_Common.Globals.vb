' Holds one CommonFunctions instance for the whole namespace, created when the module loads and
' replaced by each Consignment constructor.
Namespace Pricing
Public Module Mod_Common

    Public gcmlFunction As CommonLibrary.CommonFunctions = New CommonLibrary.CommonFunctions

End Module
End Namespace
