' Resolves the database IDs of the five commodity charge methods (unit, cubic, weight, length,
' spaces) once, at construction. The constructor keeps the connection and calls LoadData to fetch
' the COMMODITY_CHARGE_METHOD parameter view. GetCommodityChargeMethod then filters that view by
' each method's Numfield1 code and returns the row's ID as text, which the constructor stores in
' the public Int64 fields. Failures at any step go to the connection's error handler and are not
' rethrown, so a failure leaves the affected field at 0 rather than raising.
Option Strict On
Option Explicit On

Imports DBStructure
Imports CentralHandlerLibrary

Namespace Pricing
Public Class clsCommodityChargeMethodVariables
  ''' <summary>
  ''' Every lookup shares this view; each call to GetCommodityChargeMethod overwrites its RowFilter,
  ''' and the last filter stays on the view afterwards.
  ''' </summary>
  Private dtvCommodityType As DataView = Nothing
  Private _typConnection As clsConnectionVars

  ''' <summary>
  ''' Each ID stays 0 if its row is missing or duplicated, or if the lookup fails, because Val reads
  ''' the empty string returned in those cases as 0.
  ''' </summary>
  Public lChargeMethodID_Unit As Int64 = 0
  Public lChargeMethodID_Cubic As Int64 = 0
  Public lChargeMethodID_Weight As Int64 = 0
  Public lChargeMethodID_Length As Int64 = 0
  Public lChargeMethodID_Spaces As Int64 = 0

  Public Sub New(ByVal typConnection As clsConnectionVars)

    Try
      _typConnection = typConnection
      ' Must run before the lookups below, which filter the view LoadData fills. If the load
      ' failed the view is Nothing, so each lookup throws inside its own Try, reports the error
      ' and returns an empty string.
      LoadData()

      ' Val turns the ID text into a Double and CLng rounds it to Int64: for a row with ID 42,
      ' "42" becomes 42, while an empty result becomes 0.
      lChargeMethodID_Unit = CLng(Val(GetCommodityChargeMethod(eCommodityChargeMethodType.Unit, ManageParameters.ReturnTypes.ID)))
      lChargeMethodID_Cubic = CLng(Val(GetCommodityChargeMethod(eCommodityChargeMethodType.Cubic, ManageParameters.ReturnTypes.ID)))
      lChargeMethodID_Weight = CLng(Val(GetCommodityChargeMethod(eCommodityChargeMethodType.Weight, ManageParameters.ReturnTypes.ID)))
      lChargeMethodID_Length = CLng(Val(GetCommodityChargeMethod(eCommodityChargeMethodType.Length, ManageParameters.ReturnTypes.ID)))
      lChargeMethodID_Spaces = CLng(Val(GetCommodityChargeMethod(eCommodityChargeMethodType.Spaces, ManageParameters.ReturnTypes.ID)))

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

  Private Sub LoadData()

    Try

      dtvCommodityType = _typConnection.prmParameters.GetParamDataView("COMMODITY_CHARGE_METHOD", True, False)

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Returns Setup details based upon the passed code and the field required
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Private Function GetCommodityChargeMethod(ByVal eChargeMethod As DBStructure.eCommodityChargeMethodType, ByVal eReturnField As ManageParameters.ReturnTypes) As String

    Dim strReturnVal As String = ""

    Try
      With dtvCommodityType
        ' Each method maps to a fixed Numfield1 code from 1 to 5, so Weight builds the filter "
        ' [Numfield1] = 3"; any other enum value falls back to the Unit code 1.
        Select Case eChargeMethod
          Case eCommodityChargeMethodType.Unit
            .RowFilter = " [Numfield1] = " & 1
          Case eCommodityChargeMethodType.Cubic
            .RowFilter = " [Numfield1] = " & 2
          Case eCommodityChargeMethodType.Weight
            .RowFilter = " [Numfield1] = " & 3
          Case eCommodityChargeMethodType.Length
            .RowFilter = " [Numfield1] = " & 4
          Case eCommodityChargeMethodType.Spaces
            .RowFilter = " [Numfield1] = " & 5
          Case Else
            .RowFilter = " [Numfield1] = " & 1 ' Default to Unit
        End Select

        ' Only an exact single match is read. No rows, duplicate codes or a requested field not
        ' listed below all leave the result empty.
        If .Count = 1 Then
          Select Case eReturnField
            Case ManageParameters.ReturnTypes.Description : strReturnVal = .Item(0)("Description").ToString
            Case ManageParameters.ReturnTypes.ID : strReturnVal = .Item(0)("ID").ToString
            Case ManageParameters.ReturnTypes.NumField1 : strReturnVal = .Item(0)("NumField1").ToString
            Case ManageParameters.ReturnTypes.NumField2 : strReturnVal = .Item(0)("NumField2").ToString
            Case ManageParameters.ReturnTypes.NumField3 : strReturnVal = .Item(0)("NumField3").ToString
            Case ManageParameters.ReturnTypes.NumField4 : strReturnVal = .Item(0)("NumField4").ToString
            Case ManageParameters.ReturnTypes.NumField5 : strReturnVal = .Item(0)("NumField5").ToString
            Case ManageParameters.ReturnTypes.FlagField1 : strReturnVal = .Item(0)("FlagField1").ToString
            Case ManageParameters.ReturnTypes.FlagField2 : strReturnVal = .Item(0)("FlagField2").ToString
            Case ManageParameters.ReturnTypes.FlagField3 : strReturnVal = .Item(0)("FlagField3").ToString
            Case ManageParameters.ReturnTypes.FlagField4 : strReturnVal = .Item(0)("FlagField4").ToString
            Case ManageParameters.ReturnTypes.FlagField5 : strReturnVal = .Item(0)("FlagField5").ToString
            Case ManageParameters.ReturnTypes.TextField1 : strReturnVal = .Item(0)("TextField1").ToString
            Case ManageParameters.ReturnTypes.TextField2 : strReturnVal = .Item(0)("TextField2").ToString
            Case ManageParameters.ReturnTypes.TextField3 : strReturnVal = .Item(0)("TextField3").ToString
            Case ManageParameters.ReturnTypes.TextField4 : strReturnVal = .Item(0)("TextField4").ToString
            Case ManageParameters.ReturnTypes.TextField5 : strReturnVal = .Item(0)("TextField5").ToString

          End Select
        End If

      End With

    Catch ex As Exception
      ' The error is reported and swallowed, so the caller gets whatever strReturnVal held at that
      ' point, normally the empty string.
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return strReturnVal

  End Function

End Class
End Namespace
