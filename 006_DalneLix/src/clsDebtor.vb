' Reads one debtor's pricing method ID from the Debtor table through the connection's connector.
' It returns 0 when the debtor row is missing, the value is blank, or a query or runtime error
' occurs. Errors are reported through the connection's handler.
Option Explicit On

Imports DBStructure.clsConnectionVars
Imports CentralHandlerLibrary.Handler
Imports DBConnector.TrueFalseErrorType
Imports System.Reflection

Class clsDebtor

#Region "Class Functions"

    Friend Shared Function GetDebtorPricingMethodID(ByVal lDebtorID As Long,
                                                    ByVal typConnection As DBStructure.clsConnectionVars) As Long
        Dim lngID As Long = Nothing

        Try
            Dim strSQL As String

            With typConnection
                strSQL = " SELECT "
                strSQL &= "  [DebtorPricingMethod] "
                strSQL &= " FROM [Debtor] "
                ' The Long ID is joined into the SQL as digits, so only a numeric value can reach
                ' the statement.
                strSQL &= " WHERE [ID] = " & lDebtorID

                Dim dtsDebtor As DataSet = .dbcConnector.GetDataSet(strSQL)

                ' DatasetIsEmpty gives three outcomes: False means a row exists, True means there
                ' is no such debtor and 0 is kept, and Error is reported as critical.
                Select Case .dbcConnector.DatasetIsEmpty(dtsDebtor)
                    Case DBConnector.TrueFalseErrorType.False
                        With dtsDebtor.Tables(0).Rows(0)
                            ' Appending "" turns a DBNull into an empty string, which Val reads as
                            ' 0. Val returns a Double from the leading numeric text, and that
                            ' Double is converted to Long.
                            lngID = Val(.Item("DebtorPricingMethod") & "")
                        End With
                    Case DBConnector.TrueFalseErrorType.Error
                        .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Case DBConnector.TrueFalseErrorType.True
                        ' Do nothing
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lngID
    End Function

#End Region

End Class
