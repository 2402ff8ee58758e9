' Builds the price-level grid's query from the filter controls, loads the result into the grid,
' and writes edited prices back inside one database transaction. GetSQL_ProductPricing emits one
' raw column and one tax-inclusive column per entry of _typPriceLevel. LoadDataToGrid runs that
' SQL and binds the DataView. SaveProductPriceLevels walks the same DataView and treats every
' numerically named column as a price level to store. In style mode, style rows carry the negated
' style ID as ProductID, and the save path negates it back. A timer bounces a pointer picture
' beside the list button until data is loaded.
Imports DBStructure.ReportColumnVar
Imports DBStructure.WMS_CommonFunction

Namespace Pricing
Partial Public Class frmProductPriceLevels
    Inherits ICS_DX_Controls.ICS_DX_Form

#Region " Instance variables"

#End Region

#Region " SQL Statments methods "
    ''' <summary>
    ''' If the form is not initialised, this returns an empty string. With bIsLoading the query
    ''' keeps its full column set but is filtered on PAU.ID = -1. In style mode, a grouping outer
    ''' query wraps the per-product inner query.
    ''' </summary>
    Private Function GetSQL_ProductPricing(bIsLoading As Boolean) As String
        Dim strSQL As New System.Text.StringBuilder
        Dim I As Integer
        Dim bUseGSTInclusive As Boolean = True

        Try
            ' The flag is only ever raised here, never cleared, so once True it stays True for
            ' later calls of this method.
            If _typDefaultValueVar.GetValue_DefaultValue("PRICE_SALES_AND_ALTSALES_UOM_ONLY") = DBStructure.clsYesNoVar.GetValue(_typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                _bPriceSalesAndAltSalesUOMsOnly = True
            End If

            ' Exit Try jumps to the Return with an empty builder, but the UOM-flag check above has
            ' already run.
            If Not _bInitialised Then Exit Try

            ' The outer query collapses every product of one style into a single row per UOM and
            ' effective date, taking MAX of costs and prices. For example, two products of style 7
            ' in UOM 3, priced 10 and 12, become one row with ProductID -7 and price 12.
            If chkPriceByProductStyle.Checked Then
                strSQL.AppendLine("SELECT ")
                strSQL.AppendLine("   ProductID ")
                strSQL.AppendLine(" , UOMID ")
                strSQL.AppendLine(" , ProductCode ")
                strSQL.AppendLine(" , ProductDesc ")
                strSQL.AppendLine(" , ProductGroup ")
                strSQL.AppendLine(" , IsProductStyle ")
                strSQL.AppendLine(" , ProductStyleID ")
                strSQL.AppendLine(" , UOM ")
                strSQL.AppendLine(" , EffectiveDate ")

                strSQL.AppendLine(" , MAX(ProductCost) AS ProductCost ")
                strSQL.AppendLine(" , MAX([LastCost]) AS LastCost ")

                For Each PriceLevel In _typPriceLevel

                    ' The column named by the bare level ID is numeric, and SaveProductPriceLevels
                    ' relies on that. The _GSTInc column is not numeric, so it is never saved.
                    strSQL.AppendLine(" , MAX([" & PriceLevel.ID & "]) AS [" & PriceLevel.ID & "] ")
                    strSQL.AppendLine(" , MAX([" & PriceLevel.ID & "_GSTInc]) AS [" & PriceLevel.ID & "_GSTInc] ")
                Next
                strSQL.AppendLine("FROM (")
            End If
            strSQL.AppendLine(" SELECT ")
            If chkPriceByProductStyle.Checked Then

                ' Negating the style ID keeps style rows from colliding with product IDs in the
                ' same ProductID column; style 7 becomes -7. SaveProductPriceLevels multiplies by
                ' -1 again.
                strSQL.AppendLine("  CASE WHEN P.ProductstyleID > 0 THEN P.ProductStyleID * -1 ELSE P.ID END AS [ProductID] ")
                strSQL.AppendLine(", CASE WHEN P.ProductstyleID > 0 THEN ProductStyle.Code ELSE P.Code END As [ProductCode]  ")
                strSQL.AppendLine(",CASE WHEN P.ProductstyleID > 0 THEN ProductStyle.Description ELSE P.LongDescription END As [ProductDesc] ")
                ' SaveProductPriceLevels reads this flag to choose the style save statement over
                ' the product one.
                strSQL.AppendLine(",CASE WHEN P.ProductStyleID > 0 THEN 1 ELSE 0 END AS IsProductStyle ")
                strSQL.AppendLine(", P.ProductStyleID ")

            Else

                strSQL.AppendLine("   P.ID As [ProductID] ")
                strSQL.AppendLine("  ,P.Code As [ProductCode] ")
                strSQL.AppendLine("  ,P.LongDescription As [ProductDesc] ")
                ' These constant zeros keep the same columns as style mode, so the grid layout and
                ' the save loop work unchanged.
                strSQL.AppendLine("  ,0 AS IsProductStyle ")
                strSQL.AppendLine("  ,0 AS ProductStyleID ")

            End If
            strSQL.AppendLine("  ,PAU.UOMID As [UOMID]  ")
            ' When a translation for the current language is joined, its code is used; otherwise
            ' the base parameter code is used.
            strSQL.AppendLine("  ,CASE WHEN PG_ML.ID IS NULL THEN PG.Code ELSE PG_ML.Code END As [ProductGroup]  ")
            strSQL.AppendLine("  ,CASE WHEN U_ML.ID IS NULL THEN U.Code ELSE U_ML.Code END As [UOM] ")
            strSQL.AppendLine("  ,PPL.EffectiveDate AS [EffectiveDate] ")
            If bUseGSTInclusive Then
                ' The cost is converted into this row's UOM. A null or zero cost skips the
                ' conversion and yields 0.
                strSQL.AppendLine("  ,CASE WHEN ISNULL(PCost.CostPrice, 0) <> 0 THEN  [dbo].[ConvertToProductUOM] ( P.ID, PAU.UOMID, PCost.CostPrice) ELSE 0 END As [ProductCost] ")
            Else
                strSQL.AppendLine("  ,ISNULL(PCost.CostPrice, 0) As [ProductCost] ")
            End If

            ' When the cost display method is last purchase cost, LastCost is chosen from the
            ' make/buy flags. Otherwise it is the last landed cost.
            If _lLastPurchaseCostID = Val(DBStructure.clsCostDisplayMethodVar.GetValue(DBStructure.EnumCostDiplayMethod.COST_DISPLAY_LASTPURCHASECOST, _typConnection, ManageParameters.ReturnTypes.ID)) Then
                If bUseGSTInclusive Then
                    ' This opens a ConvertToProductUOM call whose third argument is the CASE
                    ' below. The closing "END ))" must stay paired with this opening.
                    strSQL.AppendLine(" , ( dbo.ConvertToProductUOM( P.ID , PAU.UOMID ")
                End If
                ' For items that are both made and bought, the most recent event wins. For
                ' example, if production was on the 10th and purchase on the 5th, LastCost is
                ' labour + overhead + material + external processing.
                strSQL.AppendLine(",  CASE WHEN [P].MakeItem = " & 1 & " AND [P].BuyItem = " & 1 & " THEN ")
                strSQL.AppendLine("       CASE WHEN P.LastProductionDate > P.LastPurchaseDate THEN ")
                strSQL.AppendLine("           P.LastLabourCost + P.LastOverheadCost + P.LastMaterialCost + P.LastExternalProcCost ")
                strSQL.AppendLine("       ELSE ")
                strSQL.AppendLine("           ISNULL(P.LastPurchaseCost, 0) ")
                strSQL.AppendLine("       END ")
                strSQL.AppendLine("   WHEN [P].MakeItem = " & 1 & " THEN ")
                strSQL.AppendLine("      P.LastLabourCost + P.LastOverheadCost + P.LastMaterialCost + P.LastExternalProcCost ")
                strSQL.AppendLine("   WHEN [P].BuyItem = " & 1 & " THEN ")
                strSQL.AppendLine("      ISNULL(P.LastPurchaseCost, 0)")
                strSQL.AppendLine("   ELSE ")
                strSQL.AppendLine("      ISNULL(P.LastPurchaseCost, 0) ")
                If Not bUseGSTInclusive Then
                    strSQL.AppendLine("  END AS  [LastCost]  ")
                End If

                If bUseGSTInclusive Then
                    strSQL.AppendLine("   END )) AS [LastCost] ")
                End If
            Else
                If Not bUseGSTInclusive Then
                    strSQL.AppendLine(" , ISNULL(P.LastLandedCost,0) As [LastCost] ")
                End If
                If bUseGSTInclusive Then
                    ' A zero or null landed cost gives 0 without calling the conversion function.
                    strSQL.AppendLine(" , CASE WHEN ISNULL(P.LastLandedCost,0) = 0 THEN 0 ELSE (dbo.ConvertToProductUOM(P.ID, PAU.UOMID, P.LastLandedCost)) END As [LastCost] ")
                End If
            End If

            For I = 0 To _typPriceLevel.Length - 1
                ' Products with no price row in PPL show 0 for every level instead of NULL.
                strSQL.AppendLine("  , CASE WHEN PPL.ProductID IS NULL THEN 0.000000 ELSE PPL.[" & _typPriceLevel(I).ID & "] END AS [" & _typPriceLevel(I).ID & "] ")
                ' The multiplier is 1 plus the default tax rate / 100, formatted with the
                ' invariant culture so the SQL always gets a '.' decimal point. For example, at a
                ' rate of 10, a price of 20 becomes 20 * 1.1 = 22. The rate is fetched again for
                ' each level.
                strSQL.AppendLine("  , CASE WHEN PPL.ProductID IS NULL THEN 0.000000 ELSE PPL.[" & _typPriceLevel(I).ID & "] * " & (1 + (DBStructure.clsTax.GetDefaultTaxRate(_typConnection) / 100)).ToString(System.Globalization.CultureInfo.InvariantCulture) & " END AS [" & _typPriceLevel(I).ID & "_GSTInc] ")

            Next

            ' Rows are driven by alternate UOMs, so each active, saleable UOM of a product gets
            ' its own row.
            strSQL.AppendLine(" FROM  [ProdAltUOM] AS [PAU] ")
            strSQL.AppendLine("   LEFT JOIN [Product] AS [P] ON [P].ID = [PAU].ProductID ")
            strSQL.AppendLine("   LEFT JOIN ProductStyle ON ProductStyle.ID = P.ProductStyleID")
            strSQL.AppendLine("   LEFT JOIN [ProductCost] AS [PCost] ON ")
            strSQL.AppendLine("   ( ")
            strSQL.AppendLine("          P.ID = PCost.ProductID ")
            ' TOP 1 ordered by EffectiveDate DESC picks the latest cost on or before the chosen
            ' date. That keeps PCost to at most one row per product, so the join cannot duplicate
            ' lines.
            strSQL.AppendLine("          AND PCost.[ID] = (SELECT TOP 1 [ID] FROM [ProductCost] PCost_IN WHERE PCost_IN.ProductID = P.ID AND [EffectiveDate] <= " & _typConnection.dbcConnector.Date2SQL(Mod_Common.gcmlFunction.GetCalendarDate(dtpEffectiveDate)) & " ORDER BY EffectiveDate DESC) ")
            strSQL.AppendLine("   ) ")
            strSQL.AppendLine("   LEFT JOIN [Param] AS [U] ON [PAU].UOMID = U.ID ")
            strSQL.AppendLine("   LEFT JOIN [Param_ML] AS [U_ML] ON (U.ID = U_ML.ID AND U_ML.LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID & ") ")
            strSQL.AppendLine("   LEFT JOIN [Param] AS [PG] ON P.ProductGroupID = PG.ID ")
            strSQL.AppendLine("   LEFT JOIN [Param_ML] AS [PG_ML] ON (PG.ID = PG_ML.ID AND PG_ML.LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID & ")")

            ' An INNER JOIN is used here, so products outside the chosen report group drop out. An
            ' ID of 0 or less means no group is selected.
            If txtReportGroup.ID > 0 Then
                strSQL.AppendLine("   INNER JOIN [ProdReportGroup] AS [PRG] ON ")
                strSQL.AppendLine("   ( ")
                strSQL.AppendLine("         PAU.ProductID = PRG.ProductID ")
                strSQL.AppendLine("         AND PRG.GroupID = " & txtReportGroup.ID)
                strSQL.AppendLine("   ) ")
            End If
            strSQL.AppendLine("   LEFT JOIN ")
            strSQL.AppendLine("   ( ")
            ' The derived table supplies each level's price for the effective date. Matching on
            ' both product and UOM keeps prices per UOM.
            strSQL.AppendLine(clsProductPriceLevel.GetSQL_ProductPriceLevels(_typPriceLevel, Mod_Common.gcmlFunction.GetCalendarDate(dtpEffectiveDate), _typConnection))
            strSQL.AppendLine("   ) AS [PPL] ON (PAU.ProductID = PPL.ProductID AND PAU.UOMID = PPL.UOMID) ")
            strSQL.AppendLine(" WHERE PAU.Active = " & 1)
            ' Because the filter tests P.PrincipalID, rows whose LEFT JOIN to Product found
            ' nothing are dropped here.
            strSQL.AppendLine("   AND P.PrincipalID = " & GetIMS_PrincipalID(_eSystemType, _typConnection))
            strSQL.AppendLine("   AND P.NonSaleableItem = " & 0)
            strSQL.AppendLine("   AND PAU.Saleable = " & 1)

            ' Each picker narrows the list only when its ID is above 0.
            If txtProductGroup.ID > 0 Then strSQL.AppendLine("   AND P.ProductGroupID = " & txtProductGroup.ID)
            If txtProduct.ID > 0 Then strSQL.AppendLine("   AND P.ID = " & txtProduct.ID)
            If txtProductStyle.ID > 0 Then strSQL.AppendLine(" AND P.ProductStyleID = " & txtProductStyle.ID)
            If txtUOM.ID > 0 Then strSQL.AppendLine("   AND PAU.UOMID = " & txtUOM.ID)
            If bIsLoading Then
                strSQL.AppendLine("   AND PAU.ID = -1 ")
            End If

            If chkActive.Checked Then
                strSQL.AppendLine("   AND P.Active = " & 1)
            End If

            If _bPriceSalesAndAltSalesUOMsOnly Then
                ' This limits rows to the product's sales UOM or UOMs flagged as alternate sales
                ' UOMs.
                strSQL.AppendLine("  AND ( PAU.UOMID = P.Sales_UOMID OR PAU.IsAltSalesUOM = 1 )")
            End If

            If chkPriceByProductStyle.Checked Then
                strSQL.AppendLine(") as Lines")
                ' Every non-aggregated column of the outer SELECT must appear in this list, or the
                ' grouped query fails.
                strSQL.AppendLine("GROUP BY ProductID, UOMID, ProductCode, ProductDesc, ProductGroup, UOM, EffectiveDate, IsProductStyle, ProductStyleID")
                strSQL.AppendLine("ORDER BY ProductCode")
            Else
                strSQL.AppendLine(" ORDER BY P.[Code] ")
            End If

        Catch ex As Exception
            ' After an error, whatever SQL was built so far is still returned.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL.ToString
    End Function

#End Region

#Region "Other methods"

    ''' <summary>
    ''' _bIsLoading is held True while the grid is bound and the current cell is moved. It is then
    ''' restored to its previous value rather than cleared, so a caller that was already loading
    ''' keeps that state.
    ''' </summary>
    Private Sub LoadDataToGrid(Optional bIsLoading As Boolean = False)
        Dim strSQL As String = ""
        Dim dvData As DataView
        Dim bIsLoadingOrg As Boolean

        Try
            bIsLoadingOrg = _bIsLoading

            strSQL = GetSQL_ProductPricing(bIsLoading)

            dvData = _typConnection.dbcConnector.GetDataView(strSQL)
            ' _lMaxRows records how many rows the query returned.
            _lMaxRows = dvData.Count

            _bIsLoading = True
            grdPriceLevel.DataSource = dvData

            ' This resets the current cell to the first row and column of the new data.
            grdPriceLevel.CurrentCell = New System.Windows.Forms.DataGridCell(0, 0)
            _bIsLoading = bIsLoadingOrg

            ' Once data is listed, the pointer animation is stopped.
            HideFinger()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
    End Sub

    Private Sub ListData()

        Try
            ' Without initialisation nothing is loaded, and the progress form is left as it is.
            If Not _bInitialised Then Exit Sub


            LoadDataToGrid()

            frmProgress.Visible = False

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' After confirmation, one batch of statements is built per grid row, with one statement per
    ''' price-level column. All batches run inside one transaction, which is committed only if every
    ''' batch succeeds and rolled back otherwise.
    ''' </summary>
    Private Sub SaveProductPriceLevels()
        Dim strSQL As String = ""
        Dim lProductID As Long
        Dim lPriceLevel As Long
        Dim lUOMID As Long
        Dim strEffectiveDate As String = ""
        Dim decPrice As Decimal
        Dim bOK As Boolean = True

        Try
            If Not ValidateForm() Then Exit Try
            ' Any answer other than Yes cancels the save. The prompt shows the row count and the
            ' effective date.
            If _typConnection.chlHandler.MLMsg_Handler("frmProductPriceLevels_3", MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, {grdPriceLevel.Rows_Count, Mod_Common.gcmlFunction.GetCalendarDate(dtpEffectiveDate)}) <> MsgBoxResult.Yes Then Exit Try

            Me.Cursor = Cursors.WaitCursor

            strSQL = ""

            ' The date is converted to SQL form once and reused for every statement.
            strEffectiveDate = _typConnection.dbcConnector.Date2SQL(Mod_Common.gcmlFunction.GetCalendarDate(dtpEffectiveDate))
            With grdPriceLevel

                frmProgress.ProgressBarMaximum = .Rows_Count
                frmProgress.ProgressBarValue = 0
                frmProgress.Visible = True

                _typConnection.dbcConnector.BeginTransaction()


                For Each drvProduct As DataRowView In CType(grdPriceLevel.DataSource, DataView)
                    strSQL = ""
                    For Each dc As DataColumn In drvProduct.DataView.Table.Columns
                        ' Only numerically named columns are saved, which means the raw
                        ' price-level columns. ProductID, UOMID, the cost columns and the _GSTInc
                        ' columns are all skipped.
                        If IsNumeric(dc.ColumnName) Then
                            lProductID = Val(drvProduct.Item("ProductID"))
                            lPriceLevel = Val(dc.ColumnName)
                            lUOMID = Val(drvProduct.Item("UOMID").ToString)
                            decPrice = Val(drvProduct.Item(dc.ColumnName).ToString)

                            ' For style rows, the negated ProductID is turned back into the
                            ' positive style ID before the style save SQL is built.
                            If _bUseProductStyles AndAlso Val(drvProduct.Item("IsProductStyle").ToString) = 1 Then
                                strSQL = strSQL & clsProductPriceLevel.GetSQL_SaveProductStylePriceLevels(lProductID * -1, lUOMID, lPriceLevel, strEffectiveDate, decPrice, _typConnection) & vbNewLine
                            Else
                                strSQL = strSQL & clsProductPriceLevel.GetSQL_SaveProductPriceLevel(lProductID, lUOMID, lPriceLevel, strEffectiveDate, decPrice, _typConnection) & vbNewLine
                            End If

                        End If

                    Next

                    ' All of a row's level statements are sent in one call inside the open
                    ' transaction.
                    bOK = _typConnection.dbcConnector.ExecTransaction(strSQL)

                    ' On the first failing row the loop stops, so later rows are not sent, and the
                    ' rollback below discards the earlier ones.
                    If Not bOK Then Exit For

                    frmProgress.ProgressBarValue += 1
                    ' Lets the progress bar repaint during the long loop without processing other input.
                    frmProgress.Refresh()
                Next
            End With


            If bOK Then
                bOK = _typConnection.dbcConnector.CommitTransaction
            End If

            ' This rollback covers both a failed row and a failed commit. The connector's last
            ' error is then reported.
            If Not bOK Then
                _typConnection.dbcConnector.RollbackTransaction()
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            If bOK Then
                ' After a successful save, the grid is reloaded so it shows the stored prices.
                LoadDataToGrid()
                _typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
            End If

            ' The bar is filled to maximum whether the save succeeded or not.
            frmProgress.ProgressBarValue = frmProgress.ProgressBarMaximum


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Any exception during the save also rolls the transaction back.
            _typConnection.dbcConnector.RollbackTransaction()
        End Try

        ' The cursor is reset outside the Try, so it is restored on every path, including cancel
        ' and error.
        Me.Cursor = Cursors.Default
    End Sub

#End Region

#Region " Validate settings and Form component"

    ''' <summary>
    ''' This returns False only when the Try body throws.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        ValidateForm = False

        Try
            ValidateForm = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The pointer picture and its animation timer are always switched together.
    ''' </summary>
    Public Sub ShowFinger()

        Try
            picHandPointer.Visible = True
            tmrHandPointer.Enabled = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub HideFinger()

        Try
            tmrHandPointer.Enabled = False
            picHandPointer.Visible = False

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Each tick moves the pointer 2 pixels. The direction flips when the pointer leaves a band
    ''' from 2 to 14 pixels past the button's right edge. For example, with a button Left of 100 and
    ''' Width of 80, the band is 182 to 194: at X 181 the pointer moves right, and at X 195 it moves
    ''' left.
    ''' </summary>
    Private Sub tmrHandPointer_Tick(sender As Object, e As EventArgs) Handles tmrHandPointer.Tick
        Dim iPointerStartLimit As Integer
        Dim iPointerEndLimit As Integer


        Try
            iPointerStartLimit = btnListProducts.Left + btnListProducts.Width + 2
            iPointerEndLimit = btnListProducts.Left + btnListProducts.Width + 14

            If picHandPointer.Location.X < iPointerStartLimit Then
                _bMovement = True
            ElseIf picHandPointer.Location.X > iPointerEndLimit Then
                _bMovement = False
            End If

            If _bMovement = False Then
                picHandPointer.Left = picHandPointer.Left - 2
            Else
                picHandPointer.Left = picHandPointer.Left + 2
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
End Namespace
