' Builds T-SQL text for the ProductPriceLevel table and loads rows from it. Two pivot builders
' return, for a date, the latest price of each level per product (or product group) and UOM, with
' one column per level. Save builders wrap the private Update and Insert builders in an IF EXISTS
' ... ELSE batch, and the style builder updates or inserts for every product of a style.
' GetLatest_ProductPriceLevel runs a query and hands the DataSet to Populate_ProductPriceLevel to
' map one row into a cls_ProductPriceLevel. Every builder appends to its own return variable
' inside a Try, and on an exception it calls Err_Handler with the method name and returns the text
' built so far.
Option Strict On
Option Explicit On

Imports CentralHandlerLibrary.Handler

Namespace Pricing
''' <summary>
''' Contains only Shared functions and no fields, so callers never create an instance. The only
''' thing shared between calls is the connection object each call is given, which supplies Date2SQL,
''' GetDataSet, the error handler and the current UserID.
''' </summary>
Public Class clsProductPriceLevel

    ''' <summary>
    ''' Builds a pivot with one row per ProductID and UOMID (EffectiveDate is the latest of its
    ''' levels' dates), and one column per price
    ''' level named by that level's ID. On any exception Err_Handler is called and the text built so
    ''' far is returned, which is an empty string if the failure came before the SELECT started.
    ''' </summary>
    Public Shared Function GetSQL_ProductPriceLevels(ByVal typPriceLevel() As cls_PriceLevel _
                                                     , ByVal dteEffectiveDate As Date _
                                                     , ByVal typConnection As DBStructure.clsConnectionVars) As String
        GetSQL_ProductPriceLevels = ""

        Try
            Dim sSQLdteEffectiveDate As String = ""

            ' The date is formatted once and reused in both the outer filter and the correlated
            ' subquery, so both comparisons use the same literal.
            sSQLdteEffectiveDate = typConnection.dbcConnector.Date2SQL(dteEffectiveDate)

            GetSQL_ProductPriceLevels = " SELECT " & vbNewLine
            GetSQL_ProductPriceLevels &= "  ProductID " & vbNewLine
            GetSQL_ProductPriceLevels &= " ,UOMID " & vbNewLine
            ' Each inner row carries the date of its own level's latest row, so MAX reports the
            ' newest of them. For example, if level 3 last changed on day 5 and level 7 on day 9,
            ' the output row shows day 9.
            GetSQL_ProductPriceLevels &= " ,MAX(EffectiveDate) AS [EffectiveDate] " & vbNewLine

            ' The outer SUM collapses the inner rows into one row per product and UOM. Each inner
            ' row has a price in its own level's column and 0 in every other level's column. For
            ' example, with levels 3 and 7 and inner rows (3: 4.50, 7: 0) and (3: 0, 7: 5.25), the
            ' output is (4.50, 5.25). With an empty array, no level columns are emitted.
            For i As Integer = 0 To typPriceLevel.Length - 1
                GetSQL_ProductPriceLevels &= "   , SUM([" & typPriceLevel(i).ID & "]) AS [" & typPriceLevel(i).ID & "] " & vbNewLine
            Next

            GetSQL_ProductPriceLevels &= " FROM " & vbNewLine
            GetSQL_ProductPriceLevels &= " (" & vbNewLine
            GetSQL_ProductPriceLevels &= "   SELECT " & vbNewLine
            GetSQL_ProductPriceLevels &= "       ProductID " & vbNewLine
            GetSQL_ProductPriceLevels &= "       ,UOMID " & vbNewLine
            GetSQL_ProductPriceLevels &= "       ,EffectiveDate " & vbNewLine

            For i As Integer = 0 To typPriceLevel.Length - 1
                ' The inner query groups by PriceLevelID, so each inner row belongs to one level.
                ' The CASE puts that level's SUM(Price) under its own column and 0 elsewhere. A
                ' product with no row for a level ends up with 0 for it, not NULL. Each level ID
                ' is written into the SQL exactly as it reads, both as the compared value and as
                ' the bracketed column name.
                GetSQL_ProductPriceLevels &= "       , CASE WHEN PriceLevelID = " & typPriceLevel(i).ID & " THEN SUM(Price) ELSE 0 END " & " AS [" & typPriceLevel(i).ID & "] " & vbNewLine
            Next

            GetSQL_ProductPriceLevels &= "   FROM [ProductPriceLevel] PPL " & vbNewLine
            ' This append ends with no newline, and the next fragments begin with spaces, which
            ' keeps the SQL tokens separated.
            GetSQL_ProductPriceLevels &= "   WHERE "
            GetSQL_ProductPriceLevels &= "       [EffectiveDate] <= " & sSQLdteEffectiveDate
            ' The correlated subquery keeps, for each product, UOM and level, only the row with
            ' the latest EffectiveDate on or before the given date. Levels last changed on
            ' different dates still fold into one output row.
            GetSQL_ProductPriceLevels &= "       AND [ID] = (SELECT TOP 1 [ID] FROM [ProductPriceLevel] PPL_IN WHERE PPL_IN.ProductID = PPL.ProductID AND PPL_IN.UOMID = PPL.UOMID"
            GetSQL_ProductPriceLevels &= " AND PPL_IN.PriceLevelID = PPL.PriceLevelID AND [EffectiveDate] <= " & sSQLdteEffectiveDate & " ORDER BY EffectiveDate DESC) " & vbNewLine
            ' After the subquery filter there is at most one row per product, UOM and level, so
            ' SUM(Price) in each inner group is that single row's price.
            GetSQL_ProductPriceLevels &= "   GROUP BY " & vbNewLine
            GetSQL_ProductPriceLevels &= "       ProductID " & vbNewLine
            GetSQL_ProductPriceLevels &= "       ,UOMID " & vbNewLine
            GetSQL_ProductPriceLevels &= "       ,EffectiveDate " & vbNewLine
            GetSQL_ProductPriceLevels &= "       ,PriceLevelID " & vbNewLine
            GetSQL_ProductPriceLevels &= " )" & vbNewLine
            ' The derived table needs an alias for SQL Server to accept it. It reuses the table
            ' name, so the outer columns read unqualified.
            GetSQL_ProductPriceLevels &= " AS [ProductPriceLevel] " & vbNewLine
            ' The outer query groups only by ProductID and UOMID, not by date or level, so levels
            ' last changed on different dates fold together.
            GetSQL_ProductPriceLevels &= " GROUP BY " & vbNewLine
            GetSQL_ProductPriceLevels &= "  ProductID " & vbNewLine
            GetSQL_ProductPriceLevels &= " ,UOMID " & vbNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the same pivot as GetSQL_ProductPriceLevels, keyed by ProductGroupID instead of
    ''' ProductID, from the same ProductPriceLevel table. Under SQL's usual NULL comparison, rows
    ''' whose ProductGroupID is NULL never equal themselves in the subquery and so drop out. On any
    ''' exception the text built so far is returned.
    ''' </summary>
    Public Shared Function GetSQL_ProductGroupPriceLevels(ByVal typPriceLevel() As cls_PriceLevel _
                                                     , ByVal dteEffectiveDate As Date _
                                                     , ByVal typConnection As DBStructure.clsConnectionVars) As String
        GetSQL_ProductGroupPriceLevels = ""

        Try
            Dim sSQLdteEffectiveDate As String = ""

            ' This is formatted once and used both in the outer filter and inside the subquery.
            sSQLdteEffectiveDate = typConnection.dbcConnector.Date2SQL(dteEffectiveDate)

            GetSQL_ProductGroupPriceLevels = " SELECT " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= "  ProductGroupID " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= " ,UOMID " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= " ,MAX(EffectiveDate) AS [EffectiveDate] " & vbNewLine

            For i As Integer = 0 To typPriceLevel.Length - 1
                GetSQL_ProductGroupPriceLevels &= "   , SUM([" & typPriceLevel(i).ID & "]) AS [" & typPriceLevel(i).ID & "] " & vbNewLine
            Next

            GetSQL_ProductGroupPriceLevels &= " FROM " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= " (" & vbNewLine
            GetSQL_ProductGroupPriceLevels &= "   SELECT " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= "       ProductGroupID " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= "       ,UOMID " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= "       ,EffectiveDate " & vbNewLine

            For i As Integer = 0 To typPriceLevel.Length - 1
                GetSQL_ProductGroupPriceLevels &= "       , CASE WHEN PriceLevelID = " & typPriceLevel(i).ID & " THEN SUM(Price) ELSE 0 END " & " AS [" & typPriceLevel(i).ID & "] " & vbNewLine
            Next

            GetSQL_ProductGroupPriceLevels &= "   FROM [ProductPriceLevel] PPL " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= "   WHERE "
            GetSQL_ProductGroupPriceLevels &= "       [EffectiveDate] <= " & sSQLdteEffectiveDate
            ' The correlation keys here are ProductGroupID, UOMID and PriceLevelID, so the latest
            ' row on or before the date is chosen per group, UOM and level.
            GetSQL_ProductGroupPriceLevels &= "       AND [ID] = (SELECT TOP 1 [ID] FROM [ProductPriceLevel] PPL_IN WHERE PPL_IN.ProductGroupID = PPL.ProductGroupID "
            GetSQL_ProductGroupPriceLevels &= " AND PPL_IN.UOMID = PPL.UOMID AND PPL_IN.PriceLevelID = PPL.PriceLevelID AND [EffectiveDate] <= " & sSQLdteEffectiveDate & " ORDER BY EffectiveDate DESC) " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= "   GROUP BY " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= "       ProductGroupID " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= "       ,UOMID " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= "       ,EffectiveDate " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= "       ,PriceLevelID " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= " )" & vbNewLine
            GetSQL_ProductGroupPriceLevels &= " AS [ProductPriceLevel] " & vbNewLine
            ' The final grouping by ProductGroupID and UOMID yields one row per group and UOM,
            ' with each level's price summed from rows that are zero for the other levels.
            GetSQL_ProductGroupPriceLevels &= " GROUP BY " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= "  ProductGroupID " & vbNewLine
            GetSQL_ProductGroupPriceLevels &= " ,UOMID " & vbNewLine
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns one INSERT statement with every value spliced in as a literal. sEffectiveDate is
    ''' inserted as given, so it must already be a SQL date literal, such as Date2SQL output.
    ''' ProductGroupID is not set here. LastUpdated comes from the server clock and UserID comes
    ''' from the handler. This builder is called only from GetSQL_SaveProductPriceLevel.
    ''' </summary>
    Private Shared Function GetSQL_InsertProductPriceLevel(ByVal lProductID As Long _
                                                         , ByVal lUOMID As Long _
                                                         , ByVal sEffectiveDate As String _
                                                         , ByVal lPriceLevelID As Long _
                                                         , ByVal decPrice As Decimal _
                                                         , ByVal typConnection As DBStructure.clsConnectionVars _
                                                         ) As String
        GetSQL_InsertProductPriceLevel = ""

        Try
            GetSQL_InsertProductPriceLevel &= " INSERT INTO [ProductPriceLevel] "
            GetSQL_InsertProductPriceLevel &= " ( "
            GetSQL_InsertProductPriceLevel &= "  ProductID "
            GetSQL_InsertProductPriceLevel &= " ,UOMID "
            GetSQL_InsertProductPriceLevel &= " ,EffectiveDate "
            GetSQL_InsertProductPriceLevel &= " ,PriceLevelID "
            GetSQL_InsertProductPriceLevel &= " ,Price "
            GetSQL_InsertProductPriceLevel &= " ,LastUpdated "
            GetSQL_InsertProductPriceLevel &= " ,UserID "
            GetSQL_InsertProductPriceLevel &= " ) "
            GetSQL_InsertProductPriceLevel &= " VALUES "
            GetSQL_InsertProductPriceLevel &= " ( "
            GetSQL_InsertProductPriceLevel &= " " & lProductID
            GetSQL_InsertProductPriceLevel &= " ," & lUOMID
            GetSQL_InsertProductPriceLevel &= " ," & sEffectiveDate
            GetSQL_InsertProductPriceLevel &= " ," & lPriceLevelID
            ' Invariant culture always writes a period as the decimal separator. Under a culture
            ' that uses a comma, 12.5 would become "12,5", which the VALUES list would read as two
            ' values and fail on the column count.
            GetSQL_InsertProductPriceLevel &= " ," & decPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
            GetSQL_InsertProductPriceLevel &= " ,getdate() "
            ' UserID is taken from the handler when the SQL is built, not when it runs.
            GetSQL_InsertProductPriceLevel &= " ," & typConnection.chlHandler.UserID
            GetSQL_InsertProductPriceLevel &= " ) " & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns an UPDATE that changes only Price, LastUpdated and UserID. It matches on the exact
    ''' ProductID, UOMID, EffectiveDate and PriceLevelID, so it affects every row sharing those four
    ''' values. The date text is compared as given, so it must be a SQL literal. This builder is
    ''' called only from GetSQL_SaveProductPriceLevel.
    ''' </summary>
    Private Shared Function GetSQL_UpdateProductPriceLevel(ByVal lProductID As Long _
                                                           , ByVal lUOMID As Long _
                                                           , ByVal sEffectiveDate As String _
                                                           , ByVal lPriceLevelID As Long _
                                                           , ByVal decPrice As Decimal _
                                                           , ByVal typConnection As DBStructure.clsConnectionVars _
                                                           ) As String
        GetSQL_UpdateProductPriceLevel = ""

        Try
            GetSQL_UpdateProductPriceLevel &= " UPDATE [ProductPriceLevel] "
            GetSQL_UpdateProductPriceLevel &= " SET "
            ' Invariant formatting keeps a comma out of the number, since a comma here would end
            ' the assignment and break the SET list.
            GetSQL_UpdateProductPriceLevel &= "  Price = " & decPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
            GetSQL_UpdateProductPriceLevel &= "  ,LastUpdated = getdate() "
            GetSQL_UpdateProductPriceLevel &= "  ,UserID = " & typConnection.chlHandler.UserID
            GetSQL_UpdateProductPriceLevel &= " WHERE "
            GetSQL_UpdateProductPriceLevel &= "  ProductID = " & lProductID
            GetSQL_UpdateProductPriceLevel &= "  AND UOMID = " & lUOMID
            GetSQL_UpdateProductPriceLevel &= "  AND EffectiveDate = " & sEffectiveDate
            GetSQL_UpdateProductPriceLevel &= "  AND PriceLevelID = " & lPriceLevelID & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This is the product-group counterpart of the product insert. It fills ProductGroupID and
    ''' leaves ProductID unset, in the same table. It is called only from
    ''' GetSQL_SaveProductGroupPriceLevel.
    ''' </summary>
    Private Shared Function GetSQL_InsertProductGroupPriceLevel(ByVal lProductGroupID As Long _
                                                         , ByVal lUOMID As Long _
                                                         , ByVal sEffectiveDate As String _
                                                         , ByVal lPriceLevelID As Long _
                                                         , ByVal decPrice As Decimal _
                                                         , ByVal typConnection As DBStructure.clsConnectionVars _
                                                         ) As String
        GetSQL_InsertProductGroupPriceLevel = ""

        Try
            GetSQL_InsertProductGroupPriceLevel &= " INSERT INTO [ProductPriceLevel] "
            GetSQL_InsertProductGroupPriceLevel &= " ( "
            GetSQL_InsertProductGroupPriceLevel &= "  ProductGroupID "
            GetSQL_InsertProductGroupPriceLevel &= " ,UOMID "
            GetSQL_InsertProductGroupPriceLevel &= " ,EffectiveDate "
            GetSQL_InsertProductGroupPriceLevel &= " ,PriceLevelID "
            GetSQL_InsertProductGroupPriceLevel &= " ,Price "
            GetSQL_InsertProductGroupPriceLevel &= " ,LastUpdated "
            GetSQL_InsertProductGroupPriceLevel &= " ,UserID "
            GetSQL_InsertProductGroupPriceLevel &= " ) "
            GetSQL_InsertProductGroupPriceLevel &= " VALUES "
            GetSQL_InsertProductGroupPriceLevel &= " ( "
            GetSQL_InsertProductGroupPriceLevel &= " " & lProductGroupID
            GetSQL_InsertProductGroupPriceLevel &= " ," & lUOMID
            GetSQL_InsertProductGroupPriceLevel &= " ," & sEffectiveDate
            GetSQL_InsertProductGroupPriceLevel &= " ," & lPriceLevelID
            GetSQL_InsertProductGroupPriceLevel &= " ," & decPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
            GetSQL_InsertProductGroupPriceLevel &= " ,getdate() "
            GetSQL_InsertProductGroupPriceLevel &= " ," & typConnection.chlHandler.UserID
            GetSQL_InsertProductGroupPriceLevel &= " ) " & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Updates the price of group rows matching ProductGroupID, UOMID, the exact EffectiveDate
    ''' literal and PriceLevelID. It is called only from GetSQL_SaveProductGroupPriceLevel.
    ''' </summary>
    Private Shared Function GetSQL_UpdateProductGroupPriceLevel(ByVal lProductGroupID As Long _
                                                           , ByVal lUOMID As Long _
                                                           , ByVal sEffectiveDate As String _
                                                           , ByVal lPriceLevelID As Long _
                                                           , ByVal decPrice As Decimal _
                                                           , ByVal typConnection As DBStructure.clsConnectionVars _
                                                           ) As String
        GetSQL_UpdateProductGroupPriceLevel = ""

        Try
            GetSQL_UpdateProductGroupPriceLevel &= " UPDATE [ProductPriceLevel] "
            GetSQL_UpdateProductGroupPriceLevel &= " SET "
            GetSQL_UpdateProductGroupPriceLevel &= "  Price = " & decPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
            GetSQL_UpdateProductGroupPriceLevel &= "  ,LastUpdated = getdate() "
            GetSQL_UpdateProductGroupPriceLevel &= "  ,UserID = " & typConnection.chlHandler.UserID
            GetSQL_UpdateProductGroupPriceLevel &= " WHERE "
            GetSQL_UpdateProductGroupPriceLevel &= "  ProductGroupID = " & lProductGroupID
            GetSQL_UpdateProductGroupPriceLevel &= "  AND UOMID = " & lUOMID
            GetSQL_UpdateProductGroupPriceLevel &= "  AND EffectiveDate = " & sEffectiveDate
            GetSQL_UpdateProductGroupPriceLevel &= "  AND PriceLevelID = " & lPriceLevelID & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Returns an upsert batch. The IF EXISTS test uses the same four keys as the Update builder's
    ''' WHERE, so the UPDATE branch runs only when at least one row will match, and otherwise one
    ''' row is inserted. For example, saving 9.99 and then 10.49 for the same key first inserts,
    ''' then changes that row to 10.49. The date must arrive already formatted for SQL.
    ''' </summary>
    Public Shared Function GetSQL_SaveProductPriceLevel(ByVal lProductID As Long _
                                                           , ByVal lUOMID As Long _
                                                           , ByVal lPriceLevelID As Long _
                                                           , ByVal sSQLFormatted_EffectiveDate As String _
                                                           , ByVal decPrice As Decimal _
                                                           , ByVal typConnection As DBStructure.clsConnectionVars _
                                                           ) As String
        GetSQL_SaveProductPriceLevel = ""

        Try
            GetSQL_SaveProductPriceLevel &= " IF EXISTS("
            GetSQL_SaveProductPriceLevel &= "   SELECT "
            GetSQL_SaveProductPriceLevel &= "       ID "
            GetSQL_SaveProductPriceLevel &= "   FROM "
            GetSQL_SaveProductPriceLevel &= "       [ProductPriceLevel] "
            GetSQL_SaveProductPriceLevel &= "   WHERE "
            GetSQL_SaveProductPriceLevel &= "       ProductID = " & lProductID
            GetSQL_SaveProductPriceLevel &= "       AND UOMID = " & lUOMID
            ' The effective date is compared for exact equality here, unlike the pivot queries
            ' that use on-or-before, so a different date always leads to an insert.
            GetSQL_SaveProductPriceLevel &= "       AND EffectiveDate = " & sSQLFormatted_EffectiveDate
            GetSQL_SaveProductPriceLevel &= "       AND PriceLevelID = " & lPriceLevelID
            GetSQL_SaveProductPriceLevel &= " ) " & vbNewLine
            GetSQL_SaveProductPriceLevel &= " BEGIN " & vbNewLine
            ' The private builders take the date before the level ID, the reverse of this method's
            ' parameter order, so the arguments are reordered in this call.
            GetSQL_SaveProductPriceLevel &= GetSQL_UpdateProductPriceLevel(lProductID _
                                                                         , lUOMID _
                                                                         , sSQLFormatted_EffectiveDate _
                                                                         , lPriceLevelID _
                                                                         , decPrice _
                                                                         , typConnection _
                                                                         ) & vbNewLine
            GetSQL_SaveProductPriceLevel &= " END " & vbNewLine
            ' BEGIN and END wrap each branch so the single statement in each one binds to its IF
            ' or ELSE.
            GetSQL_SaveProductPriceLevel &= " ELSE " & vbNewLine
            GetSQL_SaveProductPriceLevel &= " BEGIN " & vbNewLine
            GetSQL_SaveProductPriceLevel &= GetSQL_InsertProductPriceLevel(lProductID _
                                                                         , lUOMID _
                                                                         , sSQLFormatted_EffectiveDate _
                                                                         , lPriceLevelID _
                                                                         , decPrice _
                                                                         , typConnection _
                                                                         ) & vbNewLine
            GetSQL_SaveProductPriceLevel &= " END " & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns two statements for every product whose ProductStyleID matches. The first updates
    ''' products that already have a row for this UOM, exact date and level. The second inserts a
    ''' row for the rest. For example, in a style with products 10, 11 and 12 where only 11 has a
    ''' row, 11 is updated and 10 and 12 get new rows.
    ''' </summary>
    Public Shared Function GetSQL_SaveProductStylePriceLevels(ByVal lProductStyleID As Long _
                                                              , ByVal lUOMID As Long _
                                                              , ByVal lPriceLevelID As Long _
                                                              , ByVal sSQLFormatted_EffectiveDate As String _
                                                              , ByVal decPrice As Decimal _
                                                              , ByVal typConnection As DBStructure.clsConnectionVars _
                                                           ) As String
        GetSQL_SaveProductStylePriceLevels = ""

        Try
            GetSQL_SaveProductStylePriceLevels &= " UPDATE [ProductPriceLevel] "
            GetSQL_SaveProductStylePriceLevels &= " SET "
            GetSQL_SaveProductStylePriceLevels &= "  Price = " & decPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
            GetSQL_SaveProductStylePriceLevels &= "  ,LastUpdated = getdate() "
            GetSQL_SaveProductStylePriceLevels &= "  ,UserID = " & typConnection.chlHandler.UserID
            ' This is T-SQL's UPDATE ... FROM form. The target [ProductPriceLevel] is the same
            ' table instance joined below, so only joined rows are changed.
            GetSQL_SaveProductStylePriceLevels &= " FROM Product " & vbNewLine
            ' The key filters sit in the ON clause, not in WHERE, so products without a matching
            ' row still appear, with NULL price-level columns. The two statements tell them apart
            ' by that NULL.
            GetSQL_SaveProductStylePriceLevels &= " LEFT JOIN ProductPriceLevel ON ProductPriceLevel.ProductID = Product.ID " & "AND UOMID = " & lUOMID & " AND EffectiveDate = " & sSQLFormatted_EffectiveDate
            GetSQL_SaveProductStylePriceLevels &= " AND PriceLevelID = " & lPriceLevelID & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " WHERE Product.ProductStyleID = " & lProductStyleID
            ' Requiring a non-NULL joined ID limits the update to products that already have a row
            ' for the key.
            GetSQL_SaveProductStylePriceLevels &= "  AND ProductPriceLevel.ID IS NOT NULL"

            ' This second statement follows the UPDATE in the same batch with no separator, which
            ' T-SQL accepts.
            GetSQL_SaveProductStylePriceLevels &= " INSERT INTO [ProductPriceLevel] " & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " ( " & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= "  ProductID " & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " ,UOMID " & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " ,EffectiveDate " & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " ,PriceLevelID " & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " ,Price " & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " ,LastUpdated " & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " ,UserID " & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " ) " & vbNewLine
            ' INSERT ... SELECT adds one row per selected product. Only ProductID varies from row
            ' to row; the UOM, date, level, price, timestamp and user are the same literals for
            ' every row.
            GetSQL_SaveProductStylePriceLevels &= " SELECT " & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= "   Product.ID " & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " ," & lUOMID & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " ," & sSQLFormatted_EffectiveDate & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " ," & lPriceLevelID & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " ," & decPrice.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " ,getdate() " & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " ," & typConnection.chlHandler.UserID & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " FROM Product " & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " LEFT JOIN ProductPriceLevel ON ProductPriceLevel.ProductID = Product.ID " & "AND UOMID = " & lUOMID & " AND EffectiveDate = " & sSQLFormatted_EffectiveDate
            GetSQL_SaveProductStylePriceLevels &= " AND PriceLevelID = " & lPriceLevelID & vbNewLine
            GetSQL_SaveProductStylePriceLevels &= " WHERE Product.ProductStyleID = " & lProductStyleID
            ' Keeps only products whose join found no row, so no product receives a duplicate for
            ' this UOM, date and level.
            GetSQL_SaveProductStylePriceLevels &= " AND ProductPriceLevel.ID IS NULL "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' This is the product-group upsert. It checks for a row with the same group, UOM, exact date
    ''' literal and level, then updates it or inserts one through the private group builders. The
    ''' date must already be SQL-formatted.
    ''' </summary>
    Public Shared Function GetSQL_SaveProductGroupPriceLevel(ByVal lProductGroupID As Long _
                                                             , ByVal lUOMID As Long _
                                                             , ByVal lPriceLevelID As Long _
                                                             , ByVal sSQLFormatted_EffectiveDate As String _
                                                             , ByVal decPrice As Decimal _
                                                             , ByVal typConnection As DBStructure.clsConnectionVars _
                                                             ) As String
        GetSQL_SaveProductGroupPriceLevel = ""

        Try
            GetSQL_SaveProductGroupPriceLevel &= " IF EXISTS("
            GetSQL_SaveProductGroupPriceLevel &= "   SELECT "
            GetSQL_SaveProductGroupPriceLevel &= "       ID "
            GetSQL_SaveProductGroupPriceLevel &= "   FROM "
            GetSQL_SaveProductGroupPriceLevel &= "       [ProductPriceLevel] "
            GetSQL_SaveProductGroupPriceLevel &= "   WHERE "
            GetSQL_SaveProductGroupPriceLevel &= "       ProductGroupID = " & lProductGroupID
            GetSQL_SaveProductGroupPriceLevel &= "       AND UOMID = " & lUOMID
            GetSQL_SaveProductGroupPriceLevel &= "       AND EffectiveDate = " & sSQLFormatted_EffectiveDate
            GetSQL_SaveProductGroupPriceLevel &= "       AND PriceLevelID = " & lPriceLevelID
            GetSQL_SaveProductGroupPriceLevel &= " ) " & vbNewLine
            GetSQL_SaveProductGroupPriceLevel &= " BEGIN " & vbNewLine
            ' The arguments are reordered to suit the private builder's parameter order, with the
            ' date before the level ID.
            GetSQL_SaveProductGroupPriceLevel &= GetSQL_UpdateProductGroupPriceLevel(lProductGroupID _
                                                                         , lUOMID _
                                                                         , sSQLFormatted_EffectiveDate _
                                                                         , lPriceLevelID _
                                                                         , decPrice _
                                                                         , typConnection _
                                                                         ) & vbNewLine
            GetSQL_SaveProductGroupPriceLevel &= " END " & vbNewLine
            GetSQL_SaveProductGroupPriceLevel &= " ELSE " & vbNewLine
            GetSQL_SaveProductGroupPriceLevel &= " BEGIN " & vbNewLine
            GetSQL_SaveProductGroupPriceLevel &= GetSQL_InsertProductGroupPriceLevel(lProductGroupID _
                                                                         , lUOMID _
                                                                         , sSQLFormatted_EffectiveDate _
                                                                         , lPriceLevelID _
                                                                         , decPrice _
                                                                         , typConnection _
                                                                         ) & vbNewLine
            GetSQL_SaveProductGroupPriceLevel &= " END " & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the newest row for a product, or an empty cls_ProductPriceLevel when nothing matches
    ''' or an error occurs. There is no as-of-date or UOM filter, so a row with a later
    ''' EffectiveDate wins for any UOM.
    ''' </summary>
    Public Shared Function GetLatest_ProductPriceLevel(ByVal lProductID As Long _
                                                       , ByVal lPriceLevelID As Long _
                                                       , ByVal typConnection As DBStructure.clsConnectionVars _
                                                       ) As cls_ProductPriceLevel
        ' Assigning an empty object first means the Catch path returns an empty object rather than
        ' Nothing.
        GetLatest_ProductPriceLevel = New cls_ProductPriceLevel

        Try
            Dim sSQL As String = ""

            sSQL = " SELECT TOP 1 * "
            sSQL &= "   FROM [ProductPriceLevel] "
            sSQL &= "   WHERE ProductID = " & lProductID
            ' A level ID of zero or less drops the level filter. Ordering by PriceLevelID first
            ' then selects the lowest level ID and that level's latest date. For example, with
            ' levels 2 and 5, the newest row of level 2 is returned even if level 5 has a later
            ' date.
            If lPriceLevelID > 0 Then
                sSQL &= "   AND PriceLevelID = " & lPriceLevelID
            End If
            sSQL &= "   ORDER BY PriceLevelID, EffectiveDate DESC "

            ' Row 0 is the single TOP 1 row.
            GetLatest_ProductPriceLevel = Populate_ProductPriceLevel(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Maps one row, at index lRow of the first table, into a new cls_ProductPriceLevel. It returns
    ''' an empty object when the DataSet is Nothing or the first table has no rows. Errors are
    ''' reported through Err_Handler, and the object is returned in whatever state it reached.
    ''' </summary>
    Friend Shared Function Populate_ProductPriceLevel(ByVal dtsDataset As DataSet _
                                                      , ByVal typConnection As DBStructure.clsConnectionVars _
                                                      , Optional ByVal lRow As Long = 0 _
                                                      ) As cls_ProductPriceLevel

        Dim typRecords As New cls_ProductPriceLevel

        ' These checks run before the Try block, and both of them return the same empty object
        ' used for the no-data case.
        If dtsDataset Is Nothing Then
            Return typRecords
        Else
            If dtsDataset.Tables(0).Rows.Count = 0 Then
                Return typRecords
            End If
        End If
        Try
            Dim dtrDataRow As DataRow = Nothing

            ' DatasetIsEmpty gives three outcomes. On Error, the connector's stored exception is
            ' reported and the object stays empty. On True, nothing is read. Only on False is the
            ' row mapped.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                    'NO DATA - CANNOT POPULATE...
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow is narrowed to Integer for the row index. An index outside the table's
                    ' rows throws here, before any field is set, so the Catch leaves the object
                    ' empty.
                    dtrDataRow = dtsDataset.Tables(0).Rows(CInt(lRow))
                    ' Fields are assigned in order. If a conversion throws, the Catch keeps the
                    ' fields already set and the remaining ones stay at their defaults.
                    typRecords.ID = CLng(dtrDataRow("ID"))
                    typRecords.ProductID = CLng(dtrDataRow("ProductID"))
                    typRecords.UOMID = CLng(dtrDataRow("UOMID"))
                    ' EffectiveDate and LastUpdated are the only columns checked for DBNull. When
                    ' either is NULL, that property keeps its default value.
                    If Not IsDBNull(dtrDataRow("EffectiveDate")) Then
                        typRecords.EffectiveDate = CDate(dtrDataRow("EffectiveDate"))
                    End If
                    typRecords.PriceLevelID = CLng(dtrDataRow("PriceLevelID"))
                    ' Price is read through CDbl, so the database value is converted to Double
                    ' before it is assigned.
                    typRecords.Price = CDbl(dtrDataRow("Price"))
                    If Not IsDBNull(dtrDataRow("LastUpdated")) Then
                        typRecords.LastUpdated = CDate(dtrDataRow("LastUpdated"))
                    End If
                    typRecords.UserID = CLng(dtrDataRow("UserID"))
                    typRecords.ProductGroupID = CLng(dtrDataRow("ProductGroupID"))
                    dtrDataRow = Nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Every path that gets past the early checks ends here, including after a reported error,
        ' so callers always receive an object.
        Return typRecords

    End Function

End Class
End Namespace
