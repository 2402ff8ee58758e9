' Builds the SQL text behind the pricing-code grid as a single SELECT over PricingHeader and its
' effective-date rows, wrapped as a derived table so the outer ORDER BY can use column aliases.
' GetSQL_PricingCode picks columns from the grid option flags and from IsQuantityBreak, then walks
' lstCodeTables twice: first for each table's columns, then for its joins through
' GetSQL_TableJoins and GetSQL_ParamJoin. GetSQL_OrderBy reads the same SQLColumns lists, so it
' relies on GetSQL_TableColumns having filled them during the column pass. Every method reports
' exceptions through the connection's error handler rather than rethrowing, so an empty or partial
' string is a possible result.
Imports System.Reflection
Imports CommonLibrary
Imports DBStructure


Namespace Pricing

    Partial Public Class clsNewPricingCodeVariables

        'Import common standing data variable
#Region "Variables"
        'Code look-ups
        'Search settings
#End Region

        ''' <summary>
        ''' Returns the full query text, or an empty string if any step throws. eGridOptions is
        ''' passed by value, so replacing Default below changes only the local copy, and
        ''' GetSQL_OrderBy receives that adjusted copy.
        ''' </summary>
        Public Function GetSQL_PricingCode(ByVal typPricingSearch As cls_PricingSearch, ByVal eGridOptions As eGridContents) As String
            GetSQL_PricingCode = String.Empty

            Try
                Dim sSQL As String = String.Empty
                ' Separator placed before each column. It has no comma for the first column; it is
                ' reset with a leading comma right after, so each later column arrives as
                ' ",column" and no trailing comma is ever left.
                Dim sVbNewLine As String = vbNewLine & vbTab

                'Add default flags if missing
                If eGridOptions = eGridContents.Default Then
                    ' With no flags supplied, the grid gets both amount columns and criteria
                    ' columns. IncludeCriteria also drives the ORDER BY columns later.
                    eGridOptions = eGridContents.IncludeAmounts Or eGridContents.IncludeCriteria 'Default grid options if non supplied
                End If

                ' The whole SELECT is wrapped in a derived table named SQLPricingCode. The outer
                ' ORDER BY can then refer to output column names such as QtyFrom, not the inner
                ' table aliases.
                sSQL = " SELECT * FROM ("

                sSQL = sSQL & vbNewLine & " SELECT "

                sSQL = sSQL & sVbNewLine & " _PH_.PricingCodeID AS PricingCodeID "
                ' From here on every column is prefixed with a comma.
                sVbNewLine = vbNewLine & vbTab & ","

                sSQL = sSQL & sVbNewLine & " _PED_.ID AS PricingEffectiveDateID "
                sSQL = sSQL & sVbNewLine & " _PH_.ID AS PricingHeaderID "
                sSQL = sSQL & sVbNewLine & " _PED_.EffectiveDate "
                ' EndDate is reported as the day before the stored value, e.g. a stored end of the
                ' 10th shows as the 9th. A NULL stored EndDate stays NULL.
                sSQL = sSQL & sVbNewLine & " DATEADD(DAY,-1,_PED_.EndDate) AS EndDate "
                sSQL = sSQL & sVbNewLine & " _PED_.ReviewDate "
                sSQL = sSQL & sVbNewLine & " _PED_.DateCreated "
                sSQL = sSQL & sVbNewLine & " _PED_.CreatedByID "
                sSQL = sSQL & sVbNewLine & " _PED_.DateUpdated "
                sSQL = sSQL & sVbNewLine & " _PED_.UpdatedByID "
                sSQL = sSQL & sVbNewLine & " _PED_.Notes "
                sSQL = sSQL & sVbNewLine & " _PED_.MaximumQtyTypeEnum "
                sSQL = sSQL & sVbNewLine & " _PED_.Active "

                ' Amount columns come from _PED_ for simple pricing and mostly from _PQB_ for
                ' quantity breaks. The _PQB_ join is added below under the same IsQuantityBreak
                ' and IncludeAmounts test, so these two conditions must stay in step.
                If eGridOptions.HasFlag(eGridContents.IncludeAmounts) Then

                    If IsQuantityBreak = True Then

                        'SQL Columns to support Quantity Break Pricing
                        sSQL = sSQL & sVbNewLine & " _PQB_.ID AS PricingQuantityBreakID "
                        ' Each ISNULL prefers the Param_ML row for the current language and falls
                        ' back to the base Param row when no translation exists.
                        sSQL = sSQL & sVbNewLine & " ISNULL(PMAXTYPE_ML.Code,PMAXTYPE.Code) AS MaximumQtyTypeCode "
                        sSQL = sSQL & sVbNewLine & " ISNULL(PMAXTYPE_ML.Description,PMAXTYPE.Description) AS MaximumQtyTypeDesc "
                        sSQL = sSQL & sVbNewLine & " ISNULL(PMAXTYPE_ML.TextField1,PMAXTYPE.TextField1) AS MaximumQtyTypeText "
                        sSQL = sSQL & sVbNewLine & " _PQB_.[QtyFrom] "

                        sSQL = sSQL & sVbNewLine & " _PQB_.[QtyTo] "
                        ' QtyToDesc is text when this flag is set and the raw numeric QtyTo
                        ' otherwise, so the column's type depends on the option.
                        If eGridOptions.HasFlag(eGridContents.IncludeQtyToDisplay) Then
                            sSQL = sSQL & sVbNewLine
                            ' For MaximumQtyTypeEnum 0, a QtyTo of 2147483647 (Int32.MaxValue)
                            ' shows the type's TextField1 instead of the number. For other types,
                            ' the band whose QtyFrom equals a positive MaximumQty shows that text.
                            ' Otherwise QtyTo is formatted as a number.
                            sSQL = sSQL & "      CASE WHEN _PED_.MaximumQtyTypeEnum =0 THEN  " & vbNewLine
                            sSQL = sSQL & "			CASE WHEN _PQB_.QtyTo = 2147483647 THEN " & vbNewLine
                            sSQL = sSQL & "				ISNULL(PMAXTYPE_ML.Textfield1,PMAXTYPE.Textfield1) " & vbNewLine
                            sSQL = sSQL & "			ELSE " & vbNewLine
                            ' Casting to DECIMAL(18,2) and then stripping '.00' trims whole
                            ' numbers. For example, 50 becomes '50.00' and then '50', while 12.5
                            ' stays '12.50'.
                            sSQL = sSQL & "				REPLACE(CONVERT(NVARCHAR(80),CAST(_PQB_.[QtyTo] AS DECIMAL(18,2)),0) ,'.00','') " & vbNewLine
                            sSQL = sSQL & "			END " & vbNewLine
                            sSQL = sSQL & "       ELSE  " & vbNewLine
                            sSQL = sSQL & "			CASE WHEN _PQB_.QtyFrom = _PED_.MaximumQty AND _PED_.MaximumQty > 0 THEN " & vbNewLine
                            sSQL = sSQL & "				ISNULL(PMAXTYPE_ML.Textfield1,PMAXTYPE.Textfield1) " & vbNewLine
                            sSQL = sSQL & "	        ELSE " & vbNewLine
                            sSQL = sSQL & "				REPLACE(CONVERT(NVARCHAR(80),CAST(_PQB_.[QtyTo] AS DECIMAL(18,2)),0) ,'.00','')	 " & vbNewLine
                            sSQL = sSQL & "			END " & vbNewLine
                            sSQL = sSQL & "       END AS QtyToDesc " & vbNewLine
                        Else
                            sSQL = sSQL & sVbNewLine & " _PQB_.[QtyTo] AS QtyToDesc "
                        End If

                        sSQL = sSQL & sVbNewLine & " _PED_.[MinimumValue] "
                        sSQL = sSQL & sVbNewLine & " _PED_.[MaximumQty] "
                        sSQL = sSQL & sVbNewLine & " _PQB_.[FixedValue] "
                        sSQL = sSQL & sVbNewLine & " _PQB_.[ValuePerUnit] "

                        ' QtyFromDesc for the top band (QtyTo 2147483647): with type 0, QtyFrom
                        ' 100 gives '100+'; with any other type it gives '100 ' followed by the
                        ' type's TextField1. Every other band gives the formatted QtyFrom alone.
                        sSQL = sSQL & sVbNewLine & " CASE WHEN _PQB_.QtyTo = 2147483647 THEN "
                        sSQL = sSQL & vbNewLine & "        CASE WHEN _PED_.MaximumQtyTypeEnum =0 THEN  "
                        sSQL = sSQL & vbNewLine & "             REPLACE(CONVERT(NVARCHAR(80),CAST(_PQB_.[QtyFrom] AS DECIMAL(18,2)),0) ,'.00','') + '+' "
                        sSQL = sSQL & vbNewLine & "        ELSE "
                        sSQL = sSQL & vbNewLine & "             REPLACE(CONVERT(NVARCHAR(80),CAST(_PQB_.[QtyFrom] AS DECIMAL(18,2)),0) ,'.00','') + ' ' + ISNULL(PMAXTYPE_ML.TextField1,PMAXTYPE.TextField1) "
                        sSQL = sSQL & vbNewLine & "        END "
                        sSQL = sSQL & vbNewLine & "   ELSE "
                        sSQL = sSQL & vbNewLine & "        REPLACE(CONVERT(NVARCHAR(80),CAST(_PQB_.[QtyFrom] AS DECIMAL(18,2)),0) ,'.00','') "
                        sSQL = sSQL & vbNewLine & "   END AS QtyFromDesc "

                    Else
                        'SQL Columns to support Simple Charge Pricing

                        sSQL = sSQL & sVbNewLine & " _PED_.[FixedValue] "
                        ' Simple charge pricing has no quantity-break rows, so fixed value,
                        ' minimum and maximum quantity all come from the effective-date row.
                        sSQL = sSQL & sVbNewLine & " _PED_.[MinimumValue] "
                        sSQL = sSQL & sVbNewLine & " _PED_.[MaximumQty] "

                        sSQL = sSQL & sVbNewLine & " ISNULL(PMAXTYPE_ML.Description,PMAXTYPE.Description) AS MaximumQtyTypeDesc "
                        sSQL = sSQL & sVbNewLine & " ISNULL(PMAXTYPE_ML.TextField1,PMAXTYPE.TextField1) AS MaximumQtyTypeText "

                    End If

                End If

                ' Adds the header's twelve PricingTableID and PricingTableTypeID column pairs
                ' unchanged.
                If eGridOptions.HasFlag(eGridContents.IncludeAllTableTypeIDs) Then
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableID_1] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableTypeID_1] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableID_2] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableTypeID_2] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableID_3] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableTypeID_3] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableID_4] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableTypeID_4] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableID_5] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableTypeID_5] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableID_6] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableTypeID_6] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableID_7] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableTypeID_7] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableID_8] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableTypeID_8] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableID_9] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableTypeID_9] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableID_10] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableTypeID_10] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableID_11] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableTypeID_11] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableID_12] "
                    sSQL = sSQL & sVbNewLine & " _PH_.[PricingTableTypeID_12] "
                End If

                If eGridOptions.HasFlag(eGridContents.IncludePreviewUpdateFixedValue) Then
                    ' Constant 0.0 column, so every row starts with zero in this preview column.
                    sSQL = sSQL & sVbNewLine & "0.0 AS PREVIEW_FIXEDVALUE "
                End If
                If eGridOptions.HasFlag(eGridContents.IncludePreviewUpdatePerUnit) Then
                    sSQL = sSQL & sVbNewLine & "0.0 AS PREVIEW_PERUNIT "
                End If
                If eGridOptions.HasFlag(eGridContents.IncludePreviewUpdateMinimum) Then
                    sSQL = sSQL & sVbNewLine & "0.0 AS PREVIEW_MINIMUM "
                End If

                'Cycle through the relavent tables for this Pricing Code Type
                ' ----------------------------------------------------------------------------
                For Each typTable As clsPricingTable In lstCodeTables
                    ' GetSQL_TableColumns runs before typTable.SQLColumns is read below.
                    ' GetSQL_OrderBy later depends on those same lists being filled.
                    GetSQL_TableColumns(typTable)

                    'Add the table SQL columns to the SQL statement
                    For Each typTableColumn As clsTableSQLInfo In typTable.SQLColumns
                        ' ColumnSQL is added verbatim. Its output name is what GetSQL_OrderBy uses
                        ' through ColumnName.
                        sSQL = sSQL & sVbNewLine & typTableColumn.ColumnSQL
                    Next typTableColumn

                    'Now add the table active column
                    sSQL = sSQL & sVbNewLine & " ISNULL(" & typTable.GetAlias & ".Active,1) AS " & typTable.GetAlias & "Active"

                Next typTable

                ' The FROM clause starts at PricingHeader. Every other table is LEFT JOINed, so a
                ' header with no effective date still yields a row with NULL date columns.
                sSQL = sSQL & vbNewLine
                sSQL = sSQL & vbNewLine & vbTab & " FROM [PricingHeader] _PH_ "
                sSQL = sSQL & vbNewLine & vbTab & " LEFT JOIN [PricingEffectiveDate] _PED_ ON _PED_.PricingHeaderID = _PH_.ID "
                ' The maximum-quantity type text comes from Param rows named
                ' PRICING_MAX_VALUE_TYPE, matched on NumField1 rather than ID.
                sSQL = sSQL & vbNewLine & vbTab & " LEFT JOIN Param PMAXTYPE ON PMAXTYPE.Param = 'PRICING_MAX_VALUE_TYPE' AND PMAXTYPE.NumField1 = _PED_.MaximumQtyTypeEnum "
                ' The translation row is limited to the current language ID, which is written into
                ' the SQL as a literal.
                sSQL = sSQL & vbNewLine & vbTab & " LEFT JOIN Param_ML PMAXTYPE_ML ON PMAXTYPE_ML.ParamID = PMAXTYPE .ID AND PMAXTYPE_ML.LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID.ToString

                'Add the join for the quantity break table
                If IsQuantityBreak = True And eGridOptions.HasFlag(eGridContents.IncludeAmounts) Then
                    ' Adds one row per quantity band, so a single effective date can appear
                    ' several times. The amount columns above read _PQB_ only when this join
                    ' exists.
                    sSQL = sSQL & vbNewLine & vbTab & " LEFT JOIN [PricingQuantityBreak] _PQB_ ON _PQB_.PricingEffectiveDateID = _PED_.ID "
                End If

                'Cycle through the relavent joins tables below the header
                ' ----------------------------------------------------------------------------
                For Each typTable As clsPricingTable In lstCodeTables
                    ' Each table's joins are added in lstCodeTables order. GetSQL_TableJoins also
                    ' stores the aliases it used back on the table object.
                    sSQL = sSQL & GetSQL_TableJoins(typTable)
                Next typTable
                sSQL = sSQL & vbNewLine

                ' The two calls differ only in the fourth argument. The AND clauses added in the
                ' else branch assume the returned text has already opened a WHERE clause.
                If eGridOptions.HasFlag(eGridContents.IncludeInactive) Then
                    'We don't care about the date or active status, so don't look at it in the Effective records
                    sSQL = sSQL & vbNewLine & vbTab & clsPricingEffectiveDate.GetPricingEffectiveDateConditions(_typConnection, typPricingSearch, TableSearchSettings, True, True)

                Else
                    sSQL = sSQL & vbNewLine & vbTab & clsPricingEffectiveDate.GetPricingEffectiveDateConditions(_typConnection, typPricingSearch, TableSearchSettings, False, True)

                    ' Applies only to tables flagged HideInactive and only when inactive rows are
                    ' not requested. ISNULL treats a missing joined row, or a NULL Active, as
                    ' active.
                    For Each typtable As clsPricingTable In lstCodeTables.Where(Function(x) x.HideInactive).ToList
                        sSQL = sSQL & vbNewLine & vbTab & " AND ISNULL(" & typtable.GetAlias & ".Active,1) = 1 "
                    Next
                End If

                ' Closes the derived table. Any ORDER BY must come after this, outside the
                ' parentheses.
                sSQL = sSQL & " ) AS SQLPricingCode "

                'Add the order by if needed
                If Not eGridOptions.HasFlag(eGridContents.ExcludeOrderBySorting) Then
                    ' GetSQL_OrderBy may return an empty string, in which case the query has no
                    ' ORDER BY.
                    sSQL = sSQL & GetSQL_OrderBy(eGridOptions)
                End If

                GetSQL_PricingCode = sSQL

            Catch ex As Exception
                ' Reports the failure as critical and returns an empty string, so callers must
                ' check for empty text before running it.
                _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
                Return String.Empty
            End Try

        End Function

        ''' <summary>
        ''' Returns a comma list of output column names, with the ORDER BY keyword when bAddORDERBY
        ''' is True. For example, captioned columns ProductCode and CustomerCode in quantity-break
        ''' mode give " ORDER BY ProductCode, CustomerCode,QtyFrom ". When bAddORDERBY is False,
        ''' only the list is returned, still preceded by a newline and tab.
        ''' </summary>
        Public Function GetSQL_OrderBy(ByVal eGridOptions As clsNewPricingCodeVariables.eGridContents, Optional ByVal bAddORDERBY As Boolean = True) As String
            GetSQL_OrderBy = ""

            Try
                Dim sOrderBy As String = ""
                Dim sOrderByKeyword As String = ""

                If bAddORDERBY Then sOrderByKeyword = " ORDER BY "

                ' Only columns with a GridCaption are sorted on, in table order and then column
                ' order. This needs SQLColumns already populated by GetSQL_PricingCode.
                If eGridOptions.HasFlag(eGridContents.IncludeCriteria) Then
                    'Any criteria tables present we will order by
                    For Each typPricingTable As clsPricingTable In lstCodeTables
                        For Each typColumn As clsTableSQLInfo In typPricingTable.SQLColumns
                            If typColumn.GridCaption <> "" Then
                                If sOrderBy <> "" Then
                                    sOrderBy = sOrderBy & ", "
                                End If
                                sOrderBy = sOrderBy & typColumn.ColumnName
                            End If
                        Next
                    Next
                End If

                ' QtyFrom is sorted last and only in quantity-break mode with amounts, the only
                ' case where that column exists in the query.
                If IsQuantityBreak = True And eGridOptions.HasFlag(eGridContents.IncludeAmounts) Then
                    'If no ORDER BY has been set by this point, then order it by the FROM Quantity
                    If sOrderBy = "" Then
                        GetSQL_OrderBy = GetSQL_OrderBy & vbNewLine & vbTab & sOrderByKeyword & " QtyFrom "
                    Else
                        GetSQL_OrderBy = GetSQL_OrderBy & vbNewLine & vbTab & sOrderByKeyword & sOrderBy & ",QtyFrom "
                    End If
                Else
                    'If no order by has been set by this point, ignore the order by and let the data produce is own
                    If sOrderBy <> "" Then
                        GetSQL_OrderBy = GetSQL_OrderBy & vbNewLine & vbTab & sOrderByKeyword & sOrderBy
                    End If
                End If

            Catch ex As Exception
                ' On failure the return value is still the empty string it was initialised with,
                ' because the result is only assigned after the loop.
                _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Function


        ''' <summary>
        ''' Populates the SQL Table joins 
        ''' </summary>
        Private Function GetSQL_ParamJoin(ByVal sParamName As String, ByVal sAlias As String, ByVal sMLAlias As String, ByVal sFieldName As String) As String
            ' Builds two LEFT JOINs: Param under sAlias matched on ID = sFieldName, then Param_ML
            ' under sMLAlias for the current language. A non-empty sParamName adds a filter on the
            ' Param column, quoted by Str2SQL. An empty name matches by ID alone.
            GetSQL_ParamJoin = String.Empty

            Try
                GetSQL_ParamJoin = GetSQL_ParamJoin & vbNewLine & vbTab & " LEFT JOIN [Param] " & sAlias & " ON "
                If sParamName <> "" Then
                    ' The resulting text looks like " LEFT JOIN [Param] A ON A.[Param] = <quoted
                    ' name> AND A.ID = <field>".
                    GetSQL_ParamJoin = GetSQL_ParamJoin & sAlias & ".[Param] = " & _typConnection.dbcConnector.Str2SQL(sParamName) & " AND "
                End If
                GetSQL_ParamJoin = GetSQL_ParamJoin & sAlias & ".ID = " & sFieldName
                GetSQL_ParamJoin = GetSQL_ParamJoin & vbNewLine & vbTab & " LEFT JOIN [Param_ML] " & sMLAlias & " ON "
                GetSQL_ParamJoin = GetSQL_ParamJoin & sMLAlias & ".ParamID = " & sAlias & ".ID AND " & sMLAlias & ".LanguageID = " & _typConnection.chlHandler.Language.CurrentLanguageID.ToString & " "

            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Function

        ''' <summary>
        ''' Populates the SQL Table joins 
        ''' </summary>
        Private Function GetSQL_TableJoins(ByRef typTable As clsNewPricingCodeVariables.clsPricingTable) As String
            ' Returns the JOIN text for one criteria table, chosen by its TableTypeEnum, and
            ' writes the aliases it used back onto typTable, which is why it is passed ByRef.
            GetSQL_TableJoins = String.Empty

            Try

                'We know what type of pricing we are dealing with, develop the SQL Join statments
                Dim sTableAlias As String = typTable.GetAlias
                Dim sMLTableAlias As String = typTable.GetMLAlias
                Dim sMLTempAlias As String = typTable.GetMLTemp
                Dim sPHFieldName As String = typTable.GetPHFieldName
                ' The language ID is concatenated straight into each _ML join condition.
                Dim _intLangID As Long = _typConnection.chlHandler.Language.CurrentLanguageID

                '------------------------------------------------------------------------------------------------------------------------------------
                'ALL BECOME ONE - Use parameters where possible
                Dim eLocalEnum As enumPricingTableType = typTable.TableTypeEnum
                ' Each branch joins the base table on ID = the header field. Most branches also
                ' join the _ML table for the current language under the ML alias. RouteCode,
                ' SubContractorZone, BinClass, ProductStyle and ExtraCharge join only the base
                ' table.
                Select Case eLocalEnum
                    Case enumPricingTableType.ProductGroup,
                        enumPricingTableType.CustomerGroup,
                        enumPricingTableType.Product,
                        enumPricingTableType.ValueAddingType,
                        enumPricingTableType.TransportMode,
                        enumPricingTableType.PackageType,
                        enumPricingTableType.CalculationMethod,
                        enumPricingTableType.FuelPriceRange,
                        enumPricingTableType.ReciprocalPricing,
                        enumPricingTableType.FromZone,
                        enumPricingTableType.ToZone,
                        enumPricingTableType.DeliveryCondition,
                        enumPricingTableType.UnitOfMeasure,
                        enumPricingTableType.ChargeItem,
                        enumPricingTableType.FreightType,
                        enumPricingTableType.FlatOrCumulative,
                        enumPricingTableType.LoadType,
                        enumPricingTableType.ServiceCode,
                        enumPricingTableType.TotalCubicRange,
                        enumPricingTableType.ChargeType,
                        enumPricingTableType.ProductType,
                        enumPricingTableType.TotalItemRange,
                        enumPricingTableType.PricingGroup,
                        enumPricingTableType.Incoterms,
                        enumPricingTableType.DeliveryZone,
                        enumPricingTableType.SalesGroup,
                        enumPricingTableType.MicroLabTest,
                        enumPricingTableType.SubcontractorChargeAccount,
                        enumPricingTableType.OversizeDimension,
                        enumPricingTableType.PalletType,
                        enumPricingTableType.BinLocationType

                        'Use the paramters table
                        GetSQL_TableJoins = GetSQL_TableJoins & GetSQL_ParamJoin(typTable.TableParamClass.TextField2, sTableAlias, sMLTableAlias, sPHFieldName)

                    ' The Param-backed types share one join shape. The Param name comes from
                    ' TextField2 of the table's param class.
                    Case enumPricingTableType.Debtor
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [Debtor] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sPHFieldName
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [Debtor_ML] " & sMLTableAlias & " ON " & sMLTableAlias & ".DebtorID = " & sTableAlias & ".ID AND " & sMLTableAlias & ".LanguageID = " & _intLangID

                    Case enumPricingTableType.Creditor, enumPricingTableType.Carrier
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [Creditor] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sPHFieldName
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [Creditor_ML] " & sMLTableAlias & " ON " & sMLTableAlias & ".CreditorID = " & sTableAlias & ".ID AND " & sMLTableAlias & ".LanguageID = " & _intLangID

                    Case enumPricingTableType.ChargeZone
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [ChargeZone] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sPHFieldName
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [ChargeZone_ML] " & sMLTableAlias & " ON " & sMLTableAlias & ".ChargeZoneID = " & sTableAlias & ".ID  AND " & sMLTableAlias & ".LanguageID = " & _intLangID

                    Case enumPricingTableType.RouteCode
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [RouteHeader] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sPHFieldName

                    Case enumPricingTableType.ToDepot, enumPricingTableType.FromDepot
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [TMS_Depot] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sPHFieldName
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [TMS_Depot_ML] " & sMLTableAlias & " ON " & sMLTableAlias & ".DepotID = " & sTableAlias & ".ID AND " & sMLTableAlias & ".LanguageID = " & _intLangID

                    Case enumPricingTableType.ReceiverArea, enumPricingTableType.SenderArea
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [PickupDeliveryArea] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sPHFieldName
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [PickupDeliveryArea_ML] " & sMLTableAlias & " ON " & sMLTableAlias & ".PickupDeliveryAreaID = " & sTableAlias & ".ID AND " & sMLTableAlias & ".LanguageID = " & _intLangID

                    Case enumPricingTableType.Receiver, enumPricingTableType.Sender
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [SenderReceiver] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sPHFieldName
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [SenderReceiver_ML] " & sMLTableAlias & " ON " & sMLTableAlias & ".SenderReceiverID = " & sTableAlias & ".ID AND " & sMLTableAlias & ".LanguageID = " & _intLangID

                    Case enumPricingTableType.Principal
                        ' Principal goes through an intermediate table under the GetMLTemp alias,
                        ' then to Debtor under the main alias. Columns for this type therefore
                        ' read the linked customer's Debtor data.
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [WMS_Principal] " & sMLTempAlias & " ON " & sMLTempAlias & ".ID = " & sPHFieldName
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [Debtor] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sMLTempAlias & ".CustomerID "
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [Debtor_ML] " & sMLTableAlias & " ON " & sMLTableAlias & ".DebtorID = " & sTableAlias & ".ID AND " & sMLTableAlias & ".LanguageID = " & _intLangID
                    Case enumPricingTableType.TransportContractor
                        ' Same two-step pattern as Principal, going through the subcontractor row
                        ' to its Creditor record.
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [TMS_Subcontractor] " & sMLTempAlias & " ON " & sMLTempAlias & ".ID = " & sPHFieldName
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [Creditor] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sMLTempAlias & ".CreditorID "
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [Creditor_ML] " & sMLTableAlias & " ON " & sMLTableAlias & ".CreditorID = " & sTableAlias & ".ID AND " & sMLTableAlias & ".LanguageID = " & _intLangID

                    Case enumPricingTableType.SubContractorZone
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [TMS_SubcontractorZone] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sPHFieldName

                    Case enumPricingTableType.Driver
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [TMS_Driver] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sPHFieldName
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [TMS_Driver_ML] " & sMLTableAlias & " ON " & sMLTableAlias & ".DriverID = " & sTableAlias & ".ID  AND " & sMLTableAlias & ".LanguageID = " & _intLangID
                    Case enumPricingTableType.Warehouse
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [WMS_Warehouse] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sPHFieldName
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [WMS_Warehouse_ML] " & sMLTableAlias & " ON " & sMLTableAlias & ".WMS_WarehouseID = " & sTableAlias & ".ID AND " & sMLTableAlias & ".LanguageID = " & _intLangID

                    Case enumPricingTableType.InventoryProduct
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [Product] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sPHFieldName
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [Product_ML] " & sMLTableAlias & " ON " & sMLTableAlias & ".ProductID = " & sTableAlias & ".ID AND " & sMLTableAlias & ".LanguageID = " & _intLangID

                    Case enumPricingTableType.VehicleType
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [TMS_VehicleType] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sPHFieldName
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [TMS_VehicleType_ML] " & sMLTableAlias & " ON " & sMLTableAlias & ".VehicleTypeID = " & sTableAlias & ".ID AND " & sMLTableAlias & ".LanguageID = " & _intLangID

                    Case enumPricingTableType.BinClass
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [WMS_BinClass] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sPHFieldName

                    Case enumPricingTableType.ProductStyle
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [ProductStyle] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sPHFieldName

                    Case enumPricingTableType.ExtraCharge
                        GetSQL_TableJoins = GetSQL_TableJoins & vbNewLine & vbTab & " LEFT JOIN [ExtraCharge] " & sTableAlias & " ON " & sTableAlias & ".ID = " & sPHFieldName

                    Case Else
                        ' An unknown type adds no join. Super users get an exception, which this
                        ' method's own catch reports. Other users get only a debug line, so any
                        ' columns using the alias have no table to read from.
                        If _typConnection.chlHandler.SecurityObject.IsSuperUser Then
                            Throw New Exception("Enum description missing in GetSQL_TableJoins for Enum value: " & typTable.TableTypeEnum.ToString & vbNewLine & "This will probably result in many more errors and should be reported to Support")
                        Else
                            clsCommonFunctions.DebugWriteline("Missing " & eLocalEnum)
                        End If
                End Select

                ' These assignments are skipped when the unknown-type exception is thrown, so the
                ' aliases are not stored in that case.
                typTable.SQLTableAlias = sTableAlias
                typTable.SQLMLTableAlias = sMLTableAlias

            Catch ex As Exception
                ' On failure the returned text holds whatever joins were built before the error.
                _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Function

        ''' <summary>
        ''' Sets the ByRef flags from TextField1 and TextField2 of TableEnumParamClass. When both
        ''' are empty, bDisplayManually becomes True and the code and description flags are left as
        ''' the caller passed them.
        ''' </summary>
        Private Sub DetermineColumnsToDisplay(ByRef typTable As clsPricingTable, ByRef bDisplayCode As Boolean, ByRef bDisplayDesc As Boolean, ByRef bDisplayManually As Boolean)

            Try
                'QtoCustomer is displayed manually so ignore all that
                bDisplayManually = (typTable.TableEnumParamClass.TextField1 = "" And typTable.TableEnumParamClass.TextField2 = "")
                ' For example, TextField1 "X" with an empty TextField2 gives manual False, code
                ' True and description False.
                If bDisplayManually = False Then
                    bDisplayCode = (typTable.TableEnumParamClass.TextField1 <> "")
                    bDisplayDesc = (typTable.TableEnumParamClass.TextField2 <> "")
                End If
            Catch ex As Exception
                ' On failure the flags keep whatever values were set before the exception.
                _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try

        End Sub


    End Class

End Namespace
