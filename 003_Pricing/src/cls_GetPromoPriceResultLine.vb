' Plain result record for one priced line, tied to a promotion by PromotionPriceID and carrying no
' cls_Sync attributes.
Imports System.Data.SqlTypes
Imports DBConnector.DBCommon

Namespace Pricing
Public Class cls_GetPromoPriceResultLine
	Public ID As Int64
	Public ProductID As Int64
	Public ProductDesc As String = ""
	Public Param_UOMID As Int64
	Public Qty As Decimal
	Public UnitPrice As Decimal
	Public TaxID As Int64
	Public PromotionPriceID As Int64
End Class
End Namespace
