' Carries the result of a price lookup: list and unit prices with their dates and found flags, the
' system price, discount, tax and total amounts, a message, and keys of the matched records. It
' has only public fields and no behaviour.
Namespace Pricing
Public Class IMS_PricingResult

    Public ListPrice As Decimal = 0
    Public ListPriceEffectiveDate As DateTime
    Public ListPriceFound As Boolean = False
    Public UnitPrice As Decimal = 0
    Public UnitPriceEffectiveDate As DateTime
    Public UnitPriceFound As Boolean = False
    Public UnitPriceEndDate As DateTime
    Public SystemPrice As Decimal
    Public DiscountPerc As Decimal = 0
    Public TaxAmount As Decimal = 0
    Public TaxRate As Decimal = 0
    Public TotalAmount As Decimal = 0
    Public Message As String = ""
    Public CataloguePrice As Boolean = False
    Public PricingEffectiveID As Long
    Public ProductID As Long
    Public ParamUOMID As Long
    Public PricingHeaderID As Long = 0

End Class
End Namespace
