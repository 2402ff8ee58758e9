' Module that creates one shared CommonLibrary.CommonFunctions instance and exposes two of its
' methods as plain module functions, so that callers can round decimals and turn text into rounded
' decimals without naming the instance.
Option Explicit On

Imports System.Reflection
Imports CentralHandlerLibrary.Handler
Imports CentralHandlerLibrary.Handler.stcMultiBoxType
Imports DBConnector.YesNoType
Imports DBStructure.clsConnectionVars
Imports DBStructure.clsDefinedACLs_Cached
Imports DBStructure.clsDefinedBYBs_Cached
Imports DBStructure.clsDefinedFlags_Cached
Imports DBStructure.clsForm_Cached
Imports DBStructure.clsUser_Cached
Imports DBStructure.eDatabase
Imports DBStructure.eDefinedBYB
Imports DBStructure.eDefinedFlag
Imports DBStructure.eEnforcement
Imports DBStructure.eForm
Imports DBStructure.eInternalClass_Form
Imports DBStructure.eInternalClass_Form_Mode
Imports DBStructure.eJoinType
Imports DBStructure.ePermissionType
Imports DBStructure.eProgramType
Imports DBStructure.eProgramType_DebtorPricingMethod
Imports DBStructure.eSortOrder
Imports DBStructure.eUserAccessLevel
Imports System.Windows.Forms


Module Mod_Common

    ''' <summary>
    ''' This instance is created once, when the module is first used. Every call to both wrappers
    ''' goes through it, so whatever state it keeps is shared by all callers in the process.
    ''' </summary>
    Public gcmlFunction As New CommonLibrary.CommonFunctions

    ''' <summary>gcmlFunction.RoundNumber, for the callers that import this module to call it unqualified.</summary>
    Public Function RoundNumber(ByVal decValue As Decimal, Optional ByVal iDecimals As Integer = -1) As Decimal
        ' iDecimals defaults to -1 and is passed on unchanged. What -1 means is decided inside
        ' CommonFunctions, not here.
        Return gcmlFunction.RoundNumber(decValue, iDecimals)
    End Function

    ''' <summary>gcmlFunction.GetValue (text to number, rounded), for the callers that import this module.</summary>
    Public Function GetValue(ByVal oText As Object, Optional ByVal iDecimals As Integer = -1) As Decimal
        ' The object argument is handed over as-is, so any conversion of Nothing or non-numeric
        ' text is left to CommonFunctions.GetValue.
        Return gcmlFunction.GetValue(oText, iDecimals)
    End Function

End Module
