' Groups tax, delivery condition, delivery count, charge rate, charge weight and subtotal values
' as public fields with no behaviour. Only the condition description starts initialised, as an
' empty string.
Namespace Pricing
Public Class cls_FD_CalcVariables

    Public TaxID As Long
    Public TaxRate As Decimal
    Public DeliveryConditionID As Long
    Public DeliveryCondition As eFD_DeliveryCondition
    Public DeliveryConditionDesc As String = ""
    Public Deliveries As Integer
    Public ChargeRate As Decimal
    Public ChargeWeight As Decimal
    Public SubTotal As Decimal

End Class
End Namespace
