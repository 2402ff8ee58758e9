' Holds the result of a micro lab test price lookup: costs, effective date, found flag and
' message.
Namespace Pricing
Public Class cls_MicroLabTestPricingResult

    Public TestCost As Decimal = 0
    Public TestCostEffectiveDate As Date
    Public TotalCost As Decimal = 0
    Public TestCostFound As Boolean = False
    Public Message As String = ""

End Class
End Namespace
