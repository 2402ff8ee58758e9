' Loads pricing parameters and charge item IDs from two parameter datasets into fields that
' pricing code reads later. Initialise first reads the PRICING_CODE rows, matches each row's Code
' against the constants below and stores the populated cls_Param in the matching field. It then
' reads the PRICING_ITEM rows and keeps only their ID values. Callers must run Initialise before
' reading any field, because until then each parameter is a fresh cls_Param and each ID is zero.
' Several ID fields are Shared, so every instance sees the values written by whichever instance
' ran Initialise last.
Option Explicit On

Imports DBStructure
Imports CentralHandlerLibrary
Imports ManageParameters

Public Class clsPricingCodeVariables
    ''' <summary>
    ''' Matched against the Code column of PRICING_ITEM rows. "CUBIC" is the same text as
    ''' sCUBIC_ALLOWANCE, but the two are compared against different datasets, so they never
    ''' collide.
    ''' </summary>
    Friend Const sCHARGE_ITEM_AUTO As String = "AUTO"
    Friend Const sCHARGE_ITEM_MAN As String = "MAN"
    Friend Const sCHARGE_ITEM_CUBIC As String = "CUBIC"
    Friend Const sCHARGE_ITEM_KILOGRAMS As String = "KGS"
    Friend Const sCHARGE_ITEM_COMMODITY As String = "COM"
    Friend Const sCHARGE_ITEM_PALLETS As String = "PAL"
    Friend Const sCHARGE_ITEM_CARTON As String = "CART"

    ''' <summary>
    ''' Matched against the Code column of PRICING_CODE rows during the first pass of Initialise.
    ''' </summary>
    Friend Const sBasicCharges As String = "BC"
    Friend Const sEXPRESS_CHARGES As String = "EXP"
    Friend Const sONFORWARDING_PALLET_RATE As String = "OPL"
    Friend Const sFUEL_LEVY As String = "FL"
    Friend Const sDANGEROUS_GOODS As String = "DG"
    Friend Const sMINIMUM_INV_VALUE As String = "MIN"
    Friend Const sFREIGHT_AREA_TO_AREA_DIRECT As String = "FRAA"
    Friend Const sCUBIC_ALLOWANCE As String = "CUBIC"
    Friend Const sCOMMODITY_AREA_TO_AREA_DIRECT As String = "COMAA"
    Friend Const sAQIS As String = "AQIS"
    Friend Const sDemurrage As String = "DEM"
    Friend Const sHomeDelivery As String = "HD"
    Friend Const sTaxiTruckRate As String = "TAXI"

    ''' <summary>
    ''' Onforwarding pricing codes, matched in the same PRICING_CODE pass as the codes above.
    ''' </summary>
    Friend Const sONFORWARDING_LINE_HAUL_CHARGE As String = "OFR"
    Friend Const sONFORWARDING_CUBIC_ALLOWANCE As String = "OCUB"
    Friend Const sONFORWARDING_COMMODITY As String = "OCM"

    ''' <summary>
    ''' Each field starts as an empty cls_Param and is replaced by the PopulateParam result when a
    ''' row with its code is found. If no row matches, the empty instance stays in place.
    ''' </summary>
    Public prmMinimumInvoiceValue As New cls_Param
    Public prmConsignmentFee As New cls_Param
    Public prmExpressCharges As New cls_Param
    Public prmOnforwardingPalletRate As New cls_Param
    Public prmDangerousGoods As New cls_Param
    Public prmDamageWaiver As New cls_Param
    Public prmNonOnlinePOD As New cls_Param
    Public prmFuelLevy As New cls_Param
    Public prmOverlengthCharge As New cls_Param
    Public prmFreightAreaToAreaDirect As New cls_Param
    Public prmCommodityAreaToAreaDirect As New cls_Param
    Public prmCubic As New cls_Param
    Public prmAQIS As New cls_Param
    Public prmDemurrage As New cls_Param
    Public prmHomeDelivery As New cls_Param
    Public prmTaxiTruckRate As New cls_Param

    Public prmOnForwardingConsignmentFee As New cls_Param
    Public prmOnforwardingMinimumInvoiceValue As New cls_Param
    Public prmOnForwardingLineHaulCharge As New cls_Param
    Public prmOnForwardingCubicAllowance As New cls_Param
    Public prmOnForwardingCommodity As New cls_Param

    ''' <summary>
    ''' Per-instance IDs of the PRICING_ITEM rows. Each stays 0 when no row carries its code or when
    ''' Initialise exits early.
    ''' </summary>
    Public lChargeItem_Auto, lChargeItem_Manual, lChargeItem_Cubic, lChargeItem_Kgs, lChargeItem_Commodity, lChargeItem_Pallet, lChargeItem_Carton As Long
    ''' <summary>
    ''' Shared, so other code can read these IDs without holding an instance. Each Initialise call
    ''' on any instance overwrites them.
    ''' </summary>
    Public Shared lPricingCodeID_Cubic As Long
    Public Shared lPricingCodeID_FreightAreaToAreaDirect As Long
    Public Shared lPricingCodeID_Onforwarding_Cubic As Long
    Friend Shared lPricingCodeID_Onforwarding_LineHaulCharge As Long

    ''' <summary>
    ''' Does two passes over parameter datasets, one for pricing codes and then one for charge
    ''' items. Each pass dispatches rows by their Code value.
    ''' </summary>
    Public Sub Initialise(ByVal typConnection As clsConnectionVars)
        Dim dsData As DataSet 'Dataset containing received data
        Dim lRowCtr As Integer

        Try
            'Pricing codes
            dsData = typConnection.prmParameters.GetParamDataset("PRICING_CODE", True, False)
            ' An empty pricing-code dataset is reported with the connector's last error and ends
            ' the method. The charge item pass is then skipped too, so every ID stays 0.
            If typConnection.dbcConnector.DatasetIsEmpty(dsData) = True Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            End If
            ' Rows whose code matches no case are ignored. If two rows share a code, the later row
            ' overwrites the earlier one.
            For lRowCtr = 0 To dsData.Tables(0).Rows.Count - 1
                Select Case dsData.Tables(0).Rows(CInt(lRowCtr)).Item("Code").ToString()
                    Case sMINIMUM_INV_VALUE
                        prmMinimumInvoiceValue = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                    Case sBasicCharges
                        prmConsignmentFee = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                    Case sEXPRESS_CHARGES
                        prmExpressCharges = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                    Case sONFORWARDING_PALLET_RATE
                        prmOnforwardingPalletRate = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                    Case sAQIS
                        prmAQIS = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                    Case sDANGEROUS_GOODS
                        prmDangerousGoods = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                    Case sFUEL_LEVY
                        prmFuelLevy = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                    Case sFREIGHT_AREA_TO_AREA_DIRECT
                        prmFreightAreaToAreaDirect = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                        ' Copies the ID into the shared field so that callers comparing pricing
                        ' code IDs need no instance of this class.
                        lPricingCodeID_FreightAreaToAreaDirect = prmFreightAreaToAreaDirect.ID
                    Case sCOMMODITY_AREA_TO_AREA_DIRECT
                        prmCommodityAreaToAreaDirect = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                    Case sDemurrage
                        prmDemurrage = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                    Case sHomeDelivery
                        prmHomeDelivery = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                    Case sTaxiTruckRate
                        prmTaxiTruckRate = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                    Case sCUBIC_ALLOWANCE
                        prmCubic = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                        ' Reads the ID straight from the row's ID column instead of from the
                        ' populated parameter's ID property.
                        lPricingCodeID_Cubic = CLng(dsData.Tables(0).Rows(CInt(lRowCtr)).Item("ID"))
                    Case sONFORWARDING_LINE_HAUL_CHARGE
                        prmOnForwardingLineHaulCharge = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                        lPricingCodeID_Onforwarding_LineHaulCharge = prmOnForwardingLineHaulCharge.ID
                    Case sONFORWARDING_CUBIC_ALLOWANCE
                        prmOnForwardingCubicAllowance = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                        lPricingCodeID_Onforwarding_Cubic = prmOnForwardingCubicAllowance.ID
                    Case sONFORWARDING_COMMODITY
                        prmOnForwardingCommodity = typConnection.prmParameters.PopulateParam(dsData, CInt(lRowCtr))
                End Select
            Next lRowCtr

            'Charge items
            dsData = typConnection.prmParameters.GetParamDataset("PRICING_ITEM", True, False)
            ' Pricing codes loaded by the first pass are kept even when this second dataset is
            ' empty and the method exits here.
            If typConnection.dbcConnector.DatasetIsEmpty(dsData) = True Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            End If
            ' Only the ID of each charge item row is kept. No cls_Param is built for these rows.
            For lRowCtr = 0 To dsData.Tables(0).Rows.Count - 1
                Select Case dsData.Tables(0).Rows(CInt(lRowCtr)).Item("Code").ToString()
                    Case sCHARGE_ITEM_AUTO
                        lChargeItem_Auto = CLng(dsData.Tables(0).Rows(CInt(lRowCtr)).Item("ID"))
                    Case sCHARGE_ITEM_MAN
                        lChargeItem_Manual = CLng(dsData.Tables(0).Rows(CInt(lRowCtr)).Item("ID"))
                    Case sCHARGE_ITEM_CUBIC
                        lChargeItem_Cubic = CLng(dsData.Tables(0).Rows(CInt(lRowCtr)).Item("ID"))
                    Case sCHARGE_ITEM_KILOGRAMS
                        lChargeItem_Kgs = CLng(dsData.Tables(0).Rows(CInt(lRowCtr)).Item("ID"))
                    Case sCHARGE_ITEM_COMMODITY
                        lChargeItem_Commodity = CLng(dsData.Tables(0).Rows(CInt(lRowCtr)).Item("ID"))
                    Case sCHARGE_ITEM_PALLETS
                        lChargeItem_Pallet = CLng(dsData.Tables(0).Rows(CInt(lRowCtr)).Item("ID"))
                    Case sCHARGE_ITEM_CARTON
                        lChargeItem_Carton = CLng(dsData.Tables(0).Rows(CInt(lRowCtr)).Item("ID"))
                End Select
            Next lRowCtr

        Catch ex As Exception
            ' The exception is reported and not rethrown, so fields filled before the failing row
            ' keep their new values while the rest keep their old ones.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
