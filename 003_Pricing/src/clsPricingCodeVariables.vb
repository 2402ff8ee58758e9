' Caches the pricing code and pricing item setup that pricing calculations refer to. Initialise
' must be called before any field is read. It loads the PRICING_CODE rows, matches each row's Code
' against the constants below and stores a populated cls_Param for each known code. It then loads
' the PRICING_ITEM rows and stores the ID of each known charge item. Some pricing code IDs go into
' Shared fields, so they are common to every instance and the latest Initialise call sets them;
' codes with no matching constant are skipped.
Option Explicit On
Option Strict On

Imports DBStructure
Imports ManageParameters

Namespace Pricing
Public Class clsPricingCodeVariables
  'These "Const" variables MUST match the values configured in the database parameters
  Friend Const sCHARGE_ITEM_AUTO As String = "AUTO"
  ''' <summary>
  ''' Pricing item codes, compared against the Code column of PRICING_ITEM rows in the second loop
  ''' of Initialise.
  ''' </summary>
  Friend Const sCHARGE_ITEM_MAN As String = "MAN"
  Friend Const sCHARGE_ITEM_CUBIC As String = "CUBIC"
  Friend Const sCHARGE_ITEM_KILOGRAMS As String = "KGS"
  Friend Const sCHARGE_ITEM_PALLETS As String = "PAL"
  Friend Const sCHARGE_ITEM_HALFPALLETS As String = "HALFPAL"
  Friend Const sCHARGE_ITEM_CARTON As String = "CART"
  Friend Const sCHARGE_ITEM_LITRES As String = "LTS"
  Friend Const sCHARGE_ITEM_COMMODITY As String = "COM"
  Friend Const sDemurrage As String = "DEM"
  Friend Const sEXPRESS_CHARGES As String = "EXP"
  Friend Const sONFORWARDING_PALLET_RATE As String = "OPL"
  Friend Const sAQIS As String = "AQIS"

  ''' <summary>
  ''' Pricing codes, compared against the Code column of PRICING_CODE rows in the first loop.
  ''' sCUBIC_ALLOWANCE shares the text CUBIC with sCHARGE_ITEM_CUBIC, which causes no clash because
  ''' the two are matched against rows from different loads.
  ''' </summary>
  Friend Const sCONSIGNMENT_FEE As String = "CF"
  Friend Const sFUEL_LEVY As String = "FL"
  Friend Const sNON_ONLINE_POD As String = "POD"
  Friend Const sDAMAGE_WAIVER As String = "DW"
  Friend Const sDANGEROUS_GOODS As String = "DG"
  Friend Const sMINIMUM_INV_VALUE As String = "MIN"
  Friend Const sLINE_HAUL_CHARGE As String = "FR"
  Friend Const sCUBIC_ALLOWANCE As String = "CUBIC"
  Friend Const sOVERLENGTH As String = "OV"
  Friend Const sCOMMODITY As String = "CM"
  ' Onforwarding pricing codes
  Friend Const sONFORWARDING_MINIMUM_INV_VALUE As String = "OMIN"
  Friend Const sONFORWARDING_CONSIGNMENT_FEE As String = "OCF"
  Friend Const sONFORWARDING_LINE_HAUL_CHARGE As String = "OFR"
  Friend Const sONFORWARDING_CUBIC_ALLOWANCE As String = "OCUB"
  Friend Const sONFORWARDING_COMMODITY As String = "OCM"

  Friend Const sSUBCONTRACTOR_COST As String = "WMS_FREIGHT_COST"
  Friend Const sSUBCONTRACTOR_BASIC As String = "WMS_FREIGHT_COST_BASIC"
  Friend Const sSUBCONTRACTOR_CUBIC As String = "WMS_FREIGHT_COST_CUBIC_CONV"
  Friend Const sSUBCONTRACTOR_FUEL_LEVY As String = "WMS_FREIGHT_COST_FUEL_LEVY"
  Friend Const sSUBCONTRACTOR_MINIMUM As String = "WMS_FREIGHT_COST_MIN"
  Friend Const sSUBCONTRACTOR_VALUE_ADD As String = "WMS_FREIGHT_COST_VALUE_ADD"

  ''' <summary>
  ''' Each starts as an empty cls_Param and keeps it if its code has no row, so readers get a
  ''' default instance rather than Nothing.
  ''' </summary>
  Public prmMinimumInvoiceValue As New cls_Param
  Public prmConsignmentFee As New cls_Param
  Public prmDangerousGoods As New cls_Param
  Public prmDamageWaiver As New cls_Param
  Public prmNonOnlinePOD As New cls_Param
  Public prmFuelLevy As New cls_Param
  Public prmOverlengthCharge As New cls_Param
  Public prmLineHaulCharge As New cls_Param
  Public prmCommodity As New cls_Param
  Public prmCubic As New cls_Param
  Public prmDemurrage As New cls_Param
  Public prmExpressCharges As New cls_Param
  Public prmOnforwardingPalletRate As New cls_Param
  Public prmAQIS As New cls_Param

  Public prmOnForwardingConsignmentFee As New cls_Param
  Public prmOnforwardingMinimumInvoiceValue As New cls_Param
  Public prmOnForwardingLineHaulCharge As New cls_Param
  Public prmOnForwardingCubicAllowance As New cls_Param
  Public prmOnForwardingCommodity As New cls_Param

  Public prmSubcontractor As New cls_Param
  Public prmSubcontractorChargeAccount As New cls_Param

  ''' <summary>
  ''' IDs of PRICING_ITEM rows; each stays 0 when its code is absent or when Initialise stops before
  ''' the item load.
  ''' </summary>
  Public lChargeItem_Auto As Long
  Public lChargeItem_Manual As Long
  Public lChargeItem_Cubic As Long
  Public lChargeItem_Kgs As Long
  Public lChargeItem_Pallet As Long
  Public lChargeItem_HalfPallet As Long
  Public lChargeItem_Carton As Long
  Public lChargeItem_Litres As Long
  Public lChargeItem_Commodity As Long

  ''' <summary>
  ''' Shared, so these are set by whichever instance ran Initialise last and can be read without an
  ''' instance.
  ''' </summary>
  Public Shared lPricingCodeID_Cubic As Long
  Public Shared lPricingCodeID_LineHaulCharge As Long

  Public Shared lPricingCodeID_Onforwarding_Cubic As Long
  Friend Shared lPricingCodeID_Onforwarding_LineHaulCharge As Long

  ''' <summary>
  ''' Overlength thresholds fixed here at 500 and 700 centimetres; Initialise does not read them
  ''' from the database.
  ''' </summary>
  Friend Shared OverlengthValueInCentimetre As Decimal = 500
  Friend Shared OverlengthValueInCentimetre_SecondLevel As Decimal = 700

  Public Sub Initialise(ByVal typConnection As clsConnectionVars)

    Dim dstData As DataSet

    Try
      dstData = clsParamVar.GetDataset(typConnection, "PRICING_CODE", True, False, False)

      ' Only an Error result aborts here, and because Exit Sub leaves the whole method, the
      ' PRICING_ITEM IDs are not loaded either.
      If typConnection.dbcConnector.DatasetIsEmpty(dstData) = DBConnector.TrueFalseErrorType.Error Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Exit Sub
      End If

      ' Walks every row; if two rows carry the same code, the later row overwrites the earlier
      ' one.
      For intCount = 0 To dstData.Tables(0).Rows.Count - 1
        Select Case dstData.Tables(0).Rows(intCount).Item("Code").ToString
          Case sMINIMUM_INV_VALUE : prmMinimumInvoiceValue = typConnection.prmParameters.PopulateParam(dstData, intCount)
          Case sCONSIGNMENT_FEE : prmConsignmentFee = typConnection.prmParameters.PopulateParam(dstData, intCount)
          Case sDANGEROUS_GOODS : prmDangerousGoods = typConnection.prmParameters.PopulateParam(dstData, intCount)
          Case sDAMAGE_WAIVER : prmDamageWaiver = typConnection.prmParameters.PopulateParam(dstData, intCount)
          Case sNON_ONLINE_POD : prmNonOnlinePOD = typConnection.prmParameters.PopulateParam(dstData, intCount)
          Case sFUEL_LEVY : prmFuelLevy = typConnection.prmParameters.PopulateParam(dstData, intCount)
          Case sOVERLENGTH : prmOverlengthCharge = typConnection.prmParameters.PopulateParam(dstData, intCount)
          Case sLINE_HAUL_CHARGE : prmLineHaulCharge = typConnection.prmParameters.PopulateParam(dstData, intCount)
            ' The ID is copied into the Shared field as soon as the parameter is populated, so it
            ' matches prmLineHaulCharge.
            lPricingCodeID_LineHaulCharge = prmLineHaulCharge.ID ' We now use this PricingCode ID as a check (see Calculate Charge Combination)
          Case sCOMMODITY : prmCommodity = typConnection.prmParameters.PopulateParam(dstData, intCount)
          Case sDemurrage : prmDemurrage = typConnection.prmParameters.PopulateParam(dstData, intCount)
          Case sEXPRESS_CHARGES : prmExpressCharges = typConnection.prmParameters.PopulateParam(dstData, intCount)
          Case sONFORWARDING_PALLET_RATE : prmOnforwardingPalletRate = typConnection.prmParameters.PopulateParam(dstData, intCount)
          Case sAQIS : prmAQIS = typConnection.prmParameters.PopulateParam(dstData, intCount)
          Case sCUBIC_ALLOWANCE : prmCubic = typConnection.prmParameters.PopulateParam(dstData, intCount)
            ' Unlike the other Shared IDs, this one is read straight from the row's ID column
            ' rather than from the populated cls_Param.
            lPricingCodeID_Cubic = CLng(dstData.Tables(0).Rows(intCount).Item("ID"))

          Case sONFORWARDING_CONSIGNMENT_FEE : prmOnForwardingConsignmentFee = typConnection.prmParameters.PopulateParam(dstData, intCount)
          Case sONFORWARDING_MINIMUM_INV_VALUE : prmOnforwardingMinimumInvoiceValue = typConnection.prmParameters.PopulateParam(dstData, intCount)
          Case sONFORWARDING_LINE_HAUL_CHARGE : prmOnForwardingLineHaulCharge = typConnection.prmParameters.PopulateParam(dstData, intCount)
            lPricingCodeID_Onforwarding_LineHaulCharge = prmOnForwardingLineHaulCharge.ID ' We now use this PricingCode ID as a check (see Calculate Charge Combination)
          Case sONFORWARDING_CUBIC_ALLOWANCE : prmOnForwardingCubicAllowance = typConnection.prmParameters.PopulateParam(dstData, intCount)
            lPricingCodeID_Onforwarding_Cubic = prmOnForwardingCubicAllowance.ID
          Case sONFORWARDING_COMMODITY : prmOnForwardingCommodity = typConnection.prmParameters.PopulateParam(dstData, intCount)
        End Select
      Next intCount

      ' Every pricing code row has been processed by now, so dstData is reused for the item rows.
      dstData = typConnection.prmParameters.GetParamDataset("PRICING_ITEM", True, False)

      If typConnection.dbcConnector.DatasetIsEmpty(dstData) = DBConnector.TrueFalseErrorType.Error Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Exit Sub
      End If

      ' Stores just the ID of each matched item: a row with code PAL sets lChargeItem_Pallet to
      ' that row's ID, converted with CLng.
      For intCount = 0 To dstData.Tables(0).Rows.Count - 1
        Select Case dstData.Tables(0).Rows(intCount).Item("Code").ToString
          Case sCHARGE_ITEM_AUTO : lChargeItem_Auto = CLng(dstData.Tables(0).Rows(intCount).Item("ID"))
          Case sCHARGE_ITEM_MAN : lChargeItem_Manual = CLng(dstData.Tables(0).Rows(intCount).Item("ID"))
          Case sCHARGE_ITEM_CUBIC : lChargeItem_Cubic = CLng(dstData.Tables(0).Rows(intCount).Item("ID"))
          Case sCHARGE_ITEM_KILOGRAMS : lChargeItem_Kgs = CLng(dstData.Tables(0).Rows(intCount).Item("ID"))
          Case sCHARGE_ITEM_PALLETS : lChargeItem_Pallet = CLng(dstData.Tables(0).Rows(intCount).Item("ID"))
          Case sCHARGE_ITEM_HALFPALLETS : lChargeItem_HalfPallet = CLng(dstData.Tables(0).Rows(intCount).Item("ID"))
          Case sCHARGE_ITEM_CARTON : lChargeItem_Carton = CLng(dstData.Tables(0).Rows(intCount).Item("ID"))
          Case sCHARGE_ITEM_LITRES : lChargeItem_Litres = CLng(dstData.Tables(0).Rows(intCount).Item("ID"))
          Case sCHARGE_ITEM_COMMODITY : lChargeItem_Commodity = CLng(dstData.Tables(0).Rows(intCount).Item("ID"))
        End Select
      Next intCount

    Catch ex As Exception
      ' Any exception, including a failed CLng on an ID, is reported and swallowed. Fields set
      ' before the failure keep their new values, and the rest keep their defaults.
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

End Class
End Namespace
