' Works out promotion pricing for an order's lines. It finds active promotions in the database,
' tests each one against the lines, and produces result lines (negative discount or free-goods
' credits), line updates and line removals. CalcPromoPrice either finds the best promotion per
' line through GetProductPromotions, in three passes (product, product group, multi-product), or
' applies a given list of promotion IDs. FindCheapestSalesPromotions instead loads all candidate
' sales promotions once and keeps choosing the one with the largest discount until none applies.
' ProcessPromoPrice does the per-promotion matching and crediting. The _IsProcessed flag on each
' line is the shared state that stops two promotions from using the same line; trial runs reset
' it. ApportionDiscountToLines must follow GetTotalDiscount, because it reads the _TotalDiscount
' that GetTotalDiscount stores.
Imports ManageParameters
Imports CentralHandlerLibrary
Imports DBStructure
Imports DBConnector
Imports System.Xml.Serialization
Imports DBStructure.clsCommonFunctions
Imports DBStructure.clsParamVar
Imports DBStructure.clsClientPreferences
Imports Mod_Common.gcmlFunction

Namespace Pricing
''' <summary>
''' Every member is Shared, so the class keeps no per-call state of its own; all working state lives
''' on the header, line, promotion and result objects passed between the methods, and several
''' methods change those objects in place.
''' </summary>
Public Class clsGetPromoPrice

    Private Shared _lTaxInapplicable As Long

    ''' <summary>
    ''' Called to obtain the current promotion price based upon the passed qty and UOM
    ''' </summary>
    ''' <param name="typPriceDetails">The Line Details</param> 
    ''' <param name="chlHandler">Contains the database link and other functions.</param>
    ''' <param name="prmParameters">Contains the Parameter definitions from the Database.</param>
    ''' <returns></returns>
    Public Shared Function CalcPromoPrice(typPriceDetails As cls_GetPromoPriceHeader, chlHandler As Handler, prmParameters As clsManageParameters, Optional lstPromosToApply As List(Of Long) = Nothing, Optional bDoNotPopulateAvailPromos As Boolean = False) As cls_GetPromoPriceResult
        '!DO NOT DEBUG RESULTS (MESSES UP THE PRICING)
        CalcPromoPrice = New cls_GetPromoPriceResult

        ' Any exception below is reported through the handler and leaves PricedOK False; the
        ' earlier Exit Function paths return the result object as it stood when they were reached.
        Try

            Dim lstAffectedProducts As New List(Of cls_GetPromoPriceLine)

            ' Bundles the handler, database connector, multilingual object and parameters into one
            ' connection object, which every helper below receives in place of the separate
            ' arguments.
            Dim typConnVar As clsConnectionVars = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameters)

            'Check pricing fields
            If typPriceDetails.PromoProductID = 0 Then
                ' Without a promotion product no result line can be posted, because
                ' GetPromoResultLine stamps every result line with PromoProductID; a message is
                ' shown and pricing stops with PricedOK False.
                typConnVar.chlHandler.MLMsg_Handler("clsGetPromoPrice_1", MsgBoxStyle.Exclamation)
                CalcPromoPrice.PricedOK = False
                Exit Function
            End If

            ' The SQL built later treats CustomerGroupID = 0 as "promotion not tied to a group",
            ' so a header group of 0 would make the group tiers pick up general promotions; -1
            ' matches no real group, so IN(-1) finds nothing.
            If typPriceDetails.CustomerGroupID = 0 Then
                'In this scenario we are simulating that the customer belongs to a group which doesnt exist.
                typPriceDetails.CustomerGroupID = -1
            End If

            ' Same reasoning as for the main group: -1 keeps the alternative group from matching
            ' promotions that carry no group.
            If typPriceDetails.AltCustomerGroupID = 0 Then
                'In this scenario we are simulating that the customer belongs to a group which doesnt exist.
                typPriceDetails.AltCustomerGroupID = -1
            End If

            ' A delivery run of 0 is also moved to -1, so the DeliveryRunID test on the customer
            ' link table cannot match link rows that hold no delivery run.
            If typPriceDetails.DeliveryRunID = 0 Then
                'In this scenario we are simulating that the customer belongs to a group which doesnt exist.
                typPriceDetails.DeliveryRunID = -1
            End If

            ' The history is loaded only for sales orders and only when the header does not
            ' already hold it, so it is queried once per header. GetOrderPromoQty filters this
            ' view for promotion products that have a MinOrderDays.
            If typPriceDetails.SalesOrderHistory Is Nothing AndAlso typPriceDetails.IsSalesOrder Then
                typPriceDetails.SalesOrderHistory = GetSalesOrderHistory(typPriceDetails.CustomerID, typPriceDetails.CustomerGroupID, typPriceDetails.AltCustomerGroupID, typPriceDetails.PriceDate, 0, typConnVar)
            End If

            ' Default path: promotions are discovered from the database in three passes over the
            ' lines. Product promotions claim lines first, then product group promotions, then
            ' promotions with a product list. Lines marked _IsProcessed by an earlier pass or
            ' promotion are skipped.
            If bDoNotPopulateAvailPromos = False Then
                'First loop through all lines and find promotions which are ONLY for products.
                For Each pLine As cls_GetPromoPriceLine In typPriceDetails.Lines
                    If pLine._IsProcessed = False Then
                        ' False means a database error or exception has already cleared PricedOK;
                        ' pricing stops and the partly built result is returned.
                        If GetProductPromotions(typPriceDetails, pLine, True, CalcPromoPrice, lstPromosToApply, False, typConnVar) = False Then
                            Exit Function
                        End If
                    End If
                Next

                'now products/Group_Style
                For Each pLine As cls_GetPromoPriceLine In typPriceDetails.Lines
                    If pLine._IsProcessed = False Then
                        If GetProductPromotions(typPriceDetails, pLine, False, CalcPromoPrice, lstPromosToApply, False, typConnVar) = False Then
                            Exit Function
                        End If
                    End If
                Next

                'now products where multiple products have been entered on the promotion
                For Each pLine As cls_GetPromoPriceLine In typPriceDetails.Lines
                    If pLine._IsProcessed = False Then
                        ' The third pass runs the single multi-product query, which matches the
                        ' line against each promotion's product list rather than the promotion's
                        ' own product.
                        If GetProductPromotions(typPriceDetails, pLine, False, CalcPromoPrice, lstPromosToApply, True, typConnVar) = False Then
                            Exit Function
                        End If
                    End If
                Next

            Else
                ' Explicit path: only the given promotion IDs are applied, in list order, each
                ' against the lines not used by an earlier one. If the list is Nothing, the For
                ' Each throws and the catch reports the error.
                For Each iPromoID As Long In lstPromosToApply
                    ' Collects the lines ProcessPromoPrice uses for this promotion, so the
                    ' discount can be spread over exactly those lines.
                    Dim lstUsedLines As New List(Of cls_GetPromoPriceLine)
                    'Get the promotionprice record to process
                    Dim datThisPromo As cls_PromotionPrice = clsPromotionPrice.GetPromotionPrice(iPromoID, typConnVar)

                    ' Child product lists are loaded only when the flag is set, because
                    ' ProcessPromoPrice reads Products and AltProducts to match lines.
                    If datThisPromo.MultipleProductsFlag = YesNoType.Yes Then
                        datThisPromo.Products = clsPromotionPriceProduct.GetPromotionProducts(datThisPromo.ID, typConnVar)
                    End If

                    If datThisPromo.MultipleAltProductsFlag = YesNoType.Yes Then
                        datThisPromo.AltProducts = clsPromotionPriceAltProduct.GetPromotionAltProducts(datThisPromo.ID, typConnVar)
                    End If

                    ' Here ProcessPromoPrice writes its result lines straight into
                    ' CalcPromoPrice.NewLines rather than into a trial result, so a successful
                    ' promotion's credits become part of the final answer at once.
                    If ProcessPromoPrice(datThisPromo, typPriceDetails, CalcPromoPrice, lstUsedLines, typConnVar) = True Then
                        'Promotion was successful. Work out the discount value.
                        GetTotalDiscount(CalcPromoPrice, datThisPromo, typConnVar)
                        ' GetTotalDiscount was given the whole result object, so the total it
                        ' stored on the promotion covers every line in CalcPromoPrice.NewLines so
                        ' far, including lines from promotions applied earlier in this loop.
                        datThisPromo._IsValid = True
                        'Apportion the discount across the products 
                        ApportionDiscountToLines(datThisPromo, lstUsedLines, typConnVar)
                        ' Marking the used lines after the apportioning stops any later promotion
                        ' in the list from using them again.
                        For Each iLine As cls_GetPromoPriceLine In lstUsedLines
                            iLine._IsProcessed = True
                        Next
                        'Add the promotion to the list of avail promotions
                        CalcPromoPrice.AvailPromotions.Add(datThisPromo)
                    Else
                        'Promotional Price has not been applied to product
                        CalcPromoPrice.AvailPromotions.Add(datThisPromo)
                        ' A promotion that did not apply is still listed for the caller, with its
                        ' validity and totals cleared so no amount is shown for it.
                        datThisPromo._IsValid = False
                        datThisPromo._TotalDiscount = 0
                        datThisPromo._TotalTax = 0

                    End If
                    ' ProcessPromoPrice clears PricedOK only on an exception; the loop stops at
                    ' once instead of applying more promotions to a broken result.
                    If CalcPromoPrice.PricedOK = False Then Exit Function
                Next
            End If

            'Loop through the Lines and Remove any previous lines which no longer make the promotion.
            For Each iLine In typPriceDetails.Lines
                ' Lines from a previous order that already carry this promotion at the same unit
                ' price are offset against the new result lines, so only the difference remains
                ' new. Example: a result qty of 3 against a previous line qty of 2 leaves a new
                ' line of qty 1; equal quantities remove the result line.
                If iLine.PromotionPriceID > 0 And iLine.IsPrevOrder = True Then
                    For Each iResultLine As cls_GetPromoPriceResultLine In CalcPromoPrice.NewLines
                        If iResultLine.PromotionPriceID = iLine.PromotionPriceID AndAlso iResultLine.UnitPrice = iLine.UnitPrice Then
                            iResultLine.Qty -= iLine.Qty
                            iLine._IsProcessed = True
                            If iResultLine.Qty <> 0 Then
                                Exit For
                            Else
                                ' The removal from NewLines inside its own For Each is always
                                ' followed at once by Exit For, so the enumerator is never
                                ' advanced after the list changes.
                                CalcPromoPrice.NewLines.Remove(iResultLine)
                                Exit For
                            End If
                        End If
                    Next
                End If
            Next

            'Loop through all the lines and check the ones which have a promotion before.
            For Each iLine In typPriceDetails.Lines
                Dim bFound As Boolean = False
                ' Lines on the current document that already carry a promotion are checked against
                ' the new result lines. A match either cancels the result line or turns it into an
                ' update of the existing line's ID.
                If iLine.PromotionPriceID > 0 And iLine.IsPrevOrder = False Then
                    For Each iResultLine As cls_GetPromoPriceResultLine In CalcPromoPrice.NewLines
                        If iResultLine.PromotionPriceID = iLine.PromotionPriceID AndAlso iResultLine.UnitPrice = iLine.UnitPrice Then
                            iResultLine.Qty -= iLine.Qty
                            iLine._IsProcessed = True

                            ' Qty is now the new quantity minus the existing quantity. Example:
                            ' new 5 and existing 3 give 2, and the update qty becomes 3 + 2 = 5,
                            ' the full new quantity; new 1 and existing 3 give -2 and an update to
                            ' 1.
                            If iResultLine.Qty = 0 Then
                                'We can remove this from the list of changes
                                CalcPromoPrice.NewLines.Remove(iResultLine)
                            ElseIf iResultLine.Qty < 0 And iLine.IsPrevOrder = False Then
                                CalcPromoPrice.NewLines.Remove(iResultLine)
                                iResultLine.ID = iLine.ID
                                iResultLine.Qty = iLine.Qty + iResultLine.Qty
                                ' The result line is taken out of NewLines before it goes into
                                ' UpdateLines, so the same object is never in both lists.
                                CalcPromoPrice.UpdateLines.Add(iResultLine)
                            ElseIf iResultLine.Qty > 0 And iLine.IsPrevOrder = False Then
                                CalcPromoPrice.NewLines.Remove(iResultLine)
                                iResultLine.ID = iLine.ID
                                iResultLine.Qty = iLine.Qty + iResultLine.Qty
                                CalcPromoPrice.UpdateLines.Add(iResultLine)

                            End If

                            bFound = True
                            Exit For
                        End If
                    Next
                    ' An existing promoted line with no result line of the same promotion and unit
                    ' price no longer meets any promotion, so its ID is returned for deletion.
                    If bFound = False Then
                        'Doesnt make the condition of a promotion so we should remove it from the list
                        CalcPromoPrice.RemoveLines.Add(iLine.ID)
                    End If
                End If
            Next

        Catch Ex As Exception
            ' The method name comes from reflection, so the handler can say which routine failed
            ' without a hard-coded name.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
            CalcPromoPrice.PricedOK = False
        End Try

    End Function

    ''' <summary>
    ''' Called to obtain the cheapest combination of lines in order to meet the promotion.
    ''' </summary>
    ''' <param name="typPriceDetails">The Line Details</param> 
    ''' <param name="chlHandler">Contains the database link and other functions.</param>
    ''' <param name="prmParameters">Contains the Parameter definitions from the Database.</param>
    ''' <returns></returns>
    Public Shared Function FindCheapestSalesPromotions(typPriceDetails As cls_GetPromoPriceHeader, chlHandler As Handler, prmParameters As clsManageParameters) As cls_GetPromoPriceResult
        '!DO NOT DEBUG RESULTS (MESSES UP THE PRICING)
        FindCheapestSalesPromotions = New cls_GetPromoPriceResult

        Try

            Dim lstLinesFound As New List(Of cls_GetPromoPriceLine)
            Dim lstAffectedProducts As New List(Of cls_GetPromoPriceLine)
            ' Holds the total discount of resultsCheapest; a candidate must beat it to replace the
            ' current best.
            Dim decBestTotalDiscount As Decimal

            Dim typConnVar As clsConnectionVars = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameters)

            '1. Obtain a list of promotions which can be used.

            Dim sSQL As String
            ' Unlike GetProductPromotions, one query fetches every active sales promotion this
            ' customer could use, with no product filter; matching to lines happens later in
            ' ProcessPromoPrice.
            Dim sWhere As String = ""

            'Get the SQL and Where clause.
            sWhere = GetPromoMinPriceWhereClause(typPriceDetails, typConnVar)

            'Get the SQL and Where clause.
            sSQL = clsPromotionPrice.GetSQL_PromotionPrice(typConnVar, sWhere, typPriceDetails.CustomerGroupID, typPriceDetails.AltCustomerGroupID, typPriceDetails.CustomerID, 0, 0, typPriceDetails.DeliveryRunID)

            Dim rsResults As DataSet = typConnVar.dbcConnector.GetDataSet(sSQL)

            ' Only the error case stops; an empty dataset gives no promotions, the search loop
            ' finds nothing, and only the reconciliation at the end runs.
            Select Case typConnVar.dbcConnector.DatasetIsEmpty(rsResults)
                Case TrueFalseErrorType.Error
                    typConnVar.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnVar.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    FindCheapestSalesPromotions.PricedOK = False
                    Exit Function
            End Select

            'Convert the datarecords into cls_PromotionPrice objects
            Dim drPromotion As DataRow
            Dim datThisPromo As cls_PromotionPrice
            Dim lstPromos As New List(Of cls_PromotionPrice)
            Dim lstUsedPromos As New List(Of cls_PromotionPrice)
            Dim tmpResults As cls_GetPromoPriceResult
            Dim tmpLinesFound As List(Of cls_GetPromoPriceLine)
            Dim resultsCheapest As cls_GetPromoPriceResult = Nothing
            Dim lstLinesOfCheapestPromo As List(Of cls_GetPromoPriceLine)

            Dim cheapestPromo As cls_PromotionPrice = Nothing
            Dim decTotalDisc As Decimal
            Dim bPromoFound As Boolean

            For Each drPromotion In rsResults.Tables(0).Rows
                ' Each row becomes a promotion object with its child product lists loaded once, so
                ' the repeated rounds below test the same objects without querying again.
                datThisPromo = clsPromotionPrice.Populate_PromotionPrice(drPromotion, typConnVar)

                If datThisPromo.MultipleProductsFlag = YesNoType.Yes Then
                    datThisPromo.Products = clsPromotionPriceProduct.GetPromotionProducts(datThisPromo.ID, typConnVar)
                End If

                If datThisPromo.MultipleAltProductsFlag = YesNoType.Yes Then
                    datThisPromo.AltProducts = clsPromotionPriceAltProduct.GetPromotionAltProducts(datThisPromo.ID, typConnVar)
                End If

                lstPromos.Add(datThisPromo)
            Next

            ' Greedy search: each round tests every unused promotion against the lines still free,
            ' keeps the one with the largest total discount, commits it, and repeats until a round
            ' finds no promotion that applies.
            Do
                bPromoFound = False
                cheapestPromo = Nothing
                lstLinesOfCheapestPromo = Nothing


                For Each iPromo In lstPromos
                    ' Promotions committed in an earlier round are skipped, so each one is applied
                    ' at most once.
                    If lstUsedPromos.Contains(iPromo) = False Then
                        ' Each trial writes into its own result and line list, so a losing
                        ' candidate leaves nothing in the real result.
                        tmpResults = New cls_GetPromoPriceResult
                        'The line descriptor which took part in this particular PromoPair
                        tmpLinesFound = New List(Of cls_GetPromoPriceLine)
                        ' _SufficientQty is cleared before each trial, so a True left over from an
                        ' earlier round cannot list a promotion that no longer has enough
                        ' quantity.
                        iPromo._SufficientQty = False
                        If ProcessPromoPrice(iPromo, typPriceDetails, tmpResults, tmpLinesFound, typConnVar) = True Then
                            bPromoFound = True
                            'Determine if the total price of THIS promo and lines is CHEAPER than the previous PromoResults (resultsCheapest)
                            decTotalDisc = GetTotalDiscount(tmpResults, iPromo, typConnVar)
                            ' GetTotalDiscount flips the sign for sales promotions, so the
                            ' negative credit lines give a positive total and a larger value is a
                            ' bigger saving.
                            iPromo._IsValid = True
                            ' The test is strictly greater, so on a tie the promotion tested first
                            ' keeps its place.
                            If resultsCheapest Is Nothing OrElse decTotalDisc > decBestTotalDiscount Then
                                'The promo and lines is CHEAPER than the previous PromoResults  
                                resultsCheapest = tmpResults
                                lstLinesOfCheapestPromo = tmpLinesFound
                                decBestTotalDiscount = decTotalDisc
                                cheapestPromo = iPromo
                            End If
                            ' ProcessPromoPrice marked these lines as used during the trial; they
                            ' are freed again so the next candidate in the same round can be
                            ' tested on the same lines.
                            For Each oLine In tmpLinesFound
                                oLine._IsProcessed = False
                            Next
                        Else
                            'Promotional Price has not been applied to product

                            iPromo._IsValid = False
                            iPromo._TotalDiscount = 0
                            iPromo._TotalTax = 0

                            'PromoPair cannot be used so add it to the available promo list.
                            If iPromo._SufficientQty = True Then
                                ' A promotion that had enough qualifying quantity but still did
                                ' not apply is offered as available; one without enough quantity
                                ' is left out.
                                FindCheapestSalesPromotions.AvailPromotions.Add(iPromo)
                            End If

                        End If
                        ' tmpResults.PricedOK is cleared only by an exception inside
                        ' ProcessPromoPrice; stopping here keeps a half-priced result from being
                        ' returned as good.
                        If tmpResults.PricedOK = False Then
                            'Something went wrong!!
                            FindCheapestSalesPromotions.PricedOK = False
                            Exit Function
                        End If
                    End If
                Next

                ' Commits the round's winner: its discount is spread over its lines, its credit
                ' lines join the result, and its products are recorded.
                If bPromoFound = True Then
                    'Determine the line calculations.
                    ApportionDiscountToLines(cheapestPromo, lstLinesOfCheapestPromo, typConnVar)

                    ' Only now are the winner's lines marked as used for good, so later rounds
                    ' test the remaining promotions against the remaining lines.
                    For Each iLine In lstLinesOfCheapestPromo
                        iLine._IsProcessed = True
                    Next

                    'Add the promo pair promotion to the Available Promotions list.
                    FindCheapestSalesPromotions.NewLines.AddRange(resultsCheapest.NewLines)
                    FindCheapestSalesPromotions.AvailPromotions.Add(cheapestPromo)
                    lstAffectedProducts.AddRange(lstLinesOfCheapestPromo)
                    ' lstAffectedProducts builds up across rounds and is added in full each round,
                    ' so AffectedProducts can hold the same product ID more than once.
                    For Each iProduct In lstAffectedProducts
                        FindCheapestSalesPromotions.AffectedProducts.Add(iProduct.ProductID)
                    Next
                    ' Recording the winner as used makes the next round skip it; the Do loop ends
                    ' in the first round where no unused promotion applies.
                    lstUsedPromos.Add(cheapestPromo)
                End If
            Loop While bPromoFound = True


            'Loop through the Lines and Remove any previous lines which no longer make the promotion.
            For Each iLine In typPriceDetails.Lines
                Dim bFound As Boolean = False
                ' Same reconciliation as in CalcPromoPrice, but done in one pass. A previous-order
                ' line reduces the matching result line. A current-document line turns the match
                ' into an update. Only current-document lines with no match are queued for
                ' removal.
                If iLine.PromotionPriceID > 0 Then
                    For Each iResultLine As cls_GetPromoPriceResultLine In FindCheapestSalesPromotions.NewLines
                        If iResultLine.PromotionPriceID = iLine.PromotionPriceID AndAlso iResultLine.UnitPrice = iLine.UnitPrice And iLine.IsPrevOrder = True Then
                            iResultLine.Qty -= iLine.Qty
                            iLine._IsProcessed = True
                            If iResultLine.Qty <> 0 Then
                                Exit For
                            Else
                                FindCheapestSalesPromotions.NewLines.Remove(iResultLine)
                                Exit For
                            End If
                        End If

                        ' Reached only when the previous-order test above did not match; the
                        ' IsPrevOrder = False condition keeps the two branches apart for the same
                        ' line.
                        If iResultLine.PromotionPriceID = iLine.PromotionPriceID AndAlso iResultLine.UnitPrice = iLine.UnitPrice And iLine.IsPrevOrder = False Then
                            iResultLine.Qty -= iLine.Qty
                            iLine._IsProcessed = True

                            If iResultLine.Qty = 0 Then
                                'We can remove this from the list of changes
                                FindCheapestSalesPromotions.NewLines.Remove(iResultLine)
                            ElseIf iResultLine.Qty < 0 And iLine.IsPrevOrder = False Then
                                FindCheapestSalesPromotions.NewLines.Remove(iResultLine)
                                iResultLine.ID = iLine.ID
                                iResultLine.Qty = iLine.Qty + iResultLine.Qty
                                FindCheapestSalesPromotions.UpdateLines.Add(iResultLine)
                            ElseIf iResultLine.Qty > 0 And iLine.IsPrevOrder = False Then
                                FindCheapestSalesPromotions.NewLines.Remove(iResultLine)
                                iResultLine.ID = iLine.ID
                                iResultLine.Qty = iLine.Qty + iResultLine.Qty
                                FindCheapestSalesPromotions.UpdateLines.Add(iResultLine)
                            End If

                            bFound = True
                            Exit For
                        End If
                    Next
                    ' Previous-order lines are never queued for removal, even when no result line
                    ' matches them.
                    If iLine.IsPrevOrder = False Then
                        If bFound = False Then
                            'Doesnt make the condition of a promotion so we should remove it from the list
                            FindCheapestSalesPromotions.RemoveLines.Add(iLine.ID)
                        End If
                    End If
                End If
            Next

            Exit Function
        Catch Ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
            FindCheapestSalesPromotions.PricedOK = False
        End Try


    End Function

    ''' <summary>
    ''' Finds and commits the best promotion for one line at one search level. It queries up to six
    ''' tiers in order and stops at the first tier that gives an applicable promotion. Within that
    ''' tier it picks the largest total discount. It returns False on a database error or exception.
    ''' </summary>
    Private Shared Function GetProductPromotions(typPriceDetails As cls_GetPromoPriceHeader, typLine As cls_GetPromoPriceLine, bProductOnly As Boolean,
                                                 ByVal typResults As cls_GetPromoPriceResult, lstPromosToApply As List(Of Long), bMultipleProdSearch As Boolean,
                                                 ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim sWhere As String = ""
            Dim rsResults As DataSet
            Dim bPromoFound As Boolean

            Dim iNoOfLoops As Integer

            ' Set only when a candidate wins; it is read after the loop only when bPromoFound is
            ' True.
            Dim datThisPromo As cls_PromotionPrice
            Dim tmpResults As cls_GetPromoPriceResult
            Dim tmpLinesFound As List(Of cls_GetPromoPriceLine)
            Dim resultsCheapest As cls_GetPromoPriceResult = Nothing
            Dim lstLinesOfCheapestPromo As New List(Of cls_GetPromoPriceLine)
            Dim oRecord As New cls_PromotionPrice
            Dim decTotalDisc As Decimal
            Dim decCheapestDisc As Decimal


            'Product Promotion - Customer
            'Multiple Products Promotion
            'ProductGroup Promotion - Customer
            'ProductGroup Promotion - CustomerGroup
            'Product Promotion - CustomerGroup
            'Product Promotion - All

            'Determine how many loops required.

            If bMultipleProdSearch = True Then
                ' The multi-product query filters by customer in a single statement, so one pass
                ' is enough; the other searches step through six customer and warehouse tiers.
                iNoOfLoops = 1
            Else
                ' Both branches use six tiers; bProductOnly instead switches
                ' GetPromotionPriceWhereClause between matching the product and matching the
                ' product group.
                If bProductOnly = True Then
                    iNoOfLoops = 6
                Else
                    iNoOfLoops = 6
                End If
            End If


            ' Tier order: 1 and 2 are customer-specific, 3 and 4 are group-specific, 5 and 6 are
            ' general. Within each pair, the odd tier needs the header's warehouse and the even
            ' tier needs warehouse 0, so the most specific promotion is found first.
            For x = 1 To iNoOfLoops

                'Get the SQL and Where clause.
                sWhere = GetPromotionPriceWhereClause(x, typPriceDetails, bProductOnly, typLine, bMultipleProdSearch, typConnection)

                'Get the SQL and Where clause.
                sSQL = clsPromotionPrice.GetSQL_PromotionPrice(typConnection, sWhere, typPriceDetails.CustomerGroupID, typPriceDetails.AltCustomerGroupID, typPriceDetails.CustomerID, 0, 0, typPriceDetails.DeliveryRunID)

                rsResults = typConnection.dbcConnector.GetDataSet(sSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(rsResults)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        typResults.PricedOK = False
                        Exit Function
                    Case TrueFalseErrorType.True
                        ' No rows at this tier: the search moves on to the next, broader tier.
                        Continue For
                End Select

                Dim iRows As Integer = rsResults.Tables(0).Rows.Count

                ' Every promotion in the tier is tried into its own trial result, so only the
                ' winner's credit lines can reach typResults.
                For z As Integer = 0 To iRows - 1

                    tmpResults = New cls_GetPromoPriceResult

                    tmpLinesFound = New List(Of cls_GetPromoPriceLine)

                    ' Builds the promotion from row z of the dataset; the child product lists are
                    ' loaded only when the flags ask for them.
                    oRecord = clsPromotionPrice.Populate_PromotionPrice(rsResults, typConnection, z)

                    If oRecord.MultipleProductsFlag = YesNoType.Yes Then
                        oRecord.Products = clsPromotionPriceProduct.GetPromotionProducts(oRecord.ID, typConnection)
                    End If

                    If oRecord.MultipleAltProductsFlag = YesNoType.Yes Then
                        oRecord.AltProducts = clsPromotionPriceAltProduct.GetPromotionAltProducts(oRecord.ID, typConnection)
                    End If

                    If ProcessPromoPrice(oRecord, typPriceDetails, tmpResults, tmpLinesFound, typConnection) = True Then
                        'If a previous promo has been found as valid, compare the current result to see if it is the cheaper one
                        bPromoFound = True

                        'Determine if the total price of THIS promo and lines is CHEAPER than the previous PromoResults (resultsCheapest)
                        decTotalDisc = GetTotalDiscount(tmpResults, oRecord, typConnection)
                        oRecord._IsValid = True

                        ' A larger total discount wins. decCheapestDisc is read only once
                        ' resultsCheapest is set, so its starting zero never blocks the first
                        ' valid promotion.
                        If resultsCheapest Is Nothing OrElse decTotalDisc > decCheapestDisc Then
                            'The promo and lines is CHEAPER than the previous PromoResults
                            resultsCheapest = tmpResults
                            lstLinesOfCheapestPromo = tmpLinesFound
                            decCheapestDisc = decTotalDisc
                            datThisPromo = oRecord
                        End If

                        ' The trial marked these lines as used; freeing them lets the next
                        ' promotion in the tier be tested on the same lines.
                        For Each oLine In tmpLinesFound
                            oLine._IsProcessed = False
                        Next

                    Else

                        'Promotional Price has not been applied to product

                        oRecord._IsValid = False
                        oRecord._TotalDiscount = 0
                        oRecord._TotalTax = 0

                        'PromoPair cannot be used so add it to the available promo list.
                        If oRecord._SufficientQty = True Then
                            ' A promotion with enough qualifying quantity that still did not apply
                            ' is listed so the caller can offer it.
                            typResults.AvailPromotions.Add(oRecord)
                        End If

                    End If

                    ' An exception during the trial cleared its PricedOK; that failure is passed
                    ' on to the caller's result and the search stops.
                    If tmpResults.PricedOK = False Then
                        'Something went wrong!!
                        typResults.PricedOK = False
                        Return False
                    End If
                Next
                ' A tier that gave a promotion ends the search, so broader tiers are never checked
                ' for this line.
                If bPromoFound = True Then
                    Exit For
                End If


            Next

            ' Commits the winner chosen in the tier that succeeded.
            If bPromoFound Then

                ' For sales orders, the discount is spread onto the lines only when the caller
                ' explicitly listed this promotion; purchase-order promotions are always spread.
                If typPriceDetails.IsSalesOrder = False OrElse (lstPromosToApply IsNot Nothing AndAlso lstPromosToApply.Contains(datThisPromo.ID)) Then
                    'Only Apportion is the dsicount immediately if not Snr contributions Or if the Snr contributions has been manually applied.
                    ApportionDiscountToLines(datThisPromo, lstLinesOfCheapestPromo, typConnection)
                End If

                ' The winner's lines are marked as used whether or not the discount was spread, so
                ' later passes do not reuse them.
                For Each iLine In lstLinesOfCheapestPromo
                    iLine._IsProcessed = True
                Next

                'Add the promo pair promotion to the Available Promotions list.
                If lstPromosToApply Is Nothing OrElse lstPromosToApply.Contains(datThisPromo.ID) Then
                    'Add to the total result only if it is an automatic promotion or a snr contri. and it has explicitly been chosen by the user.
                    typResults.NewLines.AddRange(resultsCheapest.NewLines)
                End If

                ' The winner is listed as available even when its result lines were held back
                ' above because it was not in a supplied lstPromosToApply.
                typResults.AvailPromotions.Add(datThisPromo)
            End If

            ' Success means no error, not that a promotion was found; a line with no promotion
            ' also returns True.
            Return True
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
            typResults.PricedOK = False
        End Try

        ' Reached only after a caught exception; Nothing converts to False for this Boolean
        ' function, so the caller stops pricing.
        Return Nothing

    End Function

    ''' <summary>
    ''' Builds the JOIN and WHERE text that clsPromotionPrice.GetSQL_PromotionPrice adds to its base
    ''' promotion query for one line and one tier. The text starts with any LEFT JOINs and then the
    ''' WHERE keyword, so the join conditions come before the filters.
    ''' </summary>
    Private Shared Function GetPromotionPriceWhereClause(iLoopCounter As Integer, typPriceDetails As cls_GetPromoPriceHeader, bProductOnly As Boolean, typLine As cls_GetPromoPriceLine, bMultipleProdSearch As Boolean,
                                                         ByVal typConnection As clsConnectionVars) As String
        'Loop through all promotions for the given item and get the lowest
        Dim sWhere As String = ""
        Dim decTotalQty As Decimal
        ' Set for tiers 5 and 6, the general tiers, so that promotions which list specific
        ' customers are left out there.
        Dim bAllCustOpt As Boolean

        Try
            ' Three LEFT JOINs test whether the promotion's product list holds the line's product,
            ' group or style; the IS NOT NULL test further down keeps promotions with any such
            ' match.
            If bMultipleProdSearch Then
                sWhere &= " LEFT JOIN PromotionPriceProduct AS PromoProduct ON PromoProduct.PromotionPriceID = PromotionPrice.ID "
                sWhere &= " AND PromoProduct.ProductID = " & typLine.ProductID
                sWhere &= " LEFT JOIN PromotionPriceProduct AS PromoProdGroup ON PromoProdGroup.PromotionPriceID = PromotionPrice.ID "
                sWhere &= " AND PromoProdGroup.ProductGroupID = " & typLine.ProductGroupID
                sWhere &= " LEFT JOIN PromotionPriceProduct AS PromoProdStyle ON PromoProdStyle.PromotionPriceID = PromotionPrice.ID "
                sWhere &= " AND PromoProdGroup.ProductGroupID = " & typLine.ProductStyleID
            End If

            ' For sales orders the customer link table is joined only on rows for this customer,
            ' its groups or its delivery run, so a non-null link row means the promotion lists
            ' this customer.
            If typPriceDetails.IsSalesOrder = True Then
                sWhere &= " LEFT JOIN PromotionPriceCustomer ON PromotionPriceCustomer.PromotionPriceID = PromotionPrice.ID "

                sWhere &= " AND (PromotionPriceCustomer.CustomerID = " & typPriceDetails.CustomerID
                sWhere &= " OR PromotionPriceCustomer.CustomerGroupID = " & typPriceDetails.CustomerGroupID

                If typPriceDetails.AltCustomerGroupID > 0 Then
                    sWhere &= " OR PromotionPriceCustomer.CustomerGroupID = " & typPriceDetails.AltCustomerGroupID
                End If

                sWhere &= " OR PromotionPriceCustomer.DeliveryRunID = " & typPriceDetails.DeliveryRunID
                sWhere &= ")"
            End If

            ' Date2SQL formats the price date with the time dropped, so a promotion is valid from
            ' its effective date through its end date, both days included.
            sWhere &= "WHERE EffectiveDate <= " & typConnection.dbcConnector.Date2SQL(typPriceDetails.PriceDate.Date)
            sWhere &= " AND EndDate >= " & typConnection.dbcConnector.Date2SQL(typPriceDetails.PriceDate.Date)
            sWhere &= " AND Active = " & TrueFalseType.True

            ' Sales and purchase promotions are kept apart by PriceType, so a purchase order never
            ' picks up a sales promotion.
            If typPriceDetails.IsSalesOrder Then
                sWhere &= " AND PriceType = " & ePromotionPriceType.SalesOrder
            Else
                sWhere &= " AND PriceType = " & ePromotionPriceType.PurchaseOrder
            End If

            'Loop thru all 6 promo types. (Cust/Prod, Cust / ProdGrp, Cust/All, Cust Grp /Prod, CustGrp/ ProdGrp, CustGroup/ All , All/ Prod , All / ProdGrp, All/ All


            If bMultipleProdSearch Then
                ' One statement covers all tiers: the header's warehouse or warehouse 0, plus a
                ' promotion that is general or aimed at this customer, its groups or its delivery
                ' run.
                sWhere &= " AND (PromoProduct.ID IS NOT NULL OR PromoProdGroup.ID IS NOT NULL OR PromoProdStyle.ID IS NOT NULL) "
                sWhere &= " AND (PromotionPrice.WarehouseID = " & typPriceDetails.WarehouseID & " OR PromotionPrice.WarehouseID = 0) "

                If typPriceDetails.IsSalesOrder Then
                    ' A general promotion has no customer, no group and no customer list; the
                    ' other conditions accept promotions aimed at this customer directly, through
                    ' its groups, or through the link table.
                    sWhere &= " AND ( (PromotionPrice.CustomerID = 0 AND PromotionPrice.CustomerGroupID = 0 AND MultipleCustomersFlag = 0) "
                    sWhere &= " OR PromotionPrice.CustomerID = " & typPriceDetails.CustomerID

                    sWhere &= " OR PromotionPrice.CustomerGroupID IN(" & typPriceDetails.CustomerGroupID
                    If typPriceDetails.AltCustomerGroupID > 0 Then
                        sWhere &= ", " & typPriceDetails.AltCustomerGroupID
                    End If
                    sWhere &= " )"

                    sWhere &= " OR PromotionPriceCustomer.CustomerID = " & typPriceDetails.CustomerID

                    sWhere &= " OR PromotionPriceCustomer.CustomerGroupID IN (" & typPriceDetails.CustomerGroupID
                    If typPriceDetails.AltCustomerGroupID > 0 Then
                        sWhere &= ", " & typPriceDetails.AltCustomerGroupID
                    End If
                    sWhere &= " )"

                    sWhere &= " OR PromotionPriceCustomer.DeliveryRunID = " & typPriceDetails.DeliveryRunID
                    sWhere &= ")"
                End If


            ElseIf bProductOnly Then
                ' Adds up this product in this UOM across all header lines, used or not, so the
                ' query returns only promotions whose trigger quantity the order can reach.
                decTotalQty = GetTotalProductQty(typPriceDetails, typLine, typConnection)

                If iLoopCounter = 6 Or iLoopCounter = 5 Then
                    bAllCustOpt = True
                End If

                ' Odd tiers need the header's warehouse and even tiers need warehouse 0, so at the
                ' same customer level a warehouse-specific promotion is found before a general
                ' one.
                Select Case iLoopCounter
                    Case 1, 3, 5 'Cust \ Prd, Cust Grp \ Prd, All \ Prd
                        sWhere &= " AND WarehouseID = " & typPriceDetails.WarehouseID
                    Case Else
                        sWhere &= " AND WarehouseID = 0 "
                End Select

                ' Tiers 1 and 2 match this customer, its link-table entry or its delivery run for
                ' sales, or this creditor for purchases; all other tiers need a promotion with no
                ' customer or creditor.
                Select Case iLoopCounter
                    Case 1, 2
                        If typPriceDetails.IsSalesOrder Then
                            sWhere &= " AND (PromotionPrice.CustomerID = " & typPriceDetails.CustomerID
                            sWhere &= " OR PromotionPriceCustomer.CustomerID = " & typPriceDetails.CustomerID
                            sWhere &= " OR PromotionPriceCustomer.DeliveryRunID = " & typPriceDetails.DeliveryRunID & ")"
                        Else
                            sWhere &= " AND PromotionPrice.CreditorID = " & typPriceDetails.CreditorID
                        End If

                    Case Else
                        If typPriceDetails.IsSalesOrder Then
                            sWhere &= " AND PromotionPrice.CustomerID = 0 "
                        Else
                            sWhere &= " AND PromotionPrice.CreditorID = 0"
                        End If

                End Select

                ' Tiers 3 and 4 match the customer's main or alternative group, directly or
                ' through the link table; all other tiers need a promotion with no group.
                Select Case iLoopCounter
                    Case 3, 4
                        If typPriceDetails.IsSalesOrder Then
                            sWhere &= " AND (PromotionPrice.CustomerGroupID IN(" & typPriceDetails.CustomerGroupID
                            If typPriceDetails.AltCustomerGroupID > 0 Then sWhere &= ", " & typPriceDetails.AltCustomerGroupID
                            sWhere &= ") "
                            sWhere &= " OR PromotionPriceCustomer.CustomerGroupID IN(" & typPriceDetails.CustomerGroupID
                            If typPriceDetails.AltCustomerGroupID > 0 Then sWhere &= ", " & typPriceDetails.AltCustomerGroupID
                            sWhere &= ") "
                            sWhere &= " OR PromotionPriceCustomer.DeliveryRunID = " & typPriceDetails.DeliveryRunID & ")"
                        Else
                            sWhere &= " AND PromotionPrice.CreditorGroupID = " & typPriceDetails.CreditorGroupID
                        End If
                    Case Else
                        If typPriceDetails.IsSalesOrder Then
                            sWhere &= " AND PromotionPrice.CustomerGroupID = 0 "
                        Else
                            sWhere &= " AND PromotionPrice.CreditorGroupID = 0"
                        End If
                End Select

                sWhere &= " AND ProductID = " & typLine.ProductID
                sWhere &= " AND UOMID = " & typLine.ParamUOMID   'Will cater for when no UOM (=0)
                ' Qty is the promotion's trigger quantity; a promotion is a candidate only if the
                ' order's total reaches it. Example: 10 units ordered finds promotions with a Qty
                ' from 1 to 10.
                sWhere &= " AND Qty <= " & decTotalQty


            Else
                ''QTY >= GROUP DECLARATION

                If iLoopCounter = 6 Or iLoopCounter = 5 Then
                    bAllCustOpt = True
                End If

                ' Same tier scheme as the product branch, but the match is on product group
                ' instead of product, and no table prefix is used on CreditorID and
                ' CreditorGroupID.
                Select Case iLoopCounter
                    Case 1, 3, 5 'Cust\Prd, Cust Grp \ Prd, All \ Prd
                        sWhere &= " AND WarehouseID = " & typPriceDetails.WarehouseID
                    Case Else
                        sWhere &= " AND WarehouseID = 0 "
                End Select

                Select Case iLoopCounter
                    Case 1, 2
                        If typPriceDetails.IsSalesOrder Then
                            sWhere &= " AND (PromotionPrice.CustomerID = " & typPriceDetails.CustomerID
                            sWhere &= " OR PromotionPriceCustomer.CustomerID = " & typPriceDetails.CustomerID
                            sWhere &= " OR PromotionPriceCustomer.DeliveryRunID = " & typPriceDetails.DeliveryRunID & ")"
                        Else
                            sWhere &= " AND CreditorID = " & typPriceDetails.CreditorID
                        End If

                    Case Else '3,4

                        If typPriceDetails.IsSalesOrder Then
                            sWhere &= " AND PromotionPrice.CustomerID = 0 "
                        Else
                            sWhere &= " AND CreditorID = 0"
                        End If

                End Select

                Select Case iLoopCounter
                    Case 3, 4
                        If typPriceDetails.IsSalesOrder Then
                            sWhere &= " AND (PromotionPrice.CustomerGroupID IN( " & typPriceDetails.CustomerGroupID
                            If typPriceDetails.AltCustomerGroupID > 0 Then sWhere &= ", " & typPriceDetails.AltCustomerGroupID
                            sWhere &= ") "
                            sWhere &= " OR PromotionPriceCustomer.CustomerGroupID IN(" & typPriceDetails.CustomerGroupID
                            If typPriceDetails.AltCustomerGroupID > 0 Then sWhere &= ", " & typPriceDetails.AltCustomerGroupID
                            sWhere &= ") "
                            sWhere &= " OR PromotionPriceCustomer.DeliveryRunID = " & typPriceDetails.DeliveryRunID & ")"
                        Else
                            sWhere &= " AND CreditorGroupID = " & typPriceDetails.CreditorGroupID
                        End If

                    Case Else
                        If typPriceDetails.IsSalesOrder Then
                            sWhere &= " AND PromotionPrice.CustomerGroupID = 0 "
                        Else
                            sWhere &= " AND CreditorGroupID = 0"
                        End If
                End Select

                ' The group total adds up every line of the same product group and UOM, so
                ' different products in one group can reach the trigger together. Example: 4 of
                ' one product and 6 of another give 10.
                decTotalQty = GetTotalProductGroupQty(typPriceDetails, typLine, typConnection)

                sWhere &= " AND ProductGroupID = " & typLine.ProductGroupID
                sWhere &= " AND UOMID = " & typLine.ParamUOMID   'Will cater for when no UOM (=0)
                sWhere &= " AND Qty <= " & decTotalQty
            End If

            ' Applied last, so tiers 5 and 6 in both branches leave out promotions that carry
            ' their own customer list.
            If bAllCustOpt = True Then
                sWhere &= " AND PromotionPrice.MultipleCustomersFlag = " & YesNoType.No & " "
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return sWhere

    End Function

    ''' <summary>
    ''' Builds the single text that FindCheapestSalesPromotions uses. It selects every active sales
    ''' promotion valid on the price date, for this warehouse or warehouse 0, that is general or
    ''' aimed at this customer, its groups or its delivery run. No product or quantity filter is
    ''' applied.
    ''' </summary>
    Private Shared Function GetPromoMinPriceWhereClause(typPriceDetails As cls_GetPromoPriceHeader, ByVal typConnection As clsConnectionVars) As String
        'Loop through all promotions for the given item and get the lowest
        Dim sWhere As String = ""
        Dim decTotalQty As Decimal

        Try
            sWhere &= " LEFT JOIN PromotionPriceCustomer ON PromotionPriceCustomer.PromotionPriceID = PromotionPrice.ID "

            sWhere &= " AND (PromotionPriceCustomer.CustomerID = " & typPriceDetails.CustomerID
            sWhere &= " OR PromotionPriceCustomer.CustomerGroupID = " & typPriceDetails.CustomerGroupID

            If typPriceDetails.AltCustomerGroupID > 0 Then
                sWhere &= " OR PromotionPriceCustomer.CustomerGroupID = " & typPriceDetails.AltCustomerGroupID
            End If

            sWhere &= " OR PromotionPriceCustomer.DeliveryRunID = " & typPriceDetails.DeliveryRunID
            sWhere &= ")"

            sWhere &= "WHERE PromotionPrice.EffectiveDate <= " & typConnection.dbcConnector.Date2SQL(typPriceDetails.PriceDate.Date)
            sWhere &= " AND PromotionPrice.EndDate >= " & typConnection.dbcConnector.Date2SQL(typPriceDetails.PriceDate.Date)
            sWhere &= " AND PromotionPrice.Active = " & TrueFalseType.True

            sWhere &= " AND PromotionPrice.PriceType = " & ePromotionPriceType.SalesOrder

            sWhere &= " AND (PromotionPrice.WarehouseID = 0 OR PromotionPrice.WarehouseID = " & typPriceDetails.WarehouseID & ") "

            sWhere &= " AND ((PromotionPrice.CustomerID = 0 AND PromotionPrice.CustomerGroupID = 0 AND MultipleCustomersFlag = 0) "
            sWhere &= " OR PromotionPrice.CustomerID = " & typPriceDetails.CustomerID

            sWhere &= " OR PromotionPrice.CustomerGroupID = " & typPriceDetails.CustomerGroupID
            If typPriceDetails.AltCustomerGroupID > 0 Then
                sWhere &= " OR PromotionPrice.CustomerGroupID = " & typPriceDetails.AltCustomerGroupID
            End If

            ' A non-null link row means the LEFT JOIN found this customer, group or delivery run
            ' in the promotion's customer list.
            sWhere &= " OR PromotionPriceCustomer.ID IS NOT NULL"
            sWhere &= " )"
        Catch Ex As Exception
            ' On error the text is replaced by a condition that matches no row, so the query still
            ' runs and simply returns no promotions.
            sWhere = "WHERE 1 = 0"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return sWhere

    End Function

    ''' <summary>
    ''' Adds up Qty over all header lines with the same product and UOM, including the source line
    ''' and lines already used; after an exception, the sum reached so far is returned.
    ''' </summary>
    Private Shared Function GetTotalProductQty(typPriceDetails As cls_GetPromoPriceHeader, typSourceLine As cls_GetPromoPriceLine, ByVal typConnection As clsConnectionVars) As Decimal
        Try
            For Each iLineDescriptor In typPriceDetails.Lines
                If iLineDescriptor.ProductID = typSourceLine.ProductID And iLineDescriptor.ParamUOMID = typSourceLine.ParamUOMID Then
                    GetTotalProductQty += iLineDescriptor.Qty
                End If
            Next

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same as GetTotalProductQty but matched on product group, so every product in the group
    ''' counts toward the total.
    ''' </summary>
    Private Shared Function GetTotalProductGroupQty(typPriceDetails As cls_GetPromoPriceHeader, typSourceLine As cls_GetPromoPriceLine, ByVal typConnection As clsConnectionVars) As Decimal
        Try
            For Each iLineDescriptor In typPriceDetails.Lines
                If iLineDescriptor.ProductGroupID = typSourceLine.ProductGroupID And iLineDescriptor.ParamUOMID = typSourceLine.ParamUOMID Then
                    GetTotalProductGroupQty += iLineDescriptor.Qty
                End If
            Next

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same again, matched on product style together with UOM.
    ''' </summary>
    Private Shared Function GetTotalProductStyleQty(typPriceDetails As cls_GetPromoPriceHeader, typSourceLine As cls_GetPromoPriceLine, ByVal typConnection As clsConnectionVars) As Decimal
        Try
            For Each iLineDescriptor In typPriceDetails.Lines
                If iLineDescriptor.ProductStyleID = typSourceLine.ProductStyleID And iLineDescriptor.ParamUOMID = typSourceLine.ParamUOMID Then
                    GetTotalProductStyleQty += iLineDescriptor.Qty
                End If
            Next

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Adds up qty times unit price over all of the result's new lines and flips the sign for sales
    ''' promotions, so the discount is positive. It stores the total and the tax on the promotion
    ''' for ApportionDiscountToLines and the callers. Example: one line of qty 2 at -5 gives -10,
    ''' returned as 10.
    ''' </summary>
    Private Shared Function GetTotalDiscount(ByVal typResult As cls_GetPromoPriceResult, typPromoPrice As cls_PromotionPrice, ByVal typConnection As clsConnectionVars) As Decimal
        Dim decTax As Decimal

        Try

            For Each iLine In typResult.NewLines
                GetTotalDiscount += (iLine.Qty * iLine.UnitPrice)
                ' The tax rate is the TAX parameter's NumField1, read as a percentage. Tax is
                ' worked out and rounded line by line before being added, and it keeps the sign of
                ' the line value because only the discount total is flipped.
                decTax += gcmlFunction.RoundNumber((iLine.Qty * iLine.UnitPrice) * (DBStructure.clsParamVar.GetEnum(typConnection, "TAX", iLine.TaxID, ReturnTypes.NumField1, False) / 100), -1)
            Next

            If typPromoPrice.PriceType = ePromotionPriceType.SalesOrder Then
                GetTotalDiscount = GetTotalDiscount * -1
            End If

            typPromoPrice._TotalDiscount = GetTotalDiscount
            typPromoPrice._TotalTax = decTax


        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Processes the Promotion Pricing and returns true if successful.
    ''' </summary>
    ''' <param name="typPromoPrice"></param>
    ''' <param name="typPriceDetails"></param>
    ''' <param name="typResults">Returns Pricing Results</param>
    ''' <returns>True if Successful, False if Failed</returns>
    Private Shared Function ProcessPromoPrice(typPromoPrice As cls_PromotionPrice, typPriceDetails As cls_GetPromoPriceHeader, ByVal typResults As cls_GetPromoPriceResult, lstAffectedProducts As List(Of cls_GetPromoPriceLine), ByVal typConnection As clsConnectionVars) As Boolean
        ' Per-unit adjustment for an alternative-product line: a negative discount, or the
        ' difference between the promotion price and the line price.
        Dim iSupplyAltValue As Decimal
        ' Qualifying quantity across unused lines, with product-list multipliers applied.
        Dim iPromoQtyFound As Decimal
        Dim bAllPromoProductsFound As Boolean

        Try


            Dim iLineQtyRemaining As Decimal

            Dim lstLinesFound As New List(Of cls_GetPromoPriceLine)
            Dim tmpLine As cls_GetPromoPriceLine

            Dim lstReplacementsMade As New List(Of cls_GetPromoPriceResultLine)
            Dim datLineResult As cls_GetPromoPriceResultLine
            Dim iLineValue As Decimal
            ' Number of times the promotion applies; CheckForPromoProducts sets it for
            ' all-products promotions, otherwise each promotion type below works it out.
            Dim decCalcQty As Decimal

            ' The -1 is written onto the header's lines themselves, so it stays for later
            ' promotions and for the caller.
            For Each tmpLine In typPriceDetails.Lines
                If tmpLine.ProductStyleID = 0 Then
                    tmpLine.ProductStyleID = -1       ' This is to get around the situation where the Product or Prodgruop is the same as ProdstyleID which results in PromotoPrice not being applied
                End If
            Next

            ' All-products promotions need every listed product to reach its own quantity; all
            ' other promotions add up one qualifying quantity across the matching lines.
            If typPromoPrice.MultipleProductsFlag = YesNoType.Yes AndAlso typPromoPrice.AllProductsFlag = YesNoType.Yes Then
                'When this promo has been applied to multiple products AND the customer wants ALL products it must meet the promo
                bAllPromoProductsFound = CheckForPromoProducts(typPromoPrice, typPriceDetails, lstAffectedProducts, typConnection, decCalcQty)
            Else
                'figure out the qty multiple
                iPromoQtyFound = GetOrderPromoQty(typPriceDetails, typPromoPrice, lstLinesFound, lstAffectedProducts, typConnection)
            End If

            ' Discount should be taken off the PriceList
            'If the Promotion is Discount Then convert the Negative to Positive
            If typPromoPrice.Discount > 0 Then
                ' The flip is made on the promotion object, so later calls with the same object
                ' see a value that is not positive and leave it alone.
                typPromoPrice.Discount *= -1
            End If


            ' A promotion qualifies when every listed product reached its quantity (all-products
            ' promotions), or when the qualifying quantity reaches the trigger Qty. Example: Qty 3
            ' and lines totalling 7 qualify.
            If (typPromoPrice.AllProductsFlag = YesNoType.Yes And bAllPromoProductsFound = True) Or (typPromoPrice.AllProductsFlag = YesNoType.No And iPromoQtyFound >= typPromoPrice.Qty) Then
                'Enough qty to apply the promotion
                typPromoPrice._SufficientQty = True
                'Loop through the applicable items and apply the promotion to it.

                Select Case clsParamVar.GetEnum(typConnection, "PROMOTION_TYPE", typPromoPrice.PromotionTypeID, ReturnTypes.NumField1, False)

                    ' The type ID is mapped through the PROMOTION_TYPE parameter's NumField1 to
                    ' the ePromotionType value. Supply-free: the order must hold the paid Qty plus
                    ' FreeQty, and the cheapest lines are then credited in full for the free
                    ' units.
                    Case ePromotionType.SupplyFree
                        'Get the Free quantity

                        If iPromoQtyFound < typPromoPrice.Qty + typPromoPrice.FreeQty Then
                            'We havent got enough free product  . not eligible!
                            Exit Function
                        End If

                        'Work out how many repeats we can repeat
                        If iPromoQtyFound / (CDec(typPromoPrice.Qty) + CDec(typPromoPrice.FreeQty)) > typPromoPrice.MaxRepeats And typPromoPrice.MaxRepeats <> 0 Then

                            ' MaxRepeats caps the number of paid-plus-free sets, and 0 means no
                            ' cap. Example: Qty 2, FreeQty 1 and 7 found give floor(7 / 3) = 2
                            ' sets; with MaxRepeats 1 only 1 set is given.
                            decCalcQty = typPromoPrice.MaxRepeats
                        Else
                            decCalcQty = Math.Floor(iPromoQtyFound / (CDec(typPromoPrice.Qty) + CDec(typPromoPrice.FreeQty)))
                        End If

                        ' Free units to credit are sets times FreeQty. Example: 2 sets with
                        ' FreeQty 1 give 2 units.
                        iLineQtyRemaining = decCalcQty * typPromoPrice.FreeQty


                        While iLineQtyRemaining > 0
                            ' The cheapest unused line, by price per multiplier unit, is always
                            ' credited first, so the free goods are the lowest-priced ones.
                            tmpLine = GetMinPriceLine(lstLinesFound, typConnection)

                            If tmpLine Is Nothing Then Exit While

                            ' Only as many of this line as are still owed are taken, with units
                            ' converted by the line's multiplier; otherwise the whole line is used
                            ' and the next cheapest line follows.
                            If tmpLine.Qty > iLineQtyRemaining / tmpLine._Multiplier Then
                                iLineValue = iLineQtyRemaining / tmpLine._Multiplier
                            Else
                                iLineValue = tmpLine.Qty
                            End If

                            ' Credits at the same price one after another are merged into one
                            ' result line; the price is negated so the credit cancels the value of
                            ' the goods.
                            If lstReplacementsMade.Count > 0 AndAlso lstReplacementsMade(lstReplacementsMade.Count - 1).UnitPrice = tmpLine.UnitPrice * -1 Then
                                'An item has already been replaced at this price, increase the qty accordingly
                                lstReplacementsMade(lstReplacementsMade.Count - 1).Qty += iLineValue
                            Else

                                'No item replaced yet for this price, Add a new Pricing Results Line.
                                datLineResult = GetPromoResultLine(typPriceDetails, iLineValue, tmpLine.UnitPrice * -1, typPromoPrice, tmpLine.TaxID, typConnection)

                                ' When the promotion has no UOM, the credited line's UOM is used
                                ' so the result line still carries one.
                                If datLineResult.Param_UOMID = 0 Then datLineResult.Param_UOMID = tmpLine.ParamUOMID

                                lstReplacementsMade.Add(datLineResult)

                            End If


                            ' Marking the line as used makes GetMinPriceLine skip it next time, so
                            ' the loop moves on to the next cheapest line.
                            tmpLine._IsProcessed = True
                            iLineQtyRemaining -= iLineValue * tmpLine._Multiplier
                        End While

                        ' If no line could be credited, the promotion is not applied even though
                        ' the quantity test passed.
                        If lstReplacementsMade.Count = 0 Then
                            Return False
                        End If

                        typResults.NewLines.AddRange(lstReplacementsMade)

                        ProcessPromoPrice = True
                        Exit Function

                    ' Discount: a reduction applied per set, either as a percentage of each line's
                    ' price on a single credit line or as a fixed amount per unit.
                    Case ePromotionType.Discount
                        'Need to add the value across the lines.
                        datLineResult = New cls_GetPromoPriceResultLine

                        ' For all-products promotions, decCalcQty already holds the set count from
                        ' CheckForPromoProducts; otherwise FreeQty is added to Qty when counting
                        ' sets.
                        If typPromoPrice.AllProductsFlag = YesNoType.No Then
                            decCalcQty = Math.Floor(iPromoQtyFound / (CDec(typPromoPrice.Qty) + CDec(typPromoPrice.FreeQty)))
                        End If

                        ' MaxRepeats above zero caps the number of sets.
                        If decCalcQty > typPromoPrice.MaxRepeats And typPromoPrice.MaxRepeats > 0 Then
                            decCalcQty = typPromoPrice.MaxRepeats
                        End If

                        ' In this branch the remaining count is kept in sets, not in line units.
                        iLineQtyRemaining = decCalcQty

                        While iLineQtyRemaining > 0

                            tmpLine = GetMinPriceLine(lstLinesFound, typConnection)

                            'no valid lines found in the line price
                            If tmpLine Is Nothing Then Exit While

                            If typPromoPrice.AllProductsFlag = YesNoType.Yes Then
                                ' For all-products promotions, the line gives as many sets as it
                                ' holds whole lots of its product-list quantity.
                                iLineValue = GetLineMultipleFromProductsList(tmpLine, typPromoPrice, typConnection)
                            ElseIf tmpLine.Qty > iLineQtyRemaining / tmpLine._Multiplier Then
                                iLineValue = iLineQtyRemaining / tmpLine._Multiplier
                            Else
                                iLineValue = tmpLine.Qty
                            End If

                            ' A line can never use more than the sets still remaining.
                            If iLineValue > iLineQtyRemaining Then iLineValue = iLineQtyRemaining

                            If typPromoPrice.IsPercentageDiscount = YesNoType.Yes Then
                                ' Percentage Discount
                                If datLineResult.Qty = 0 Then
                                    ' Made once with qty 1 and price 0; it carries only the first
                                    ' line's TaxID, while each later line's tax is folded into the
                                    ' price through its own rate.
                                    datLineResult = GetPromoResultLine(typPriceDetails, 1, 0, typPromoPrice, tmpLine.TaxID, typConnection)
                                    typResults.NewLines.Add(datLineResult)
                                    ' The object is already in NewLines, so the amounts added to
                                    ' UnitPrice below show up in the result directly.
                                    datLineResult.UnitPrice = 0
                                End If

                                'Add tax
                                Dim decTax As Decimal = clsParamVar.GetNumericValue(typConnection, "TAX", ReturnTypes.ID, tmpLine.TaxID, ReturnTypes.NumField1, False, False)
                                ' Discount is already negative, so this builds up a credit on a
                                ' single discount line of qty 1, each line's part taxed once at its rate. Example: Qty 1, Discount -10,
                                ' unit price 20 and line value 3 give 1 * 3 * (-0.10 * 20) = -6.
                                datLineResult.UnitPrice += gcmlFunction.RoundNumber((typPromoPrice.Qty * (iLineValue * ((typPromoPrice.Discount / 100) * tmpLine.UnitPrice))) * (1 + (decTax / 100)), 2)

                            Else
                                ' All other promotions ' Amount Off, Fixed Price, Quantity
                                'Check to see if the line has already been replaced.
                                If datLineResult.Qty = 0 Or datLineResult.TaxID <> tmpLine.TaxID Then
                                    'Add a new Pricing Results Line.
                                    datLineResult = GetPromoResultLine(typPriceDetails, iLineValue, typPromoPrice.Discount, typPromoPrice, tmpLine.TaxID, typConnection)

                                    ' When the promotion has no UOM, the line's UOM is used for
                                    ' the credit.
                                    If datLineResult.Param_UOMID = 0 Then datLineResult.Param_UOMID = tmpLine.ParamUOMID

                                    ' A new credit line starts whenever the tax rate changes, so
                                    ' each fixed-discount result line carries a single TaxID.
                                    typResults.NewLines.Add(datLineResult)
                                Else
                                    'This item has already been replaced at this price, increase the qty accordingly
                                    datLineResult.Qty += (iLineValue * tmpLine._Multiplier)
                                End If
                            End If

                            tmpLine._IsProcessed = True
                            ' Each line uses up its value times its multiplier from the remaining
                            ' sets.
                            iLineQtyRemaining -= (iLineValue * tmpLine._Multiplier)

                        End While

                        ProcessPromoPrice = True
                        Exit Function
                    ' This case has no body, so control leaves the Select and goes on to the
                    ' alternative-product handling below; the other handled types have already
                    ' returned.
                    Case ePromotionType.SupplyAltProduct
                        ' Handled to process SUPPLY_ALT condition

                    Case Else
                        'handle new PromoTypes as they come in.
                        Exit Function
                End Select


                'Need to add the value across the lines.
                Dim lstAltLinesFound As List(Of cls_GetPromoPriceLine)
                ' Alternative product: buying Qty of the trigger product lets the buyer have
                ' SupplyAltQty of another product at a reduced price for each set.
                lstAltLinesFound = New List(Of cls_GetPromoPriceLine)
                ' Find all promotional lines which qualify for discounting
                If typPromoPrice.AllProductsFlag = YesNoType.Yes Then
                    ' For all-products promotions the set count from CheckForPromoProducts is only
                    ' capped here.
                    If decCalcQty > typPromoPrice.MaxRepeats AndAlso typPromoPrice.MaxRepeats > 0 Then
                        decCalcQty = typPromoPrice.MaxRepeats
                    End If
                Else
                    ' Sets divide by Qty alone, since no free quantity is involved. Example: Qty 2
                    ' and 5 found give floor(2.5) = 2 sets, unless MaxRepeats is 1.
                    If (iPromoQtyFound / CDec(typPromoPrice.Qty)) > typPromoPrice.MaxRepeats And typPromoPrice.MaxRepeats <> 0 Then
                        decCalcQty = typPromoPrice.MaxRepeats
                    Else
                        decCalcQty = Math.Floor(iPromoQtyFound / CDec(typPromoPrice.Qty))

                    End If
                End If

                ' Units of the alternative product to price are sets times SupplyAltQty.
                iLineQtyRemaining = decCalcQty * typPromoPrice.SupplyAltQty

                For Each tmpLine In typPriceDetails.Lines
                    With tmpLine
                        ' A line qualifies through the promotion's own alternative product, group
                        ' or style, and only in SupplyAltUOMID. Otherwise it is checked against
                        ' the AltProducts list, where a UOMID of 0 accepts any UOM.
                        If ._IsProcessed = False And (.ProductID = typPromoPrice.SupplyAltProductID Or .ProductGroupID = typPromoPrice.SupplyAltProdGroupID Or .ProductStyleID = typPromoPrice.SupplyAltProductStyleID) Then

                            If .ParamUOMID = typPromoPrice.SupplyAltUOMID Then
                                lstAltLinesFound.Add(tmpLine)
                            End If

                        ElseIf typPromoPrice.AltProducts.Count > 0 Then
                            'Check the alt product items
                            For Each iPromoProd In typPromoPrice.AltProducts
                                'Only use the line for calculation if _IsProcessed is False and the line Product OR ProductGroup or ProductStyle
                                'is the same as the Promotion one
                                If ._IsProcessed = False And (.ProductID = iPromoProd.ProductID Or .ProductGroupID = iPromoProd.ProductGroupID Or .ProductStyleID = iPromoProd.ProductStyleID) AndAlso (iPromoProd.UOMID = 0 Or .ParamUOMID = iPromoProd.UOMID) Then
                                    ' Exit For keeps a line from being added once for each
                                    ' matching alternative entry.
                                    lstAltLinesFound.Add(tmpLine)
                                    Exit For
                                End If
                            Next
                        End If
                    End With
                Next

                While iLineQtyRemaining > 0
                    ' GetMinPriceLine returns a blank line with ID 0, not Nothing, when no unused
                    ' line is left, so the ID test is what ends this loop.
                    tmpLine = GetMinPriceLine(lstAltLinesFound, typConnection)

                    'no valid lines found in the line price
                    If tmpLine Is Nothing OrElse tmpLine.ID = 0 Then Exit While

                    ' Alternative lines are counted in plain units; no multiplier is applied here.
                    If tmpLine.Qty > iLineQtyRemaining Then
                        iLineValue = iLineQtyRemaining
                    Else
                        iLineValue = tmpLine.Qty
                    End If

                    ' A SupplyAltDiscount above zero is a discount, either a percentage of the
                    ' line price or a fixed amount; otherwise SupplyAltPrice is a target price.
                    ' Example: price 12 with SupplyAltPrice 8 gives -4 per unit; 25% of 12 gives
                    ' -3.
                    If typPromoPrice.SupplyAltDiscount > 0 Then
                        If typPromoPrice.SupplyAltDiscountPercFlag = YesNoType.Yes Then
                            iSupplyAltValue = gcmlFunction.RoundNumber((typPromoPrice.SupplyAltDiscount / 100) * tmpLine.UnitPrice, -1) * -1
                        Else
                            iSupplyAltValue = typPromoPrice.SupplyAltDiscount * -1
                        End If
                    Else
                        iSupplyAltValue = typPromoPrice.SupplyAltPrice - tmpLine.UnitPrice
                    End If

                    ' Credits of the same amount one after another are merged into one result line
                    ' by adding up their quantities.
                    If lstReplacementsMade.Count > 0 AndAlso lstReplacementsMade(lstReplacementsMade.Count - 1).UnitPrice = iSupplyAltValue Then
                        'Same product, so we'll add up the quantity
                        lstReplacementsMade(lstReplacementsMade.Count - 1).Qty += iLineValue
                    Else
                        'Found a product so lets record it.
                        datLineResult = GetPromoResultLine(typPriceDetails, iLineValue, iSupplyAltValue, typPromoPrice, tmpLine.TaxID, typConnection)
                        lstReplacementsMade.Add(datLineResult)
                        If datLineResult.Param_UOMID = 0 Then datLineResult.Param_UOMID = tmpLine.ParamUOMID
                    End If
                    ' Alternative lines join the affected list, so the discount is later spread
                    ' over them as well.
                    lstAffectedProducts.Add(tmpLine)

                    tmpLine._IsProcessed = True

                    iLineQtyRemaining -= iLineValue

                    ' Set inside the loop, so the result becomes True once at least one
                    ' alternative line has been credited.
                    ProcessPromoPrice = True

                End While

                ' No alternative line was found in the order, so the promotion does not apply.
                If lstReplacementsMade.Count = 0 Then
                    Return False
                End If

                typResults.NewLines.AddRange(lstReplacementsMade)

            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
            ' Clearing PricedOK on the result is how the callers learn of a failure, since the
            ' Boolean return alone does not separate errors from promotions that do not apply.
            typResults.PricedOK = False
        End Try

    End Function

    ''' <summary>
    ''' Adds up the quantity of unused lines that match the promotion's own product, group or style
    ''' in its UOM, plus lines that match its product list (weighted by each entry's multiplier).
    ''' Each matching line is recorded in both lists.
    ''' </summary>
    Private Shared Function GetOrderPromoQty(typPriceDetails As cls_GetPromoPriceHeader, typPromoPrice As cls_PromotionPrice,
                                             lstLinesFound As List(Of cls_GetPromoPriceLine), lstAffectedProducts As List(Of cls_GetPromoPriceLine), ByVal typConnection As clsConnectionVars) As Decimal

        Try

            For Each iLine As cls_GetPromoPriceLine In typPriceDetails.Lines
                'If the product is the same as the Promotion product or its

                If iLine._IsProcessed = False Then

                    ' A line matches on any one of product, group or style; lines without a style
                    ' were set to -1 earlier, so a promotion with no style does not match them by
                    ' style.
                    If iLine.ProductID = typPromoPrice.ProductID Or iLine.ProductGroupID = typPromoPrice.ProductGroupID Or iLine.ProductStyleID = typPromoPrice.ProductStyleID Then
                        If iLine.ParamUOMID = typPromoPrice.UOMID Then

                            GetOrderPromoQty += iLine.Qty

                            lstLinesFound.Add(iLine)
                            lstAffectedProducts.Add(iLine)

                        End If
                    End If

                    ' Each line is checked against the product list separately from the test
                    ' above.
                    If typPromoPrice.MultipleProductsFlag <> YesNoType.No Then
                        For Each iPromoProduct As cls_PromotionPriceProduct In typPromoPrice.Products
                            If (iPromoProduct.ProductID = iLine.ProductID Or iPromoProduct.ProductGroupID = iLine.ProductGroupID Or iPromoProduct.ProductStyleID = iLine.ProductStyleID) And iLine.ParamUOMID = iPromoProduct.UOMID Then

                                ' Days since the last order default to 9999 when there is no
                                ' history row or date, so any MinOrderDays below that lets the
                                ' line count.
                                Dim dtValue As Integer = 9999

                                If iPromoProduct.MinOrderDays > 0 Then
                                    ' The history view is filtered to this entry's product, group
                                    ' and style, and its first row gives the days since the
                                    ' customer last ordered it. Example: MinOrderDays 60 fails at
                                    ' 30 days and passes at 90.
                                    typPriceDetails.SalesOrderHistory.RowFilter = " ProductID = " & iPromoProduct.ProductID & " AND ProductGroupID = " & iPromoProduct.ProductGroupID & " AND ProductStyleID = " & iPromoProduct.ProductStyleID
                                    If typPriceDetails.SalesOrderHistory.Count > 0 AndAlso Not IsDBNull(typPriceDetails.SalesOrderHistory(0)("LastOrderDate")) Then dtValue = typPriceDetails.OrderDate.Subtract(typPriceDetails.SalesOrderHistory(0)("LastOrderDate")).Days
                                End If

                                If iPromoProduct.MinOrderDays < dtValue Then
                                    If iPromoProduct.Multiplier > 0 Then
                                        GetOrderPromoQty += (iLine.Qty * iPromoProduct.Multiplier)
                                    Else
                                        GetOrderPromoQty += iLine.Qty
                                    End If
                                    ' The multiplier is kept on the line so the later unit
                                    ' conversions use it; 0 is turned into 1.
                                    iLine._Multiplier = iPromoProduct.Multiplier
                                    If iLine._Multiplier = 0 Then iLine._Multiplier = 1
                                    lstLinesFound.Add(iLine)
                                    lstAffectedProducts.Add(iLine)
                                    ' Only the first matching product-list entry counts for a
                                    ' line.
                                    Exit For
                                Else
                                    'Min days not satisfied so not include qty in the promo.
                                End If


                            End If
                        Next
                    End If

                End If
            Next

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
            ' After an exception the qualifying quantity is 0, so the promotion fails its quantity
            ' test.
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' For all-products promotions, every entry in Products must be met by unused lines that add up
    ''' to at least its Quantity. The set count returned through decQtyMultiple is the smallest
    ''' whole number of sets over all entries. Example: A needs 2 and has 5 (2 sets), B needs 3 and
    ''' has 4 (1 set), giving 1.
    ''' </summary>
    Private Shared Function CheckForPromoProducts(typPromoPrice As cls_PromotionPrice, typPriceDetails As cls_GetPromoPriceHeader, ByRef lstAffectedProducts As List(Of cls_GetPromoPriceLine), ByVal typConnection As clsConnectionVars, ByRef decQtyMultiple As Decimal) As Boolean

        Try
            'Check to see if the orders contains ALL products on a promoneeds   
            Dim bFound As Boolean
            Dim iPromoQty As Decimal
            Dim iQtyMult As Integer
            Dim lstPromoLines As New List(Of cls_GetPromoPriceLine)

            ' With an empty Products list the loop does not run, and the function returns True
            ' with a set count of 0.
            For Each iPromoProduct As cls_PromotionPriceProduct In typPromoPrice.Products
                bFound = False
                iPromoQty = 0

                For Each iLine As cls_GetPromoPriceLine In typPriceDetails.Lines
                    'If the product is the same as the Promotion product or its

                    If (iLine.ProductID = iPromoProduct.ProductID Or iLine.ProductGroupID = iPromoProduct.ProductGroupID Or iLine.ProductStyleID = iPromoProduct.ProductStyleID) And iLine.ParamUOMID = iPromoProduct.UOMID And iLine._IsProcessed = False Then
                        ' All matching lines are added up without stopping at the threshold, so
                        ' the set count reflects the full quantity ordered.
                        iPromoQty += iLine.Qty

                        lstPromoLines.Add(iLine)

                        If iPromoQty >= iPromoProduct.Quantity Then
                            bFound = True

                        End If
                    End If
                Next

                ' Any single entry falling short fails the whole promotion, and no lines are added
                ' to lstAffectedProducts.
                If bFound = False Then Return False

                'Check to see how many lotsof iPromoProduct.Quantity need to be applied. If this is less than another then apply this to the total per product.
                Dim tmpQtyMult As Integer = CInt(Math.Floor(iPromoQty / iPromoProduct.Quantity))

                ' An iQtyMult of 0 means nothing is set yet, so the first entry sets it and later
                ' entries can only lower it.
                If tmpQtyMult < iQtyMult Or iQtyMult = 0 Then iQtyMult = tmpQtyMult

            Next

            'If THis point is reached then ALL proms have been found so apply promotion.
            lstAffectedProducts.AddRange(lstPromoLines)

            ' The set count goes back through the ByRef parameter, which ProcessPromoPrice passes
            ' as decCalcQty.
            decQtyMultiple = iQtyMult

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
            Return False
        End Try


        Return True


    End Function

    ''' <summary>
    ''' Works out how many whole sets of the matching product-list entry one line holds. Example:
    ''' line qty 7 and entry quantity 3 give 2. If several entries match, the last one wins; no
    ''' match gives 0.
    ''' </summary>
    Private Shared Function GetLineMultipleFromProductsList(typLine As cls_GetPromoPriceLine, typPromoPrice As cls_PromotionPrice, ByVal typConnection As clsConnectionVars) As Decimal
        Try
            Dim iMult As Integer

            For Each iPromoProduct As cls_PromotionPriceProduct In typPromoPrice.Products
                If (typLine.ProductID = iPromoProduct.ProductID Or typLine.ProductGroupID = iPromoProduct.ProductGroupID Or typLine.ProductStyleID = iPromoProduct.ProductStyleID) And typLine.ParamUOMID = iPromoProduct.UOMID And typLine._IsProcessed = False Then
                    iMult = CInt(Math.Floor(typLine.Qty / iPromoProduct.Quantity))
                End If
            Next

            Return iMult

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' This function gets the minimum unit price from the list of line descriptors found and returns the line itself.
    ''' </summary>
    ''' <param name="lstLinesFound">All the promotion lines satisfying the condition.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetMinPriceLine(lstLinesFound As List(Of cls_GetPromoPriceLine), ByVal typConnection As clsConnectionVars) As cls_GetPromoPriceLine
        ' Starts as an empty line, so callers get an object with ID 0 rather than Nothing when
        ' every candidate is used.
        GetMinPriceLine = New cls_GetPromoPriceLine
        Try

            Dim decMinValue As Decimal

            For Each iLineDescriptor In lstLinesFound
                'THe Min promotion line in which this price will be applied is the unit price which is less per item than any other.
                If iLineDescriptor._IsProcessed = True Then Continue For

                ' A multiplier of 0 is turned into 1 on the line itself, so the price per unit
                ' never divides by zero.
                If iLineDescriptor._Multiplier = 0 Then iLineDescriptor._Multiplier = 1

                ' A decMinValue of 0 is read as "no minimum yet", so a line priced 0 does not keep
                ' the minimum and the next line replaces it.
                If decMinValue = 0 Then
                    'First in the list so default to the minimum price 
                    decMinValue = iLineDescriptor.UnitPrice / iLineDescriptor._Multiplier
                    GetMinPriceLine = iLineDescriptor
                ElseIf iLineDescriptor.UnitPrice / iLineDescriptor._Multiplier < decMinValue Then
                    'Found a cheaper product price so replace.
                    GetMinPriceLine = iLineDescriptor
                    decMinValue = iLineDescriptor.UnitPrice / iLineDescriptor._Multiplier
                End If
            Next

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds one credit line posted against the header's promotion product. It carries the
    ''' promotion description, the given qty, price and tax, and the promotion ID that the
    ''' reconciliation in the callers matches on.
    ''' </summary>
    Private Shared Function GetPromoResultLine(typPriceDetails As cls_GetPromoPriceHeader, decQty As Decimal,
                                               decPrice As Decimal, typPromo As cls_PromotionPrice, lTaxID As Long, ByVal typConnection As clsConnectionVars) As cls_GetPromoPriceResultLine

        GetPromoResultLine = New cls_GetPromoPriceResultLine

        Try
            GetPromoResultLine.ProductID = typPriceDetails.PromoProductID
            GetPromoResultLine.ProductDesc = typPromo.Description
            GetPromoResultLine.UnitPrice = decPrice
            GetPromoResultLine.Qty = decQty
            ' Alternative-product promotions post in the alternative UOM; the PROMOTION_TYPE
            ' parameter maps the enum value to the stored type ID for the comparison.
            If typPromo.PromotionTypeID = DBStructure.clsParamVar.GetID(typConnection, "PROMOTION_TYPE", ePromotionType.SupplyAltProduct, ReturnTypes.NumField1, False) Then
                GetPromoResultLine.Param_UOMID = typPromo.SupplyAltUOMID
            Else

                GetPromoResultLine.Param_UOMID = typPromo.UOMID
            End If
            GetPromoResultLine.TaxID = lTaxID ' VatRateID
            GetPromoResultLine.PromotionPriceID = typPromo.ID


        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Function

    'Get the Last Order with the product be the customerID
    Public Shared Function GetSalesOrderHistory(lCustomerID As Long, lCustomerGroupID As Long, lCustomerAltGroupID As Long, dteOrderDate As DateTime, lExceptID As Long, ByVal typConnection As clsConnectionVars) As DataView

        ' Builds one row for each product, group or style entry of sales promotions that have a
        ' MinOrderDays and apply to this customer. Each row holds the customer's latest order date
        ' for that entry, from orders that are not cancelled.
        Try
            Dim dvSalesOrderHistory As DataView = Nothing

            Dim sSQLProductHistory As String = ""
            ' The customer ID is added as a constant column, so the blank row added below can
            ' still carry it.
            sSQLProductHistory = " SELECT Lines.ProductID, Lines.ProductGroupID , " & lCustomerID & " AS CustomerID, Lines.ProductStyleID "

            ' Subquery run for each row: the latest order date over this customer's orders, except
            ' order lExceptID, whose lines match the entry by group, style or product; an entry
            ' field of 0 is left out of the match.
            sSQLProductHistory &= "  ,(SELECT Max(SalesOrder.OrderDate) FROM SalesOrderLine " & vbNewLine
            sSQLProductHistory &= " INNER JOIN SalesOrder ON SalesOrder.ID = SalesOrderLine.SalesOrderID " & vbNewLine
            sSQLProductHistory &= " INNER JOIN Product ON Product.ID = SalesOrderLine.ProductID " & vbNewLine
            ' The cancelled status is looked up through the SALES_ORDER_PHYSICAL_STATUS parameter,
            ' so cancelled orders never count as a last order.
            sSQLProductHistory &= " WHERE SalesOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "SALES_ORDER_PHYSICAL_STATUS", ePhysicalState.Cancelled, ReturnTypes.NumField1, False)
            sSQLProductHistory &= " AND SalesOrder.ID <> " & lExceptID & vbNewLine
            sSQLProductHistory &= " AND SalesOrder.CustomerID = " & lCustomerID & vbNewLine
            sSQLProductHistory &= " AND ((Lines.ProductGroupID > 0 AND Product.ProductGroupID  = Lines.ProductGroupID) " & vbNewLine
            sSQLProductHistory &= " OR (Lines.ProductStyleID > 0 AND Product.ProductStyleID = Lines.ProductStyleID) " & vbNewLine
            sSQLProductHistory &= " OR (Lines.ProductID > 0 AND SalesOrderLine.ProductID = Lines.ProductID)) ) AS LastOrderDate " & vbNewLine

            sSQLProductHistory &= " FROM ( " & vbNewLine

            sSQLProductHistory &= "   SELECT "
            sSQLProductHistory &= "     PromotionPriceProduct.ProductID " & vbNewLine
            sSQLProductHistory &= "   , PromotionPriceProduct.ProductGroupID "
            sSQLProductHistory &= "   , PromotionPriceProduct.ProductStyleID "
            sSQLProductHistory &= "  FROM PromotionPrice " & vbNewLine
            sSQLProductHistory &= "  INNER JOIN PromotionPriceProduct ON PromotionPriceProduct.PromotionPriceID = PromotionPrice.ID " & vbNewLine

            ' The customer link table is joined only for promotions with MultipleCustomersFlag 1,
            ' and only on rows for this customer or its groups.
            sSQLProductHistory &= " LEFT JOIN PromotionPriceCustomer ON PromotionPrice.MultipleCustomersFlag = 1" & vbNewLine
            sSQLProductHistory &= " AND PromotionPriceCustomer.PromotionPriceID = PromotionPrice.ID " & vbNewLine
            sSQLProductHistory &= " AND (PromotionPriceCustomer.CustomerID = " & lCustomerID & vbNewLine
            sSQLProductHistory &= " OR PromotionPriceCustomer.CustomerGroupID IN(" & lCustomerGroupID
            If lCustomerAltGroupID > 0 Then sSQLProductHistory &= "," & lCustomerAltGroupID
            sSQLProductHistory &= "))" & vbNewLine

            sSQLProductHistory &= "  WHERE PromotionPrice.PriceType = " & ePromotionPriceType.SalesOrder & vbNewLine
            sSQLProductHistory &= " AND PromotionPriceProduct.MinOrderDays > 0 " & vbNewLine
            ' A promotion counts if it is general, aimed at this customer or its groups, or lists
            ' the customer in the link table.
            sSQLProductHistory &= " AND ((PromotionPrice.CustomerID = 0 AND PromotionPrice.CustomerGroupID = 0 AND PromotionPrice.MultipleCustomersFlag = 0)" & vbNewLine
            sSQLProductHistory &= " OR PromotionPrice.CustomerID = " & lCustomerID & vbNewLine
            sSQLProductHistory &= " OR PromotionPrice.CustomerGroupID IN(" & lCustomerGroupID

            If lCustomerAltGroupID > 0 Then sSQLProductHistory &= ", " & lCustomerAltGroupID

            sSQLProductHistory &= " ) " & vbNewLine

            sSQLProductHistory &= " OR PromotionPriceCustomer.ID IS NOT NULL ) " & vbNewLine
            sSQLProductHistory &= " ) AS Lines "

            Dim rsProducts As DataSet = typConnection.dbcConnector.GetDataSet(sSQLProductHistory)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(rsProducts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    'ADD Empty row to the dataview to avoid further sql calls when there are no lines to find the last date for.
                    If rsProducts.Tables(0).Rows.Count = 0 Then
                        rsProducts.Tables(0).Rows.Add(rsProducts.Tables(0).NewRow)
                        rsProducts.Tables(0).Rows(0)("CustomerID") = lCustomerID
                    End If

                    ' On a database error the function returns Nothing, so CalcPromoPrice queries
                    ' again on the next call because the header still has no history.
                    dvSalesOrderHistory = New DataView(rsProducts.Tables(0))
            End Select

            Return dvSalesOrderHistory

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Spreads the promotion's _TotalDiscount over the affected lines in proportion to each line's
    ''' value, rounds each share, and puts the rounding difference on the last line. Example: 10
    ''' over lines worth 20 and 10 gives 6.67 and 3.33; three equal lines give 3.33, 3.33 and 3.34.
    ''' </summary>
    Private Shared Sub ApportionDiscountToLines(typPromo As cls_PromotionPrice, lstAffectedProducts As List(Of cls_GetPromoPriceLine), ByVal typConnection As clsConnectionVars)

        Try
            Dim sum As Decimal
            Dim decPerct As Decimal
            Dim decPromValue As Decimal
            Dim decTotalValue As Decimal
            ' The number of decimal places comes from the PRECISIONS_FOR_RESULT client preference;
            ' 0 falls back to 2.
            Dim iPrecisionNumOfDecimals As Integer = DBStructure.clsClientPreferences.GetClientPrefDefaultID("PRECISIONS_FOR_RESULT", typConnection)      'PRICE ROUNDING


            If iPrecisionNumOfDecimals = 0 Then iPrecisionNumOfDecimals = 2

            For Each iLine In lstAffectedProducts
                decTotalValue += (iLine.UnitPrice * iLine.Qty)
            Next

            'Now Apportion the Discount across all the lines
            For Each iLine In lstAffectedProducts

                'Percantage of the whole
                If decTotalValue = 0 Then
                    ' A zero order value gives every line a share of 0, so the whole discount
                    ' lands on the last line through the remainder step.
                    decPerct = 0
                Else
                    decPerct = (iLine.UnitPrice * iLine.Qty) / decTotalValue
                End If


                decPromValue = gcmlFunction.RoundNumber(decPerct * typPromo._TotalDiscount, iPrecisionNumOfDecimals)

                iLine.PromoDiscValue = decPromValue

                sum += decPromValue

            Next

            If sum <> typPromo._TotalDiscount Then
                ' This needs at least one line; with an empty list and a non-zero discount the
                ' index is -1, and the exception is reported through the handler.
                lstAffectedProducts(lstAffectedProducts.Count - 1).PromoDiscValue += (typPromo._TotalDiscount - sum)
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
End Namespace
