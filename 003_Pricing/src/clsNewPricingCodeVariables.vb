' Builds and supports a pricing code's grid and search setup. It works out the grid columns for a
' pricing code and reads the value a consignment shows for one pricing table type. It also sets
' per-table search settings, resets and initialises the per-table value dictionary, and loads the
' extra-charge pricing codes that apply on a date. Every lookup and every error report goes
' through _typConnection, so it must be set before any of these methods runs. Each method catches
' its own exceptions, passes them to the connection's error handler, and returns whatever result
' it had built by then.
Imports System.Windows.Forms
Imports CommonLibrary
Imports DBConnector
Imports DBStructure
Imports ICSGrid
Imports ManageParameters

Namespace Pricing
Partial Public Class clsNewPricingCodeVariables

	''' <summary>
	''' Search defaults cache, filled once by LoadSearchDefaults and left as is while it is not
	''' Nothing.
	''' </summary>
	Private _typSearchDefs As clsDefaultValueVar

	Private SenderAreaID As Long
	Private ReceiverAreaID As Long
	Private DebtorID As Long
	Public ReciprocalChargeZoneID As Long
	Public OriginalChargeZoneID As Long
	Public UsingReciprocalChargeZone As Boolean
	Private OriginalFromDelZoneID As Long
	Private OriginalToDelZoneID As Long
	Public UsingReciprocalDeliveryZones As Boolean
	Private OriginalFromAreaID As Long
	Private OriginalToAreaID As Long
	Public UsingReciprocalAreas As Boolean
	Private OriginalFromDepotID As Long
	Private OriginalToDepotID As Long
	Public UsingReciprocalDepots As Boolean

	''' <summary>
	''' Returns the consignment's value for one table type, as either a code or a description. The
	''' flags keep their False default unless DetermineColumnsToDisplay sets them. The code form is
	''' used when IsDisplayCode or bInternalCodesOnly is True; otherwise a name or description is
	''' used. Example: a Debtor table with both flags False returns Customer.DebtorName. With either
	''' flag True it returns DebtorNo. Table types with no Case, and ChargeItem, return an empty
	''' string.
	''' </summary>
	Private Function GetTableValueCode(typTable As clsPricingTable, typConsignment As cls_TMS_Consignment) As String
		GetTableValueCode = ""

		Dim bInternalCodesOnly As Boolean
		Dim bWebDebtorCodesOnly As Boolean
		Dim IsDisplayCode As Boolean

		Try
			DetermineColumnsToDisplay(typTable, bInternalCodesOnly, bWebDebtorCodesOnly, IsDisplayCode)

			With typConsignment
				Select Case typTable.TableTypeEnum

					Case enumPricingTableType.Debtor
						If (IsDisplayCode Or bInternalCodesOnly) Then
							GetTableValueCode = .Customer.DebtorNo
						Else
							GetTableValueCode = .Customer.DebtorName
						End If

					Case enumPricingTableType.FromZone
						If (IsDisplayCode Or bInternalCodesOnly) Then
							' Both branches return the zone code, so the display flags make no
							' difference for this table type.
							GetTableValueCode = ._FromDeliveryZoneCode
						Else
							GetTableValueCode = ._FromDeliveryZoneCode
						End If

					Case enumPricingTableType.ToZone
						If (IsDisplayCode Or bInternalCodesOnly) Then
							GetTableValueCode = ._ToDeliveryZoneCode
						Else
							GetTableValueCode = ._ToDeliveryZoneCode
						End If

					Case enumPricingTableType.TotalCubicRange
						Dim lExplicitRangeParamID As Long
						' The cubic range is found in two steps. First, the consignment's total
						' cubic and debtor give a TOTAL_CUBIC_RANGE parameter ID. Then that ID is
						' looked up again to get its code or description.
						lExplicitRangeParamID = clsTransportPricingCommon.GetTotalCubicParamID(_typConnection, typConsignment.GetTotalCubic(-1), typConsignment.DebtorID)
						If (IsDisplayCode Or bInternalCodesOnly) Then
							GetTableValueCode = clsParamVar.GetValue(_typConnection, "TOTAL_CUBIC_RANGE", ReturnTypes.ID, lExplicitRangeParamID, ReturnTypes.Code, False, False)
						Else
							GetTableValueCode = clsParamVar.GetValue(_typConnection, "TOTAL_CUBIC_RANGE", ReturnTypes.ID, lExplicitRangeParamID, ReturnTypes.Description, False, False)
						End If

					Case enumPricingTableType.TotalItemRange
						Dim lExplicitRangeParamID As Long
						'Total item ranges use the workflow chargetype to extract the correct range.
						lExplicitRangeParamID = clsTransportPricingCommon.GetTotalItemsParamID(_typConnection, typConsignment.GetTotalItems, typConsignment.DebtorID, typConsignment.ChargeTypeID)
						If (IsDisplayCode Or bInternalCodesOnly) Then
							GetTableValueCode = clsParamVar.GetValue(_typConnection, "TOTAL_ITEM_RANGE", ReturnTypes.ID, lExplicitRangeParamID, ReturnTypes.Code, False, False)
						Else
							GetTableValueCode = clsParamVar.GetValue(_typConnection, "TOTAL_ITEM_RANGE", ReturnTypes.ID, lExplicitRangeParamID, ReturnTypes.Description, False, False)
						End If

					Case enumPricingTableType.FromDepot
						If (IsDisplayCode Or bInternalCodesOnly) Then
							GetTableValueCode = ._FromDepotCode
						Else
							GetTableValueCode = ._FromDepotDesc
						End If

					Case enumPricingTableType.ToDepot
						If (IsDisplayCode Or bInternalCodesOnly) Then
							GetTableValueCode = ._ToDepotCode
						Else
							GetTableValueCode = ._ToDepotDesc
						End If

					Case enumPricingTableType.TransportMode
						If (IsDisplayCode Or bInternalCodesOnly) Then
							' Transport mode and charge zone, like the delivery zones, give the
							' same code whichever branch is taken.
							GetTableValueCode = ._TransportModeCode
						Else
							GetTableValueCode = ._TransportModeCode
						End If

					Case enumPricingTableType.ChargeZone
						If (IsDisplayCode Or bInternalCodesOnly) Then
							GetTableValueCode = ._ChargeZoneCode
						Else
							GetTableValueCode = ._ChargeZoneCode
						End If

					Case enumPricingTableType.ChargeType
						If (IsDisplayCode Or bInternalCodesOnly) Then
							' The charge type is read straight from the consignment's ChargeTypeID
							' and turned into the CHARGE_TYPE code or description.
							GetTableValueCode = clsParamVar.GetValue(_typConnection, "CHARGE_TYPE", ReturnTypes.ID, .ChargeTypeID, ReturnTypes.Code, False, False)
						Else
							GetTableValueCode = clsParamVar.GetValue(_typConnection, "CHARGE_TYPE", ReturnTypes.ID, .ChargeTypeID, ReturnTypes.Description, False, False)
						End If

					Case enumPricingTableType.ChargeItem
						If (IsDisplayCode Or bInternalCodesOnly) Then
							GetTableValueCode = ""
						Else
							GetTableValueCode = ""
						End If

				End Select

			End With

		Catch ex As Exception
			' After a failure the function still returns a value: whatever was assigned before it,
			' or an empty string.
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Sets the stored value back to 0 only for the four feedback types. These are the same types
	''' that SetPricingTableSearchSetting leaves out of searches. Any other table type passed in is
	''' left alone.
	''' </summary>
	Private Sub ResetFeedbackCriteria(eTableEnum As enumPricingTableType)
		Try
			Select Case eTableEnum
				Case enumPricingTableType.CalculationMethod
					_dicAllTableValues.Item(eTableEnum) = 0
				Case enumPricingTableType.ReciprocalPricing
					_dicAllTableValues.Item(eTableEnum) = 0
				Case enumPricingTableType.FlatOrCumulative
					_dicAllTableValues.Item(eTableEnum) = 0
				Case enumPricingTableType.ValueAddingType
					_dicAllTableValues.Item(eTableEnum) = 0

			End Select

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Sub

	''' <summary>
	''' Loads the search defaults at most once per instance, because later calls exit while the
	''' cache is set.
	''' </summary>
	Private Sub LoadSearchDefaults()
		Try
			If (_typSearchDefs IsNot Nothing) Then Exit Sub

			_typSearchDefs = New clsDefaultValueVar(_typConnection, "SEARCH_DEFAULTS")
			' The product-code default flag is True only when the DEFAULT_SEARCH_PRODUCT_CODE
			' default value equals the ID of the Yes entry.
			_bInvProductCodeDefault = _typSearchDefs.GetValue_DefaultValue("DEFAULT_SEARCH_PRODUCT_CODE") = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ReturnTypes.ID)

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub


	''' <summary>
	''' Builds the grid column list in a fixed order. It starts with the criteria columns from each
	''' code table, then the hidden PricingEffectiveDateID, then the amount columns, preview columns
	''' and date columns. A Notes column comes last, only as a fallback. A column width of 0 keeps a
	''' column in the data but hidden. The exclude argument defaults to Nothing, which converts to
	''' the enum's zero value, so by default only tables of that zero type are skipped.
	''' </summary>
	Public Function GetGridColumnInfo(Optional eExcludeTableTypeEnum As enumPricingTableType = Nothing,
												   Optional ByVal eGridOptions As eGridContents = eGridContents.Default,
												   Optional ByVal OverrideColWidth As Integer = 0) As TB_GridColumnInfoType()

		Dim lstCols As New List(Of TB_GridColumnInfoType)
		Dim SqlCol As clsTableSQLInfo

		' Starts True so that the first visible criteria column becomes the default search field.
		' It is then cleared after each visible column.
		Dim bFirstSearchFieldFound As Boolean = True
		'ColWidth varies depending on the required contents. Put all decisions in there and then pass it to each column.
		Dim IntColWidth As Integer = 40

		Try
			LoadSearchDefaults()

			' Only a positive override replaces the base width; zero or a negative value keeps 40.
			If OverrideColWidth > 0 Then
				IntColWidth = OverrideColWidth
			End If

			' Only an exact Default request is expanded, into criteria, amounts and the combined
			' Qty From display. Any other combination is used exactly as passed.
			If (eGridOptions = eGridContents.Default) Then
				eGridOptions = eGridOptions Or eGridContents.IncludeCriteria
				eGridOptions = eGridOptions Or eGridContents.IncludeAmounts
				eGridOptions = eGridOptions Or eGridContents.UseCombinedQtyFrom
			End If

			If ((eGridOptions And eGridContents.IncludeCriteria) <> 0) Then
				'Only include rows if they are not fixed columns.
				For Each PricingTable As clsPricingTable In lstCodeTables
					'PP-593 01/07/2022
					'If it has been specified as excluded - exclude it!
					If (PricingTable.TableTypeEnum <> eExcludeTableTypeEnum) Then
						For Each SqlCol In PricingTable.SQLColumns
							' Only visible criteria columns get the common width and LIKE criteria
							' search. Hidden ones are added unchanged after this check.
							If SqlCol.GridInfo.ColWidth > 0 Then
								SqlCol.GridInfo.ColWidth = IntColWidth
								SqlCol.GridInfo.Search_Category = ICSGrid.Search_CategoryType.Criteria
								SqlCol.GridInfo.Search_Type = ICSGrid.BuiltInConditionEnum.cbLIKE
								' The inventory product code column can take the default search as
								' well. Example: a Debtor table with one visible column, followed
								' by an InventoryProduct table whose Product_Code is visible, with
								' the product default on. Both columns then end up with
								' Search_IsDefault True.
								If (PricingTable.TableTypeEnum = enumPricingTableType.InventoryProduct) AndAlso
										(SqlCol.GridInfo.DBFieldName = "Product_Code") AndAlso
										(_bInvProductCodeDefault) Then bFirstSearchFieldFound = True
								SqlCol.GridInfo.Search_IsDefault = bFirstSearchFieldFound
								bFirstSearchFieldFound = False
							End If
							lstCols.Add(SqlCol.GridInfo)
						Next
					End If
				Next
			End If

			'Hidden effective date ID
			SqlCol = New clsTableSQLInfo

			' Always added, with width 0, whatever options are chosen, so every row carries its
			' effective date ID.
			SqlCol.ColumnName = "[PricingEffectiveDateID]"
			SqlCol.GridCaption = "PricingEffectiveDateID"
			SqlCol.SetGridColInfo(0, _typConnection, HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Number, "")

			lstCols.Add(SqlCol.GridInfo)

			If ((eGridOptions And eGridContents.IncludeAmounts) <> 0) Then

				'UAT 65(To-Be) - MNM#11 - "Min/Max" is nothing but "Fixed Value"
				If (Not IsHideMinimumValue) And (Not eGridOptions.HasFlag(eGridContents.HideMinimumValue)) Then
					SqlCol = New clsTableSQLInfo
					SqlCol.ColumnName = "[MinimumValue]"
					' Minimum and Per Unit captions take the suffix from TextField2. Fixed Value
					' and Value captions take it from TextField1.
					SqlCol.GridCaption = CaptionWithSuffix("Minimum", prmPricingCode.TextField2)
					SqlCol.SetGridColInfo(IntColWidth, _typConnection, HorizontalAlignment.Right, ICSGrid.FieldTypeEnum.Number, "DecimalTwo")
					lstCols.Add(SqlCol.GridInfo)
				End If

				'Values
				If (IsQuantityBreak) Then

					'October 2010 - Add extra hidden descriptions that combine codes and labels, along the lines of QtyFromDesc
					If ((eGridOptions And eGridContents.UseCombinedQtyFrom) <> 0) Then
						' In combined mode the visible Qty From is the text QtyFromDesc. The
						' numeric QtyFrom is still added, but hidden.
						SqlCol = New clsTableSQLInfo
						SqlCol.ColumnName = "[QtyFromDesc]"
						SqlCol.GridCaption = "Qty From >="
						SqlCol.SetGridColInfo(IntColWidth, _typConnection, HorizontalAlignment.Right, ICSGrid.FieldTypeEnum.Text, "")
						lstCols.Add(SqlCol.GridInfo)

						SqlCol = New clsTableSQLInfo
						SqlCol.ColumnName = "[QtyFrom]"
						SqlCol.GridCaption = "Qty From"
						SqlCol.SetGridColInfo(0, _typConnection, HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Number, "Decimal")
						lstCols.Add(SqlCol.GridInfo)

					Else
						' Without combined mode, the numeric QtyFrom is itself the visible column.
						SqlCol = New clsTableSQLInfo
						SqlCol.ColumnName = "[QtyFrom]"
						SqlCol.GridCaption = "Qty From >="
						SqlCol.SetGridColInfo(IntColWidth, _typConnection, HorizontalAlignment.Right, ICSGrid.FieldTypeEnum.Number, "Decimal")
						lstCols.Add(SqlCol.GridInfo)
					End If

					' In quantity-break layouts QtyTo, MaximumQty and Max Qty Type are added
					' hidden, with width 0.
					SqlCol = New clsTableSQLInfo
					SqlCol.ColumnName = "[QtyTo]"
					SqlCol.GridCaption = "Qty To"
					SqlCol.SetGridColInfo(0, _typConnection, HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Number, "Decimal")
					lstCols.Add(SqlCol.GridInfo)

					SqlCol = New clsTableSQLInfo
					SqlCol.ColumnName = "[MaximumQty]"
					SqlCol.GridCaption = "Maximum Qty"
					SqlCol.SetGridColInfo(0, _typConnection, HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Number, "Decimal")
					lstCols.Add(SqlCol.GridInfo)

					SqlCol = New clsTableSQLInfo
					SqlCol.ColumnName = "[MaximumQtyTypeDesc]"
					SqlCol.GridCaption = "Max Qty Type"
					SqlCol.SetGridColInfo(0, _typConnection, HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
					lstCols.Add(SqlCol.GridInfo)

					'October 2010 - add extra column if display is required only
					'Keep this as a visible column for now as it aids explanation more than being quite hard to read.
					If ((eGridOptions And eGridContents.IncludeQtyToDisplay) <> 0) Then
						SqlCol = New clsTableSQLInfo
						SqlCol.ColumnName = "[QtyToDesc]"
						SqlCol.GridCaption = "Qty To <"
						SqlCol.SetGridColInfo(IntColWidth, _typConnection, HorizontalAlignment.Right, ICSGrid.FieldTypeEnum.Text, "")
						lstCols.Add(SqlCol.GridInfo)
					End If

					SqlCol = New clsTableSQLInfo
					SqlCol.ColumnName = "[FixedValue]"
					SqlCol.GridCaption = CaptionWithSuffix("Fixed Value", prmPricingCode.TextField1)
					SqlCol.SetGridColInfo(IntColWidth, _typConnection, HorizontalAlignment.Right, ICSGrid.FieldTypeEnum.Number, "DecimalTwo")
					lstCols.Add(SqlCol.GridInfo)

					SqlCol = New clsTableSQLInfo
					SqlCol.ColumnName = "[ValuePerUnit]"
					SqlCol.GridCaption = CaptionWithSuffix("Per Unit", prmPricingCode.TextField2)
					SqlCol.SetGridColInfo(IntColWidth, _typConnection, HorizontalAlignment.Right, ICSGrid.FieldTypeEnum.Number, "DecimalTwo")
					lstCols.Add(SqlCol.GridInfo)

				Else
					'Hide "Max Qty" column for flat rate pricing for web editing
					If (Not IsHideMaximumQty) Then
						' In the flat layout the maximum quantity columns are visible unless
						' IsHideMaximumQty is set. Max Qty Type is centred and marked fixed width.
						SqlCol = New clsTableSQLInfo
						SqlCol.ColumnName = "[MaximumQty]"
						SqlCol.GridCaption = "Maximum Qty"
						SqlCol.SetGridColInfo(IntColWidth, _typConnection, HorizontalAlignment.Right, ICSGrid.FieldTypeEnum.Number, "Decimal")
						lstCols.Add(SqlCol.GridInfo)

						SqlCol = New clsTableSQLInfo
						SqlCol.ColumnName = "[MaximumQtyTypeDesc]"
						SqlCol.GridCaption = "Max Qty Type"
						SqlCol.SetGridColInfo(IntColWidth, _typConnection, HorizontalAlignment.Center, ICSGrid.FieldTypeEnum.Text, "")
						SqlCol.GridInfo.FixedWidth = YesNoType.Yes
						lstCols.Add(SqlCol.GridInfo)
					End If

					SqlCol = New clsTableSQLInfo
					SqlCol.ColumnName = "[FixedValue]"
					SqlCol.GridCaption = CaptionWithSuffix("Value", prmPricingCode.TextField1)
					SqlCol.SetGridColInfo(IntColWidth, _typConnection, HorizontalAlignment.Right, ICSGrid.FieldTypeEnum.Number, "DecimalTwo")
					lstCols.Add(SqlCol.GridInfo)

				End If
			End If

			'Show preview updates in Pricing grid
			If eGridOptions.HasFlag(eGridContents.IncludePreviewUpdateFixedValue) Then
				SqlCol = New clsTableSQLInfo
				SqlCol.ColumnName = "PREVIEW_FIXEDVALUE"
				SqlCol.GridCaption = "Preview Fixed value " & FixedValueDataType & "."
				SqlCol.SetGridColInfo(0, _typConnection, HorizontalAlignment.Right, ICSGrid.FieldTypeEnum.Number, "DecimalTwo")
				lstCols.Add(SqlCol.GridInfo)
			End If

			If eGridOptions.HasFlag(eGridContents.IncludePreviewUpdatePerUnit) Then
				SqlCol = New clsTableSQLInfo
				SqlCol.ColumnName = "PREVIEW_PERUNIT"
				SqlCol.GridCaption = "Preview Per Unit " & UnitValueDataType & "."
				SqlCol.SetGridColInfo(0, _typConnection, HorizontalAlignment.Right, ICSGrid.FieldTypeEnum.Number, "DecimalTwo")
				lstCols.Add(SqlCol.GridInfo)
			End If

			If eGridOptions.HasFlag(eGridContents.IncludePreviewUpdateMinimum) Then
				SqlCol = New clsTableSQLInfo
				SqlCol.ColumnName = "PREVIEW_MINIMUM"
				SqlCol.GridCaption = "Preview Minimum " & FixedValueDataType & "."
				SqlCol.SetGridColInfo(0, _typConnection, HorizontalAlignment.Right, ICSGrid.FieldTypeEnum.Number, "DecimalTwo")
				lstCols.Add(SqlCol.GridInfo)
			End If

			' The three date columns are always present. IncludeEffectiveDate only decides whether
			' they are visible or width 0.
			If ((eGridOptions And eGridContents.IncludeEffectiveDate) <> 0) Then

				SqlCol = New clsTableSQLInfo
				SqlCol.ColumnName = "[EffectiveDate]"
				SqlCol.GridCaption = "Effective date"
				SqlCol.SetGridColInfo(IntColWidth, _typConnection, HorizontalAlignment.Center, ICSGrid.FieldTypeEnum.Date, "DATE_Short")
				lstCols.Add(SqlCol.GridInfo)

				SqlCol = New clsTableSQLInfo
				SqlCol.ColumnName = "[EndDate]"
				SqlCol.GridCaption = "End Date"
				SqlCol.SetGridColInfo(IntColWidth, _typConnection, HorizontalAlignment.Center, ICSGrid.FieldTypeEnum.Date, "DATE_Short")
				lstCols.Add(SqlCol.GridInfo)

				SqlCol = New clsTableSQLInfo
				SqlCol.ColumnName = "[ReviewDate]"
				SqlCol.GridCaption = "Review Date"
				SqlCol.SetGridColInfo(IntColWidth, _typConnection, HorizontalAlignment.Center, ICSGrid.FieldTypeEnum.Date, "DATE_Short")
				lstCols.Add(SqlCol.GridInfo)

			Else
				SqlCol = New clsTableSQLInfo
				SqlCol.ColumnName = "[EffectiveDate]"
				SqlCol.GridCaption = "Effective date"
				SqlCol.SetGridColInfo(0, _typConnection, HorizontalAlignment.Center, ICSGrid.FieldTypeEnum.Date, "DATE_Short")
				lstCols.Add(SqlCol.GridInfo)

				SqlCol = New clsTableSQLInfo
				SqlCol.ColumnName = "[EndDate]"
				SqlCol.GridCaption = "End Date"
				SqlCol.SetGridColInfo(0, _typConnection, HorizontalAlignment.Center, ICSGrid.FieldTypeEnum.Date, "DATE_Short")
				lstCols.Add(SqlCol.GridInfo)

				SqlCol = New clsTableSQLInfo
				SqlCol.ColumnName = "[ReviewDate]"
				SqlCol.GridCaption = "Review Date"
				SqlCol.SetGridColInfo(0, _typConnection, HorizontalAlignment.Center, ICSGrid.FieldTypeEnum.Date, "DATE_Short")
				lstCols.Add(SqlCol.GridInfo)
			End If

			'33213 Notes of pricing will display here.
			'You cant add notes as attachment if all columns are hidden. 
			If Not lstCols.Exists(Function(c) c.ColWidth > 0) Then
				SqlCol = New clsTableSQLInfo
				SqlCol.ColumnName = "[Notes]"
				SqlCol.GridCaption = "Notes"
				SqlCol.SetGridColInfo(IntColWidth, _typConnection, HorizontalAlignment.Left, ICSGrid.FieldTypeEnum.Text, "")
				SqlCol.GridInfo.IsWideColumn = True
				lstCols.Add(SqlCol.GridInfo)
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		' After an exception the columns gathered before it are still returned.
		Return lstCols.ToArray
	End Function

	''' <summary>
	''' Appends the suffix with a space unless it is empty or the literal text NULL. Example:
	''' "Value" with "kg" gives "Value kg", while "Value" with "NULL" gives "Value". A Nothing
	''' suffix compares equal to "" in Visual Basic, so it also returns the caption alone.
	''' </summary>
	Public Function CaptionWithSuffix(Caption As String, Suffix As String) As String
		CaptionWithSuffix = Caption
		Try
			'PP-455 #2 - Empty "NULL" string in TextField2 23/03/2020
			If (Suffix <> "NULL" And Suffix <> "") Then
				CaptionWithSuffix = Caption & " " & Suffix
			End If
		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Returns one pricing code object per distinct header ID that the extra-charge header search
	''' finds for the date and main criteria. The search uses quantity 1. When the search returns
	''' Nothing, an empty list comes back.
	''' </summary>
	Public Function LoadAllExtraChargePricingCodes(dtEffective As Date, lMainCriteriaID As Long, IncludeNonSpecific As Boolean) As List(Of clsNewPricingCodeVariables)
		Dim lstPricingCodes As New List(Of clsNewPricingCodeVariables)

		Try
			Dim typSearch As New cls_PricingSearch
			Dim lstHeaderIDs As List(Of Long)
			Dim bAddCode As Boolean = False

			lstPricingCodes.Clear()
			typSearch.SearchDate = dtEffective
			typSearch.SearchQuantity = 1
			ResetPricingSearch(typSearch, dtEffective)

			lstHeaderIDs = GetExtraChargePricingHeaders(typSearch, Nothing, eReciprocalTypes.FixedByConsignment, True, False, True, IncludeNonSpecific, lMainCriteriaID)
			If (lstHeaderIDs Is Nothing) Then Return lstPricingCodes

			For iHeader As Integer = 0 To lstHeaderIDs.Count - 1
				bAddCode = True
				' Duplicate header IDs are skipped by checking the list built so far. Example: IDs
				' 5, 7, 5 give two codes, for 5 and 7, in that order.
				For Each typExisting As clsNewPricingCodeVariables In lstPricingCodes
					If (typExisting.prmPricingCode.ID = lstHeaderIDs(iHeader)) Then
						bAddCode = False
					End If
				Next

				If (bAddCode) Then
					Dim typPricingCode As clsNewPricingCodeVariables = clsPricingCode.GetPricingCodeVars(lstHeaderIDs(iHeader), _typConnection.chlHandler, _typConnection.prmParameters, False)
					lstPricingCodes.Add(typPricingCode)
				End If
			Next

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return lstPricingCodes
	End Function

	''' <summary>
	''' Gives every table type an entry of 0. It also clears the parent values and drops the cached
	''' matching effective dates. Clearing first matters, because adding a key that is already
	''' present would fail.
	''' </summary>
	Protected Friend Sub InitAllPricingTables()
		Try
			_dicAllTableValues.Clear()

			For Each eTableType As enumPricingTableType In [Enum].GetValues(GetType(enumPricingTableType))
				_dicAllTableValues.Add(eTableType, 0)
			Next

			_dicAllParentTableValues.Clear()
			_dtsMatchingEffDates = Nothing

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try
	End Sub

	''' <summary>
	''' Reads the description from the PRICING_TABLE_TYPE_ENUM parameter whose NumField1 equals the
	''' enum value, taking its TextField5. When that is missing, super users get an error naming the
	''' table, raised and passed to the handler here. Other users just get an empty string.
	''' </summary>
	Private Function DescribePricingTableEnum(enumPricingTableType As enumPricingTableType, Optional TableDescForError As String = "Unknown") As String
		DescribePricingTableEnum = String.Empty

		Try
			Dim prmTableType As cls_Param = clsParamVar.GetClass(_typConnection, "PRICING_TABLE_TYPE_ENUM", ReturnTypes.NumField1, enumPricingTableType, False)

			If (prmTableType IsNot Nothing) AndAlso (prmTableType.TextField5 <> "") Then
				DescribePricingTableEnum = prmTableType.TextField5
			ElseIf _typConnection.chlHandler.SecurityObject.IsSuperUser Then
				Throw New Exception("Pricing description missing for Pricing Table Type Enum - " & TableDescForError & vbCrLf &
									"Enum value: " & enumPricingTableType.ToString & vbCrLf &
									"This will probably result in many more errors and should be reported to Support")
			End If

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	Public Function SetPricingTableSearchSetting() As Boolean
		SetPricingTableSearchSetting = False

		Try
			For Each typTable As clsPricingTable In lstCodeTables
				Select Case typTable.TableTypeEnum
					Case enumPricingTableType.CalculationMethod
						TableSearchSettings(typTable.PricingTableLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch
					Case enumPricingTableType.FlatOrCumulative
						TableSearchSettings(typTable.PricingTableLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch
					Case enumPricingTableType.ReciprocalPricing
						TableSearchSettings(typTable.PricingTableLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch
					Case enumPricingTableType.ValueAddingType
						TableSearchSettings(typTable.PricingTableLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch
					Case Else
						If (typTable.TableTypeID > 0) Then
							If (typTable.AllowBlanks) Then
								TableSearchSettings(typTable.PricingTableLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.SearchAlsoForZero
							Else
								TableSearchSettings(typTable.PricingTableLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.SearchAlways
							End If
						Else
							TableSearchSettings(typTable.PricingTableLineNumber - 1) = clsPricingEffectiveDate.EnumSearchSettings.OmitFromSearch
						End If
				End Select

				SetPricingTableSearchSetting = True
			Next

		Catch ex As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

	End Function

	'Object variables to hold the pricing values that we might find
	'==============================================================
	'These are separate object variables because they are lookups to two separate fields in one data table.
	Public SenderDelZoneCode As String
	Public ReceiverDelZoneCode As String
	Public SenderDelZoneDesc As String
	Public ReceiverDelZoneDesc As String

	'Preventing recursive searches within same parent's criteria
	Private _dtsMatchingEffDates As DataSet
	'This will hold all valid effective date IDs.
	Private _typConnection As clsConnectionVars
	Public eInternalPricingEnum As enumInternalPricingCode
	Public LastPricingSearch As cls_PricingSearch

	''' <summary>
	''' Shared, so a single dictionary serves every instance of this class.
	''' </summary>
	Private Shared _dicCodeTables As New Dictionary(Of Long, clsPricingTable)
End Class


End Namespace
