' Holds plain data records for promotion pricing. A header carries order-level values and a list
' of line records, and a result object holds lists of line IDs to remove, lines to add or update,
' affected products and available promotions. The Clone methods let a header and its lines be
' copied so the copy can change without altering the original lines.
Namespace Pricing
Public Class cls_GetPromoPriceLine
    Public ID As Long
    Public ProductID As Long
    Public ProductGroupID As Long
    Public ProductStyleID As Long
    Public ParamUOMID As Long
    Public Qty As Decimal
    Public UnitPrice As Decimal
    Public TaxID As Long
    Public PromotionPriceID As Long
    Public IsPrevOrder As Boolean
    Public ListPrice As Decimal
    Public ParamUOMDesc As String = ""
    Public IsManualPrice As Boolean
    Public DiscountAmount As Double = 0.0#
    Public DiscPercentage As Double = 0.0#
    Public _IsProcessed As Boolean
    Public _Multiplier As Decimal = 1
    Public PromoDiscValue As Decimal
    Public _OrigUnitPrice As Decimal

    ''' <summary>
    ''' A shallow copy is enough here, because every field is a value type or an immutable String,
    ''' so the copy shares no mutable state with the original.
    ''' </summary>
    Public Function Clone() As cls_GetPromoPriceLine
        Return DirectCast(Me.MemberwiseClone(), cls_GetPromoPriceLine)
    End Function
End Class

Public Class cls_GetPromoPriceHeader
    Public PriceDate As Date
    Public OrderDate As Date
    Public CustomerID As Long
    Public CustomerGroupID As Long
    Public AltCustomerGroupID As Long
    Public ParentID As Long
    Public CreditorID As Long
    Public CreditorGroupID As Long
    Public IsSalesOrder As Boolean
    Public PromoProductID As Long
    Public WarehouseID As Long
    Public DebtorFixedPricingDate As Date
    Public PickupDeliveryAreaID As Long

    Public Lines As List(Of cls_GetPromoPriceLine) = New List(Of cls_GetPromoPriceLine)

    Public SalesOrderHistory As DataView

    Public DeliveryRunID As Long

    Public Function Clone() As cls_GetPromoPriceHeader
        Dim oCopy As cls_GetPromoPriceHeader = DirectCast(Me.MemberwiseClone(), cls_GetPromoPriceHeader)
        ' MemberwiseClone copies references, so Lines is rebuilt from cloned lines to keep edits
        ' to the copy's lines away from the original. SalesOrderHistory is still the same DataView
        ' object in both.
        oCopy.Lines = New List(Of cls_GetPromoPriceLine)
        For Each typLine In Me.Lines
            oCopy.Lines.Add(typLine.Clone())
        Next
        Return oCopy
    End Function
End Class

Public Class cls_GetPromoPriceResult
    ''' <summary>
    ''' PricedOK starts as True and every list starts empty, so code can add entries without
    ''' checking for Nothing.
    ''' </summary>
    Public PricedOK As Boolean = True
    Public RemoveLines As List(Of Long) = New List(Of Long)
    Public NewLines As List(Of cls_GetPromoPriceResultLine) = New List(Of cls_GetPromoPriceResultLine)
    Public UpdateLines As List(Of cls_GetPromoPriceResultLine) = New List(Of cls_GetPromoPriceResultLine)
    Public AffectedProducts As List(Of Long) = New List(Of Long)
    Public AvailPromotions As List(Of cls_PromotionPrice) = New List(Of cls_PromotionPrice)
    Public OtherPricingResults As List(Of IMS_PricingResult) = New List(Of IMS_PricingResult)

End Class
End Namespace
