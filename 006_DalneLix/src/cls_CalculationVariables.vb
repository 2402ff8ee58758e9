' Holds a set of decimal totals for a costing calculation: weight, cubic, overlength, dangerous
' goods and commodity price, with separate commodity and onforwarding figures. Each field starts
' at 0, because Nothing means zero for a Decimal.
Option Explicit On

Class cls_CalculationVariables
    Public TotalWeight As Decimal = Nothing
    Public TotalCubic As Decimal = Nothing
    Public TotalWeight_Commodity As Decimal = Nothing
    Public TotalCubic_Commodity As Decimal = Nothing
    Public TotalWeight_Onforwarding As Decimal = Nothing
    Public TotalCubic_Onforwarding As Decimal = Nothing
    Public TotalOverlengthItems As Decimal = Nothing
    Public TotalOverlengthCharges As Decimal = Nothing
    Public TotalDangerousGoodsWeight As Decimal = Nothing
    Public TotalDangerousGoodsCubic As Decimal = Nothing
    Public TotalCommodityPrice_LineHaul As Decimal = Nothing
    Public TotalCommodityPrice_Onforwarding As Decimal = Nothing

End Class
