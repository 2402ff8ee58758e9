' Reads from the price level table whether one price level is VAT liable, giving False when no
' value can be read.
Imports DBStructure
Namespace Pricing
	Partial Public Class clsPriceLevel
		' Returns Is Vat Liable Status
		Public Shared Function IsVatLiablePriceLevel(ByVal iPriceLevel As Integer, ByVal typConnection As clsConnectionVars) As Boolean
			Dim bIsVATLiable As Boolean = False

			Try
				Dim strSQL As String
				Dim typDataView As DataView

				strSQL = "SELECT " & csTableName & "." & clsPriceLevel.csDefaultVatLiable & " " & _
						 "FROM " & csTableName & " " & _
						 "WHERE " & csTableName & ".ID = " & iPriceLevel


				typDataView = typConnection.GetDataView(strSQL)

				' Only the first column of the first row is used; if no row matches the ID,
				' indexing throws and the result stays False.
				bIsVATLiable = CBool(typDataView(0)(0))

			Catch ex As Exception

				typConnection.chlHandler.Admn_Err_Handler(ex, typConnection.DBase)


			End Try

			Return bIsVATLiable
		End Function

	End Class
End Namespace
