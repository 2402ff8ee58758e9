' Exports a grid's bound data to a tab-delimited Unicode file, and looks up one record's ID, code
' and description with a SQL query configured per pricing table. ExportFile checks the grid and
' cleans the suggested file name. It then asks for a path, deletes any existing file and passes
' the opened stream to WriteFile. WriteFile writes a header line of visible column captions, then
' one line per view row. clsGetDetails reads its base query once when constructed, and GetDetails
' adds a WHERE clause for the chosen search field, returning True only when exactly one row
' matches. Failures go to the connection's handler instead of being rethrown.
Imports System.IO
Imports CommonLibrary.LibCommon
Imports DBStructure
Imports ManageParameters
Imports AdvancedTextBox


Namespace Pricing
Public Class clsExportClass

#Region " Constructor "
	Public Sub New()

	End Sub

#End Region

#Region "Output File "

	Public Overloads Shared Sub ExportFile _
	(ByVal dgrGrid As ICSGrid.XtraDBGrid, ByVal frmFileName As String, _
	 ByVal typConnection As clsConnectionVars)
		Try

			Dim saveFileDialog As SaveFileDialog = New SaveFileDialog()
			Dim strmFile As Stream
			' These patterns remove bracketed one- or two-digit counters: "Rates (3)" and "Rates
			' (12)" both become "Rates ". "(123)" is kept because neither pattern matches three
			' digits.
			Dim rgxOneDigitCounter As System.Text.RegularExpressions.Regex = New Text.RegularExpressions.Regex("(\(\d\))", System.Text.RegularExpressions.RegexOptions.ExplicitCapture)
			Dim rgxTwoDigitCounter As System.Text.RegularExpressions.Regex = New System.Text.RegularExpressions.Regex("(\(\d\d\))", System.Text.RegularExpressions.RegexOptions.ExplicitCapture)

			' Both checks run before the dialog opens, so a grid that fails either one never
			' prompts for a path.
			If dgrGrid.TableStyles.Count() = 0 Then
				MessageBox.Show("Export only supported on grid using the DataGridTableStyles.")
				Exit Sub
			End If

			If dgrGrid.DataSource Is Nothing Then
				MessageBox.Show("No data to be exported.")
				Exit Sub
			End If

			'Clean file name of invalid characters.
			frmFileName = rgxOneDigitCounter.Replace(frmFileName, "")
			frmFileName = rgxTwoDigitCounter.Replace(frmFileName, "")

			' Each character Windows rejects in file names is removed and the text on either side
			' is joined, so "A/B" becomes "AB".
			frmFileName = Replace(frmFileName, "\", "")
			frmFileName = Replace(frmFileName, "/", "")
			frmFileName = Replace(frmFileName, "?", "")
			frmFileName = Replace(frmFileName, ":", "")
			frmFileName = Replace(frmFileName, "*", "")
			frmFileName = Replace(frmFileName, "|", "")
			frmFileName = Replace(frmFileName, ">", "")
			frmFileName = Replace(frmFileName, "<", "")
			frmFileName = Replace(frmFileName, """", "")

			' If stripping left nothing, today's date in ddMMyyyy form is used as the name.
			If frmFileName.Trim() = "" Then frmFileName = Date.Today.ToString("ddMMyyyy")

			saveFileDialog.Filter = "Unicode Tab Delimited (*.csv)|*.csv|Unicode Text Files (*.txt)|*.txt|All files (*.*)|*.*"
			saveFileDialog.FileName = frmFileName & ".csv"
			' Index 1 selects the first filter entry, the *.csv one, even though the content is
			' tab-delimited.
			saveFileDialog.FilterIndex = 1
			saveFileDialog.RestoreDirectory = True

			If saveFileDialog.ShowDialog() = DialogResult.OK Then
				'First, must delete the file if it exists. If the file being overwritten
				'is shorter than the existing file then the new file will keep some of
				'the old file on the end.
				If File.Exists(saveFileDialog.FileName) Then
					Try
						File.Delete(saveFileDialog.FileName)
					Catch exError As Exception
						' If the old file cannot be deleted, a message keyed "clsExportClass_1"
						' with the path is shown and nothing is written.
						typConnection.chlHandler.MLMsg_Handler("clsExportClass_1", MsgBoxStyle.Exclamation, saveFileDialog.FileName)
						Exit Sub
					End Try
				End If

				strmFile = saveFileDialog.OpenFile()
				If strmFile Is Nothing Then Exit Sub

				'Call the WriteFile Sub to write the current file.
				WriteFile(strmFile, dgrGrid, typConnection)
			End If
		Catch exError As Exception
			' Any other failure is reported through the handler and not rethrown to the caller.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().name, exError, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Takes ownership of the stream by wrapping it in a writer, and closes that writer on the
	''' success, unsupported-source and error paths.
	''' </summary>
	Private Overloads Shared Sub WriteFile _
	(ByVal fstFileStream As System.IO.Stream, ByVal dgrGrid As ICSGrid.XtraDBGrid, _
	 ByVal typConnection As clsConnectionVars)

		Dim swStreamWriter As StreamWriter = Nothing
		Dim strHeaders As String = ""
		Dim strrowstring As String = ""
		Dim dvwView As DataView = Nothing
		Dim dsDataSet As DataSet
		Dim drwRow As DataRowView
		Dim strWorkCellData As String = ""
		Try

			' UnicodeEncoding writes UTF-16 little-endian text, preceded by its byte order mark.
			swStreamWriter = New StreamWriter(fstFileStream, New System.Text.UnicodeEncoding)

			' The source is matched by runtime type name; for a DataSet only Tables(0) is
			' exported.
			If DirectCast(dgrGrid.DataSource, Object).GetType().Name = "DataView" Then
				dvwView = DirectCast(dgrGrid.DataSource, DataView)
			ElseIf DirectCast(dgrGrid.DataSource, Object).GetType().Name = "DataSet" Then
				dsDataSet = DirectCast(dgrGrid.DataSource, DataSet)
				dvwView = New DataView(dsDataSet.Tables(0))
			End If

			If dvwView Is Nothing Then
				MessageBox.Show("Grid datasource is not a supported one for exporting.")
				swStreamWriter.Close()
				Exit Sub
			End If

			' A column qualifies only when it is visible and its FieldName exists in the table.
			' The row loop uses the same test, so each header lines up with its cells.
			For Each ColumnStyle As DevExpress.XtraGrid.Columns.GridColumn In DirectCast(dgrGrid.MainView, ICSGrid.XtraDBGridView).Columns
				If ColumnStyle.Visible AndAlso dvwView.Table.Columns.Item(ColumnStyle.FieldName) IsNot Nothing Then
					strHeaders = strHeaders & ColumnStyle.Caption & vbTab
				End If
			Next

			' This removes the trailing tab. If no column qualified, the string is empty,
			' Substring throws, and control passes to the Catch, so nothing is written.
			If strHeaders.Substring(strHeaders.Length - 1) = vbTab Then
				strHeaders = strHeaders.Substring(0, strHeaders.Length - 1)
			End If

			swStreamWriter.WriteLine(strHeaders)

			For Each drwRow In dvwView

				strrowstring = ""

				'Iterate over all columns, checking the type in order to write
				'format data to the output file as appropriate.
				'
				For Each dataColumn As DevExpress.XtraGrid.Columns.GridColumn In DirectCast(dgrGrid.MainView, ICSGrid.XtraDBGridView).Columns
					If dataColumn.Visible AndAlso dvwView.Table.Columns.Item(dataColumn.FieldName) IsNot Nothing Then
						' The cell format is chosen by the runtime type name of the value, not by
						' the column's declared type.
						Select Case drwRow.Item(dataColumn.FieldName).GetType().Name

							Case "String"

								'Output text in quotes, doubling any embedded quotes.
								'
								strWorkCellData = CStr(drwRow.Item(dataColumn.FieldName))
								' For example, 5" pipe is written as "5"" pipe", including the
								' surrounding quotes.
								strWorkCellData = strWorkCellData.Replace("""", """""")
									strrowstring = strrowstring & """" & strWorkCellData & """"
								
							Case "DateTime"

								' Dates use the column's display format string when one is set,
								' and the default conversion otherwise.
								If Not (dataColumn.DisplayFormat) Is Nothing AndAlso dataColumn.DisplayFormat.FormatString <> "" Then
									strrowstring = strrowstring & DirectCast(drwRow.Item(dataColumn.FieldName), Date).ToString(dataColumn.DisplayFormat.FormatString)
								Else
									strrowstring = strrowstring & drwRow.Item(dataColumn.FieldName)
								End If

							Case "DBNull"

								'Replace nulls with a null string.
								'
								strrowstring = strrowstring & " "

							Case Else

								If Not (dataColumn.DisplayFormat) Is Nothing AndAlso dataColumn.DisplayFormat.FormatString <> "" Then
									' The value's text goes through gcmlFunction.GetValue with
									' argument 6, and the result is converted to Decimal before
									' the display format is applied.
									strrowstring = strrowstring + CType(gcmlFunction.GetValue(drwRow.Item(dataColumn.FieldName).ToString, 6), Decimal).ToString(dataColumn.DisplayFormat.FormatString)
								Else
									strrowstring = strrowstring & drwRow.Item(dataColumn.FieldName)
								End If

						End Select
						strrowstring = strrowstring & vbTab
					End If
				Next

				' Same trailing-tab trim as the header, so every line has exactly one tab between
				' fields.
				If strrowstring.Substring(strrowstring.Length - 1) = vbTab Then
					strrowstring = strrowstring.Substring(0, strrowstring.Length - 1)
				End If

				swStreamWriter.WriteLine(strrowstring)
			Next drwRow

			swStreamWriter.Close()
			swStreamWriter = Nothing
		
		Catch exError As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().name, exError, MsgBoxStyle.Critical)
			' Closing here releases the file after a mid-export failure; lines already written
			' stay in the file.
			If Not IsNothing(swStreamWriter) Then swStreamWriter.Close()
		End Try
	End Sub
#End Region

End Class

''' <summary>
''' Resolves a record for AdvancedTextBox lookups through the iGetDetails interface.
''' </summary>
Public Class clsGetDetails
	Implements iGetDetails

	Private _sPricingName As String
	Private _sSQLGetDetails As String

	Public Sub New(ByVal sPricingName As String, ByVal typConnection As clsConnectionVars)
		Try
			_sPricingName = sPricingName

			' TextField5 of the PRICING_TABLE entry for this code holds the base query, and
			' GetDetails appends a WHERE clause to it. If this step throws, the field stays
			' Nothing.
			Dim clsPricingTable As cls_Param = clsParamVar.GetClass(typConnection, "PRICING_TABLE", ReturnTypes.Code, sPricingName, False)

			_sSQLGetDetails = clsPricingTable.TextField5

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
		Try
			' In VB, Nothing compares equal to "", so a failed constructor lookup also lands here
			' and returns False.
			If _sSQLGetDetails = "" Then
				Return False
			End If

			Dim sSQLStatement As String = ""
			sSQLStatement = _sSQLGetDetails

			' An ID search filters on ID alone. Code and Description searches also require Active
			' = 1, with the text quoted by Str2SQL.
			If eSearch = eSearchField.ID Then
				sSQLStatement &= " WHERE [ID] = " & lID
			Else
				sSQLStatement &= " WHERE "
				Select Case eSearch
					Case eSearchField.Code
						sSQLStatement &= " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
					Case eSearchField.Description
						sSQLStatement &= " [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
				End Select

				sSQLStatement &= " AND Active = " & 1
			End If

			Dim dsData As DataSet
			dsData = chlHandler.DatabaseObject.GetDataSet(sSQLStatement)

			Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsData)
				Case ExecuteSQL.ErrorOnExecute
					chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
					Return False
				Case ExecuteSQL.NoDataReturned
					Return False
				Case ExecuteSQL.DataReturned
					' More than one match is treated as ambiguous; returning here leaves the ByRef
					' arguments untouched.
					If dsData.Tables(0).Rows.Count > 1 Then
						Return False
					End If

					' The ByRef arguments are overwritten from the single row. For example, a Code
					' search for "X1" fills in lID and sDescription from that row.
					sCode = dsData.Tables(0).Rows(0).Item("Code")
					sDescription = dsData.Tables(0).Rows(0).Item("Description").ToString
					lID = dsData.Tables(0).Rows(0).Item("ID")

					Return True
			End Select
		Catch ex As Exception
			chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().name, ex, MsgBoxStyle.Critical)
		End Try

		' This is reached after a caught exception, or when DatasetIsEmpty returns a value none of
		' the cases handle.
		Return False
	End Function
End Class
End Namespace
