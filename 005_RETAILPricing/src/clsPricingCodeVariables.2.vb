''' <summary>
''' Loads freight-pricing settings from two parameter tables into fields that pricing code reads
''' later. Initialise must run before those fields are used. It reads the PRICING_CODE dataset
''' first, matching each row's Code column against the string constants and storing a populated
''' parameter object for each match. It then reads the PRICING_ITEM dataset and stores each matched
''' row's ID in a charge-item field. The four Shared pricing-code IDs are the only state common to
''' every instance, so whichever instance initialises last sets their values for all.
''' </summary>
Friend Class clsPricingCodeVariables

    ''' <summary>
    ''' Codes matched against the Code column of PRICING_ITEM rows; each match fills one of the
    ''' lChargeItem fields below.
    ''' </summary>
    Friend Const sCHARGE_ITEM_AUTO As String = "AUTO"
    Friend Const sCHARGE_ITEM_MAN As String = "MAN"
    Friend Const sCHARGE_ITEM_CUBIC As String = "CUBIC"
    Friend Const sCHARGE_ITEM_KILOGRAMS As String = "KGS"
    Friend Const sCHARGE_ITEM_COMMODITY As String = "COM"
    Friend Const sCHARGE_ITEM_PALLETS As String = "PAL"
    Friend Const sCHARGE_ITEM_CARTON As String = "CART"
    ''' <summary>
    ''' Codes matched against the Code column of PRICING_CODE rows; a row whose code is not listed
    ''' in the Select Case is skipped.
    ''' </summary>
    Friend Const sBasicCharges = "BC"
    Friend Const sEXPRESS_CHARGES = "EXP"
    Friend Const sONFORWARDING_PALLET_RATE = "OPL"
    Friend Const sFUEL_LEVY = "FL"
    Friend Const sDANGEROUS_GOODS = "DG"
    Friend Const sMINIMUM_INV_VALUE = "MIN"
    Friend Const sFREIGHT_AREA_TO_AREA_DIRECT = "FRAA"
    ''' <summary>
    ''' Same text as sCHARGE_ITEM_CUBIC; there is no clash because the two are only compared against
    ''' rows of different datasets.
    ''' </summary>
    Friend Const sCUBIC_ALLOWANCE = "CUBIC"
    Friend Const sCOMMODITY_AREA_TO_AREA_DIRECT = "COMAA"
    Friend Const sAQIS = "AQIS"
    Friend Const sDemurrage = "DEM"
    Friend Const sHomeDelivery = "HD"
    Friend Const sTaxiTruckRate = "TAXI"
    'Onforwarding Pricers
    Friend Const sONFORWARDING_LINE_HAUL_CHARGE = "OFR"
    Friend Const sONFORWARDING_CUBIC_ALLOWANCE = "OCUB"
    Friend Const sONFORWARDING_COMMODITY = "OCM"

    ''' <summary>
    ''' Each starts as a new instance and is replaced by PopulateParam's result when a PRICING_CODE
    ''' row with the matching code is found.
    ''' </summary>
    Public prmMinimumInvoiceValue As New ICS.Entities.cls_Param
    Public prmConsignmentFee As New ICS.Entities.cls_Param
    Public prmExpressCharges As New ICS.Entities.cls_Param
    Public prmOnforwardingPalletRate As New ICS.Entities.cls_Param
    Public prmDangerousGoods As New ICS.Entities.cls_Param
    Public prmDamageWaiver As New ICS.Entities.cls_Param
    Public prmNonOnlinePOD As New ICS.Entities.cls_Param
    Public prmFuelLevy As New ICS.Entities.cls_Param
    Public prmOverlengthCharge As New ICS.Entities.cls_Param
    Public prmFreightAreaToAreaDirect As New ICS.Entities.cls_Param
    Public prmCommodityAreaToAreaDirect As New ICS.Entities.cls_Param
    Public prmCubic As New ICS.Entities.cls_Param
    Public prmAQIS As New ICS.Entities.cls_Param
    Public prmDemurrage As New ICS.Entities.cls_Param
    Public prmHomeDelivery As New ICS.Entities.cls_Param
    Public prmTaxiTruckRate As New ICS.Entities.cls_Param

    Public prmOnForwardingConsignmentFee As New ICS.Entities.cls_Param
    Public prmOnforwardingMinimumInvoiceValue As New ICS.Entities.cls_Param
    Public prmOnForwardingLineHaulCharge As New ICS.Entities.cls_Param
    Public prmOnForwardingCubicAllowance As New ICS.Entities.cls_Param
    Public prmOnForwardingCommodity As New ICS.Entities.cls_Param

    ''' <summary>
    ''' Row IDs of charge items from PRICING_ITEM; a field stays 0 when no row carries its code.
    ''' </summary>
    Public lChargeItem_Auto As Long
    Public lChargeItem_Manual As Long
    Public lChargeItem_Cubic As Long
    Public lChargeItem_Kgs As Long
    Public lChargeItem_Commodity As Long
    Public lChargeItem_Pallet As Long
    Public lChargeItem_Carton As Long

    'Charge Groups
    Friend Shared lPricingCodeID_Cubic As Long
    ''' <summary>
    ''' Shared, so the value set by the latest Initialise call on any instance is visible to every
    ''' instance.
    ''' </summary>
    Friend Shared lPricingCodeID_FreightAreaToAreaDirect As Long
    Friend Shared lPricingCodeID_Onforwarding_Cubic As Long
    Friend Shared lPricingCodeID_Onforwarding_LineHaulCharge As Long


    ''' <summary>
    ''' Loads the pricing code and pricing item parameters.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Initialise(ByVal typConnection As DBStructure.clsConnectionVars)
        ' Reused for both datasets; the PRICING_CODE rows are no longer needed once the first loop
        ' has copied what it needs.
        Dim dstPricers As DataSet

        Try
            'Set all the relevent parameters.
            dstPricers = typConnection.prmParameters.GetParamDataset("PRICING_CODE", True, False)

            ' On an empty result the error is reported and the method returns, so PRICING_ITEM is
            ' never read and every field keeps its earlier value.
            If typConnection.dbcConnector.DatasetIsEmpty(dstPricers) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            Else
                ' Rows are scanned in order; if two rows share a code, the later row overwrites
                ' the earlier assignment.
                For lCounter As Integer = 0 To dstPricers.Tables(0).Rows.Count - 1
                    Select Case dstPricers.Tables(0).Rows(lCounter)("Code").ToString
                        Case sMINIMUM_INV_VALUE
                            prmMinimumInvoiceValue = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                        Case sBasicCharges
                            prmConsignmentFee = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                        Case sEXPRESS_CHARGES
                            prmExpressCharges = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                        Case sONFORWARDING_PALLET_RATE
                            prmOnforwardingPalletRate = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                        Case sAQIS
                            prmAQIS = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                        Case sDANGEROUS_GOODS
                            prmDangerousGoods = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                        Case sFUEL_LEVY
                            prmFuelLevy = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                        Case sFREIGHT_AREA_TO_AREA_DIRECT
                            prmFreightAreaToAreaDirect = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                            ' The ID is copied into a Shared field as well, so it can be read
                            ' through the class without this instance.
                            lPricingCodeID_FreightAreaToAreaDirect = prmFreightAreaToAreaDirect.ID
                        Case sCOMMODITY_AREA_TO_AREA_DIRECT
                            prmCommodityAreaToAreaDirect = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                        Case sDemurrage
                            prmDemurrage = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                        Case sHomeDelivery
                            prmHomeDelivery = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                        Case sTaxiTruckRate
                            prmTaxiTruckRate = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                        Case sCUBIC_ALLOWANCE
                            prmCubic = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                            ' Read straight from the row's ID column rather than from the
                            ' populated parameter; the value is converted implicitly to Long, so a
                            ' null ID would throw and end up in the Catch below.
                            lPricingCodeID_Cubic = dstPricers.Tables(0).Rows(lCounter)("ID")

                        Case sONFORWARDING_LINE_HAUL_CHARGE
                            prmOnForwardingLineHaulCharge = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                            lPricingCodeID_Onforwarding_LineHaulCharge = prmOnForwardingLineHaulCharge.ID
                        Case sONFORWARDING_CUBIC_ALLOWANCE
                            prmOnForwardingCubicAllowance = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                            lPricingCodeID_Onforwarding_Cubic = prmOnForwardingCubicAllowance.ID
                        Case sONFORWARDING_COMMODITY
                            prmOnForwardingCommodity = typConnection.prmParameters.PopulateParam(dstPricers, lCounter)
                    End Select
                Next
            End If

            ' Runs only after the PRICING_CODE load succeeded; the same empty-result rule applies
            ' here.
            dstPricers = typConnection.prmParameters.GetParamDataset("PRICING_ITEM", True, False)
            If typConnection.dbcConnector.DatasetIsEmpty(dstPricers) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Sub
            Else
                For lCounter As Integer = 0 To dstPricers.Tables(0).Rows.Count - 1
                    Select Case dstPricers.Tables(0).Rows(lCounter)("Code").ToString
                        Case sCHARGE_ITEM_AUTO
                            ' Implicit conversion of the ID column value to Long; for example, a
                            ' row with Code "AUTO" and ID 7 sets lChargeItem_Auto to 7.
                            lChargeItem_Auto = dstPricers.Tables(0).Rows(lCounter)("ID")
                        Case sCHARGE_ITEM_MAN
                            lChargeItem_Manual = dstPricers.Tables(0).Rows(lCounter)("ID")
                        Case sCHARGE_ITEM_CUBIC
                            lChargeItem_Cubic = dstPricers.Tables(0).Rows(lCounter)("ID")
                        Case sCHARGE_ITEM_KILOGRAMS
                            lChargeItem_Kgs = dstPricers.Tables(0).Rows(lCounter)("ID")
                        Case sCHARGE_ITEM_COMMODITY
                            lChargeItem_Commodity = dstPricers.Tables(0).Rows(lCounter)("ID")
                        Case sCHARGE_ITEM_PALLETS
                            lChargeItem_Pallet = dstPricers.Tables(0).Rows(lCounter)("ID")
                        Case sCHARGE_ITEM_CARTON
                            lChargeItem_Carton = dstPricers.Tables(0).Rows(lCounter)("ID")
                    End Select
                Next

            End If

        Catch ex As Exception
            ' Any exception is reported here and the method returns normally; fields assigned
            ' before the failure keep their new values, and later ones keep their old ones.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
