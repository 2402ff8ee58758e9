Option Explicit On

Imports System.Collections.Generic


''' <summary>
''' Charge settings for one consignment line. Numeric fields start at 0, and the commodity
''' dictionary starts empty rather than Nothing.
''' </summary>
Class cls_ConsignmentLineChargeDetail

    ''' <summary>
    ''' LIneCharge Type ID
    ''' </summary>
    ''' <remarks></remarks>
    Public ChargeMethodID As Long
    ''' <summary>
    ''' line charge variable value
    ''' </summary>
    ''' <remarks></remarks>
    Public ChargeRate As Decimal
    ''' <summary>
    ''' line charge multiplier value
    ''' </summary>
    ''' <remarks></remarks>
    Public ChargeFixedAmt As Decimal
    ''' <summary>
    ''' minimum amount of the charge setting
    ''' </summary>
    ''' <remarks></remarks>
    Public MinChargeAmt As Decimal
    ''' <summary>
    ''' Tax type of the rate charge
    ''' </summary>
    ''' <remarks></remarks>
    Public TaxID As Long

    ''' <summary>
    ''' Starts False, so a new detail is not marked as charging by cubic weight until set.
    ''' </summary>
    Public _ChargingByCubicWeight As Boolean = False
    ''' <summary>
    ''' ... kg (kg/kg) / cub risk (kg/m3) ... for the rate
    ''' </summary>
    ''' <remarks></remarks>
    Public _CubicUnit As Decimal
    ''' <summary>
    ''' Contain commodity line charge detailed here
    ''' </summary>
    ''' <remarks></remarks>
    Public _CommodityDetail As New Dictionary(Of Integer, cls_ConsignmentLineCommodityChargeDetail)

End Class

''' <summary>
''' Per-commodity breakdown stored in _CommodityDetail under an Integer key; all amounts start at 0.
''' </summary>
Public Class cls_ConsignmentLineCommodityChargeDetail
    Public ChargeRate As Decimal
    Public ChargeFixedAmt As Decimal
    Public MinChargeAmt As Decimal
    Public ChargeQty As Decimal
    Public LineTotal As Decimal
End Class
