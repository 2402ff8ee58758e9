' Looks up a product's selling price for a customer, unit of measure and pricing date from
' price-level tables, and returns a ProductPriceResult with unit price, list price, effective date
' and a display message. GetPrice and GetListPrice are the public entry points. Each builds a
' T-SQL batch through a private GetSQL_ function, runs it through the connection's dbcConnector
' and reads the single row that comes back. GetPrice combines a product-specific query with a
' product-group query, and can retry with an alternate sales UOM. Settings read once are kept in
' Shared fields, so every instance in the process uses the same values.
Imports DBStructure
Imports DBConnector
Imports Mod_Common

Namespace Pricing
Public Class ProductPricing

#Region "Variables"
	''' <summary>
	''' Shared, and created on first use with the connection of whichever instance gets there first;
	''' later instances reuse it. It reads defaults from the PRICE_LEVEL group, which here supplies
	''' the DEF_TO_LIST_PRICE flag.
	''' </summary>
	Private Shared _typDefaultValueVar As clsDefaultValueVar
	''' <summary>
	''' Per-instance connection bundle that supplies the database connector, the error handler and
	''' the multilingual formatting used by every method.
	''' </summary>
	Private _typConnection As clsConnectionVars
	''' <summary>
	''' Caches the USE_ALT_SALES_UOM client preference. NotSet means GetPrice has not read it yet;
	''' once read, it stays Yes or No for the life of the process.
	''' </summary>
	Private Shared _ynUseAltSalesUOM As YesNoType = YesNoType.NotSet
	''' <summary>
	''' GetProductPriceLevel_ListPrice resets this to 0 and then sets it to the list price on each
	''' call; because it is Shared, all instances see the same value.
	''' </summary>
	Private Shared _decListPrice As Decimal = 0D
#End Region

#Region "Constructor"
	''' <summary>
	''' Only stores the connection, and nothing is queried until a price is requested. Errors go to
	''' the passed connection's handler because the field may not be set yet.
	''' </summary>
	Public Sub New(ByVal typConnection As clsConnectionVars)
		Try
			Me._typConnection = typConnection
		Catch exp As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
		End Try
	End Sub
#End Region

	''' <summary>
	''' Builds one batch that returns at most one row, with list and discount
	''' prices side by side for the product and UOM in the detail.
	''' EffectiveDate is the later of the two levels' dates.
	''' </summary>
	Private Function GetSQL_GetProductPriceLevel( _
	 ByRef typProductPriceDetail As ProductPriceDetail) As String
		' Returns an empty string if building the batch fails, after the error has been reported.
		GetSQL_GetProductPriceLevel = ""
		Try
			Dim strPricingDate As String = ""									'Holds  the pricing date of the sales details
			With typProductPriceDetail
				' The Date2SQL result is concatenated directly after the '=' in SET
				' @EffectiveDate, so it must come back as a complete SQL date literal.
				strPricingDate = _typConnection.dbcConnector.Date2SQL(.PricingDate)

				' The batch is laid out as two level IDs, then the scalar inputs, then one
				' aggregate SELECT. All variables exist only for this one batch.
				GetSQL_GetProductPriceLevel = " DECLARE @PriceLevelID AS BIGINT "
				GetSQL_GetProductPriceLevel &= vbNewLine
				GetSQL_GetProductPriceLevel &= " DECLARE @PriceLevelID_ListPrice AS BIGINT "
				GetSQL_GetProductPriceLevel &= vbNewLine

				'Retrieve PriceLevel ID
				GetSQL_GetProductPriceLevel &= " SET @PriceLevelID = ("
				' The customer's discount level ID comes from Numfield1 of the Param row that
				' Debtor.PricingCodeID points at. If there is no such row, @PriceLevelID stays
				' NULL, every comparison with it fails, and only list-level rows can match.
				GetSQL_GetProductPriceLevel &= " SELECT "
				GetSQL_GetProductPriceLevel &= "   TOP 1 PRC.Numfield1 "
				GetSQL_GetProductPriceLevel &= " FROM "
				GetSQL_GetProductPriceLevel &= "   Debtor D "
				GetSQL_GetProductPriceLevel &= "   INNER JOIN Param PRC ON D.PricingCodeID = PRC.ID "
				GetSQL_GetProductPriceLevel &= " WHERE "
				GetSQL_GetProductPriceLevel &= "   D.ID = " & .CustomerID
				GetSQL_GetProductPriceLevel &= " ) "
				GetSQL_GetProductPriceLevel &= vbNewLine

				' The list level is the PriceLevel row with DiscountLevel = 0. If several rows
				' qualify, TOP 1 without ORDER BY leaves the choice to the server.
				GetSQL_GetProductPriceLevel &= " SET @PriceLevelID_ListPrice = ("
				GetSQL_GetProductPriceLevel &= " SELECT "
				GetSQL_GetProductPriceLevel &= "   TOP 1 [ID] "
				GetSQL_GetProductPriceLevel &= " FROM "
				GetSQL_GetProductPriceLevel &= "   PriceLevel "
				GetSQL_GetProductPriceLevel &= " WHERE "
				GetSQL_GetProductPriceLevel &= "   DiscountLevel = 0 "
				GetSQL_GetProductPriceLevel &= " ) "
				GetSQL_GetProductPriceLevel &= vbNewLine


				GetSQL_GetProductPriceLevel &= " DECLARE @EffectiveDate 		AS DATETIME "
				GetSQL_GetProductPriceLevel &= " DECLARE @ProductID 	   		AS BIGINT"
				GetSQL_GetProductPriceLevel &= " DECLARE @UOMID 	   			AS BIGINT"
				GetSQL_GetProductPriceLevel &= " DECLARE @ListPriceDesc		AS VARCHAR(200)"
				GetSQL_GetProductPriceLevel &= " DECLARE @DiscountPriceDesc	AS VARCHAR(200)"

				GetSQL_GetProductPriceLevel &= " SET @EffectiveDate 			= " & strPricingDate
				' ProductID and UOMID, like CustomerID above, are inserted into the batch as text,
				' so they must be numeric for the SQL to parse.
				GetSQL_GetProductPriceLevel &= " SET @ProductID 			    = " & .ProductID
				GetSQL_GetProductPriceLevel &= " SET @UOMID 			        = " & .UOMID
				GetSQL_GetProductPriceLevel &= " SET @ListPriceDesc			= (SELECT [Description] FROM PriceLevel WHERE [ID] = @PriceLevelID_ListPrice)"
				GetSQL_GetProductPriceLevel &= " SET @DiscountPriceDesc		= (SELECT [Description] FROM PriceLevel WHERE [ID] = @PriceLevelID)"

				' The outer query folds the inner rows, at most one per price level, into one row
				' per product and UOM. Example: a list row priced 10 and a discount row priced 8
				' give ListPrice 10, DiscountPrice 8 and both Found flags 1. With only the list
				' row, DiscountPrice is 0 and DiscountPriceFound is 0, which lets the caller tell
				' a missing price from a zero price.
				GetSQL_GetProductPriceLevel &= " SELECT "
				GetSQL_GetProductPriceLevel &= " 	  ProductID "
				GetSQL_GetProductPriceLevel &= " 	, UOMID "
				GetSQL_GetProductPriceLevel &= " 	, MAX(EffectiveDate) AS [EffectiveDate] "
				GetSQL_GetProductPriceLevel &= " 	, SUM(ListPrice) AS [ListPrice] "
				GetSQL_GetProductPriceLevel &= " 	, SUM([DiscountPrice]) AS [DiscountPrice] "
				GetSQL_GetProductPriceLevel &= " 	, CASE WHEN SUM(ListPriceFound) > 0 THEN 1 ELSE 0 END AS [ListPriceFound] "
				GetSQL_GetProductPriceLevel &= " 	, CASE WHEN SUM([DiscountPriceFound]) > 0 THEN 1 ELSE 0 END AS [DiscountPriceFound] "
				GetSQL_GetProductPriceLevel &= " 	, @ListPriceDesc AS [ListPriceDesc] "
				GetSQL_GetProductPriceLevel &= " 	, @DiscountPriceDesc AS [DiscountPriceDesc] "
				GetSQL_GetProductPriceLevel &= " FROM "
				GetSQL_GetProductPriceLevel &= " ( "
				GetSQL_GetProductPriceLevel &= " 	SELECT "
				GetSQL_GetProductPriceLevel &= " 		 ProductID "
				GetSQL_GetProductPriceLevel &= " 		,UOMID "
				GetSQL_GetProductPriceLevel &= " 		,EffectiveDate "
				' Each inner row belongs to one level, so the CASE puts its price in either the
				' list column or the discount column and zero in the other. If the customer's
				' level is the list level itself, both CASEs match and both columns carry the same
				' price.
				GetSQL_GetProductPriceLevel &= " 		, CASE WHEN PriceLevelID = @PriceLevelID_ListPrice THEN SUM(Price) ELSE 0 END  AS [ListPrice]"
				GetSQL_GetProductPriceLevel &= " 		, CASE WHEN PriceLevelID = @PriceLevelID THEN SUM(Price) ELSE 0 END  AS [DiscountPrice]"
				GetSQL_GetProductPriceLevel &= " 		, CASE WHEN PriceLevelID = @PriceLevelID_ListPrice THEN 1 ELSE 0 END  AS [ListPriceFound]"
				GetSQL_GetProductPriceLevel &= " 		, CASE WHEN PriceLevelID = @PriceLevelID THEN 1 ELSE 0 END  AS [DiscountPriceFound]"
				GetSQL_GetProductPriceLevel &= " 	FROM "
				GetSQL_GetProductPriceLevel &= " 		[ProductPriceLevel] PPL"
				GetSQL_GetProductPriceLevel &= " 	WHERE "
				GetSQL_GetProductPriceLevel &= " 		[EffectiveDate] <= @EffectiveDate"
				' For each product, UOM and level, the correlated subquery keeps only the row with
				' the latest EffectiveDate on or before the pricing date. Future-dated prices are
				' therefore ignored, and older ones are superseded by newer ones.
				GetSQL_GetProductPriceLevel &= " 		AND [ID] = (SELECT TOP 1 [ID] FROM [ProductPriceLevel] PPL_IN WHERE PPL_IN.ProductID = PPL.ProductID AND PPL_IN.UOMID = PPL.UOMID AND PPL_IN.PriceLevelID = PPL.PriceLevelID AND [EffectiveDate] <= @EffectiveDate ORDER BY EffectiveDate DESC)"
				GetSQL_GetProductPriceLevel &= " 		AND ([PriceLevelID] = @PriceLevelID_ListPrice OR [PriceLevelID] = @PriceLevelID)"
				GetSQL_GetProductPriceLevel &= " 		AND ProductID  = @ProductID "
				GetSQL_GetProductPriceLevel &= " 		AND UOMID = @UOMID "
				' Grouping by PriceLevelID keeps the two levels apart until the outer SUM merges
				' them. When no row matches at all, the outer GROUP BY yields no row, so the
				' dataset comes back empty.
				GetSQL_GetProductPriceLevel &= " 	GROUP BY "
				GetSQL_GetProductPriceLevel &= " 		 ProductID "
				GetSQL_GetProductPriceLevel &= " 		,UOMID "
				GetSQL_GetProductPriceLevel &= " 		,EffectiveDate"
				GetSQL_GetProductPriceLevel &= " 		,PriceLevelID "
				GetSQL_GetProductPriceLevel &= " ) AS [ProductPriceLevel]"
				GetSQL_GetProductPriceLevel &= " GROUP BY "
				GetSQL_GetProductPriceLevel &= " 	 ProductID "
				GetSQL_GetProductPriceLevel &= " 	,UOMID "
			End With
		Catch exp As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Builds the same batch as GetSQL_GetProductPriceLevel but keyed on the detail's
	''' ProductGroupID, so it finds group-wide list and discount prices for the UOM. Its single row
	''' has the same columns, with ProductGroupID in place of ProductID.
	''' </summary>
	Private Function GetSQL_GetProductGroupPriceLevel( _
   ByRef typProductPriceDetail As ProductPriceDetail) As String
		GetSQL_GetProductGroupPriceLevel = ""
		Try
			Dim strPricingDate As String = ""									'Holds  the pricing date of the sales details
			With typProductPriceDetail

				' A group ID of 0 is replaced by -1 before it goes into the SQL. Because the
				' detail is passed ByRef, the caller's ProductGroupID also becomes -1 and stays
				' that way after the call.
				If .ProductGroupID = 0 Then
					.ProductGroupID = -1
				End If

				strPricingDate = _typConnection.dbcConnector.Date2SQL(.PricingDate)

				GetSQL_GetProductGroupPriceLevel = " DECLARE @PriceLevelID AS BIGINT "
				GetSQL_GetProductGroupPriceLevel &= vbNewLine
				GetSQL_GetProductGroupPriceLevel &= " DECLARE @PriceLevelID_ListPrice AS BIGINT "
				GetSQL_GetProductGroupPriceLevel &= vbNewLine

				'Retrieve PriceLevel ID
				GetSQL_GetProductGroupPriceLevel &= " SET @PriceLevelID = ("
				GetSQL_GetProductGroupPriceLevel &= " SELECT "
				GetSQL_GetProductGroupPriceLevel &= "   TOP 1 P_PriceGroup.Numfield1 "
				GetSQL_GetProductGroupPriceLevel &= " FROM "
				GetSQL_GetProductGroupPriceLevel &= "   Debtor "
				GetSQL_GetProductGroupPriceLevel &= "   INNER JOIN Param AS P_PriceGroup ON Debtor.PricingCodeID = P_PriceGroup.ID "
				GetSQL_GetProductGroupPriceLevel &= " WHERE "
				GetSQL_GetProductGroupPriceLevel &= "   Debtor.ID = " & .CustomerID
				GetSQL_GetProductGroupPriceLevel &= " ) "
				GetSQL_GetProductGroupPriceLevel &= vbNewLine

				GetSQL_GetProductGroupPriceLevel &= " SET @PriceLevelID_ListPrice = ("
				GetSQL_GetProductGroupPriceLevel &= " SELECT "
				GetSQL_GetProductGroupPriceLevel &= "   TOP 1 [ID] "
				GetSQL_GetProductGroupPriceLevel &= " FROM "
				GetSQL_GetProductGroupPriceLevel &= "   PriceLevel "
				GetSQL_GetProductGroupPriceLevel &= " WHERE "
				GetSQL_GetProductGroupPriceLevel &= "   DiscountLevel = 0 "
				GetSQL_GetProductGroupPriceLevel &= " ) "
				GetSQL_GetProductGroupPriceLevel &= vbNewLine

				GetSQL_GetProductGroupPriceLevel &= " DECLARE @EffectiveDate 		AS DATETIME "
				GetSQL_GetProductGroupPriceLevel &= " DECLARE @ProductGroupID  		AS BIGINT"
				GetSQL_GetProductGroupPriceLevel &= " DECLARE @UOMID 	   			AS BIGINT"
				GetSQL_GetProductGroupPriceLevel &= " DECLARE @ListPriceDesc		AS VARCHAR(200)"
				GetSQL_GetProductGroupPriceLevel &= " DECLARE @DiscountPriceDesc	AS VARCHAR(200)"

				GetSQL_GetProductGroupPriceLevel &= " SET @EffectiveDate 			= " & strPricingDate
				GetSQL_GetProductGroupPriceLevel &= " SET @ProductGroupID   	    = " & .ProductGroupID
				GetSQL_GetProductGroupPriceLevel &= " SET @UOMID 			        = " & .UOMID
				GetSQL_GetProductGroupPriceLevel &= " SET @ListPriceDesc			= (SELECT [Description] FROM PriceLevel WHERE [ID] = @PriceLevelID_ListPrice)"
				GetSQL_GetProductGroupPriceLevel &= " SET @DiscountPriceDesc		= (SELECT [Description] FROM PriceLevel WHERE [ID] = @PriceLevelID)"

				GetSQL_GetProductGroupPriceLevel &= " SELECT "
				GetSQL_GetProductGroupPriceLevel &= " 	  ProductGroupID "
				GetSQL_GetProductGroupPriceLevel &= " 	, UOMID "
				GetSQL_GetProductGroupPriceLevel &= " 	, MAX(EffectiveDate) AS [EffectiveDate] "
				GetSQL_GetProductGroupPriceLevel &= " 	, SUM(ListPrice) AS [ListPrice] "
				GetSQL_GetProductGroupPriceLevel &= " 	, SUM([DiscountPrice]) AS [DiscountPrice] "
				GetSQL_GetProductGroupPriceLevel &= " 	, CASE WHEN SUM(ListPriceFound) > 0 THEN 1 ELSE 0 END AS [ListPriceFound] "
				GetSQL_GetProductGroupPriceLevel &= " 	, CASE WHEN SUM([DiscountPriceFound]) > 0 THEN 1 ELSE 0 END AS [DiscountPriceFound] "
				GetSQL_GetProductGroupPriceLevel &= " 	, @ListPriceDesc AS [ListPriceDesc] "
				GetSQL_GetProductGroupPriceLevel &= " 	, @DiscountPriceDesc AS [DiscountPriceDesc] "
				GetSQL_GetProductGroupPriceLevel &= " FROM "
				GetSQL_GetProductGroupPriceLevel &= " ( "
				GetSQL_GetProductGroupPriceLevel &= " 	SELECT "
				GetSQL_GetProductGroupPriceLevel &= " 		 ProductGroupID "
				GetSQL_GetProductGroupPriceLevel &= " 		,UOMID "
				GetSQL_GetProductGroupPriceLevel &= " 		,EffectiveDate "
				GetSQL_GetProductGroupPriceLevel &= " 		, CASE WHEN PriceLevelID = @PriceLevelID_ListPrice THEN SUM(Price) ELSE 0 END  AS [ListPrice]"
				GetSQL_GetProductGroupPriceLevel &= " 		, CASE WHEN PriceLevelID = @PriceLevelID THEN SUM(Price) ELSE 0 END  AS [DiscountPrice]"
				GetSQL_GetProductGroupPriceLevel &= " 		, CASE WHEN PriceLevelID = @PriceLevelID_ListPrice THEN 1 ELSE 0 END  AS [ListPriceFound]"
				GetSQL_GetProductGroupPriceLevel &= " 		, CASE WHEN PriceLevelID = @PriceLevelID THEN 1 ELSE 0 END  AS [DiscountPriceFound]"
				GetSQL_GetProductGroupPriceLevel &= " 	FROM "
				GetSQL_GetProductGroupPriceLevel &= " 		[ProductPriceLevel] PPL"
				GetSQL_GetProductGroupPriceLevel &= " 	WHERE "
				GetSQL_GetProductGroupPriceLevel &= " 		[EffectiveDate] <= @EffectiveDate"
				' The trailing space at the end of this fragment is what separates it from the AND
				' that starts the next append.
				GetSQL_GetProductGroupPriceLevel &= " 		AND [ID] = (SELECT TOP 1 [ID] FROM [ProductPriceLevel] PPL_IN WHERE PPL_IN.ProductGroupID = PPL.ProductGroupID "
				GetSQL_GetProductGroupPriceLevel &= "AND PPL_IN.UOMID = PPL.UOMID AND PPL_IN.PriceLevelID = PPL.PriceLevelID AND [EffectiveDate] <= @EffectiveDate ORDER BY EffectiveDate DESC)"
				GetSQL_GetProductGroupPriceLevel &= " 		AND ([PriceLevelID] = @PriceLevelID_ListPrice OR [PriceLevelID] = @PriceLevelID)"
				GetSQL_GetProductGroupPriceLevel &= " 		AND ProductGroupID  = @ProductGroupID "
				GetSQL_GetProductGroupPriceLevel &= " 		AND UOMID = @UOMID "
				GetSQL_GetProductGroupPriceLevel &= " 	GROUP BY "
				GetSQL_GetProductGroupPriceLevel &= " 		 ProductGroupID "
				GetSQL_GetProductGroupPriceLevel &= " 		,UOMID "
				GetSQL_GetProductGroupPriceLevel &= " 		,EffectiveDate"
				GetSQL_GetProductGroupPriceLevel &= " 		,PriceLevelID "
				GetSQL_GetProductGroupPriceLevel &= " ) AS [ProductPriceLevel]"
				GetSQL_GetProductGroupPriceLevel &= " GROUP BY "
				GetSQL_GetProductGroupPriceLevel &= " 	 ProductGroupID "
				GetSQL_GetProductGroupPriceLevel &= " 	,UOMID "
			End With
		Catch exp As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Prefers the product-specific row and falls back to the group row. The group batch runs first
	''' and the product batch second; if the product batch returns no row, the group result is read
	''' instead. The group result is also consulted for a discount whenever the chosen row has none
	''' or has a zero discount.
	''' </summary>
	Private Function GetProductPriceLevel( _
	   ByRef typProductPriceDetail As ProductPriceDetail) As ProductPriceResult
		' The result is returned as created, with no price filled in, when both queries return
		' nothing or an error is reported.
		GetProductPriceLevel = New ProductPriceResult
		Try
			Dim strSQl As String = ""
			Dim dtsPriceLevel As DataSet
			Dim strMessageProduct As String = ""
			Dim decDiscountPrice As Decimal = 0
			' Lazy creation of the Shared settings object. It uses this instance's connection only
			' if no earlier call has created it already.
			If _typDefaultValueVar Is Nothing Then
				_typDefaultValueVar = New clsDefaultValueVar(_typConnection, "PRICE_LEVEL")
			End If
			Dim blnDefualtToListPrice As Boolean

			With GetProductPriceLevel
				.ListPrice = 0
				.DiscountPerc = 0
			End With

			' True only when the DEF_TO_LIST_PRICE default equals the ID of the Yes parameter.
			blnDefualtToListPrice = CBool(_typDefaultValueVar.GetValue_DefaultValue("DEF_TO_LIST_PRICE") = clsYesNoVar.GetValue(_typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID))

			strSQl = Me.GetSQL_GetProductGroupPriceLevel(typProductPriceDetail)

			Dim dtsListPriceLevel As DataSet
			dtsListPriceLevel = Me._typConnection.dbcConnector.GetDataSet(strSQl)

			' An error from the group query is reported but does not stop the lookup; the product
			' query still runs.
			If _typConnection.dbcConnector.DatasetIsEmpty(dtsListPriceLevel) = TrueFalseErrorType.Error Then
				_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Me._typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
			End If

			strSQl = Me.GetSQL_GetProductPriceLevel(typProductPriceDetail)

			dtsPriceLevel = Me._typConnection.dbcConnector.GetDataSet(strSQl)

			' An empty product result (True) falls back to the group result. From here on,
			' dtsPriceLevel and dtsListPriceLevel may be the same dataset, and the group checks
			' below then re-read the same row.
			If _typConnection.dbcConnector.DatasetIsEmpty(dtsPriceLevel) = TrueFalseErrorType.True Then
				dtsPriceLevel = dtsListPriceLevel
			End If

			Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsPriceLevel)
				Case TrueFalseErrorType.Error
					_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Me._typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False

					Dim dtbPriceLevel As DataTable
					dtbPriceLevel = dtsPriceLevel.Tables(0)

					' The Found flags decide here rather than the prices, so a stored price of 0
					' still counts as found.
					If Val(dtbPriceLevel.Rows(0).Item("ListPriceFound").ToString) = 1 Then
						GetProductPriceLevel.ListPrice = gcmlFunction.GetValue(dtbPriceLevel.Rows(0).Item("ListPrice").ToString, 6)
						strMessageProduct &= dtbPriceLevel.Rows(0).Item("ListPriceDesc").ToString
						strMessageProduct &= " " & _typConnection.chlHandler.MultiLingualObject.FormatNumber(Val(dtbPriceLevel.Rows(0).Item("ListPrice").ToString), "Currency")
					End If

					If Val(dtbPriceLevel.Rows(0).Item("DiscountPriceFound").ToString) = 1 Then
						decDiscountPrice = gcmlFunction.GetValue(dtbPriceLevel.Rows(0).Item("DiscountPrice").ToString, 6)
						' A product discount priced at 0 counts as not set, and a group discount
						' replaces it when one exists. Example: a product discount of 0 and a
						' group discount of 8 give decDiscountPrice 8.
						If decDiscountPrice = 0 And _typConnection.dbcConnector.DatasetIsEmpty(dtsListPriceLevel) = TrueFalseErrorType.False Then
							If Val(dtsListPriceLevel.Tables(0).Rows(0).Item("DiscountPriceFound").ToString) = 1 Then
								decDiscountPrice = gcmlFunction.GetValue(dtsListPriceLevel.Tables(0).Rows(0).Item("DiscountPrice").ToString, 6)
							End If
						End If

						' If the discount is still 0 and DEF_TO_LIST_PRICE is on, the unit price
						' becomes the list price and the message gets no discount part. With the
						' flag off, a 0 discount is used as the unit price and shown. Example:
						' ListPrice 10, discount 0 and the flag on give UnitPrice 10.
						If decDiscountPrice = 0 And blnDefualtToListPrice = True Then
							GetProductPriceLevel.UnitPrice = Val(dtbPriceLevel.Rows(0).Item("ListPrice").ToString)
						Else
							GetProductPriceLevel.UnitPrice = decDiscountPrice
							strMessageProduct &= " - " & dtbPriceLevel.Rows(0).Item("DiscountPriceDesc").ToString
							strMessageProduct &= " " & _typConnection.chlHandler.MultiLingualObject.FormatNumber( _
										   decDiscountPrice, "Currency")
						End If
					Else
						' When the chosen source has no discount-level row, a positive group
						' discount becomes the unit price and is named in the message.
						If _typConnection.dbcConnector.DatasetIsEmpty(dtsListPriceLevel) = TrueFalseErrorType.False Then
							If Val(dtsListPriceLevel.Tables(0).Rows(0).Item("DiscountPriceFound").ToString) = 1 Then
								decDiscountPrice = gcmlFunction.GetValue(dtsListPriceLevel.Tables(0).Rows(0).Item("DiscountPrice").ToString, 6)
								If decDiscountPrice > 0 Then
									GetProductPriceLevel.UnitPrice = decDiscountPrice
									strMessageProduct &= " - " & dtsListPriceLevel.Tables(0).Rows(0).Item("DiscountPriceDesc").ToString
									strMessageProduct &= " " & _typConnection.chlHandler.MultiLingualObject.FormatNumber( _
											   decDiscountPrice, "Currency")
								End If
							End If
						End If

						' Neither source gave a non-zero discount, so the unit price is the list
						' price, or 0 if no list row was found either. Example: a list price of 10
						' and no discount anywhere give UnitPrice 10 and a message naming only the
						' list level.
						If decDiscountPrice = 0 Then
							GetProductPriceLevel.UnitPrice = gcmlFunction.GetValue(dtbPriceLevel.Rows(0).Item("ListPrice").ToString, 6)
						End If
					End If

					' The message reads: list level and price, then ' - ' with the discount level
					' and price when a discount was used, then the multilingual
					' frmProductPricing_1 text filled with the short pricing date.
					strMessageProduct &= _
					   _typConnection.chlHandler.GetMLMessage("frmProductPricing_1", _
					   New String() { _
					   _typConnection.mlpProcessor.FormatDate(typProductPriceDetail.PricingDate.Date, "DATE_Short")})
					GetProductPriceLevel.Message = strMessageProduct

					' EffectiveDate is the later date of the level rows used, and is left unset
					' when the column is NULL.
					If Not IsDBNull(dtbPriceLevel.Rows(0).Item("EffectiveDate")) Then
						GetProductPriceLevel.EffectiveDate = CDate(dtbPriceLevel.Rows(0).Item("EffectiveDate"))
					End If

					' Set for any returned row, even when only one of the two levels was found.
					GetProductPriceLevel.PriceFound = True
			End Select
		Catch exp As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
		End Try
	End Function


	''' <summary>
	''' Public entry for a customer price. It reads the price for the main UOM first. Only when no
	''' row was found and the alternate sales UOM preference is on does it retry with the product's
	''' alternate sales UOM, then convert the unit price back to the original UOM.
	''' </summary>
	Public Function GetPrice( _
	 ByRef typProductPriceDetail As ProductPriceDetail) As ProductPriceResult
		GetPrice = New ProductPriceResult
		Try
			' Get the Price for the product
			If _ynUseAltSalesUOM = YesNoType.NotSet Then
				' The preference is read only on the first call in the process and cached in the
				' Shared field, so later changes to it are not seen while the process runs.
				If clsClientPreferences.GetClientPrefDefaultID("USE_ALT_SALES_UOM", _typConnection) _
				 = clsYesNoVar.Yes(_typConnection) Then
					_ynUseAltSalesUOM = YesNoType.Yes
				Else
					_ynUseAltSalesUOM = YesNoType.No
				End If
			End If

			'Retrieve Unit Price & list price for the Main UOM of the sales item
			GetPrice = GetProductPriceLevel(typProductPriceDetail)

			' The retry runs only when the main UOM returned no row and the cached preference is
			' Yes.
			If Not GetPrice.PriceFound And _ynUseAltSalesUOM = YesNoType.Yes Then
				' Do we have an alternative Sales UOM
				Dim lngTmpUOMID As Long = typProductPriceDetail.UOMID
				' A value of 0 or less means there is no alternate UOM, and the first, not-found
				' result is returned.
				Dim lngAltUOM As Long = clsProdAltUOM.GetAltSalesParamUOMID(typProductPriceDetail.ProductID, _
				 typProductPriceDetail.UOMID, _typConnection)
				If lngAltUOM > 0 Then
					' The UOM is swapped into the ByRef detail because GetProductPriceLevel reads
					' it from there. It is put back straight after, so the caller's detail keeps
					' its own UOM.
					typProductPriceDetail.UOMID = lngAltUOM
					GetPrice = GetProductPriceLevel(typProductPriceDetail)
					typProductPriceDetail.UOMID = lngTmpUOMID
					If GetPrice.PriceFound Then
						' Only UnitPrice is passed to GetUnitOfMeasureQty, along with the original
						' and alternate UOM IDs. ListPrice, Message and EffectiveDate keep the
						' alternate UOM's values.
						GetPrice.UnitPrice = clsUnitOfMeasure.GetUnitOfMeasureQty(lngTmpUOMID, lngAltUOM, _
						 typProductPriceDetail.ProductID, GetPrice.UnitPrice, _typConnection)
					End If
				End If
			End If

		Catch exp As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
		End Try

	End Function

	''' <summary>
	''' Builds a list-level-only variant of the product batch: no customer lookup, one price column
	''' and one Found flag. It also groups by EffectiveDate, which still yields at most one row
	''' because the subquery keeps a single row per level.
	''' </summary>
	Private Function GetSQL_GetProductPriceLevel_ListPrice( _
 ByRef typProductPriceDetail As ProductPriceDetail) As String
		GetSQL_GetProductPriceLevel_ListPrice = ""
		Try
			Dim strPricingDate As String = ""									'Holds  the pricing date of the sales details
			With typProductPriceDetail
				strPricingDate = _typConnection.dbcConnector.Date2SQL(.PricingDate)

				GetSQL_GetProductPriceLevel_ListPrice &= " DECLARE @PriceLevelID_ListPrice AS BIGINT "
				GetSQL_GetProductPriceLevel_ListPrice &= vbNewLine

				GetSQL_GetProductPriceLevel_ListPrice &= " SET @PriceLevelID_ListPrice = ("
				GetSQL_GetProductPriceLevel_ListPrice &= " SELECT "
				GetSQL_GetProductPriceLevel_ListPrice &= "   TOP 1 [ID] "
				GetSQL_GetProductPriceLevel_ListPrice &= " FROM "
				GetSQL_GetProductPriceLevel_ListPrice &= "   PriceLevel "
				GetSQL_GetProductPriceLevel_ListPrice &= " WHERE "
				GetSQL_GetProductPriceLevel_ListPrice &= "   DiscountLevel = 0 "
				GetSQL_GetProductPriceLevel_ListPrice &= " ) "
				GetSQL_GetProductPriceLevel_ListPrice &= vbNewLine

				GetSQL_GetProductPriceLevel_ListPrice &= " DECLARE @EffectiveDate 		AS DATETIME "
				GetSQL_GetProductPriceLevel_ListPrice &= " DECLARE @ProductID 	   		AS BIGINT"
				GetSQL_GetProductPriceLevel_ListPrice &= " DECLARE @UOMID 	   			AS BIGINT"
				GetSQL_GetProductPriceLevel_ListPrice &= " DECLARE @ListPriceDesc		AS VARCHAR(200)"

				GetSQL_GetProductPriceLevel_ListPrice &= " SET @EffectiveDate 			= " & strPricingDate
				GetSQL_GetProductPriceLevel_ListPrice &= " SET @ProductID 			    = " & .ProductID
				GetSQL_GetProductPriceLevel_ListPrice &= " SET @UOMID 			        = " & .UOMID
				GetSQL_GetProductPriceLevel_ListPrice &= " SET @ListPriceDesc			= (SELECT [Description] FROM PriceLevel WHERE [ID] = @PriceLevelID_ListPrice)"

				GetSQL_GetProductPriceLevel_ListPrice &= " SELECT "
				GetSQL_GetProductPriceLevel_ListPrice &= " 	  ProductID "
				GetSQL_GetProductPriceLevel_ListPrice &= " 	, UOMID "
				GetSQL_GetProductPriceLevel_ListPrice &= " 	, EffectiveDate "
				GetSQL_GetProductPriceLevel_ListPrice &= " 	, SUM(ListPrice) AS [ListPrice] "
				GetSQL_GetProductPriceLevel_ListPrice &= " 	, CASE WHEN SUM(ListPriceFound) > 0 THEN 1 ELSE 0 END AS [ListPriceFound] "
				GetSQL_GetProductPriceLevel_ListPrice &= " 	, @ListPriceDesc AS [ListPriceDesc] "
				GetSQL_GetProductPriceLevel_ListPrice &= " FROM "
				GetSQL_GetProductPriceLevel_ListPrice &= " ( "
				GetSQL_GetProductPriceLevel_ListPrice &= " 	SELECT "
				GetSQL_GetProductPriceLevel_ListPrice &= " 		 ProductID "
				GetSQL_GetProductPriceLevel_ListPrice &= " 		,UOMID "
				GetSQL_GetProductPriceLevel_ListPrice &= " 		,EffectiveDate "
				GetSQL_GetProductPriceLevel_ListPrice &= " 		, CASE WHEN PriceLevelID = @PriceLevelID_ListPrice THEN SUM(Price) ELSE 0 END  AS [ListPrice]"
				GetSQL_GetProductPriceLevel_ListPrice &= " 		, CASE WHEN PriceLevelID = @PriceLevelID_ListPrice THEN 1 ELSE 0 END  AS [ListPriceFound]"
				GetSQL_GetProductPriceLevel_ListPrice &= " 	FROM "
				GetSQL_GetProductPriceLevel_ListPrice &= " 		[ProductPriceLevel] PPL"
				GetSQL_GetProductPriceLevel_ListPrice &= " 	WHERE "
				GetSQL_GetProductPriceLevel_ListPrice &= " 		[EffectiveDate] <= @EffectiveDate"
				GetSQL_GetProductPriceLevel_ListPrice &= " 		AND [ID] = (SELECT TOP 1 [ID] FROM [ProductPriceLevel] PPL_IN WHERE PPL_IN.ProductID = PPL.ProductID AND PPL_IN.UOMID = PPL.UOMID AND PPL_IN.PriceLevelID = PPL.PriceLevelID AND [EffectiveDate] <= @EffectiveDate ORDER BY EffectiveDate DESC)"
				' Only the list level is accepted, so the result does not depend on the customer.
				GetSQL_GetProductPriceLevel_ListPrice &= " 		AND [PriceLevelID] = @PriceLevelID_ListPrice "
				GetSQL_GetProductPriceLevel_ListPrice &= " 		AND ProductID  = @ProductID "
				GetSQL_GetProductPriceLevel_ListPrice &= " 		AND UOMID = @UOMID "
				GetSQL_GetProductPriceLevel_ListPrice &= " 	GROUP BY "
				GetSQL_GetProductPriceLevel_ListPrice &= " 		 ProductID "
				GetSQL_GetProductPriceLevel_ListPrice &= " 		,UOMID "
				GetSQL_GetProductPriceLevel_ListPrice &= " 		,EffectiveDate"
				GetSQL_GetProductPriceLevel_ListPrice &= " 		,PriceLevelID "
				GetSQL_GetProductPriceLevel_ListPrice &= " ) AS [ProductPriceLevel]"
				GetSQL_GetProductPriceLevel_ListPrice &= " GROUP BY "
				GetSQL_GetProductPriceLevel_ListPrice &= " 	 ProductID "
				GetSQL_GetProductPriceLevel_ListPrice &= " 	,UOMID "
				GetSQL_GetProductPriceLevel_ListPrice &= " 	,EffectiveDate"
			End With
		Catch exp As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Reads the list price for the detail's product and UOM only, with no group fallback and no
	''' alternate UOM. UnitPrice and the Shared _decListPrice both receive that list price.
	''' </summary>
	Private Function GetProductPriceLevel_ListPrice( _
	   ByRef typProductPriceDetail As ProductPriceDetail) As ProductPriceResult
		GetProductPriceLevel_ListPrice = New ProductPriceResult
		Try
			Dim strSQl As String = ""
			Dim dtsPriceLevel As DataSet
			Dim strMessageProduct As String = ""

			' Cleared first, so an empty or failed lookup leaves 0 rather than the previous call's
			' price.
			_decListPrice = 0

			If _typDefaultValueVar Is Nothing Then
				_typDefaultValueVar = New clsDefaultValueVar(_typConnection, "PRICE_LEVEL")
			End If

			strSQl = Me.GetSQL_GetProductPriceLevel_ListPrice(typProductPriceDetail)


			dtsPriceLevel = _
			   _typConnection.dbcConnector.GetDataSet(strSQl)


			Select Case _typConnection.dbcConnector.DatasetIsEmpty(dtsPriceLevel)
				Case TrueFalseErrorType.Error
					_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
				Case TrueFalseErrorType.False

					Dim dtbPriceLevel As DataTable
					dtbPriceLevel = dtsPriceLevel.Tables(0)

					' Every returned row comes from the list level, so this flag is 1 whenever a
					' row exists.
					If Val(dtbPriceLevel.Rows(0).Item("ListPriceFound").ToString) = 1 Then
						' Converted with Val and then CDec, unlike GetProductPriceLevel, which
						' converts prices through gcmlFunction.GetValue.
						_decListPrice = CDec(Val(dtbPriceLevel.Rows(0).Item("ListPrice").ToString))
						GetProductPriceLevel_ListPrice.UnitPrice = CDec(Val(dtbPriceLevel.Rows(0).Item("ListPrice").ToString))
						strMessageProduct &= dtbPriceLevel.Rows(0).Item("ListPriceDesc").ToString
						strMessageProduct &= " " & _typConnection.chlHandler.MultiLingualObject.FormatNumber(Val(dtbPriceLevel.Rows(0).Item("ListPrice").ToString), "Currency")
					End If

					GetProductPriceLevel_ListPrice.Message = strMessageProduct

					If Not IsDBNull(dtbPriceLevel.Rows(0).Item("EffectiveDate")) Then
						GetProductPriceLevel_ListPrice.EffectiveDate = CDate(dtbPriceLevel.Rows(0).Item("EffectiveDate"))
					End If

					' PriceFound stays unset on an empty result or an error, which lets the caller
					' tell 'no list price' apart from a price of 0.
					GetProductPriceLevel_ListPrice.PriceFound = True

			End Select
		Catch exp As Exception
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
		End Try
	End Function

	''' <summary>
	''' Public list-price entry. It returns the list-level price only, without the customer
	''' discount, the group fallback or the alternate UOM retry.
	''' </summary>
	Public Function GetListPrice( _
	 ByRef typProductPriceDetail As ProductPriceDetail) As ProductPriceResult
		GetListPrice = New ProductPriceResult
		Try

			'Retrieve Unit Price & list price for the Main UOM of the sales item
			GetListPrice = GetProductPriceLevel_ListPrice(typProductPriceDetail)

		Catch exp As Exception
			' As in every method here, exceptions are reported through the connection's handler
			' rather than rethrown, and the caller gets the result as it stood.
			_typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, MsgBoxStyle.Critical)
		End Try

	End Function


End Class
End Namespace
