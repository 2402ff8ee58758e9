' Holds one text message describing the outcome of a costing calculation.
Namespace Pricing
Public Class IMS_CostingResult
    Public Message As String
End Class
End Namespace
