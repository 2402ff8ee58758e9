' Holds string codes for pricing schemes grouped by module, two enumerations, and shared helpers
' that map between pricing code IDs, code strings and enumerations. Those mappings go through the
' parameter groups PRICING_CODE, PRICINGCODE_TYPE, INTERNAL_PRICING_CODE and
' PRICING_CODE_TABLE_FEATURES. Other helpers run an integrity check with an optional prompt to
' continue, build prepared clsNewPricingCodeVariables objects, and read per-table feature flags.
' Errors are reported through the handler, and the helpers fall back to 0, False, Undefined or
' Nothing.
Imports DBStructure
Imports ManageParameters
Imports Pricing.clsPricingLine
Imports Pricing.clsPricingLine.enumPricingLineType
Namespace Pricing
Public Class clsPricingCode

#Region "Internal Pricing Codes"
    Public Const IMS_Customer_Price As String = "CP"
    Public Const IMS_Volume_Price = "VOLPRI"
    Public Const IMS_CostPlus_Price = "CPLUS"
    Public Const IMS_Customer_Product_Price_Volume = "CPV"
    Public Const IMS_Customer_Discount_Volume = "CDV"
    Public Const IMS_SalesGroup_Price_Volume = "SGPV"
    Public Const IMS_SalesGroup_Discount_Volume = "SGDV"
    Public Const IMS_Customer_Product_Price_AreaVolume = "CPAV"
    Public Const IMS_Customer_Discount_AreaVolume = "CDAV"
    Public Const IMS_SalesGroup_Price_AreaVolume = "SGPAV"
    Public Const IMS_SalesGroup_Discount_AreaVolume = "SGDAV"
    Public Const IMS_Catalogue_Product_Price_Volume = "CPPV"
    Public Const IMS_GroupSpecialPrice = "GRP_SPEC_PRC"
    Public Const IMS_GroupPercentageDiscount = "GRP_PERC_DISC"
    Public Const IMS_MaxDiscount = "MAX_DISCOUNT"

#End Region

#Region "Branch Products Pricing Codes"
    Public Const SupplierProductPricing = "SPP"
    Public Const SupplierProductGroupPricing = "SPGP"

    Public Const MicroLabTestPricing = "LAB_COST"

#End Region

#Region "Other Modules Codes"

    Public Const ServiceCharge = "SERV_CHRGE"


#End Region

#Region "TMS - Transport Management System - Pricing Codes"

    Public Const TMS_CubicConversion = "CUBIC"
    Public Const TMS_CubicConversion_Onforwarding = "OCUB"

#End Region

#Region "Enumerations"
    Public Enum EnumVolumePricingType
        Volume = 1
        AreaVolume = 2
    End Enum

    ''' <summary>
    ''' Selects which field GetPricingCodeTableFeatureFlag reads: AllowBlanks uses TextField1 and
    ''' HideInactive uses Description; Unknown reads nothing and therefore yields False.
    ''' </summary>
    Public Enum enumPricingTableFeature
        Unknown = 0
        AllowBlanks = 1
        HideInactive = 2
    End Enum
#End Region

    ''' <summary>
    ''' Finds the PRICINGCODE_TYPE parameter keyed on the enum value and returns its NumField2
    ''' directly; lReturn is only the 0 fallback when no parameter is found or the lookup throws.
    ''' </summary>
    Public Shared Function GetPricingCodeID(ByVal eType As enumPricingType, ByVal typConnection As clsConnectionVars) As Long
        Dim lReturn As Long = 0
        Try


            Dim typPricingCodeParam As ManageParameters.cls_Param = DBStructure.clsParamVar.GetClass(typConnection, "PRICINGCODE_TYPE", ManageParameters.ReturnTypes.NumField1, eType, True)

            If Not typPricingCodeParam Is Nothing Then Return typPricingCodeParam.NumField2


        Catch AnyExc As Exception
            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try


        Return lReturn
    End Function

    ''' <summary>
    ''' Looks the code string up among PRICING_CODE parameters and returns that parameter's ID,
    ''' which is the pricing code ID the other methods use; an exception gives 0.
    ''' </summary>
    Public Shared Function GetPricingCodeID(ByVal sPricingCode As String, ByVal typConnection As clsConnectionVars) As Long
        Dim lReturn As Long = 0
        Try

            lReturn = typConnection.prmParameters.GetParamID("PRICING_CODE", ManageParameters.SearchParam_Types.Code, sPricingCode)
        Catch AnyExc As Exception
            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try


        Return lReturn
    End Function

    ''' <summary>
    ''' Two lookups, the reverse of GetPricingCodeInternalEnum. The enum value finds its
    ''' INTERNAL_PRICING_CODE parameter ID through NumField1, and that ID finds the PRICING_CODE
    ''' parameter whose NumField10 holds it. CInt narrows the Long ID, so an ID above
    ''' Integer.MaxValue throws into the Catch and 0 comes back.
    ''' </summary>
    Public Shared Function GetPricingCodeID(ByVal eInternalPricingCode As enumInternalPricingCode, ByVal typConnection As clsConnectionVars) As Long

        Dim lReturn As Long = 0
        Try
            Dim lPricingCodeTypeParamID As Long = DBStructure.clsParamVar.GetID(typConnection, "INTERNAL_PRICING_CODE", CInt(eInternalPricingCode), ManageParameters.ReturnTypes.NumField1)
            lReturn = DBStructure.clsParamVar.GetID(typConnection, "PRICING_CODE", CInt(lPricingCodeTypeParamID), ManageParameters.ReturnTypes.NumField10)
        Catch AnyExc As Exception
            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try


        Return lReturn

    End Function

    ''' <summary>
    ''' Returns True when the check passes, or when it fails without critical errors,
    ''' PromptToContinueIfNoCriticalErrorFound is set and the user answers Yes. Example: warnings
    ''' only, prompt flag set, answer No gives False. A code of 0 returns False at once, and Finally
    ''' still disposes the checker on that path.
    ''' </summary>
    Public Shared Function CheckPricingCodeIntegrity(ByVal PricingCodeID As Long, ByVal PromptToContinueIfNoCriticalErrorFound As Boolean, ByVal SkipMessageIfNoErrorsFound As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim IntegrityGranted As Boolean = False
        Dim objCheckPricingCode As New clsCheckPricingCode(typConnection)

        Try
            If PricingCodeID = 0 Then Return IntegrityGranted ' Don't bother. We assume they don't have any Pricing Code set. e.g. when the customer got no pricing

            objCheckPricingCode.PricingCodeID = PricingCodeID

            objCheckPricingCode.SilentMode = False ' Always display messages to users.
            objCheckPricingCode.SkipMessageIfNoErrorsFound = SkipMessageIfNoErrorsFound

            IntegrityGranted = objCheckPricingCode.CheckIntegrity
            ' Ask if they want to proceed
            If Not objCheckPricingCode.CriticalErrorsFound And Not IntegrityGranted And PromptToContinueIfNoCriticalErrorFound Then
                If typConnection.chlHandler.MLMsg_Handler("clsCheckPricingCode_6", Microsoft.VisualBasic.MsgBoxStyle.Exclamation + Microsoft.VisualBasic.MsgBoxStyle.YesNo, objCheckPricingCode.PricingCodeParam.Code) = Microsoft.VisualBasic.MsgBoxResult.Yes Then
                    IntegrityGranted = True
                End If
            End If

        Catch AnyExc As Exception
            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        Finally
            objCheckPricingCode.Dispose()
        End Try

        Return IntegrityGranted
    End Function

    ''' <summary>
    ''' Builds the variables object for a code ID and prepares it in a fixed order: search setting,
    ''' then all pricing tables, then LastPricingSearch is cleared, then InitReciprocal. If the
    ''' constructor throws, Nothing is returned; if a later step throws, the partly prepared object
    ''' is returned.
    ''' </summary>
    Public Shared Function GetPricingCodeVars(ByVal lPricingCodeID As Long, ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal prmParameter As ManageParameters.clsManageParameters, Optional ByVal bClearCacheFirst As Boolean = False) As clsNewPricingCodeVariables

        Dim typPricingCodeVars As clsNewPricingCodeVariables = Nothing

        Try

            typPricingCodeVars = New clsNewPricingCodeVariables(lPricingCodeID, chlHandler, prmParameter)
            typPricingCodeVars.SetPricingTableSearchSetting()
            typPricingCodeVars.InitAllPricingTables()
            typPricingCodeVars.LastPricingSearch = Nothing
            typPricingCodeVars.InitReciprocal()

        Catch AnyExc As Exception
            'Handle Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

        Return typPricingCodeVars
    End Function

    ''' <summary>
    ''' Same preparation for an internal pricing code enumeration, except that InitReciprocal is not
    ''' called on this path.
    ''' </summary>
    Public Shared Function GetPricingCodeVars(ByVal eInternalEnum As enumInternalPricingCode, ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal prmParameter As ManageParameters.clsManageParameters, Optional ByVal bClearCacheFirst As Boolean = False) As clsNewPricingCodeVariables

        Dim typPricingCodeVars As clsNewPricingCodeVariables = Nothing

        Try

            typPricingCodeVars = New clsNewPricingCodeVariables(eInternalEnum, chlHandler, prmParameter)
            typPricingCodeVars.SetPricingTableSearchSetting()
            typPricingCodeVars.InitAllPricingTables()
            typPricingCodeVars.LastPricingSearch = Nothing

        Catch AnyExc As Exception
            'Handle Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

        Return typPricingCodeVars
    End Function

    Public Shared Sub ResetPricingCodeVarsCache(ByVal chlHandler As CentralHandlerLibrary.Handler)
    End Sub
    ''' <summary>
    ''' Reads a flag from the PRICING_CODE_TABLE_FEATURES record whose Numfield1 is the code and
    ''' Numfield2 the table; code 7 and table 3 give " Numfield1 = 7 AND Numfield2 = 3". The chosen
    ''' field counts as set only when Val of its trimmed text is above 0: "1" gives True, while "",
    ''' "0" or non-numeric text give False.
    ''' </summary>
    Friend Shared Function GetPricingCodeTableFeatureFlag(ByVal typConnection As clsConnectionVars, ByVal lPricingCodeID As Long, _
                                                          ByVal lPricingTableID As Long, ByVal eFeatureFlag As Pricing.clsPricingCode.enumPricingTableFeature) As Boolean
        Dim blnExcludeDesc As Boolean = False
        Dim strRecordLike As String = ""

        Try
            strRecordLike = " Numfield1 = " & CStr(lPricingCodeID)
            strRecordLike &= " AND Numfield2 = " & CStr(lPricingTableID)
            Dim strParamVarValue As String = ""
            Select Case eFeatureFlag
                Case Pricing.clsPricingCode.enumPricingTableFeature.AllowBlanks
                    strParamVarValue = DBStructure.clsParamVar.GetValue(typConnection, "PRICING_CODE_TABLE_FEATURES", strRecordLike, ManageParameters.ReturnTypes.TextField1)
                Case Pricing.clsPricingCode.enumPricingTableFeature.HideInactive
                    strParamVarValue = DBStructure.clsParamVar.GetValue(typConnection, "PRICING_CODE_TABLE_FEATURES", strRecordLike, ManageParameters.ReturnTypes.Description)
            End Select
            blnExcludeDesc = Val(strParamVarValue.Trim) > 0
        Catch AnyExc As Exception
            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

        Return blnExcludeDesc

    End Function
    ''' <summary>
    ''' Walks the chain of GetPricingCodeID(enumInternalPricingCode) backwards: the PRICING_CODE
    ''' record's NumField10 gives an INTERNAL_PRICING_CODE parameter ID, whose NumField1 is the enum
    ''' value. Example: code 15 with NumField10 240 returns the NumField1 of parameter 240. IDs
    ''' below 1 return Undefined without any lookup, and Val turns a missing or non-numeric value
    ''' into 0.
    ''' </summary>
    Public Shared Function GetPricingCodeInternalEnum(ByVal typConnection As clsConnectionVars, ByVal lPricingCodeID As Long) As enumInternalPricingCode
        Dim eReturn As enumInternalPricingCode = enumInternalPricingCode.Undefined

        Try
            If lPricingCodeID < 1 Then Return eReturn
            ' 1. Define the PricingCodeTypeParamID
            Dim lPricingCodeTypeParamID As Long = Val(DBStructure.clsParamVar.GetValue(typConnection, "PRICING_CODE", ManageParameters.ReturnTypes.ID, lPricingCodeID, ManageParameters.ReturnTypes.NumField10))
            ' 2. Get the Internal Code from PricingCodeTypeParamID
            eReturn = Val(DBStructure.clsParamVar.GetValue(typConnection, "INTERNAL_PRICING_CODE", ManageParameters.ReturnTypes.ID, lPricingCodeTypeParamID, ManageParameters.ReturnTypes.NumField1))
        Catch AnyExc As Exception
            'Handle Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name.ToString, AnyExc, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try

        Return eReturn
    End Function

End Class
End Namespace
