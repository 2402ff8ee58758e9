' Converts price level rows between a database table, in-memory cls_PriceLevel objects and a
' locked flat file. GetPriceLevel queries the table ordered by DiscountLevel, and the grid edits
' that view. GetPriceLevels then turns the edited view into objects. SavePriceLevels saves each
' object through its own Save and then, if one carries the default code, writes a copy of it to
' the temp-directory file with SaveEmergencyPriceLevelToFlatFile.
' LoadEmergencyPriceLevelFromFlatFile reads that single record back, so the field orders used for
' writing and reading must stay in step.
Option Strict On
Imports System.Text
Imports DBConnector
Imports DBStructure
Imports System.IO
Namespace Pricing

	Public Class clsPriceLevel

		Private Const csTableName As String = "tblPriceLevel"

		''' <summary>
		''' Builds one object per view row, in view order, and stops at the first row whose Code
		''' equals the null key field, so that row and every row after it are dropped. An empty view
		''' gives an empty array, because ReDim to -1 makes a zero-length array. If an error is
		''' handled, the result is Nothing.
		''' </summary>
		Public Shared Function GetPriceLevels(ByVal typDataView As DataView, ByVal typConnection As clsConnectionVars) As cls_PriceLevel()
			Dim typPriceLevels As cls_PriceLevel()
			Try
				Dim colPriceLevels As New Collection

				For iRow As Integer = 0 To typDataView.Count - 1
					Dim iID As Integer
					Dim strCode As String
					Dim strDescription As String
					Dim sngDefaultDiscount As Single
					Dim sngDiscountLevel As Single
					Dim sngMarkUpPercent As Single
					Dim bytActive As Byte
					Dim bEditable As Boolean
					Dim typPriceLevel As cls_PriceLevel

					If CStr(typDataView(iRow)("Code")) = clsCommonFunctions.csNullKeyField Then
						Exit For
					Else
						strCode = CStr(typDataView(iRow)("Code"))
					End If

					' Editable is compared as text, so only a value whose string form is exactly 1
					' counts as true.
					bEditable = (CStr(typDataView(iRow)("Editable")) = "1")

					iID = CInt(typDataView(iRow)("Id"))
					strDescription = CStr(typDataView(iRow)("Description"))
					sngDefaultDiscount = CSng(typDataView(iRow)("DefaultDiscount"))
					sngDiscountLevel = CSng(typDataView(iRow)("DiscountLevel"))
					sngMarkUpPercent = CSng(typDataView(iRow)("MarkUpPercent"))
					' Active arrives as a boolean column and is stored as a byte, 1 for true and 0
					' for false. This is the form the flat file writes and Byte.Parse reads back.
					bytActive = CByte(If(CBool(typDataView(iRow)("Active")), 1, 0))

					typPriceLevel = New cls_PriceLevel(iID, strCode, strDescription, sngDefaultDiscount, sngDiscountLevel, sngMarkUpPercent, bytActive, bEditable)

					colPriceLevels.Add(typPriceLevel)
				Next

				' The Collection is copied into a zero-based array of exactly its count, keeping
				' the order in which rows were added.
				ReDim typPriceLevels(colPriceLevels.Count - 1)
				CType(colPriceLevels, ICollection).CopyTo(typPriceLevels, 0)

			Catch e As Exception
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e)
			End Try
			Return typPriceLevels
		End Function

		''' <summary>
		''' Returns True only when every Save succeeds. The first Save that returns False ends the
		''' loop, leaves the levels after it unsaved and skips the flat file.
		''' </summary>
		Public Shared Function SavePriceLevels(ByVal typPriceLevels() As cls_PriceLevel, ByVal typConnection As clsConnectionVars) As Boolean
			Dim bSuccess As Boolean = False
			Try
				Dim typEmergencyPriceLevel As cls_PriceLevel = Nothing
				For Each typPriceLevel As cls_PriceLevel In typPriceLevels
					If typPriceLevel.Code = csDefaultCode Then
						' A clone is kept rather than the object itself; if several levels share
						' the default code, the last one wins.
						typEmergencyPriceLevel = CType(typPriceLevel.Clone, cls_PriceLevel)
					End If
					If Not typPriceLevel.Save(typConnection) Then
						Exit Function
					End If
				Next
				' The flat file is written only after all database saves succeed, so it never
				' holds a level that the table rejected.
				If typEmergencyPriceLevel IsNot Nothing Then
					SaveEmergencyPriceLevelToFlatFile(typEmergencyPriceLevel)
				End If
				bSuccess = True
			Catch e As Exception
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e)
			End Try
			Return bSuccess
		End Function

		''' <summary>
		''' Returns Nothing if the query fails, since the handler runs and the function ends without
		''' reaching a Return.
		''' </summary>
		Public Shared Function GetPriceLevel(ByVal typConnection As clsConnectionVars) As DataView
			Try
				Dim strSQL As New StringBuilder

				strSQL.Append("SELECT")
				strSQL.Append(" " & csTableName & ".Id,")
				strSQL.Append(" " & csTableName & ".Code,")
				strSQL.Append(" " & csTableName & ".Description,")
				strSQL.Append(" " & csTableName & ".DefaultDiscount,")
				strSQL.Append(" " & csTableName & ".MarkUpPercent,")
				strSQL.Append(" " & csTableName & ".DiscountLevel,")
				strSQL.Append(" " & csTableName & ".Active,")
				strSQL.Append(" " & csTableName & ".IsDefault,")
				' Added the following 'Editable' column to save the editing information
				strSQL.Append(" " & csTableName & ".Editable")
				strSQL.Append(" FROM " & csTableName)
				' Ordering by DiscountLevel gives the grid the same order that the form's
				' consecutive-level check uses.
				strSQL.Append(" ORDER BY DiscountLevel")

				Return typConnection.GetDataView(strSQL.ToString)

			Catch e As Exception
				typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e)
			End Try
		End Function

		''' <summary>
		''' Writes one line holding ID, Code, Description, DefaultDiscount, MarkUpPercent,
		''' DiscountLevel and Active, each followed by the header divider, then a literal 0 and the
		''' end divider. The file is then locked with the MD5 method, replacing any earlier file at
		''' that path.
		''' </summary>
		Public Shared Function SaveEmergencyPriceLevelToFlatFile(ByVal typPriceLevel As cls_PriceLevel) As Boolean
			Dim encrypt As New Mod_Common.clsEncDec
			Try
				Dim fileName As String = Common_Lib.clsCommon.GetTempDirectory & "\" & csDefaultCode & ".int"

				' The temp directory is created before StreamWriter opens the file inside it.
				Common_Lib.clsCommon.CreateDirectory(Common_Lib.clsCommon.GetTempDirectory, True)


				Using file As New StreamWriter(fileName)
					file.Write(typPriceLevel.ID.ToString & Common_Lib.clsCommon.EncHeaderHeaderDivider)
					file.Write(typPriceLevel.Code & Common_Lib.clsCommon.EncHeaderHeaderDivider)
					file.Write(typPriceLevel.Description & Common_Lib.clsCommon.EncHeaderHeaderDivider)
					' Numbers are written with ToString in the current culture and read back with
					' Parse in the current culture, so both sides need matching number formats.
					file.Write(typPriceLevel.DefaultDiscount.ToString & Common_Lib.clsCommon.EncHeaderHeaderDivider)
					file.Write(typPriceLevel.MarkUpPercent.ToString & Common_Lib.clsCommon.EncHeaderHeaderDivider)
					file.Write(typPriceLevel.DiscountLevel.ToString & Common_Lib.clsCommon.EncHeaderHeaderDivider)
					file.Write(typPriceLevel.Active.ToString & Common_Lib.clsCommon.EncHeaderHeaderDivider)
					file.WriteLine("0" & Common_Lib.clsCommon.EncHeaderEndDivider)
					file.Close()
				End Using

				' Locking comes after the Using block, so the writer has released the file first.
				encrypt.File_Lock(fileName, CommonLibrary.Crypto.Hash.Methods.ToMD5)

			Catch ex As Exception
				Throw New Exception("")
			End Try
			Return (True)
		End Function

		''' <summary>
		''' Returns Nothing when the file does not exist. The file is unlocked for reading and
		''' locked again in the Finally block, so it is relocked even when parsing fails.
		''' </summary>
		Public Shared Function LoadEmergencyPriceLevelFromFlatFile() As cls_PriceLevel
			Dim encrypt As New Mod_Common.clsEncDec
			Try
				Dim fileName As String = Common_Lib.clsCommon.GetTempDirectory & "\" & csDefaultCode & ".int"

				If File.Exists(fileName) Then

					encrypt.File_UnLock(fileName, CommonLibrary.Crypto.Hash.Methods.ToMD5)
					Try
					Using file As New StreamReader(fileName)
						Dim strLine As String = file.ReadLine()
						Dim intStart As Integer = 0
						Dim typPriceLevel As New cls_PriceLevel()
						' Each field runs from intStart to the next divider, and intStart then
						' moves one past that divider, which assumes a one-character divider. For
						' a line starting with 12 and the divider, ID becomes 12 and the next
						' field starts at index 3.
						typPriceLevel.ID = Integer.Parse(strLine.Substring(intStart, strLine.IndexOf(Common_Lib.clsCommon.EncHeaderHeaderDivider, intStart) - intStart))
						intStart = strLine.IndexOf(Common_Lib.clsCommon.EncHeaderHeaderDivider, 0) + 1
						typPriceLevel.Code = strLine.Substring(intStart, strLine.IndexOf(Common_Lib.clsCommon.EncHeaderHeaderDivider, intStart) - intStart)
						intStart = strLine.IndexOf(Common_Lib.clsCommon.EncHeaderHeaderDivider, intStart) + 1
						typPriceLevel.Description = strLine.Substring(intStart, strLine.IndexOf(Common_Lib.clsCommon.EncHeaderHeaderDivider, intStart) - intStart)
						intStart = strLine.IndexOf(Common_Lib.clsCommon.EncHeaderHeaderDivider, intStart) + 1
						typPriceLevel.DefaultDiscount = Single.Parse(strLine.Substring(intStart, strLine.IndexOf(Common_Lib.clsCommon.EncHeaderHeaderDivider, intStart) - intStart))
						intStart = strLine.IndexOf(Common_Lib.clsCommon.EncHeaderHeaderDivider, intStart) + 1
						typPriceLevel.MarkUpPercent = Single.Parse(strLine.Substring(intStart, strLine.IndexOf(Common_Lib.clsCommon.EncHeaderHeaderDivider, intStart) - intStart))
						intStart = strLine.IndexOf(Common_Lib.clsCommon.EncHeaderHeaderDivider, intStart) + 1
						typPriceLevel.DiscountLevel = Single.Parse(strLine.Substring(intStart, strLine.IndexOf(Common_Lib.clsCommon.EncHeaderHeaderDivider, intStart) - intStart))
						intStart = strLine.IndexOf(Common_Lib.clsCommon.EncHeaderHeaderDivider, intStart) + 1
						typPriceLevel.Active = Byte.Parse(strLine.Substring(intStart, strLine.IndexOf(Common_Lib.clsCommon.EncHeaderHeaderDivider, intStart) - intStart))
						' The trailing 0 field written by the save is never read; only the seven
						' fields above are taken.
						intStart = strLine.IndexOf(Common_Lib.clsCommon.EncHeaderEndDivider, intStart) + 1
						LoadEmergencyPriceLevelFromFlatFile = typPriceLevel
					End Using
					Finally
					encrypt.File_Lock(fileName, CommonLibrary.Crypto.Hash.Methods.ToMD5)
					End Try
				End If
			Catch ex As Exception
				Throw New Exception("   ")
			End Try

		End Function

	End Class

End Namespace
