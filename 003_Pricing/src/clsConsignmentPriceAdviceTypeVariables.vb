' Reads fields of CONSIGNMENT_PRICE_ADVICE_TYPE parameter rows for a given consignment price
' advice type. Each construction reloads the parameter data view into a Shared field, so every
' instance reads the most recently loaded view. GetValue filters that view on NumField1 for the
' requested type. When exactly one row matches, it returns the requested column as text; in every
' other case it returns an empty string.
Namespace Pricing
Public Class clsConsignmentPriceAdviceTypeVariables

#Region "Class level declarations"
    Private _typConnection As DBStructure.clsConnectionVars
    ''' <summary>
    ''' Shared, so every constructor call replaces it for all instances; it stays Nothing until the
    ''' first instance is built.
    ''' </summary>
    Private Shared dtvDataType As DataView = Nothing

#End Region

#Region "New"
    Public Sub New(typConnection As DBStructure.clsConnectionVars)
        Try
            _typConnection = typConnection
            LoadData()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Load Data"

    Private Sub LoadData()
        Try
            dtvDataType = _typConnection.prmParameters.GetParamDataView("CONSIGNMENT_PRICE_ADVICE_TYPE", True, False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region "GetValue"

    Public Overloads Function GetValue(eType As enumConsignmentPricingAdviceType, eReturnField As ManageParameters.ReturnTypes) As String

        Dim sReturnVar As String = ""
        ' This copies only the reference, so the RowFilter set below changes the shared view, and
        ' the filter stays in place after the method returns.
        Dim dtvData As DataView = dtvDataType

        Try
            With dtvData
                ' Rows are selected by matching NumField1 against the requested advice type.
                .RowFilter = " [NumField1] = " & Val(eType)
                ' No match or several matches both leave the result as an empty string.
                If .Count = 1 Then
                    ' Each case reads the column of the same name and converts it with ToString,
                    ' so a DBNull value comes back as an empty string.
                    Select Case eReturnField
                        Case ManageParameters.ReturnTypes.Description 'The description
                            sReturnVar = .Item(0).Item("Description").ToString
                        Case ManageParameters.ReturnTypes.ID 'the id of the type (for the Return Types FIeld)
                            sReturnVar = .Item(0).Item("ID").ToString
                        Case ManageParameters.ReturnTypes.NumField1
                            sReturnVar = .Item(0).Item("NumField1").ToString
                        Case ManageParameters.ReturnTypes.NumField2
                            sReturnVar = .Item(0).Item("NumField2").ToString
                        Case ManageParameters.ReturnTypes.NumField3
                            sReturnVar = .Item(0).Item("NumField3").ToString
                        Case ManageParameters.ReturnTypes.NumField4
                            sReturnVar = .Item(0).Item("NumField4").ToString
                        Case ManageParameters.ReturnTypes.NumField5
                            sReturnVar = .Item(0).Item("NumField5").ToString
                        Case ManageParameters.ReturnTypes.FlagField1
                            sReturnVar = .Item(0).Item("FlagField1").ToString
                        Case ManageParameters.ReturnTypes.FlagField2
                            sReturnVar = .Item(0).Item("FlagField2").ToString
                        Case ManageParameters.ReturnTypes.FlagField3
                            sReturnVar = .Item(0).Item("FlagField3").ToString
                        Case ManageParameters.ReturnTypes.FlagField4
                            sReturnVar = .Item(0).Item("FlagField4").ToString
                        Case ManageParameters.ReturnTypes.FlagField5
                            sReturnVar = .Item(0).Item("FlagField5").ToString
                        Case ManageParameters.ReturnTypes.TextField1
                            sReturnVar = .Item(0).Item("TextField1").ToString
                        Case ManageParameters.ReturnTypes.TextField2
                            sReturnVar = .Item(0).Item("TextField2").ToString
                        Case ManageParameters.ReturnTypes.TextField3
                            sReturnVar = .Item(0).Item("TextField3").ToString
                        Case ManageParameters.ReturnTypes.TextField4
                            sReturnVar = .Item(0).Item("TextField4").ToString
                        Case ManageParameters.ReturnTypes.TextField5
                            sReturnVar = .Item(0).Item("TextField5").ToString
                        ' Any other return type leaves the empty string.
                        Case Else
                            'Nothing
                    End Select
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' After an error is reported, the method still returns whatever was set, usually the empty
        ' string.
        Return sReturnVar
    End Function
#End Region

End Class
End Namespace
