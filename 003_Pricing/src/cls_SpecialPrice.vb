' Plain field holders for customer-specific product prices: a full record with date range, active
' flag and audit fields, a subset of its key and date fields, and a result carrying a price, found
' flag and message.
Namespace Pricing
''' <summary>
''' This class will hold the relationship between a specific product and any 1 customer
''' </summary>
Public Class cls_SpecialPrice
    Public ID As Int64
    Public ProductID As Int64
    Public UOMID As Int64
    Public CustomerID As Int64
    Public Price As Double
    Public StartDate As Date
    Public EndDate As Date
    ''' <summary>
    ''' New records start active unless set otherwise.
    ''' </summary>
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public LastUpdated As Date
    Public UserID As Int64
End Class
Class cls_SpecialPriceDetail
    Public ProductID As Int64
    Public UOMID As Int64
    Public CustomerID As Int64
    Public StartDate As Date
    Public EndDate As Date
End Class
Public Class cls_SpecialPriceResult
    Public Price As Decimal
    Public Message As String = ""
    ''' <summary>
    ''' Stays False until a price is set, so check it before trusting Price.
    ''' </summary>
    Public PriceFound As Boolean = False
    Public StartDate As Date
    Public EndDate As Date
End Class
End Namespace
