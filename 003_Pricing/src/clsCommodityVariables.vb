' Looks up single fields of a commodity record by its ID. The constructor loads the COMMODITY
' parameter view through clsParamVar. GetCommodity reloads that view on every call, filters it to
' the requested ID and returns the chosen column as a string. Errors are passed to the
' connection's error handler, and the caller receives an empty string instead of an exception.
Option Strict On
Option Explicit On

Imports DBStructure
Imports CentralHandlerLibrary

Namespace Pricing
Public Class clsCommodityVariables
  ''' <summary>
  ''' Replaced on every GetCommodity call, so a RowFilter set by one call does not carry into the
  ''' next.
  ''' </summary>
  Private dtvCommodityType As DataView = Nothing

  Private _typConnection As clsConnectionVars

  Public Sub New(ByVal typConnection As clsConnectionVars)

    Try
      _typConnection = typConnection
      ' LoadData reports its own errors, so a failed load still lets construction finish with the
      ' view left Nothing; GetCommodity retries the load anyway.
      LoadData()
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

  Private Sub LoadData()

    Try
      dtvCommodityType = clsParamVar.GetParamDataView(_typConnection, "COMMODITY", True, False)
    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

  ''' -----------------------------------------------------------------------------
  ''' <summary>
  ''' Returns Setup details based upon the passed commodity ID and the field required
  ''' </summary>
  ''' -----------------------------------------------------------------------------
  Public Function GetCommodity(ByVal lCommodityID As Long, ByVal eReturnField As ManageParameters.ReturnTypes) As String

    Dim strReturnVal As String = ""

    Try
      ' Each call performs a fresh fetch so that changes to the commodity parameters since the
      ' last call are seen; the cost is one load per lookup.
      LoadData() ' Refresh the dataset data as it could have changed

      With dtvCommodityType
        ' Numeric filter built from the Long ID: for example, 7 gives " [ID] = 7". An ID with no
        ' row yields a count of 0.
        .RowFilter = " [ID] = " & lCommodityID

        ' Needs exactly one row; otherwise, or for a return field not listed, the result stays
        ' empty. Unlike the charge method lookup, this one also offers Code and NumField6 to
        ' NumField10.
        If .Count = 1 Then
          Select Case eReturnField
            Case ManageParameters.ReturnTypes.Code : strReturnVal = .Item(0)("Code").ToString
            Case ManageParameters.ReturnTypes.Description : strReturnVal = .Item(0)("Description").ToString
            Case ManageParameters.ReturnTypes.ID : strReturnVal = .Item(0)("ID").ToString
            Case ManageParameters.ReturnTypes.NumField1 : strReturnVal = .Item(0)("NumField1").ToString
            Case ManageParameters.ReturnTypes.NumField2 : strReturnVal = .Item(0)("NumField2").ToString
            Case ManageParameters.ReturnTypes.NumField3 : strReturnVal = .Item(0)("NumField3").ToString
            Case ManageParameters.ReturnTypes.NumField4 : strReturnVal = .Item(0)("NumField4").ToString
            Case ManageParameters.ReturnTypes.NumField5 : strReturnVal = .Item(0)("NumField5").ToString
            Case ManageParameters.ReturnTypes.NumField6 : strReturnVal = .Item(0)("NumField6").ToString
            Case ManageParameters.ReturnTypes.NumField7 : strReturnVal = .Item(0)("NumField7").ToString
            Case ManageParameters.ReturnTypes.NumField8 : strReturnVal = .Item(0)("NumField8").ToString
            Case ManageParameters.ReturnTypes.NumField9 : strReturnVal = .Item(0)("NumField9").ToString
            Case ManageParameters.ReturnTypes.NumField10 : strReturnVal = .Item(0)("NumField10").ToString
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
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    ' An empty string covers no match, an unlisted field and a caught error alike, so callers
    ' cannot tell these cases apart from the result.
    Return strReturnVal

  End Function

End Class
End Namespace
