' Holds one CustomerProductCost row as public fields: the keys, effective date, cost price, five
' cost components, and the audit user and time.
Namespace Pricing
Public Class cls_CustomerProductCost

    Public ID As Long
    Public CustomerID As Long
    Public ProductID As Long
    Public EffectiveDate As Date
    Public CostPrice As Double
    Public LastUpdated As Date
    Public UserID As Long

    Public LabourCost As Double
    Public OverheadCost As Double
    Public MaterialCost As Double
    Public ExternalProcCost As Double
    Public PackagingCost As Double

End Class
End Namespace
