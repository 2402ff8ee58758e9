' Shows the price level table in a grid, controls which cells may be edited, and saves the edits
' back. The owner must call Initialise to install the column style. Loading the form reads the
' MAX_PRICE_LEVEL setting and binds the grid to the view from clsPriceLevel.GetPriceLevel. Moving
' the current cell decides afresh which columns are read-only for that row. Saving runs
' ValidateForm, converts the view with GetPriceLevels, saves through SavePriceLevels and reloads
' the grid on success.
Option Strict On
Imports DBStructure
Imports DBConnector
Imports CommonLibrary.LanguageObjects
Imports ICSGrid
Imports System.Reflection
Imports CommonLibrary
Imports ICS_DX_Controls
Namespace Pricing
	Public Class frmPriceLevel

		Private _typDefaultValueVar As clsDefaultValueVar
		Private _iMaxPriceLevel As Integer
		Private _typPriceLevel() As cls_PriceLevel

		Private _typConnection As clsConnectionVars
		Public Sub New(ByVal typConnection As clsConnectionVars)
			MyBase.New()
			_typConnection = typConnection

			' Default values for the PRICE_LEVEL group are read through this object; Load uses it
			' for the limit on editable rows.
			_typDefaultValueVar = New clsDefaultValueVar(typConnection, "PRICE_LEVEL")

			'This call is required by the Windows Form Designer.
			InitializeComponent()
		End Sub

		Private Sub SetTableStyle()
			Dim StyleTable As DataGridTableStyle

			Try

				' The style is added only once; later calls leave the existing style in place.
				If grdPriceLevel.TableStyles.Count() > 0 Then
					Exit Sub
				End If

				StyleTable = New DataGridTableStyle

				' A DataGrid applies a table style only when its MappingName matches the name of
				' the bound table, so Table must match the name behind the view.
				With StyleTable

					' Set Properties for Table
					.MappingName = "Table"
					.AllowSorting = True
					.RowHeadersVisible = False

					' Create Text columns
					Dim txtIsDefault As New DataGridTextBoxColumn
					Dim txtCode As New DataGridTextBoxColumn
					Dim txtDescription As New DataGridTextBoxColumn
					Dim txtDiscountLevel As New DataGridTextBoxColumn
					Dim txtDefaultDiscount As New DataGridTextBoxColumn
					Dim txtMarkUpPercent As New DataGridTextBoxColumn
					Dim boolActive As New DataGridBoolCol
					Dim boolEditable As New DataGridBoolCol
					Dim txtID As New DataGridTextBoxColumn

					With txtCode
						Call Mod_Common.gcmlFunction.SetGridCol(CType(txtCode, DataGridColumnStyle), "Code", "Code", 150, HorizontalAlignment.Left, "", 1)
					End With
					With txtDescription
						Call Mod_Common.gcmlFunction.SetGridCol(CType(txtDescription, DataGridColumnStyle), "Description", "Description", 200, HorizontalAlignment.Left, "", 1)
					End With

					With txtDefaultDiscount
						Call Mod_Common.gcmlFunction.SetGridCol(CType(txtDefaultDiscount, DataGridColumnStyle), "DefaultDiscount", "Default Discount", 100, HorizontalAlignment.Right, "", 1)
						txtDefaultDiscount.Format = _typConnection.chlHandler.Language.Formats("Decimal")
					End With
					With txtMarkUpPercent
						Call Mod_Common.gcmlFunction.SetGridCol(CType(txtMarkUpPercent, DataGridColumnStyle), "MarkUpPercent", "Markup Percent", 100, HorizontalAlignment.Right, "", 1)
						txtMarkUpPercent.Format = _typConnection.chlHandler.Language.Formats("Decimal")
					End With

					With txtDiscountLevel
						Call Mod_Common.gcmlFunction.SetGridCol(CType(txtDiscountLevel, DataGridColumnStyle), "DiscountLevel", "Level", 100, HorizontalAlignment.Center, "", 1)
					End With

					' Create boolean column
					With boolActive
						' Active and Editable are given width 0, and a null cell in either shows
						' as YesNoType.Yes.
						Call Mod_Common.gcmlFunction.SetGridCol(CType(boolActive, DataGridColumnStyle), "Active", "Active", 0, HorizontalAlignment.Left, "", 1)
						CType(boolActive, System.Windows.Forms.DataGridBoolColumn).NullValue = YesNoType.Yes
					End With
					With boolEditable
						Call Mod_Common.gcmlFunction.SetGridCol(CType(boolEditable, DataGridColumnStyle), "Editable", "", 0, HorizontalAlignment.Left, "", 1)
						CType(boolEditable, System.Windows.Forms.DataGridBoolColumn).NullValue = YesNoType.Yes
					End With


					' Hidden columns
					With txtIsDefault
						' IsDefault stays in the style because CurrentCellChanged reads it by
						' column index for each row.
						Call Mod_Common.gcmlFunction.SetGridCol(CType(txtIsDefault, DataGridColumnStyle), "IsDefault", "", 0, HorizontalAlignment.Left, "", 1)
					End With
					With txtID
						Call Mod_Common.gcmlFunction.SetGridCol(CType(txtID, DataGridColumnStyle), "ID", "", 0, HorizontalAlignment.Left, "", 1)
					End With

					' Add the columns to the grid
					With .GridColumnStyles
						' The order of these Add calls sets the order of the columns on screen.
						.Add(txtCode)
						.Add(txtDescription)
						.Add(txtDiscountLevel)
						.Add(txtDefaultDiscount)
						.Add(txtMarkUpPercent)
						.Add(boolActive)
						.Add(boolEditable)
						.Add(txtIsDefault)
						.Add(txtID)
					End With

				End With

				' Add the table style
				grdPriceLevel.TableStyles.Add(StyleTable)


			Catch ex As Exception
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			End Try
		End Sub


		Private Sub frmPriceLevel_Load(ByVal sender As Object, _
									   ByVal e As EventArgs) _
									   Handles MyBase.Load
			Try
				' Val turns a missing or non-numeric setting into 0. With a limit of 0, every row
				' index reaches the limit, so CurrentCellChanged locks every row apart from
				' MarkUpPercent.
				_iMaxPriceLevel = CInt(Val(_typDefaultValueVar.GetValue("MAX_PRICE_LEVEL", clsDefaultValueVar.EnumReturnValue.Value)))

				LoadPriceLevelToGrid()

				' Before any cell is chosen, every editable column, MarkUpPercent included, starts
				' read-only.
				SetGridColumnsReadOnly(True, False)

			Catch ex As Exception
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			End Try
		End Sub

		Private Sub grdPriceLevel_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles grdPriceLevel.Resize
			Try
				Mod_Common.gcmlFunction.ResizeGrid(grdPriceLevel, grdPriceLevel.ColIndex("Description"), 200)
			Catch ex As Exception
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			End Try
		End Sub

		Private Sub LoadPriceLevelToGrid()
			Try
				grdPriceLevel.DataSource = clsPriceLevel.GetPriceLevel(_typConnection)
			Catch ex As Exception
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			End Try
		End Sub

		''' <summary>
		''' Public entry point the owner calls to install the grid style; Load does not call it.
		''' </summary>
		Public Sub Initialise()
			Try
				Call SetTableStyle()
			Catch ex As Exception
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			End Try
		End Sub

		Private Sub btnExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnExit.Click
			Try
				Me.Close()
			Catch ex As Exception
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			End Try
		End Sub

		''' <summary>
		''' A row is locked when its IsDefault value is above 0 or its zero-based index is at or
		''' past the maximum. With a maximum of 5, rows 0 to 4 can be edited and index 5 is locked,
		''' yet MarkUpPercent stays editable on every row because bAsFirstRow is True.
		''' </summary>
		Private Sub grdPriceLevel_CurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs) Handles grdPriceLevel.CurrentCellChanged
			Try
				With grdPriceLevel
					Dim iCurrentRowIndex As Integer = .CurrentRowIndex

					' An index of -1 means there is no current row, so there is nothing to decide.
					If iCurrentRowIndex < 0 Then
						Exit Sub
					End If

					Call SetGridColumnsReadOnly(Val(.Item(iCurrentRowIndex, .ColIndex("IsDefault")).ToString()) > 0 Or iCurrentRowIndex >= _iMaxPriceLevel, True)
				End With

			Catch ex As Exception
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			End Try
		End Sub

		''' <summary>
		''' Code, Description, DefaultDiscount and DiscountLevel follow bReadOnly. MarkUpPercent is
		''' forced editable when bAsFirstRow is True and otherwise follows bReadOnly too.
		''' </summary>
		Private Sub SetGridColumnsReadOnly(ByVal bReadOnly As Boolean, ByVal bAsFirstRow As Boolean)
			Try
				clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "Code", bReadOnly, _typConnection)
				clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "Description", bReadOnly, _typConnection)
				clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "DefaultDiscount", bReadOnly, _typConnection)
				clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "DiscountLevel", bReadOnly, _typConnection)
				If bAsFirstRow Then
					clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "MarkUpPercent", False, _typConnection)
				Else
					clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "MarkUpPercent", bReadOnly, _typConnection)
				End If

			Catch ex As Exception
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			End Try
		End Sub

		Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
			Try
				Call SavePriceLevel()
			Catch ex As Exception
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			End Try
		End Sub


		''' <summary>
		''' Requires sorted DiscountLevel values to rise in steps of exactly one. For example, 1,2,3
		''' passes, while 1,2,4 fails at 4 and a duplicate 2,2 also fails. Zero or one row passes.
		''' The sort is cleared on both exits, so the grid goes back to the view's unsorted order.
		''' </summary>
		Private Function ValidateForm() As Boolean
			Dim bValidate As Boolean = False

			Try
				Dim iNext As Integer
				Dim iCurrent As Integer
				Dim typDataView As DataView

				typDataView = CType(grdPriceLevel.DataSource, DataView)

				typDataView.Sort = "DiscountLevel"

				For iRow As Integer = 1 To typDataView.Count - 1
					' Val followed by CInt rounds a fractional level, so 2.4 is checked as 2.
					iCurrent = CInt(Val(typDataView(iRow - 1)("DiscountLevel").ToString()))

					iNext = CInt(Val(typDataView(iRow)("DiscountLevel").ToString()))

					If Not iNext = (iCurrent + 1) Then
						typDataView.Sort = ""
						_typConnection.chlHandler.MLMsg_Handler("frmPriceLevel_1", MsgBoxStyle.Exclamation)
						Exit Function
					End If
				Next

				typDataView.Sort = ""
				typDataView = Nothing

				bValidate = True

			Catch ex As Exception
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			End Try

			Return bValidate
		End Function

		''' <summary>
		''' Validation must pass before the view is converted, and success also needs at least one
		''' price level to come back.
		''' </summary>
		Private Function SaveFormToClass() As Boolean
			Dim bSuccess As Boolean = False
			Try
				If Not ValidateForm() Then
					Exit Function
				End If

				_typPriceLevel = clsPriceLevel.GetPriceLevels(CType(grdPriceLevel.DataSource, DataView), _typConnection)

				bSuccess = _typPriceLevel.Length > 0

			Catch ex As Exception
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			End Try
			Return bSuccess
		End Function

		''' <summary>
		''' After a successful save, the grid is reloaded from the table so it shows the stored
		''' values, and then the saved message appears. A failed save shows no saved message.
		''' </summary>
		Private Sub SavePriceLevel()
			Try
				If Not SaveFormToClass() Then
					Exit Sub
				End If

				If clsPriceLevel.SavePriceLevels(_typPriceLevel, _typConnection) Then
					' Reload price level data in grid
					LoadPriceLevelToGrid()
					_typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
				End If

			Catch ex As Exception
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
			End Try
		End Sub

	End Class
End Namespace
