' Builds SQL text for the pricing screens, runs it, and binds the results to grids with matching
' column styles. Each listing follows the same chain: a GetSQL_ function assembles the query
' string, and a Get…Listing function runs it, swapping in an empty dataset with the expected
' columns when the connector reports an error. A SetGrid_ routine then assigns the resulting
' DataView as the grid's DataSource, and a SetTableStyle_ routine describes the visible and hidden
' columns. Every style maps to a table named "Table", so each fallback dataset uses that name and
' the column aliases the queries produce. Exceptions are logged through the connection's handler
' rather than thrown, so callers get an empty string or an empty DataView on failure.
Imports ICSGrid
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.Utils.Menu
Imports System.Drawing
Imports DBStructure.TableVars
Imports DBConnector

Namespace Pricing
''' <summary>
''' Holds only Shared members, and every call receives the connection object as an argument, so the
''' class keeps no state of its own between calls.
''' </summary>
Public Class clsPricing_Listing


#Region " PRICING CODE "

#Region "Used Pricing Codes"

    ''' <summary>
    ''' Returns SQL listing the distinct pricing codes of one pricing type that have at least one
    ''' PricingHeader row. When both lRefTypeID and lRefID are positive, a header counts only if one
    ''' of its twelve type/ID slot pairs equals that pair. If either value is zero or negative, the
    ''' WHERE clause is left out and every header of the type is considered. Result columns are
    ''' PricingCodeID, PricingCode and PricingDesc, sorted by code.
    ''' </summary>
    Friend Shared Function GetSQL_UsedPricingCodeListing(ByVal lRefTypeID As Long, ByVal lRefID As Long, ByVal ePricingTypeID As enumPricingType, ByVal typConnection As DBStructure.clsConnectionVars) As String

        Dim strSQL_Listing As String = ""

        Try
            Dim strCond As String = ""
            ' Both values must be above zero, so a caller passing 0 for either one gets the
            ' unfiltered listing rather than an empty one. Example: lRefTypeID 3 with lRefID 0
            ' builds no condition at all, and every header of the pricing type is listed.
            If lRefTypeID > 0 And lRefID > 0 Then
                ' Each parenthesised group ties the type and the ID of the same slot together, so
                ' a header with type 3 in slot 1 and ID 7 in slot 2 does not match the pair 3/7.
                ' The twelve groups are joined with OR, so a match in any one slot is enough.
                strCond &= " WHERE " & vbNewLine
                strCond &= " ( "
                strCond &= "     [PricingTableTypeID_1] = " & lRefTypeID
                strCond &= "     AND "
                strCond &= "     [PricingTableID_1] = " & lRefID
                strCond &= " ) " & vbNewLine
                strCond &= " OR "
                strCond &= " ( "
                strCond &= "     [PricingTableTypeID_2] = " & lRefTypeID
                strCond &= "     AND "
                strCond &= "     [PricingTableID_2] = " & lRefID
                strCond &= " ) " & vbNewLine
                strCond &= " OR "
                strCond &= " ( "
                strCond &= "     [PricingTableTypeID_3] = " & lRefTypeID
                strCond &= "     AND "
                strCond &= "     [PricingTableID_3] = " & lRefID
                strCond &= " ) " & vbNewLine
                strCond &= " OR "
                strCond &= " ( "
                strCond &= "     [PricingTableTypeID_4] = " & lRefTypeID
                strCond &= "     AND "
                strCond &= "     [PricingTableID_4] = " & lRefID
                strCond &= " ) " & vbNewLine
                strCond &= " OR "
                strCond &= " ( "
                strCond &= "     [PricingTableTypeID_5] = " & lRefTypeID
                strCond &= "     AND "
                strCond &= "     [PricingTableID_5] = " & lRefID
                strCond &= " ) " & vbNewLine
                strCond &= " OR "
                strCond &= " ( "
                strCond &= "     [PricingTableTypeID_6] = " & lRefTypeID
                strCond &= "     AND "
                strCond &= "     [PricingTableID_6] = " & lRefID
                strCond &= " ) " & vbNewLine
                strCond &= " OR "
                strCond &= " ( "
                strCond &= "     [PricingTableTypeID_7] = " & lRefTypeID
                strCond &= "     AND "
                strCond &= "     [PricingTableID_7] = " & lRefID
                strCond &= " ) " & vbNewLine
                strCond &= " OR "
                strCond &= " ( "
                strCond &= "     [PricingTableTypeID_8] = " & lRefTypeID
                strCond &= "     AND "
                strCond &= "     [PricingTableID_8] = " & lRefID
                strCond &= " ) " & vbNewLine
                strCond &= " OR "
                strCond &= " ( "
                strCond &= "     [PricingTableTypeID_9] = " & lRefTypeID
                strCond &= "     AND "
                strCond &= "     [PricingTableID_9] = " & lRefID
                strCond &= " ) " & vbNewLine
                strCond &= " OR "
                strCond &= " ( "
                strCond &= "     [PricingTableTypeID_10] = " & lRefTypeID
                strCond &= "     AND "
                strCond &= "     [PricingTableID_10] = " & lRefID
                strCond &= " ) " & vbNewLine
                strCond &= " OR "
                strCond &= " ( "
                strCond &= "     [PricingTableTypeID_11] = " & lRefTypeID
                strCond &= "     AND "
                strCond &= "     [PricingTableID_11] = " & lRefID
                strCond &= " ) " & vbNewLine
                strCond &= " OR "
                strCond &= " ( "
                strCond &= "     [PricingTableTypeID_12] = " & lRefTypeID
                strCond &= "     AND "
                strCond &= "     [PricingTableID_12] = " & lRefID
                strCond &= " ) " & vbNewLine
            End If

            ' The outer SELECT wraps the joined rows as derived table TB, so the GROUP BY and
            ' ORDER BY below can work on the aliased names PricingCode and PricingDesc.
            strSQL_Listing = " SELECT " & vbNewLine
            strSQL_Listing &= " * " & vbNewLine
            strSQL_Listing &= " FROM  " & vbNewLine
            strSQL_Listing &= "( " & vbNewLine
            strSQL_Listing &= "   SELECT " & vbNewLine
            strSQL_Listing &= "       " & typConnection.chlHandler.GenerateMLFieldStatement("Code", "PC", "PC_ML", "PricingCode") & vbNewLine
            strSQL_Listing &= "       " & typConnection.chlHandler.GenerateMLFieldStatement("Description", "PC", "PC_ML", "PricingDesc") & vbNewLine
            strSQL_Listing &= "       PH.[PricingCodeID] " & vbNewLine
            strSQL_Listing &= "   FROM " & vbNewLine
            strSQL_Listing &= "       [PricingHeader] AS [PH] " & vbNewLine
            strSQL_Listing &= "       " & "INNER JOIN " & vbNewLine
            strSQL_Listing &= "       " & "( " & vbNewLine
            strSQL_Listing &= "           [Param] AS [PC] " & vbNewLine
            strSQL_Listing &= "           " & "LEFT JOIN " & vbNewLine
            strSQL_Listing &= "           [Param_ML] AS [PC_ML] " & vbNewLine
            strSQL_Listing &= "           " & "ON PC.ID = PC_ML.ParamID " & vbNewLine
            strSQL_Listing &= "       " & ") " & vbNewLine
            ' The pricing type filter sits in the join condition. The & operator writes the enum's
            ' numeric value into the SQL text.
            strSQL_Listing &= "       " & "ON ( PH.PricingCodeID = PC.ID AND PH.PricingTypeID = " & ePricingTypeID & " ) " & vbNewLine
            ' strCond is placed after the join inside TB, so its WHERE tests the PricingHeader
            ' slot columns. When it is empty, the inner query keeps every header of the pricing
            ' type.
            strSQL_Listing &= strCond & vbNewLine
            strSQL_Listing &= ") AS [TB] " & vbNewLine
            ' Several headers can share one pricing code, one per slot combination, so grouping
            ' returns each code once. Example: three headers using the same code give three inner
            ' rows and one listed row.
            strSQL_Listing &= " GROUP BY [PricingCodeID], [PricingCode], [PricingDesc] " & vbNewLine
            strSQL_Listing &= " ORDER BY [PricingCode] " & vbNewLine


        Catch ex As Exception
            ' After an exception, the text built up to that point is what gets returned to the
            ' caller.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL_Listing

    End Function

    ''' <summary>
    ''' Returns SQL listing every pricing code parameter defined for one pricing type, whether or
    ''' not any PricingHeader uses it. Codes are Param rows with Param = 'PRICING_CODE' whose
    ''' Textfield3 is compared with the pricing type's numeric value. The Param_ML join supplies the
    ''' current language's code and description, and ISNULL falls back to the base Param text when
    ''' no translation row exists.
    ''' </summary>
    Friend Shared Function GetSQL_AllPricingCodeListing(ByVal ePricingTypeID As enumPricingType, ByVal typConnection As DBStructure.clsConnectionVars, ByVal bActiveOnly As Boolean) As String

        Dim strSQL_Listing As String = ""

        Try

            ' The aliases PricingCodeID, PricingCode and PricingDesc match the columns of
            ' InitialiseDataset_PricingCode and the mappings in SetTableStyle_PricingCode, so both
            ' code listings share one grid layout.
            strSQL_Listing = " SELECT " & vbNewLine
            strSQL_Listing &= " P.ID as PricingCodeID " & vbNewLine
            strSQL_Listing &= " ,ISNULL(PML.Code,P.Code) AS PricingCode " & vbNewLine
            strSQL_Listing &= " ,ISNULL(PML.Description,P.Description) AS PricingDesc " & vbNewLine
            strSQL_Listing &= " FROM Param P " & vbNewLine
            ' The language ID is part of the join condition rather than the WHERE clause. A
            ' missing translation therefore leaves PML null instead of removing the code from the
            ' list.
            strSQL_Listing &= " LEFT JOIN Param_ML PML ON PML.ParamID = P.ID AND PML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID.ToString & vbNewLine
            strSQL_Listing &= " WHERE P.Param = 'PRICING_CODE' " & vbNewLine
            ' When bActiveOnly is False, inactive pricing codes are listed as well.
            If bActiveOnly = True Then
                strSQL_Listing &= " AND P.Active = 1 " & vbNewLine
            End If
            strSQL_Listing &= " AND P.Textfield3 = " & ePricingTypeID & vbNewLine
            ' Sorting uses the same ISNULL expression as the PricingCode column, so the order
            ' follows the text shown in the current language.
            strSQL_Listing &= " ORDER BY ISNULL(PML.Code,P.Code) " & vbNewLine


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL_Listing

    End Function

    ''' <summary>
    ''' Runs the used-codes query and returns its first table as a DataView. When the connector
    ''' reports an Error status, the connector's exception is logged and an empty dataset with the
    ''' PricingCodeID, PricingCode and PricingDesc columns is used instead, so the grid's style
    ''' still finds its mapped columns. Any exception thrown here leaves the initial empty DataView
    ''' as the result.
    ''' </summary>
    Friend Shared Function GetUsedPricingCodeListing(ByVal lRefTypeID As Long, ByVal lRefID As Long, ByVal ePricingTypeID As enumPricingType, ByVal typConnection As DBStructure.clsConnectionVars) As DataView

        Dim arrReturn As New DataView

        Try
            Dim strSQL_Listing As String = ""
            Dim dstListing As DataSet

            strSQL_Listing = GetSQL_UsedPricingCodeListing(lRefTypeID, lRefID, ePricingTypeID, typConnection)
            dstListing = typConnection.dbcConnector.GetDataSet(strSQL_Listing)
            ' Only the Error outcome is handled; any other outcome of DatasetIsEmpty, including an
            ' empty result, continues with the dataset as returned.
            If typConnection.dbcConnector.DatasetIsEmpty(dstListing) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                ' The replacement dataset has no rows, so the grid shows an empty list instead of
                ' failing on a missing table.
                dstListing = InitialiseDataset_PricingCode(typConnection)
            End If
            gcmlFunction.SetDefault(dstListing, "")

            ' The view has no sort or filter of its own, so the ORDER BY in the SQL decides the
            ' initial row order.
            arrReturn = New DataView(dstListing.Tables(0))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return arrReturn

    End Function

    ''' <summary>
    ''' Same flow as GetUsedPricingCodeListing, but over the all-codes query. bActiveOnly is passed
    ''' straight through to the SQL builder, and errors fall back to the same empty pricing code
    ''' schema.
    ''' </summary>
    Friend Shared Function GetAllPricingCodeListing(ByVal ePricingTypeID As enumPricingType, ByVal typConnection As DBStructure.clsConnectionVars, ByVal bActiveOnly As Boolean) As DataView

        Dim arrReturn As New DataView

        Try
            Dim strSQL_Listing As String = ""
            Dim dstListing As DataSet

            strSQL_Listing = GetSQL_AllPricingCodeListing(ePricingTypeID, typConnection, bActiveOnly)
            dstListing = typConnection.dbcConnector.GetDataSet(strSQL_Listing)
            If typConnection.dbcConnector.DatasetIsEmpty(dstListing) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                dstListing = InitialiseDataset_PricingCode(typConnection)
            End If
            gcmlFunction.SetDefault(dstListing, "")

            arrReturn = New DataView(dstListing.Tables(0))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return arrReturn

    End Function

    ''' <summary>
    ''' Binds the used-codes listing to grdGrid and only replaces the DataSource. The column layout
    ''' comes from SetTableStyle_PricingCode, which is a separate call.
    ''' </summary>
    Public Shared Sub SetGrid_UsedPricingCode(ByVal grdGrid As XtraDBGrid, ByVal lRefTypeID As Long, ByVal lRefID As Long, ByVal ePricingTypeID As enumPricingType, ByVal typConnection As DBStructure.clsConnectionVars)

        Try
            grdGrid.DataSource = GetUsedPricingCodeListing(lRefTypeID, lRefID, ePricingTypeID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Binds the all-codes listing to grdGrid. Here bActiveOnly comes before the connection, the
    ''' reverse of the argument order of GetAllPricingCodeListing.
    ''' </summary>
    Public Shared Sub SetGrid_AllPricingCode(ByVal grdGrid As XtraDBGrid, ByVal ePricingTypeID As enumPricingType, ByVal bActiveOnly As Boolean, ByVal typConnection As DBStructure.clsConnectionVars)

        Try
            grdGrid.DataSource = GetAllPricingCodeListing(ePricingTypeID, typConnection, bActiveOnly)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Adds a table style with Code and Description columns, each iColWidth wide (130 unless
    ''' given), plus a zero-width PricingCodeID column. The MappingName "Table" must equal the bound
    ''' table's name, which is why the fallback dataset uses that name. Each call appends one more
    ''' style to the grid's TableStyles collection.
    ''' </summary>
    Public Shared Sub SetTableStyle_PricingCode(ByVal grdGrid As XtraDBGrid, ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal iColWidth As Integer = 130)

        Try
            Dim GridTableStyle As New DataGridTableStyle
            Dim colPricingCode As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingDesc As New DataGridNoActiveCellColumn_SelectRow
            Dim colId As New DataGridNoActiveCellColumn_SelectRow
            gcmlFunction.SetGridCol(colPricingCode, "PricingCode", "Code", iColWidth, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingDesc, "PricingDesc", "Description", iColWidth, HorizontalAlignment.Left)
            ' Width 0 with an empty header keeps the PricingCodeID mapping in the style without
            ' showing the column.
            gcmlFunction.SetGridCol(colId, "PricingCodeID", "", 0, HorizontalAlignment.Left)

            With GridTableStyle
                .MappingName = "Table"
                .RowHeadersVisible = False
                .AllowSorting = True
                .GridColumnStyles.Add(colPricingCode)
                .GridColumnStyles.Add(colPricingDesc)
                .GridColumnStyles.Add(colId)
            End With

            grdGrid.TableStyles.Add(GridTableStyle)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the empty fallback for the pricing code listings: one table named "Table" with the
    ''' three columns the queries alias. It has no Try block, so an exception here passes to the
    ''' calling Get…Listing method, whose handler logs it.
    ''' </summary>
    Friend Shared Function InitialiseDataset_PricingCode(ByVal typConnection As DBStructure.clsConnectionVars) As DataSet

        Dim tlbTable As DataTable
        Dim colColumns As DataColumnCollection
        Dim dstDataSet As DataSet

        dstDataSet = New DataSet
        Dim arrTableList() As String = {"Table"}

        With dstDataSet
            .Tables.Add(arrTableList(0))
            tlbTable = .Tables(0)

            colColumns = tlbTable.Columns
            colColumns.Add(New DataColumn("PricingCodeID", GetType(Long)))
            colColumns.Add(New DataColumn("PricingCode", GetType(String)))
            colColumns.Add(New DataColumn("PricingDesc", GetType(String)))

        End With
        Return dstDataSet
    End Function

#End Region

#End Region

#Region " EFFECTIVE DATE "

#Region " Listing "

    ''' <summary>
    ''' Shared core of the effective date listing. It selects every effective date row of the joined
    ''' pricing headers, with its maximum quantity type text and its first quantity break, then
    ''' appends sCondition as is at the very end. sCondition must therefore be empty or begin with
    ''' WHERE, and it may end with an ORDER BY, as both overloads below supply. It can refer to the
    ''' PH, PED, PMAXTYPE and QtyBreak aliases.
    ''' </summary>
    Friend Shared Function GetSQL_EffectiveDateListing(ByVal sCondition As String, ByVal typConnection As DBStructure.clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            'Main SQL
            strSQL &= "   SELECT " & vbNewLine
            strSQL &= "       TOP 100 PERCENT " & vbNewLine
            strSQL &= "       PED.ID " & vbNewLine
            ' DateFrom, DateTo and ReviewDate are the aliases that SetTableStyle_EffectiveDate and
            ' InitialiseDataset_EffectiveDate map to.
            strSQL &= "       " & ",PED.EffectiveDate AS [DateFrom] " & vbNewLine
            ' DateTo is EndDate minus one day, so an EndDate on the 10th of a month shows as the
            ' 9th. A NULL EndDate stays NULL.
            strSQL &= "       " & ",DATEADD(D, -1, PED.EndDate) AS [DateTo] " & vbNewLine
            strSQL &= "       " & ",PED.ReviewDate AS [ReviewDate] " & vbNewLine
            strSQL &= "       " & ",PED.FixedValue " & vbNewLine
            strSQL &= "       " & ",PED.MinimumValue " & vbNewLine
            strSQL &= "       " & ",PED.MaximumQty " & vbNewLine
            strSQL &= "       " & ",PED.MaximumQtyTypeEnum " & vbNewLine
            ' Max-quantity type labels come from Param rows of type PRICING_MAX_VALUE_TYPE whose
            ' NumField1 equals the stored enum value. The _ML join gives the current-language
            ' text, and ISNULL falls back to the base Param. Both joins are LEFT, so an unmatched
            ' enum leaves these three columns NULL without dropping the row.
            strSQL &= "       " & ",ISNULL(PMAXTYPE_ML.Code,PMAXTYPE.Code) AS MaximumQtyTypeCode " & vbNewLine
            strSQL &= "       " & ",ISNULL(PMAXTYPE_ML.Description,PMAXTYPE.Description) AS MaximumQtyTypeDesc " & vbNewLine
            strSQL &= "       " & ",ISNULL(PMAXTYPE_ML.Textfield1,PMAXTYPE.Textfield1) AS MaximumQtyTypeText " & vbNewLine
            strSQL &= "       " & ",PED.Active " & vbNewLine
            strSQL &= "       " & ",PED.PricingHeaderID " & vbNewLine
            ' These break columns come from the OUTER APPLY below, so only the lowest-QtyFrom
            ' break of each effective date appears in the listing.
            strSQL &= "       " & ",QtyBreak.ID as PricingQtyBreakID " & vbNewLine
            strSQL &= "       " & ",QtyBreak.QtyFrom " & vbNewLine
            strSQL &= "       " & ",QtyBreak.QtyTo " & vbNewLine
            strSQL &= "       " & ",QtyBreak.ValuePerUnit " & vbNewLine
            ' The QtyBreak column is display text, shown as '  -  ' when the date has no break.
            ' Otherwise trailing zeros are stripped: zeros become spaces, RTRIM drops the trailing
            ' ones, spaces turn back into zeros, and a trailing '. ' is removed. Example: 10.0000
            ' becomes '1 .    ', then '1 .', then '10.', then '10. ', then '10'. By contrast,
            ' 2.5000 ends as '2.5 ', with the added space kept.
            strSQL &= "       " & ",CASE WHEN QtyBreak.ID IS NULL THEN " & vbNewLine
            strSQL &= "       " & "	'  -  ' " & vbNewLine
            strSQL &= "       " & "ELSE " & vbNewLine
            strSQL &= "       " & "	CONVERT(VARCHAR(20),REPLACE(REPLACE(RTRIM(REPLACE(QtyBreak.QtyFrom, '0' ,' ')), ' ','0') + ' ', '. ', '')) " & vbNewLine
            strSQL &= "       " & "	+ '  ->  ' " & vbNewLine
            ' Any QtyTo above 99999 prints as '(Infinite)' instead of a number, while 99999 itself
            ' still prints as a number. Example: a break from 10 to 1000000 reads '10  ->
            ' (Infinite)'.
            strSQL &= "       " & "	+ CASE WHEN QtyBreak.QtyTo > 99999 THEN " & vbNewLine
            strSQL &= "       " & "	'(Infinite)' " & vbNewLine
            strSQL &= "       " & "	ELSE " & vbNewLine
            strSQL &= "       " & "	CONVERT(VARCHAR(20),REPLACE(REPLACE(RTRIM(REPLACE(QtyBreak.QtyTo, '0' ,' ')), ' ','0') + ' ', '. ', '')) " & vbNewLine
            strSQL &= "       " & "	END " & vbNewLine
            strSQL &= "       " & "END AS QtyBreak " & vbNewLine
            ' UnitValue takes the effective date's FixedValue when there is no quantity break.
            ' Otherwise it takes the first break's ValuePerUnit, so each row carries one price
            ' figure in one column.
            strSQL &= "       " & ",CASE WHEN QtyBreak.ID IS NULL THEN " & vbNewLine
            strSQL &= "       " & "	PED.FixedValue " & vbNewLine
            strSQL &= "       " & "ELSE " & vbNewLine
            strSQL &= "       " & "	QtyBreak.ValuePerUnit " & vbNewLine
            strSQL &= "       " & "END AS UnitValue " & vbNewLine

            strSQL &= "   FROM [PricingHeader] AS [PH] " & vbNewLine
            ' INNER JOIN means a pricing header without any effective date produces no rows in
            ' this listing.
            strSQL &= "   INNER JOIN [PricingEffectiveDate] AS [PED] ON PH.ID = PED.PricingHeaderID  " & vbNewLine
            strSQL &= "   LEFT JOIN Param PMAXTYPE ON PMAXTYPE.Param = 'PRICING_MAX_VALUE_TYPE'   " & vbNewLine
            strSQL &= "       AND PMAXTYPE.NumField1 = PED.MaximumQtyTypeEnum" & vbNewLine
            strSQL &= "   LEFT JOIN Param_ML PMAXTYPE_ML ON PMAXTYPE_ML.ParamID = PMAXTYPE .ID    " & vbNewLine
            strSQL &= "       AND PMAXTYPE_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID.ToString & vbNewLine
            ' OUTER APPLY keeps effective dates that have no breaks, with their QtyBreak columns
            ' NULL. TOP 1 with ORDER BY QtyFrom picks the break with the lowest starting quantity,
            ' so at most one break is joined per effective date.
            strSQL &= "   OUTER APPLY (SELECT TOP 1 ID, ValuePerUnit, QtyFrom, QtyTo FROM PricingQuantityBreak PQB WHERE PQB.PricingEffectiveDateID = PED.ID ORDER BY PQB.QtyFrom) AS QtyBreak " & vbNewLine
            strSQL &= "       " & vbNewLine
            ' sCondition comes after the APPLY, so its WHERE and ORDER BY act on the whole joined
            ' result, including the break and type columns.
            strSQL &= sCondition & vbNewLine


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds the condition for one pricing code and a reference pair that must sit in slot 1, then
    ''' passes it to the core builder. A lPricingHeaderID of -1 or less keeps every matching header;
    ''' any other value, including 0, narrows the list to that header ID. With bActiveOnly, only
    ''' effective dates whose Active is 1 are kept. Rows are ordered by EffectiveDate.
    ''' </summary>
    Friend Shared Function GetSQL_EffectiveDateListing(ByVal lRefTypeID As Long, ByVal lRefID As Long, ByVal lPricingCodeID As Long, ByVal lPricingHeaderID As Long, ByVal bActiveOnly As Boolean, ByVal typConnection As DBStructure.clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            Dim strCond As String = ""
            ' Only slot 1 is compared here, and the pair is required even when both values are 0.
            ' A 0/0 pair therefore matches headers whose slot 1 holds 0/0, unlike the used-codes
            ' query, which drops its filter for zeros.
            strCond &= " WHERE "
            strCond &= " [PricingCodeID] = " & lPricingCodeID
            strCond &= " AND "
            strCond &= "     ( "
            strCond &= "     [PricingTableTypeID_1] = " & lRefTypeID
            strCond &= "     AND "
            strCond &= "     [PricingTableID_1] = " & lRefID
            strCond &= "     ) "
            If lPricingHeaderID > -1 Then
                strCond &= " AND [PH].[ID] = " & lPricingHeaderID
            End If
            If bActiveOnly = True Then
                strCond &= " AND [PED].[Active] = " & 1
            End If
            ' The ORDER BY ends the condition, so nothing may be added after it. The core builder
            ' appends only a line break.
            strCond &= " ORDER BY "
            strCond &= " PED.EffectiveDate "

            strSQL = GetSQL_EffectiveDateListing(strCond, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds the condition from a header object. The pricing code and all twelve type/ID slot
    ''' pairs must equal the object's values, so only headers with exactly that slot combination are
    ''' listed, whatever their ID. No header ID is needed for this lookup.
    ''' </summary>
    Friend Shared Function GetSQL_EffectiveDateListing(ByVal typPricingHeader As cls_PricingHeader, ByVal bActiveOnly As Boolean, ByVal typConnection As DBStructure.clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            Dim strCond As String = ""
            strCond &= " WHERE " & vbNewLine
            ' Slots are joined with AND and without pairing parentheses. Every slot, including
            ' slots the object leaves at its default value, must match exactly.
            With typPricingHeader
                strCond &= " [PricingCodeID] = " & .PricingCodeID & vbNewLine
                strCond &= " AND [PricingTableTypeID_1] = " & .PricingTableTypeID_1 & vbNewLine
                strCond &= " AND [PricingTableID_1] = " & .PricingTableID_1 & vbNewLine
                strCond &= " AND [PricingTableTypeID_2] = " & .PricingTableTypeID_2 & vbNewLine
                strCond &= " AND [PricingTableID_2] = " & .PricingTableID_2 & vbNewLine
                strCond &= " AND [PricingTableTypeID_3] = " & .PricingTableTypeID_3 & vbNewLine
                strCond &= " AND [PricingTableID_3] = " & .PricingTableID_3 & vbNewLine
                strCond &= " AND [PricingTableTypeID_4] = " & .PricingTableTypeID_4 & vbNewLine
                strCond &= " AND [PricingTableID_4] = " & .PricingTableID_4 & vbNewLine
                strCond &= " AND [PricingTableTypeID_5] = " & .PricingTableTypeID_5 & vbNewLine
                strCond &= " AND [PricingTableID_5] = " & .PricingTableID_5 & vbNewLine
                strCond &= " AND [PricingTableTypeID_6] = " & .PricingTableTypeID_6 & vbNewLine
                strCond &= " AND [PricingTableID_6] = " & .PricingTableID_6 & vbNewLine
                strCond &= " AND [PricingTableTypeID_7] = " & .PricingTableTypeID_7 & vbNewLine
                strCond &= " AND [PricingTableID_7] = " & .PricingTableID_7 & vbNewLine
                strCond &= " AND [PricingTableTypeID_8] = " & .PricingTableTypeID_8 & vbNewLine
                strCond &= " AND [PricingTableID_8] = " & .PricingTableID_8 & vbNewLine
                strCond &= " AND [PricingTableTypeID_9] = " & .PricingTableTypeID_9 & vbNewLine
                strCond &= " AND [PricingTableID_9] = " & .PricingTableID_9 & vbNewLine
                strCond &= " AND [PricingTableTypeID_10] = " & .PricingTableTypeID_10 & vbNewLine
                strCond &= " AND [PricingTableID_10] = " & .PricingTableID_10 & vbNewLine
                strCond &= " AND [PricingTableTypeID_11] = " & .PricingTableTypeID_11 & vbNewLine
                strCond &= " AND [PricingTableID_11] = " & .PricingTableID_11 & vbNewLine
                strCond &= " AND [PricingTableTypeID_12] = " & .PricingTableTypeID_12 & vbNewLine
                strCond &= " AND [PricingTableID_12] = " & .PricingTableID_12 & vbNewLine
            End With
            If bActiveOnly = True Then
                strCond &= " AND [PED].[Active] = " & 1
            End If
            strCond &= " ORDER BY "
            strCond &= " PED.EffectiveDate "

            strSQL = GetSQL_EffectiveDateListing(strCond, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Runs the slot-1 effective date query and returns its first table as a view. On an Error
    ''' status it logs the connector's exception and uses the empty effective date schema, so the
    ''' styled columns still exist. SetDefault receives "Table" here, whereas the pricing code
    ''' listings pass an empty string.
    ''' </summary>
    Friend Shared Function GetEffectiveDateListing(ByVal lRefTypeID As Long, ByVal lRefID As Long, ByVal lPricingCodeID As Long, ByVal lPricingHeaderID As Long, ByVal bActiveOnly As Boolean, ByVal typConnection As DBStructure.clsConnectionVars) As DataView

        Dim arrReturn As New DataView

        Try
            Dim strSQL As String = ""
            Dim dstData As DataSet

            strSQL = GetSQL_EffectiveDateListing(lRefTypeID, lRefID, lPricingCodeID, lPricingHeaderID, bActiveOnly, typConnection)
            dstData = typConnection.dbcConnector.GetDataSet(strSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dstData) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                dstData = InitialiseDataset_EffectiveDate(typConnection)
            End If
            gcmlFunction.SetDefault(dstData, "Table")
            arrReturn = New DataView(dstData.Tables(0))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return arrReturn

    End Function

    ''' <summary>
    ''' Same flow as the other GetEffectiveDateListing overload, but driven by a header object
    ''' through the all-slots condition.
    ''' </summary>
    Friend Shared Function GetEffectiveDateListing(ByVal typPricingHeader As cls_PricingHeader, ByVal bActiveOnly As Boolean, ByVal typConnection As DBStructure.clsConnectionVars) As DataView

        Dim arrReturn As New DataView

        Try
            Dim strSQL As String = ""
            Dim dstData As DataSet

            strSQL = GetSQL_EffectiveDateListing(typPricingHeader, bActiveOnly, typConnection)
            dstData = typConnection.dbcConnector.GetDataSet(strSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dstData) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                dstData = InitialiseDataset_EffectiveDate(typConnection)
            End If
            gcmlFunction.SetDefault(dstData, "Table")
            arrReturn = New DataView(dstData.Tables(0))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return arrReturn

    End Function

    ''' <summary>
    ''' Binds the slot-1 effective date listing to grdGrid. bActiveOnly comes first in the argument
    ''' list, and lPricingHeaderID defaults to -1, which means no header filter. Example: leaving it
    ''' out lists the dates of every header that has the code and the slot-1 pair.
    ''' </summary>
    Friend Shared Sub SetGrid_EffectiveDate(ByVal bActiveOnly As Boolean, ByVal grdGrid As XtraDBGrid, ByVal lRefTypeID As Long, ByVal lRefID As Long, ByVal lPricingCodeID As Long, ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal lPricingHeaderID As Long = -1)

        Try
            grdGrid.DataSource = GetEffectiveDateListing(lRefTypeID, lRefID, lPricingCodeID, lPricingHeaderID, bActiveOnly, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Binds the effective dates of the exact slot combination held in typPricingHeader.
    ''' </summary>
    Friend Shared Sub SetGrid_EffectiveDate(ByVal bActiveOnly As Boolean, ByVal grdGrid As XtraDBGrid, ByVal typPricingHeader As cls_PricingHeader, ByVal typConnection As DBStructure.clsConnectionVars)

        Try
            grdGrid.DataSource = GetEffectiveDateListing(typPricingHeader, bActiveOnly, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the effective date style: three centred date columns, the maximum quantity and its type
    ''' text, the amount and the minimum amount, then a hidden ID. Amounts use the language's
    ''' "DecimalTwo" format and Max Qty its "Decimal" format. Columns the query also returns, such
    ''' as QtyBreak and UnitValue, get no column style here.
    ''' </summary>
    Friend Shared Sub SetTableStyle_EffectiveDate(ByVal grdGrid As XtraDBGrid, ByVal typConnection As DBStructure.clsConnectionVars)

        Try
            Dim GridTableStyle As New DataGridTableStyle
            Dim colColDateFrom As New DataGridNoActiveCellColumn_SelectRow
            Dim colColDateTo As New DataGridNoActiveCellColumn_SelectRow
            Dim colReviewDate As New DataGridNoActiveCellColumn_SelectRow
            Dim colColFixedValue As New DataGridNoActiveCellColumn_SelectRow
            Dim colMinimumValue As New DataGridNoActiveCellColumn_SelectRow
            Dim colID As New DataGridNoActiveCellColumn_SelectRow
            Dim colMaxQty As New DataGridNoActiveCellColumn_SelectRow
            Dim colMaxValueTypeText As New DataGridNoActiveCellColumn_SelectRow
            gcmlFunction.SetGridCol(colColDateFrom, "DateFrom", "Date From", 100, HorizontalAlignment.Center)
            gcmlFunction.SetGridCol(colColDateTo, "DateTo", "Date To", 100, HorizontalAlignment.Center)
            gcmlFunction.SetGridCol(colReviewDate, "ReviewDate", "Review Date", 100, HorizontalAlignment.Center)
            gcmlFunction.SetGridCol(colMaxQty, "MaximumQty", "Max Qty", 100, HorizontalAlignment.Right)
            gcmlFunction.SetGridCol(colMaxValueTypeText, "MaximumQtyTypeText", "Max Qty Type", 100, HorizontalAlignment.Center)
            gcmlFunction.SetGridCol(colColFixedValue, "FixedValue", "Amount", 100, HorizontalAlignment.Right)
            gcmlFunction.SetGridCol(colMinimumValue, "MinimumValue", "Minimum Amount", 100, HorizontalAlignment.Right)
            colColFixedValue.Format = typConnection.chlHandler.Language.Formats("DecimalTwo")
            colMinimumValue.Format = typConnection.chlHandler.Language.Formats("DecimalTwo")
            colMaxQty.Format = typConnection.chlHandler.Language.Formats("Decimal")
            ' Zero width keeps the row ID mapped in the style while hiding it.
            gcmlFunction.SetGridCol(colID, "ID", "", 0, HorizontalAlignment.Left)

            With GridTableStyle
                .MappingName = "Table"
                .RowHeadersVisible = False
                .AllowSorting = True
                .GridColumnStyles.Add(colColDateFrom)
                .GridColumnStyles.Add(colColDateTo)
                .GridColumnStyles.Add(colReviewDate)
                .GridColumnStyles.Add(colMaxQty)
                .GridColumnStyles.Add(colMaxValueTypeText)
                .GridColumnStyles.Add(colColFixedValue)
                .GridColumnStyles.Add(colMinimumValue)
                .GridColumnStyles.Add(colID)
            End With

            grdGrid.TableStyles.Add(GridTableStyle)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Empty fallback for the effective date listings, holding the eight styled columns with types
    ''' that match the query's values. It has no Try block, so failures reach the calling method's
    ''' handler.
    ''' </summary>
    Friend Shared Function InitialiseDataset_EffectiveDate(ByVal typConnection As DBStructure.clsConnectionVars) As DataSet

        Dim tlbTable As DataTable
        Dim colColumns As DataColumnCollection
        Dim dstDataSet As DataSet

        dstDataSet = New DataSet
        Dim arrTableList() As String = {"Table"}

        With dstDataSet
            .Tables.Add(arrTableList(0))

            tlbTable = .Tables(0)
            colColumns = tlbTable.Columns
            colColumns.Add(New DataColumn("DateFrom", GetType(Date)))
            colColumns.Add(New DataColumn("DateTo", GetType(Date)))
            colColumns.Add(New DataColumn("ReviewDate", GetType(Date)))
            colColumns.Add(New DataColumn("MaximumQty", GetType(Double)))
            colColumns.Add(New DataColumn("MaximumQtyTypeText", GetType(String)))
            colColumns.Add(New DataColumn("FixedValue", GetType(Double)))
            colColumns.Add(New DataColumn("MinimumValue", GetType(Double)))
            colColumns.Add(New DataColumn("ID", GetType(Long)))

        End With
        Return dstDataSet
    End Function

#End Region

#Region " Quantity break "

    ''' <summary>
    ''' Builds the quantity break query for one effective date. It passes a WHERE … ORDER BY
    ''' [QtyFrom] condition to clsPricingQuantityBreak.GetSQL_PricingQuantityBreak, so breaks are
    ''' listed in ascending starting quantity. The returned column names come from that builder's
    ''' select list.
    ''' </summary>
    Friend Shared Function GetSQL_QtyBreakListing(ByVal lPricingEffectiveDateID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As String

        Dim strSQL_Listing As String = ""

        Try
            Dim strCond As String = ""
            strCond &= " WHERE "
            strCond &= " [PricingEffectiveDateID] = " & lPricingEffectiveDateID
            strCond &= " ORDER BY [QtyFrom] "
            'Main SQL
            strSQL_Listing = clsPricingQuantityBreak.GetSQL_PricingQuantityBreak(typConnection, strCond)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL_Listing

    End Function

    ''' <summary>
    ''' Runs the quantity break query and returns its first table as a view. On an Error status it
    ''' logs the connector's exception and uses the empty break schema instead.
    ''' </summary>
    Friend Shared Function GetQtyBreakListing(ByVal lPricingEffectiveDateID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As DataView

        Dim arrReturn As New DataView

        Try
            Dim strSQL_Listing As String = ""
            Dim dstListing As DataSet

            strSQL_Listing = GetSQL_QtyBreakListing(lPricingEffectiveDateID, typConnection)
            dstListing = typConnection.dbcConnector.GetDataSet(strSQL_Listing)
            If typConnection.dbcConnector.DatasetIsEmpty(dstListing) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                dstListing = InitialiseDataset_QtyBreak(typConnection)
            End If
            gcmlFunction.SetDefault(dstListing, "Table")
            arrReturn = New DataView(dstListing.Tables(0))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return arrReturn

    End Function

    ''' <summary>
    ''' Binds the breaks of one effective date to grdGrid.
    ''' </summary>
    Friend Shared Sub SetGrid_QtyBreak(ByVal grdGrid As XtraDBGrid, ByVal lPricingEffectiveDateID As Long, ByVal typConnection As DBStructure.clsConnectionVars)

        Try
            grdGrid.DataSource = GetQtyBreakListing(lPricingEffectiveDateID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the quantity break style with 150-wide columns. Qty From and Qty To read the
    ''' QtyFromDesc and QtyToDesc text columns with the language's "String" format, Fixed Value and
    ''' Value Per Unit use "DecimalTwo", and ID is hidden with zero width. The style binds only when
    ''' the query returns columns with these names.
    ''' </summary>
    Friend Shared Sub SetTableStyle_QtyBreak(ByVal grdGrid As XtraDBGrid, ByVal typConnection As DBStructure.clsConnectionVars)

        Try
            Dim GridTableStyle As New DataGridTableStyle
            Dim colColQtyFrom As New DataGridNoActiveCellColumn_SelectRow
            Dim colColQtyTo As New DataGridNoActiveCellColumn_SelectRow
            Dim colColFixedValue As New DataGridNoActiveCellColumn_SelectRow
            Dim colColValuePerUnit As New DataGridNoActiveCellColumn_SelectRow
            Dim colID As New DataGridNoActiveCellColumn_SelectRow
            gcmlFunction.SetGridCol(colColQtyFrom, "QtyFromDesc", "Qty From", 150, HorizontalAlignment.Right)
            colColQtyFrom.Format = typConnection.chlHandler.Language.Formats("String")
            gcmlFunction.SetGridCol(colColQtyTo, "QtyToDesc", "Qty To", 150, HorizontalAlignment.Right)
            colColQtyTo.Format = typConnection.chlHandler.Language.Formats("String")
            gcmlFunction.SetGridCol(colColFixedValue, "FixedValue", "Fixed Value", 150, HorizontalAlignment.Right)
            colColFixedValue.Format = typConnection.chlHandler.Language.Formats("DecimalTwo")
            gcmlFunction.SetGridCol(colColValuePerUnit, "ValuePerUnit", "Value Per Unit", 150, HorizontalAlignment.Right)
            colColValuePerUnit.Format = typConnection.chlHandler.Language.Formats("DecimalTwo")
            gcmlFunction.SetGridCol(colID, "ID", "", 0, HorizontalAlignment.Left)

            With GridTableStyle
                .MappingName = "Table"
                .RowHeadersVisible = False
                .AllowSorting = True
                .GridColumnStyles.Add(colColQtyFrom)
                .GridColumnStyles.Add(colColQtyTo)
                .GridColumnStyles.Add(colColFixedValue)
                .GridColumnStyles.Add(colColValuePerUnit)
                .GridColumnStyles.Add(colID)
            End With

            grdGrid.TableStyles.Add(GridTableStyle)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Empty fallback for the quantity break listing. The two quantity columns are strings,
    ''' matching the style that reads them as display text.
    ''' </summary>
    Friend Shared Function InitialiseDataset_QtyBreak(ByVal typConnection As DBStructure.clsConnectionVars) As DataSet

        Dim tlbTable As DataTable
        Dim colColumns As DataColumnCollection
        Dim dstDataSet As DataSet

        dstDataSet = New DataSet
        Dim arrTableList() As String = {"Table"}

        With dstDataSet
            .Tables.Add(arrTableList(0))

            tlbTable = .Tables(0)
            colColumns = tlbTable.Columns
            colColumns.Add(New DataColumn("QtyFromDesc", GetType(String)))
            colColumns.Add(New DataColumn("QtyToDesc", GetType(String)))
            colColumns.Add(New DataColumn("FixedValue", GetType(Double)))
            colColumns.Add(New DataColumn("ValuePerUnit", GetType(Double)))
            colColumns.Add(New DataColumn("ID", GetType(Long)))

        End With
        Return dstDataSet
    End Function

#End Region

#End Region

#Region " Pricing Table "

    ''' <summary>
    ''' Builds the SQL listing the pricing headers of one pricing code, with a readable description
    ''' for each slot configured on that code. As a side effect it applies the matching style to
    ''' grdGrid and shows or hides the grid. Each positive NumField on the code's Param row is the
    ''' ID of a PRICING_TABLE Param: its TextField3 names a table, TextField4 the column to show,
    ''' and Description the column header. Each such table is LEFT JOINed on its slot's
    ''' PricingTableID column.
    ''' </summary>
    Friend Shared Function GetSQL_PricingTableListing(ByVal grdGrid As XtraDBGrid, ByVal lRefTypeID As Long, ByVal lRefID As Long, ByVal lPricingCodeID As Long, ByVal bActiveOnly As Boolean, ByVal typConnection As DBStructure.clsConnectionVars) As String

        Dim strSQL_Listing As String = ""

        Try
            ' strTables collects the FROM clause and its joins, and strGroups the key columns
            ' shared by SELECT and GROUP BY. strGroupBy also grows with each description column.
            ' Each strTableDescN holds header text for the style, and an empty value means that
            ' slot gets no column.
            Dim strTables As String = ""
            Dim strGroups As String = ""

            Dim strTableDesc2 As String = ""
            Dim strTableDesc3 As String = ""
            Dim strTableDesc4 As String = ""
            Dim strTableDesc5 As String = ""
            Dim strTableDesc6 As String = ""
            Dim strTableDesc7 As String = ""
            Dim strTableDesc8 As String = ""
            Dim strTableDesc9 As String = ""
            Dim strTableDesc10 As String = ""
            Dim strTableDesc11 As String = ""
            Dim strTableDesc12 As String = ""
            Dim strGroupBy As String = ""


            ' Set to True once any slot adds a joined description. It decides at the end whether
            ' the grid is styled and shown.
            Dim bTablesFound As Boolean = False
            Dim cPricingCode As ManageParameters.cls_Param
            Dim cTableCode As ManageParameters.cls_Param

            ' The code's Param row supplies the NumField values read below. lPricingCodeID itself
            ' is also used directly in the WHERE clause.
            cPricingCode = typConnection.prmParameters.GetParamClass("PRICING_CODE", lPricingCodeID)

            strSQL_Listing &= " SELECT " & vbNewLine


            strGroups &= "  [PricingCodeID] " & vbNewLine
            strGroups &= ", [PricingTableTypeID_1] " & vbNewLine
            strGroups &= ", [PricingTableID_1] " & vbNewLine
            strGroups &= ", [PricingTableTypeID_2] " & vbNewLine
            strGroups &= ", [PricingTableID_2] " & vbNewLine
            strGroups &= ", [PricingTableTypeID_3] " & vbNewLine
            strGroups &= ", [PricingTableID_3] " & vbNewLine
            strGroups &= ", [PricingTableTypeID_4] " & vbNewLine
            strGroups &= ", [PricingTableID_4] " & vbNewLine
            strGroups &= ", [PricingTableTypeID_5] " & vbNewLine
            strGroups &= ", [PricingTableID_5] " & vbNewLine
            strGroups &= ", [PricingTableTypeID_6] " & vbNewLine
            strGroups &= ", [PricingTableID_6] " & vbNewLine
            strGroups &= ", [PricingTableTypeID_7] " & vbNewLine
            strGroups &= ", [PricingTableID_7] " & vbNewLine
            strGroups &= ", [PricingTableTypeID_8] " & vbNewLine
            strGroups &= ", [PricingTableID_8] " & vbNewLine
            strGroups &= ", [PricingTableTypeID_9] " & vbNewLine
            strGroups &= ", [PricingTableID_9] " & vbNewLine
            strGroups &= ", [PricingTableTypeID_10] " & vbNewLine
            strGroups &= ", [PricingTableID_10] " & vbNewLine
            strGroups &= ", [PricingTableTypeID_11] " & vbNewLine
            strGroups &= ", [PricingTableID_11] " & vbNewLine
            strGroups &= ", [PricingTableTypeID_12] " & vbNewLine
            strGroups &= ", [PricingTableID_12] " & vbNewLine

            ' The same key list is both selected and grouped, so each listed row carries the code
            ' and all twelve slot pairs it was grouped on.
            strSQL_Listing &= strGroups


            ' The effective date join serves only the Active filter. Example: a header with three
            ' effective dates yields three joined rows, which the GROUP BY folds back into one.
            strTables &= " FROM [PricingHeader] " & vbNewLine
            strTables &= " LEFT JOIN " & vbNewLine
            strTables &= " [PricingEffectiveDate] AS [PED] " & vbNewLine
            strTables &= " ON PricingHeader.ID = PED.PricingHeaderID " & vbNewLine
            strGroupBy &= strGroups & vbNewLine

            With cPricingCode

                ' NumField2 drives slot 2. This method has no description block for slot 1, which
                ' is only used in the WHERE clause below.
                If .NumField2 > 0 Then

                    ' TextField3 and TextField4 of cTableCode go into the SQL as bracketed
                    ' identifiers, so they must name a table and a column that exist in the
                    ' database.
                    cTableCode = typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(.NumField2))

                    ' This tests the pricing code's ID, not the table parameter's. When the code
                    ' lookup yields an ID of 0 or less, every slot block is skipped and the grid
                    ' ends up hidden.
                    If cPricingCode.ID > 0 Then

                        ' A slot whose ID matches no row in its lookup table shows 'N/A' instead
                        ' of NULL.
                        strSQL_Listing &= ", CASE WHEN " & vbNewLine
                        strSQL_Listing &= " [" & cTableCode.TextField3 & "2].["
                        strSQL_Listing &= cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " IS NULL THEN " & vbNewLine & vbNewLine
                        strSQL_Listing &= "   'N/A' " & vbNewLine
                        strSQL_Listing &= " ELSE " & vbNewLine
                        strSQL_Listing &= "    [" & cTableCode.TextField3 & "2]."
                        strSQL_Listing &= "[" & cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " END AS [TableDesc2] " & vbNewLine

                        ' The alias adds the slot number to the table name, so one lookup table
                        ' can serve several slots. Example: a TextField3 of "Area" used in slots 2
                        ' and 3 gives [Area2] and [Area3], each joined to its own PricingTableID
                        ' column.
                        strTables &= " LEFT JOIN [" & cTableCode.TextField3 & "] AS ["
                        strTables &= cTableCode.TextField3 & "2] " & vbNewLine
                        strTables &= " ON [" & cTableCode.TextField3 & "2].[ID] = "
                        strTables &= " [PricingHeader].[PricingTableID_2]" & vbNewLine

                        ' The description column must be in the GROUP BY because it is selected
                        ' without an aggregate. The leading comma continues the key list already
                        ' in strGroupBy.
                        strGroupBy &= " ,[" & cTableCode.TextField3
                        strGroupBy &= "2].[" & cTableCode.TextField4 & "]"
                        strTableDesc2 = cTableCode.Description

                        bTablesFound = True

                    End If
                End If

                ' Slots 3 to 9 repeat the slot 2 block. Each reads the NumField with the same
                ' number and writes its own alias, join column and TableDesc column.
                If .NumField3 > 0 Then

                    cTableCode = typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(.NumField3))

                    If cPricingCode.ID > 0 Then

                        strSQL_Listing &= ", CASE WHEN " & vbNewLine
                        strSQL_Listing &= " [" & cTableCode.TextField3 & "3].["
                        strSQL_Listing &= cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " IS NULL THEN " & vbNewLine
                        strSQL_Listing &= "   'N/A' " & vbNewLine
                        strSQL_Listing &= " ELSE " & vbNewLine
                        strSQL_Listing &= "    [" & cTableCode.TextField3 & "3]."
                        strSQL_Listing &= "[" & cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " END AS [TableDesc3] " & vbNewLine

                        strTables &= " LEFT JOIN [" & cTableCode.TextField3 & "] AS ["
                        strTables &= cTableCode.TextField3 & "3] " & vbNewLine
                        strTables &= " ON [" & cTableCode.TextField3 & "3].[ID] = "
                        strTables &= " [PricingHeader].[PricingTableID_3]" & vbNewLine

                        strGroupBy &= " ,[" & cTableCode.TextField3
                        strGroupBy &= "3].[" & cTableCode.TextField4 & "]"
                        strTableDesc3 = cTableCode.Description

                        bTablesFound = True

                    End If
                End If

                If .NumField4 > 0 Then

                    cTableCode = typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(.NumField4))

                    If cPricingCode.ID > 0 Then

                        strSQL_Listing &= ", CASE WHEN " & vbNewLine
                        strSQL_Listing &= " [" & cTableCode.TextField3 & "4].["
                        strSQL_Listing &= cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " IS NULL THEN " & vbNewLine
                        strSQL_Listing &= "   'N/A' " & vbNewLine
                        strSQL_Listing &= " ELSE " & vbNewLine
                        strSQL_Listing &= "    [" & cTableCode.TextField3 & "4]."
                        strSQL_Listing &= "[" & cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " END AS [TableDesc4] " & vbNewLine

                        strTables &= " LEFT JOIN [" & cTableCode.TextField3 & "] AS ["
                        strTables &= cTableCode.TextField3 & "4] " & vbNewLine
                        strTables &= " ON [" & cTableCode.TextField3 & "4].[ID] = "
                        strTables &= " [PricingHeader].[PricingTableID_4]" & vbNewLine

                        strGroupBy &= " ,[" & cTableCode.TextField3
                        strGroupBy &= "4].[" & cTableCode.TextField4 & "]"
                        strTableDesc4 = cTableCode.Description

                        bTablesFound = True

                    End If
                End If

                If .NumField5 > 0 Then

                    cTableCode = typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(.NumField5))

                    If cPricingCode.ID > 0 Then

                        strSQL_Listing &= ", CASE WHEN " & vbNewLine
                        strSQL_Listing &= " [" & cTableCode.TextField3 & "5].["
                        strSQL_Listing &= cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " IS NULL THEN " & vbNewLine
                        strSQL_Listing &= "   'N/A' " & vbNewLine
                        strSQL_Listing &= " ELSE " & vbNewLine
                        strSQL_Listing &= "    [" & cTableCode.TextField3 & "5]."
                        strSQL_Listing &= "[" & cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " END AS [TableDesc5] " & vbNewLine

                        strTables &= " LEFT JOIN [" & cTableCode.TextField3 & "] AS ["
                        strTables &= cTableCode.TextField3 & "5] " & vbNewLine
                        strTables &= " ON [" & cTableCode.TextField3 & "5].[ID] = "
                        strTables &= " [PricingHeader].[PricingTableID_5]" & vbNewLine

                        strGroupBy &= " ,[" & cTableCode.TextField3
                        strGroupBy &= "5].[" & cTableCode.TextField4 & "]"
                        strTableDesc5 = cTableCode.Description

                        bTablesFound = True

                    End If
                End If

                If .NumField6 > 0 Then

                    cTableCode = typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(.NumField6))

                    If cPricingCode.ID > 0 Then

                        strSQL_Listing &= ", CASE WHEN " & vbNewLine
                        strSQL_Listing &= " [" & cTableCode.TextField3 & "6].["
                        strSQL_Listing &= cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " IS NULL THEN " & vbNewLine
                        strSQL_Listing &= "   'N/A' " & vbNewLine
                        strSQL_Listing &= " ELSE " & vbNewLine
                        strSQL_Listing &= "    [" & cTableCode.TextField3 & "6]."
                        strSQL_Listing &= "[" & cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " END AS [TableDesc6] " & vbNewLine

                        strTables &= " LEFT JOIN [" & cTableCode.TextField3 & "] AS ["
                        strTables &= cTableCode.TextField3 & "6] " & vbNewLine
                        strTables &= " ON [" & cTableCode.TextField3 & "6].[ID] = "
                        strTables &= " [PricingHeader].[PricingTableID_6]" & vbNewLine

                        strGroupBy &= " ,[" & cTableCode.TextField3
                        strGroupBy &= "6].[" & cTableCode.TextField4 & "]"
                        strTableDesc6 = cTableCode.Description

                        bTablesFound = True

                    End If
                End If

                If .NumField7 > 0 Then

                    cTableCode = typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(.NumField7))

                    If cPricingCode.ID > 0 Then

                        strSQL_Listing &= ", CASE WHEN " & vbNewLine
                        strSQL_Listing &= " [" & cTableCode.TextField3 & "7].["
                        strSQL_Listing &= cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " IS NULL THEN " & vbNewLine
                        strSQL_Listing &= "   'N/A' " & vbNewLine
                        strSQL_Listing &= " ELSE " & vbNewLine
                        strSQL_Listing &= "    [" & cTableCode.TextField3 & "7]."
                        strSQL_Listing &= "[" & cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " END AS [TableDesc7] " & vbNewLine

                        strTables &= " LEFT JOIN [" & cTableCode.TextField3 & "] AS ["
                        strTables &= cTableCode.TextField3 & "7] " & vbNewLine
                        strTables &= " ON [" & cTableCode.TextField3 & "7].[ID] = "
                        strTables &= " [PricingHeader].[PricingTableID_7]" & vbNewLine

                        strGroupBy &= " ,[" & cTableCode.TextField3
                        strGroupBy &= "7].[" & cTableCode.TextField4 & "]"
                        strTableDesc7 = cTableCode.Description

                        bTablesFound = True

                    End If
                End If

                If .NumField8 > 0 Then

                    cTableCode = typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(.NumField8))

                    If cPricingCode.ID > 0 Then

                        strSQL_Listing &= ", CASE WHEN " & vbNewLine
                        strSQL_Listing &= " [" & cTableCode.TextField3 & "8].["
                        strSQL_Listing &= cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " IS NULL THEN " & vbNewLine
                        strSQL_Listing &= "   'N/A' " & vbNewLine
                        strSQL_Listing &= " ELSE " & vbNewLine
                        strSQL_Listing &= "    [" & cTableCode.TextField3 & "8]."
                        strSQL_Listing &= "[" & cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " END AS [TableDesc8] " & vbNewLine

                        strTables &= " LEFT JOIN [" & cTableCode.TextField3 & "] AS ["
                        strTables &= cTableCode.TextField3 & "8] " & vbNewLine
                        strTables &= " ON [" & cTableCode.TextField3 & "8].[ID] = "
                        strTables &= " [PricingHeader].[PricingTableID_8]" & vbNewLine

                        strGroupBy &= " ,[" & cTableCode.TextField3
                        strGroupBy &= "8].[" & cTableCode.TextField4 & "]"
                        strTableDesc8 = cTableCode.Description

                        bTablesFound = True

                    End If
                End If

                If .NumField9 > 0 Then

                    cTableCode = typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(.NumField9))

                    If cPricingCode.ID > 0 Then

                        strSQL_Listing &= ", CASE WHEN " & vbNewLine
                        strSQL_Listing &= " [" & cTableCode.TextField3 & "9].["
                        strSQL_Listing &= cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " IS NULL THEN " & vbNewLine
                        strSQL_Listing &= "   'N/A' " & vbNewLine
                        strSQL_Listing &= " ELSE " & vbNewLine
                        strSQL_Listing &= "    [" & cTableCode.TextField3 & "9]."
                        strSQL_Listing &= "[" & cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " END AS [TableDesc9] " & vbNewLine

                        strTables &= " LEFT JOIN [" & cTableCode.TextField3 & "] AS ["
                        strTables &= cTableCode.TextField3 & "9] " & vbNewLine
                        strTables &= " ON [" & cTableCode.TextField3 & "9].[ID] = "
                        strTables &= " [PricingHeader].[PricingTableID_9]" & vbNewLine

                        strGroupBy &= " ,[" & cTableCode.TextField3
                        strGroupBy &= "9].[" & cTableCode.TextField4 & "]"
                        strTableDesc9 = cTableCode.Description

                        bTablesFound = True

                    End If
                End If


                ' This block reads NumField11 and fills slot 10, using alias suffix 10,
                ' PricingTableID_10 and TableDesc10. The two blocks after it read NumField12 for
                ' slot 11 and NumField13 for slot 12.
                If .NumField11 > 0 Then

                    cTableCode = typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(.NumField11))

                    If cPricingCode.ID > 0 Then

                        strSQL_Listing &= ", CASE WHEN " & vbNewLine
                        strSQL_Listing &= " [" & cTableCode.TextField3 & "10].["
                        strSQL_Listing &= cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " IS NULL THEN " & vbNewLine
                        strSQL_Listing &= "   'N/A' " & vbNewLine
                        strSQL_Listing &= " ELSE " & vbNewLine
                        strSQL_Listing &= "    [" & cTableCode.TextField3 & "10]."
                        strSQL_Listing &= "[" & cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " END AS [TableDesc10] " & vbNewLine

                        strTables &= " LEFT JOIN [" & cTableCode.TextField3 & "] AS ["
                        strTables &= cTableCode.TextField3 & "10] " & vbNewLine
                        strTables &= " ON [" & cTableCode.TextField3 & "10].[ID] = "
                        strTables &= " [PricingHeader].[PricingTableID_10]" & vbNewLine

                        strGroupBy &= " ,[" & cTableCode.TextField3
                        strGroupBy &= "10].[" & cTableCode.TextField4 & "]"
                        strTableDesc10 = cTableCode.Description

                        bTablesFound = True

                    End If
                End If

                ' NumField12 fills slot 11, using alias suffix 11, PricingTableID_11 and
                ' TableDesc11.
                If .NumField12 > 0 Then

                    cTableCode = typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(.NumField12))

                    If cPricingCode.ID > 0 Then

                        strSQL_Listing &= ", CASE WHEN " & vbNewLine
                        strSQL_Listing &= " [" & cTableCode.TextField3 & "11].["
                        strSQL_Listing &= cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " IS NULL THEN " & vbNewLine
                        strSQL_Listing &= "   'N/A' " & vbNewLine
                        strSQL_Listing &= " ELSE " & vbNewLine
                        strSQL_Listing &= "    [" & cTableCode.TextField3 & "11]."
                        strSQL_Listing &= "[" & cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " END AS [TableDesc11] " & vbNewLine

                        strTables &= " LEFT JOIN [" & cTableCode.TextField3 & "] AS ["
                        strTables &= cTableCode.TextField3 & "11] " & vbNewLine
                        strTables &= " ON [" & cTableCode.TextField3 & "11].[ID] = "
                        strTables &= " [PricingHeader].[PricingTableID_11]" & vbNewLine

                        strGroupBy &= " ,[" & cTableCode.TextField3
                        strGroupBy &= "11].[" & cTableCode.TextField4 & "]"
                        strTableDesc11 = cTableCode.Description

                        bTablesFound = True

                    End If
                End If
                ' NumField13 fills slot 12, the last one, using alias suffix 12, PricingTableID_12
                ' and TableDesc12.
                If .NumField13 > 0 Then

                    cTableCode = typConnection.prmParameters.GetParamClass("PRICING_TABLE", CLng(.NumField13))

                    If cPricingCode.ID > 0 Then

                        strSQL_Listing &= ", CASE WHEN " & vbNewLine
                        strSQL_Listing &= " [" & cTableCode.TextField3 & "12].["
                        strSQL_Listing &= cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " IS NULL THEN " & vbNewLine
                        strSQL_Listing &= "   'N/A' " & vbNewLine
                        strSQL_Listing &= " ELSE " & vbNewLine
                        strSQL_Listing &= "    [" & cTableCode.TextField3 & "12]."
                        strSQL_Listing &= "[" & cTableCode.TextField4 & "]" & vbNewLine
                        strSQL_Listing &= " END AS [TableDesc12] " & vbNewLine

                        strTables &= " LEFT JOIN [" & cTableCode.TextField3 & "] AS ["
                        strTables &= cTableCode.TextField3 & "12] " & vbNewLine
                        strTables &= " ON [" & cTableCode.TextField3 & "12].[ID] = "
                        strTables &= " [PricingHeader].[PricingTableID_12]" & vbNewLine

                        strGroupBy &= " ,[" & cTableCode.TextField3
                        strGroupBy &= "12].[" & cTableCode.TextField4 & "]"
                        strTableDesc12 = cTableCode.Description

                        bTablesFound = True

                    End If
                End If

            End With

            ' The joins follow the last selected column, so the FROM clause begins only after
            ' every description column has been added.
            strSQL_Listing &= " " & strTables
            strSQL_Listing &= " WHERE " & vbNewLine
            ' With a 0/0 reference pair, the listing covers every header of the code; otherwise
            ' slot 1 must equal the pair as well. Example: lRefTypeID 0 with lRefID 5 takes the
            ' second branch and matches slot 1 against 0/5.
            If lRefTypeID = 0 And lRefID = 0 Then
                strSQL_Listing &= "     [PricingCodeID] = " & lPricingCodeID & vbNewLine
            Else
                strSQL_Listing &= "     [PricingTableTypeID_1] = " & lRefTypeID & vbNewLine
                strSQL_Listing &= "     AND [PricingTableID_1] = " & lRefID & vbNewLine
                strSQL_Listing &= "     AND [PricingCodeID] = " & lPricingCodeID & vbNewLine
            End If
            ' PED is LEFT JOINed, so this filter also drops headers that have no effective date,
            ' because their PED.Active is NULL.
            If bActiveOnly = True Then
                strSQL_Listing &= "     AND [PED].Active = " & 1 & vbNewLine
            End If

            ' strGroupBy holds the key list plus one entry per joined description, matching the
            ' columns selected without an aggregate.
            strSQL_Listing &= " GROUP BY " & strGroupBy

            ' The grid is styled here, before GetPricingTableListing runs the query, so the style
            ' is in place when SetGrid_PricingTable assigns the DataSource. When no slot is
            ' configured, the grid is hidden, but the SQL is still returned and run.
            If bTablesFound = True Then
                grdGrid.Visible = True
                SetTableStyle_PricingTable(grdGrid, strTableDesc2, strTableDesc3, strTableDesc4, strTableDesc5, strTableDesc6, strTableDesc7, strTableDesc8, strTableDesc9, strTableDesc10, strTableDesc11, strTableDesc12, typConnection)
                gcmlFunction.ResizeGrid(grdGrid, 2)
            Else
                grdGrid.Visible = False
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL_Listing

    End Function

    ''' <summary>
    ''' Runs the query from GetSQL_PricingTableListing, which also styles grdGrid. It goes through
    ''' the handler's DatabaseObject rather than the dbcConnector the other listings use. On an
    ''' Error status it logs and swaps in the empty pricing table schema.
    ''' </summary>
    Friend Shared Function GetPricingTableListing(ByVal grdGrid As XtraDBGrid, ByVal lRefTypeID As Long, ByVal lRefID As Long, ByVal lPricingCodeID As Long, ByVal bActiveOnly As Boolean, ByVal typConnection As DBStructure.clsConnectionVars) As DataView

        Dim arrReturn As New DataView

        Try
            Dim strSQL_Listing As String = ""
            Dim dstListing As DataSet

            strSQL_Listing = GetSQL_PricingTableListing(grdGrid, lRefTypeID, lRefID, lPricingCodeID, bActiveOnly, typConnection)
            dstListing = typConnection.chlHandler.DatabaseObject.GetDataSet(strSQL_Listing)
            Dim TrueFalse As TrueFalseErrorType = typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dstListing)
            If TrueFalse = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.chlHandler.DatabaseObject.GetErrorException(), vbCritical)
                dstListing = InitialiseDataset_PricingTable(typConnection)
            End If
            gcmlFunction.SetDefault(dstListing, "")

            arrReturn = New DataView(dstListing.Tables(0))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return arrReturn

    End Function

    ''' <summary>
    ''' Public entry point that builds, styles and binds in one call. Each call with at least one
    ''' configured slot adds another table style to the grid.
    ''' </summary>
    Public Shared Sub SetGrid_PricingTable(ByVal grdGrid As XtraDBGrid, ByVal lRefTypeID As Long, ByVal lRefID As Long, ByVal lPricingCodeID As Long, ByVal bActiveOnly As Boolean, ByVal typConnection As DBStructure.clsConnectionVars)

        Try
            grdGrid.DataSource = GetPricingTableListing(grdGrid, lRefTypeID, lRefID, lPricingCodeID, bActiveOnly, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Adds the pricing table style. Styles are added in this order: ID and PricingCodeID at width
    ''' 4, the twelve slot type IDs and twelve slot IDs at width 0, then one 150-wide description
    ''' column for each non-empty header. Slots with an empty header get no column, so only the
    ''' configured lookups are visible.
    ''' </summary>
    Friend Shared Sub SetTableStyle_PricingTable(ByVal grdGrid As XtraDBGrid, ByVal sHeader2 As String, ByVal sHeader3 As String, ByVal sHeader4 As String, ByVal sHeader5 As String, ByVal sHeader6 As String, ByVal sHeader7 As String, ByVal sHeader8 As String, ByVal sHeader9 As String, ByVal sHeader10 As String, ByVal sHeader11 As String, ByVal sHeader12 As String, ByVal typConnection As DBStructure.clsConnectionVars)

        Try
            Dim GridTableStyle As New DataGridTableStyle

            Dim colColumnDescription2 As New DataGridNoActiveCellColumn_SelectRow
            Dim colColumnDescription3 As New DataGridNoActiveCellColumn_SelectRow
            Dim colColumnDescription4 As New DataGridNoActiveCellColumn_SelectRow
            Dim colColumnDescription5 As New DataGridNoActiveCellColumn_SelectRow
            Dim colColumnDescription6 As New DataGridNoActiveCellColumn_SelectRow
            Dim colColumnDescription7 As New DataGridNoActiveCellColumn_SelectRow
            Dim colColumnDescription8 As New DataGridNoActiveCellColumn_SelectRow
            Dim colColumnDescription9 As New DataGridNoActiveCellColumn_SelectRow
            Dim colColumnDescription10 As New DataGridNoActiveCellColumn_SelectRow
            Dim colColumnDescription11 As New DataGridNoActiveCellColumn_SelectRow
            Dim colColumnDescription12 As New DataGridNoActiveCellColumn_SelectRow

            Dim colPricingTableTypeID_1 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableTypeID_2 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableTypeID_3 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableTypeID_4 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableTypeID_5 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableTypeID_6 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableTypeID_7 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableTypeID_8 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableTypeID_9 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableTypeID_10 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableTypeID_11 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableTypeID_12 As New DataGridNoActiveCellColumn_SelectRow

            Dim colPricingTableID_1 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableID_2 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableID_3 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableID_4 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableID_5 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableID_6 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableID_7 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableID_8 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableID_9 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableID_10 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableID_11 As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingTableID_12 As New DataGridNoActiveCellColumn_SelectRow

            Dim colId As New DataGridNoActiveCellColumn_SelectRow
            Dim colPricingCodeId As New DataGridNoActiveCellColumn_SelectRow


            ' The hidden and key columns are added first and get their mappings and widths from
            ' SetGridCol below. The description columns follow them in the collection.
            With GridTableStyle
                .MappingName = "Table"
                .RowHeadersVisible = False
                .AllowSorting = True
                .GridColumnStyles.Add(colId)
                .GridColumnStyles.Add(colPricingCodeId)

                .GridColumnStyles.Add(colPricingTableTypeID_1)
                .GridColumnStyles.Add(colPricingTableTypeID_2)
                .GridColumnStyles.Add(colPricingTableTypeID_3)
                .GridColumnStyles.Add(colPricingTableTypeID_4)
                .GridColumnStyles.Add(colPricingTableTypeID_5)
                .GridColumnStyles.Add(colPricingTableTypeID_6)
                .GridColumnStyles.Add(colPricingTableTypeID_7)
                .GridColumnStyles.Add(colPricingTableTypeID_8)
                .GridColumnStyles.Add(colPricingTableTypeID_9)
                .GridColumnStyles.Add(colPricingTableTypeID_10)
                .GridColumnStyles.Add(colPricingTableTypeID_11)
                .GridColumnStyles.Add(colPricingTableTypeID_12)

                .GridColumnStyles.Add(colPricingTableID_1)
                .GridColumnStyles.Add(colPricingTableID_2)
                .GridColumnStyles.Add(colPricingTableID_3)
                .GridColumnStyles.Add(colPricingTableID_4)
                .GridColumnStyles.Add(colPricingTableID_5)
                .GridColumnStyles.Add(colPricingTableID_6)
                .GridColumnStyles.Add(colPricingTableID_7)
                .GridColumnStyles.Add(colPricingTableID_8)
                .GridColumnStyles.Add(colPricingTableID_9)
                .GridColumnStyles.Add(colPricingTableID_10)
                .GridColumnStyles.Add(colPricingTableID_11)
                .GridColumnStyles.Add(colPricingTableID_12)
            End With

            ' Width 4 leaves ID and PricingCodeID as thin columns, unlike the slot columns, which
            ' are hidden at width 0.
            gcmlFunction.SetGridCol(colPricingCodeId, "PricingCodeID", "", 4, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colId, "ID", "", 4, HorizontalAlignment.Left)


            ' GetSQL_PricingTableListing passes "" for slots it skipped, which keeps those
            ' description columns out of the style.
            If sHeader2.Length > 0 Then
                gcmlFunction.SetGridCol(colColumnDescription2, "TableDesc2", sHeader2, 150, HorizontalAlignment.Left)
                GridTableStyle.GridColumnStyles.Add(colColumnDescription2)
            End If

            If sHeader3.Length > 0 Then
                gcmlFunction.SetGridCol(colColumnDescription3, "TableDesc3", sHeader3, 150, HorizontalAlignment.Left)
                GridTableStyle.GridColumnStyles.Add(colColumnDescription3)
            End If

            If sHeader4.Length > 0 Then
                gcmlFunction.SetGridCol(colColumnDescription4, "TableDesc4", sHeader4, 150, HorizontalAlignment.Left)
                GridTableStyle.GridColumnStyles.Add(colColumnDescription4)
            End If

            If sHeader5.Length > 0 Then
                gcmlFunction.SetGridCol(colColumnDescription5, "TableDesc5", sHeader5, 150, HorizontalAlignment.Left)
                GridTableStyle.GridColumnStyles.Add(colColumnDescription5)
            End If

            If sHeader6.Length > 0 Then
                gcmlFunction.SetGridCol(colColumnDescription6, "TableDesc6", sHeader6, 150, HorizontalAlignment.Left)
                GridTableStyle.GridColumnStyles.Add(colColumnDescription6)
            End If

            If sHeader7.Length > 0 Then
                gcmlFunction.SetGridCol(colColumnDescription7, "TableDesc7", sHeader7, 150, HorizontalAlignment.Left)
                GridTableStyle.GridColumnStyles.Add(colColumnDescription7)
            End If

            If sHeader8.Length > 0 Then
                gcmlFunction.SetGridCol(colColumnDescription8, "TableDesc8", sHeader8, 150, HorizontalAlignment.Left)
                GridTableStyle.GridColumnStyles.Add(colColumnDescription8)
            End If

            If sHeader9.Length > 0 Then
                gcmlFunction.SetGridCol(colColumnDescription9, "TableDesc9", sHeader9, 150, HorizontalAlignment.Left)
                GridTableStyle.GridColumnStyles.Add(colColumnDescription9)
            End If

            If sHeader10.Length > 0 Then
                gcmlFunction.SetGridCol(colColumnDescription10, "TableDesc10", sHeader10, 150, HorizontalAlignment.Left)
                GridTableStyle.GridColumnStyles.Add(colColumnDescription10)
            End If

            If sHeader11.Length > 0 Then
                gcmlFunction.SetGridCol(colColumnDescription11, "TableDesc11", sHeader11, 150, HorizontalAlignment.Left)
                GridTableStyle.GridColumnStyles.Add(colColumnDescription11)
            End If

            If sHeader12.Length > 0 Then
                gcmlFunction.SetGridCol(colColumnDescription12, "TableDesc12", sHeader12, 150, HorizontalAlignment.Left)
                GridTableStyle.GridColumnStyles.Add(colColumnDescription12)
            End If

            gcmlFunction.SetGridCol(colPricingTableTypeID_1, "PricingTableTypeID_1", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableTypeID_2, "PricingTableTypeID_2", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableTypeID_3, "PricingTableTypeID_3", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableTypeID_4, "PricingTableTypeID_4", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableTypeID_5, "PricingTableTypeID_5", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableTypeID_6, "PricingTableTypeID_6", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableTypeID_7, "PricingTableTypeID_7", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableTypeID_8, "PricingTableTypeID_8", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableTypeID_9, "PricingTableTypeID_9", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableTypeID_10, "PricingTableTypeID_10", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableTypeID_11, "PricingTableTypeID_11", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableTypeID_12, "PricingTableTypeID_12", "", 0, HorizontalAlignment.Left)

            gcmlFunction.SetGridCol(colPricingTableID_1, "PricingTableID_1", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableID_2, "PricingTableID_2", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableID_3, "PricingTableID_3", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableID_4, "PricingTableID_4", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableID_5, "PricingTableID_5", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableID_6, "PricingTableID_6", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableID_7, "PricingTableID_7", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableID_8, "PricingTableID_8", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableID_9, "PricingTableID_9", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableID_10, "PricingTableID_10", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableID_11, "PricingTableID_11", "", 0, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(colPricingTableID_12, "PricingTableID_12", "", 0, HorizontalAlignment.Left)

            grdGrid.TableStyles.Add(GridTableStyle)

            ' The count passed is one less than the number of styles. Example: two headers give 2
            ' + 24 + 2 = 28 styles, so 27 is passed.
            gcmlFunction.ResizeGrid(grdGrid, GridTableStyle.GridColumnStyles.Count - 1)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Sub

    ''' <summary>
    ''' Empty fallback for the pricing table listing: a "Table" with ID, TableDesc2 to TableDesc12,
    ''' PricingCodeID and the twelve slot pairs, with every ID typed Long. It has its own Try block,
    ''' so after an exception the dataset built so far is still returned.
    ''' </summary>
    Friend Shared Function InitialiseDataset_PricingTable(ByVal typConnection As DBStructure.clsConnectionVars) As DataSet

        Dim dstDataSet As DataSet = New DataSet
        Dim strTableList() As String = {"Table"}

        Try
            With dstDataSet
                .Tables.Add(strTableList(0))

                .Tables(0).Columns.Add("ID", GetType(Long))
                .Tables(0).Columns.Add("TableDesc2", GetType(String))
                .Tables(0).Columns.Add("TableDesc3", GetType(String))
                .Tables(0).Columns.Add("TableDesc4", GetType(String))
                .Tables(0).Columns.Add("TableDesc5", GetType(String))
                .Tables(0).Columns.Add("TableDesc6", GetType(String))
                .Tables(0).Columns.Add("TableDesc7", GetType(String))
                .Tables(0).Columns.Add("TableDesc8", GetType(String))
                .Tables(0).Columns.Add("TableDesc9", GetType(String))
                .Tables(0).Columns.Add("TableDesc10", GetType(String))
                .Tables(0).Columns.Add("TableDesc11", GetType(String))
                .Tables(0).Columns.Add("TableDesc12", GetType(String))

                With .Tables(0).Columns

                    .Add("PricingCodeID", GetType(Long))

                    .Add("PricingTableTypeID_1", GetType(Long))
                    .Add("PricingTableID_1", GetType(Long))

                    .Add("PricingTableTypeID_2", GetType(Long))
                    .Add("PricingTableID_2", GetType(Long))

                    .Add("PricingTableTypeID_3", GetType(Long))
                    .Add("PricingTableID_3", GetType(Long))

                    .Add("PricingTableTypeID_4", GetType(Long))
                    .Add("PricingTableID_4", GetType(Long))

                    .Add("PricingTableTypeID_5", GetType(Long))
                    .Add("PricingTableID_5", GetType(Long))

                    .Add("PricingTableTypeID_6", GetType(Long))
                    .Add("PricingTableID_6", GetType(Long))

                    .Add("PricingTableTypeID_7", GetType(Long))
                    .Add("PricingTableID_7", GetType(Long))

                    .Add("PricingTableTypeID_8", GetType(Long))
                    .Add("PricingTableID_8", GetType(Long))

                    .Add("PricingTableTypeID_9", GetType(Long))
                    .Add("PricingTableID_9", GetType(Long))

                    .Add("PricingTableTypeID_10", GetType(Long))
                    .Add("PricingTableID_10", GetType(Long))

                    .Add("PricingTableTypeID_11", GetType(Long))
                    .Add("PricingTableID_11", GetType(Long))

                    .Add("PricingTableTypeID_12", GetType(Long))
                    .Add("PricingTableID_12", GetType(Long))

                End With

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return dstDataSet

    End Function

#End Region

End Class
End Namespace
