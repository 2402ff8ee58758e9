' Reads, writes and queries customer-specific product cost rows in the CustomerProductCost table.
' It builds the SQL as concatenated strings and runs it through the connector carried in
' clsConnectionVars. Populate_CustomerProductCost maps one DataView row onto
' cls_CustomerProductCost. GetSQL_CustomerProductCost produces a select of the latest row per
' customer and product on or before a date, and GetCustomerProductCost and
' GetBatchCustProductCosts extend that select with extra AND conditions. The insert and update
' builders feed both direct execution and an IF EXISTS upsert script. UpdateRelatedFormulaCosts
' finds finished products whose active formulas use the changed products, and UpdateFormulaCosts
' records recommended costs for them; failures go to the handler's Err_Handler and the caller gets
' a default result.
Imports DBConnector
Imports CentralHandlerLibrary
Imports DBStructure
Imports ManageParameters

Namespace Pricing
''' <summary>
''' Holds only shared functions and keeps no state between calls, so every call must be given the
''' connection bundle or handler it needs.
''' </summary>
Public Class clsCustomerProductCost

    ''' <summary>
    ''' Populate a custom type with the contents of a dataview based on a Customer Product Cost record
    ''' </summary>
    ''' <param name="dtvProductCost">The dataview on which to base the custom type.</param>
    ''' <param name="typConnection">The connection details.</param>
    ''' <param name="lRow">The row in the dataview from which to populate the type (optional, defaults to the first row).</param>
    Public Shared Function Populate_CustomerProductCost(ByVal dtvProductCost As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_CustomerProductCost

        ' Created before the Try and returned in every case, so a null view, a missing row or a
        ' failed read still yields an object, with fields left at their defaults (ID 0, dates at
        ' Date.MinValue).
        Dim typCustomerProdCost As New cls_CustomerProductCost
        Try

            If dtvProductCost Is Nothing OrElse dtvProductCost.Table Is Nothing Then

                ' No exception exists on this path, so the error reported is whatever the
                ' connector last recorded, not a description of the null view.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)

            Else

                ' lRow is zero-based: for a view with one row, lRow 0 passes and lRow 1 fails, and
                ' a failure leaves the defaults in place without reporting any error.
                If dtvProductCost.Count > lRow Then

                    ' The Count check above guarantees lRow is below an Integer count, so the CInt
                    ' narrowing cannot overflow.
                    With dtvProductCost(CInt(lRow))

                        ' This column and the others read without an IsDBNull test are assigned
                        ' directly, so a null in any of them raises an invalid cast; the Catch
                        ' then returns an object filled only up to that column.
                        typCustomerProdCost.ID = .Item("ID")

                        typCustomerProdCost.CustomerID = .Item("CustomerID")

                        typCustomerProdCost.ProductID = .Item("ProductID")

                        ' Only EffectiveDate and LastUpdated tolerate nulls; a null leaves the
                        ' Date default rather than failing.
                        If Not IsDBNull(.Item("EffectiveDate")) Then
                            typCustomerProdCost.EffectiveDate = .Item("EffectiveDate")
                        End If

                        typCustomerProdCost.CostPrice = .Item("CostPrice")

                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typCustomerProdCost.LastUpdated = .Item("LastUpdated")
                        End If

                        typCustomerProdCost.UserID = .Item("UserID")

                        typCustomerProdCost.LabourCost = .Item("LabourCost")

                        typCustomerProdCost.OverheadCost = .Item("OverheadCost")

                        typCustomerProdCost.MaterialCost = .Item("MaterialCost")

                        typCustomerProdCost.ExternalProcCost = .Item("ExternalProcCost")

                        typCustomerProdCost.PackagingCost = .Item("PackagingCost")

                    End With
                End If

            End If

        Catch Excep As Exception

            ' The partly populated object is still returned after the error is reported, so
            ' callers cannot tell a failed read from a short row by the return value alone.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)

        End Try

        Return typCustomerProdCost

    End Function

    ''' <summary>
    ''' Runs the statement from GetSQL_Update_CustomerProductCost, which matches rows on customer,
    ''' product and effective day, so the object's ID plays no part. Returns True only when ExecSQL
    ''' reports success.
    ''' </summary>
    Public Shared Function UpdateCustomerProductCost(ByVal typCustomerProductCost As cls_CustomerProductCost, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnSuccess As Boolean = False

        Try

            Dim strUpdateSQL As String = ""

            strUpdateSQL = GetSQL_Update_CustomerProductCost(typCustomerProductCost, typConnection)

            blnSuccess = typConnection.dbcConnector.ExecSQL(strUpdateSQL)

            ' A failed ExecSQL raises no exception, so the connector's stored error is fetched and
            ' reported here instead.
            If Not blnSuccess Then
                'Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

        Catch Excep As Exception

            'Error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)

        End Try

        Return blnSuccess

    End Function

    ''' <summary>
    ''' Runs the statement from GetSQL_Insert_CustomerProductCost and returns ExecSQL's success
    ''' flag. The new identity value is not read back, so the object's ID stays as it was passed.
    ''' </summary>
    Public Shared Function InsertCustomerProductCost(ByVal typCustomerProductCost As cls_CustomerProductCost, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnSuccess As Boolean = False

        Try

            Dim strInsertSQL As String = ""

            strInsertSQL = GetSQL_Insert_CustomerProductCost(typCustomerProductCost, typConnection)

            blnSuccess = typConnection.dbcConnector.ExecSQL(strInsertSQL)

            If Not blnSuccess Then
                'Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

        Catch Excep As Exception

            'Error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)

        End Try

        Return blnSuccess

    End Function


    ''' <summary>
    ''' Numeric values are written with InvariantCulture so the decimal separator is always a dot
    ''' whatever the machine's locale; for example, 12.5 becomes "12.5", never "12,5", which would
    ''' split into two SQL values.
    ''' </summary>
    Public Shared Function GetSQL_Insert_CustomerProductCost(ByVal typCustomerProductCost As cls_CustomerProductCost, ByVal typConnection As clsConnectionVars) As String
        Dim strInsertSQL As String = ""
        Try

            With typCustomerProductCost

                strInsertSQL = " INSERT INTO [CustomerProductCost] "
                strInsertSQL &= " ( "
                'No need to insert [ID] because it's an identity field. It will be automatically generated.
                strInsertSQL &= "  [CustomerID] "
                strInsertSQL &= ", [ProductID] "
                strInsertSQL &= ", [EffectiveDate] "
                strInsertSQL &= ", [CostPrice] "
                strInsertSQL &= ", [LastUpdated] "
                strInsertSQL &= ", [UserID] "
                strInsertSQL &= ", [LabourCost] "
                strInsertSQL &= ", [OverheadCost] "
                strInsertSQL &= ", [MaterialCost] "
                strInsertSQL &= ", [ExternalProcCost] "
                strInsertSQL &= ", [PackagingCost] "

                strInsertSQL &= " ) "
                strInsertSQL &= " VALUES "
                strInsertSQL &= " ( "
                'No need to insert [ID] because it's an identity field. It will be automatically generated.
                strInsertSQL &= "  " & .CustomerID
                strInsertSQL &= ", " & .ProductID
                ' Only the date part is kept, so a value carrying a time is stored as midnight of
                ' that day, which lets the equality tests in the update and upsert match it.
                strInsertSQL &= " ," & typConnection.dbcConnector.Date2SQL(.EffectiveDate.Date)
                strInsertSQL &= ", " & .CostPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' LastUpdated comes from the database server clock, and the user written is the
                ' handler's current UserID, so the object's own LastUpdated and UserID fields are
                ' not used here.
                strInsertSQL &= ", getdate() "
                strInsertSQL &= ", " & typConnection.chlHandler.UserID
                strInsertSQL &= ", " & .LabourCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInsertSQL &= ", " & .OverheadCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInsertSQL &= ", " & .MaterialCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInsertSQL &= ", " & .ExternalProcCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strInsertSQL &= ", " & .PackagingCost.ToString(System.Globalization.CultureInfo.InvariantCulture)

                strInsertSQL &= " ) " & vbNewLine

            End With

        Catch Excep As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)

        End Try

        Return strInsertSQL

    End Function

    ''' <summary>
    ''' Keyed on CustomerID, ProductID and the effective day rather than ID, so every row sharing
    ''' that key is updated; the object's ID and EffectiveDate are not written.
    ''' </summary>
    Public Shared Function GetSQL_Update_CustomerProductCost(ByVal typCustomerProductCost As cls_CustomerProductCost, ByVal typConnection As clsConnectionVars) As String
        Dim strUpdateSQL As String = ""
        Try

            With typCustomerProductCost

                strUpdateSQL = " UPDATE [CustomerProductCost] "
                strUpdateSQL &= " SET "
                'No need to update [EffectiveDate] because it has been joined on the where clause.
                strUpdateSQL &= "  [CostPrice] = " & .CostPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' As in the insert, the timestamp comes from the server and the user from the
                ' handler, not from the object.
                strUpdateSQL &= ", [LastUpdated] = getdate() "
                strUpdateSQL &= ", [UserID] = " & typConnection.chlHandler.UserID
                strUpdateSQL &= ", [LabourCost] = " & .LabourCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strUpdateSQL &= ", [OverheadCost] = " & .OverheadCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strUpdateSQL &= ", [MaterialCost] = " & .MaterialCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strUpdateSQL &= ", [ExternalProcCost] = " & .ExternalProcCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strUpdateSQL &= ", [PackagingCost] = " & .PackagingCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strUpdateSQL &= " WHERE "
                strUpdateSQL &= "  CustomerID = " & .CustomerID
                strUpdateSQL &= "  AND ProductID = " & .ProductID
                ' The date is truncated with .Date exactly as the insert does, so a row inserted
                ' from a value with a time part is still found by this comparison.
                strUpdateSQL &= "  AND EffectiveDate = " & typConnection.dbcConnector.Date2SQL(.EffectiveDate.Date) & vbNewLine

            End With

        Catch Excep As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)

        End Try

        Return strUpdateSQL

    End Function

    ''' <summary>
    ''' Deletes by ID alone, so the object must carry the ID read from the table; the statement is
    ''' only built here, not executed.
    ''' </summary>
    Public Shared Function GetSQL_Delete_CustomerProductCost(ByVal typCustomerProductCost As cls_CustomerProductCost, ByVal typConnection As clsConnectionVars) As String
        Dim strDeleteSQL As String = ""
        Try

            strDeleteSQL = " DELETE [CustomerProductCost] "
            strDeleteSQL &= " WHERE "
            strDeleteSQL &= " [ID] = " & typCustomerProductCost.ID

        Catch Excep As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)

        End Try

        Return strDeleteSQL

    End Function

    ''' <summary>
    ''' For each row, the subquery picks the ID of the latest row for the same customer and product
    ''' whose EffectiveDate is on or before the requested day. The outer WHERE keeps only that row,
    ''' giving one current cost per pair. For example, with rows effective on day 1 and day 60 and a
    ''' query for day 45, only the day 1 row is returned.
    ''' </summary>
    Public Shared Function GetSQL_CustomerProductCost(ByVal dteEffectiveDate As Date, ByVal typConnection As clsConnectionVars) As String

        Dim strSQLSelect As String = ""

        Try

            Dim strEffectiveDate As String = ""

            strEffectiveDate = typConnection.dbcConnector.Date2SQL(dteEffectiveDate.Date)

            strSQLSelect = " SELECT "
            strSQLSelect &= "  [CustomerProductCost].[ID] "
            strSQLSelect &= ", [CustomerID] "
            strSQLSelect &= ", [ProductID] "
            strSQLSelect &= ", [EffectiveDate] "
            strSQLSelect &= ", [CostPrice] "
            strSQLSelect &= ", [LastUpdated] "
            strSQLSelect &= ", [UserID] "
            strSQLSelect &= ", [LabourCost] "
            strSQLSelect &= ", [OverheadCost] "
            strSQLSelect &= ", [MaterialCost] "
            strSQLSelect &= ", [ExternalProcCost] "
            strSQLSelect &= ", [PackagingCost] "
            strSQLSelect &= " FROM [CustomerProductCost] "
            strSQLSelect &= " WHERE "
            ' The inner alias CustProdCostInner separates the subquery from the outer
            ' CustomerProductCost it correlates with; the unqualified [EffectiveDate] and [ID]
            ' inside the subquery resolve to the inner table.
            strSQLSelect &= "       [ID] = (SELECT TOP 1 [ID] FROM [CustomerProductCost] CustProdCostInner "
            strSQLSelect &= "       WHERE CustProdCostInner.ProductID = CustomerProductCost.ProductID "
            strSQLSelect &= "       AND CustProdCostInner.CustomerID = CustomerProductCost.CustomerID "
            ' The statement ends straight after the subquery with no ORDER BY, so callers can
            ' append further "AND ..." filters on the outer query, as GetCustomerProductCost and
            ' GetBatchCustProductCosts do.
            strSQLSelect &= "       AND [EffectiveDate] <= " & strEffectiveDate & " ORDER BY EffectiveDate DESC) " & vbNewLine

        Catch Excep As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)

        End Try

        Return strSQLSelect

    End Function

    ''' <summary>
    ''' Produces a single script that updates the row for this customer, product and effective day
    ''' when it exists and inserts it otherwise. The existence test uses the same three keys and
    ''' date truncation as the update's WHERE clause. The text is only returned, so the caller
    ''' decides when and with what to run it.
    ''' </summary>
    Public Shared Function GetSQL_SaveCustomerProductCost(ByVal typCustProductCost As cls_CustomerProductCost, ByVal chlHandler As Handler, ByVal prmParam As clsManageParameters) As String
        Dim strSQL As String = ""
        Try

            ' Unlike the other methods, this one receives a Handler and parameters and builds its
            ' own connection bundle from the handler's database and multilingual objects, which
            ' the nested builders then use.
            Dim typConnection As clsConnectionVars = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParam)

            strSQL &= " IF EXISTS("
            strSQL &= "   SELECT "
            strSQL &= "       ID "
            strSQL &= "   FROM "
            strSQL &= "       [CustomerProductCost] "
            strSQL &= "   WHERE "
            strSQL &= "       CustomerID = " & typCustProductCost.CustomerID
            strSQL &= "       AND ProductID = " & typCustProductCost.ProductID
            strSQL &= "       AND EffectiveDate = " & typConnection.dbcConnector.Date2SQL(typCustProductCost.EffectiveDate.Date)
            strSQL &= " ) " & vbNewLine
            'Then Update
            strSQL &= " BEGIN " & vbNewLine
            ' On an empty result from either builder after an error, the script still contains the
            ' BEGIN/END block, only with nothing inside it.
            strSQL &= GetSQL_Update_CustomerProductCost(typCustProductCost, typConnection) & vbNewLine
            strSQL &= " END " & vbNewLine
            'Else Insert
            strSQL &= " ELSE " & vbNewLine
            strSQL &= " BEGIN " & vbNewLine
            strSQL &= GetSQL_Insert_CustomerProductCost(typCustProductCost, typConnection) & vbNewLine
            strSQL &= " END " & vbNewLine

        Catch Excep As Exception

            'Error
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)

        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' This function is used to update Formulas whose cost prices have been affected by the Customer Product Cost Update.
    ''' </summary>
    Public Shared Function UpdateRelatedFormulaCosts(ByVal lstCustomerProdCost As List(Of cls_CustomerProductCost), ByVal iNumDigits As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        ' The customer and effective date of the first list entry stand for the whole list, so all
        ' entries should share one customer and date. An empty list fails when indexing item 0 and
        ' ends in the Catch, returning False.
        Try
            Dim strSQL As String = ""
            Dim dtsData As DataSet
            Dim lstProducts As New List(Of Long) From {}

            'Get Formulas that have raw material in the Customer Product Update table
            strSQL &= "DECLARE @FormulaID AS Bigint "
            strSQL &= "DECLARE @Results TABLE(ProductID Bigint) " & vbNewLine

            ' A local cursor walks the distinct active formulas that have a line using any changed
            ' product and that belong to products with CustomerID 0 or this customer. For each
            ' formula, dbo.GetTopLevelFinishedProducts adds its top-level products to @Results,
            ' and the final SELECT DISTINCT removes products reached through several formulas.
            strSQL &= "DECLARE Csr CURSOR LOCAL FOR" & vbNewLine
            strSQL &= "SELECT DISTINCT FML_FormulaLine.FormulaID FROM FML_FormulaLine " & vbNewLine
            strSQL &= " INNER JOIN FML_Formula ON FML_Formula.ID = FML_FormulaLine.FormulaID " & vbNewLine
            strSQL &= " INNER JOIN FML_FormulaProduct ON FML_FormulaProduct.FormulaID = FML_Formula.ID " & vbNewLine
            strSQL &= " INNER JOIN Product ON Product.ID = FML_FormulaProduct.PRoductID " & vbNewLine
            strSQL &= " WHERE FML_Formula.Active = 1 AND FML_FormulaLine.ProductID IN( " & vbNewLine

            For I As Integer = 0 To lstCustomerProdCost.Count - 1
                If I > 0 Then
                    strSQL &= ", "
                End If
                ' Product IDs are inlined as numbers; a duplicate ID in the list only repeats
                ' inside the IN list and does not change the result.
                strSQL &= lstCustomerProdCost(I).ProductID
            Next
            strSQL &= ") " & vbNewLine
            strSQL &= " AND (Product.CustomerID = 0 OR Product.CustomerID = " & lstCustomerProdCost(0).CustomerID & ") "
            strSQL &= " OPEN Csr" & vbNewLine
            strSQL &= " FETCH NEXT FROM Csr INTO @FormulaID " & vbNewLine
            strSQL &= " WHILE @@FETCH_STATUS = 0" & vbNewLine
            strSQL &= " BEGIN " & vbNewLine
            strSQL &= "   INSERT INTO @Results(ProductID) SELECT DISTINCT ProductID FROM dbo.GetTopLevelFinishedProducts(@FormulaID) " & vbNewLine
            strSQL &= "   FETCH NEXT FROM Csr INTO @FormulaID " & vbNewLine
            strSQL &= " END " & vbNewLine
            strSQL &= "SELECT DISTINCT ProductID FROM @Results "

            dtsData = typConnection.dbcConnector.GetDataSet(strSQL)

            ' True means the query returned no rows, so no formula is affected and the update
            ' counts as done; False falls through to collect the products.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                Case TrueFalseErrorType.Error
                    'Error
                    Return False

                Case TrueFalseErrorType.True
                    'Has no rows, then exit
                    Return True

            End Select

            'Collect the affected finished products
            For I As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
                lstProducts.Add(dtsData.Tables(0).Rows(I)("ProductID"))
            Next

            ' Hands the collected finished products to UpdateFormulaCosts along with the batch's
            ' customer and date, and returns its result.
            Return UpdateFormulaCosts(lstProducts, lstCustomerProdCost(0).CustomerID, lstCustomerProdCost(0).EffectiveDate, iNumDigits, typConnection)

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Builds one cost update header for the customer and date, with one line per product. Each
    ''' line has UpdateFlag 1 and recommended costs from that product's theoretical cost query. A
    ''' product whose query returns no rows still gets a line, with its recommended costs left at
    ''' their defaults. Any query error aborts the whole run before anything is inserted.
    ''' </summary>
    Private Shared Function UpdateFormulaCosts(ByVal lstProducts As List(Of Long), ByVal lCustomerID As Long, ByVal dteEffectiveDate As Date, ByVal iNumDigits As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        Try

            Dim strSQL As String = ""
            Dim dtsProdCost As DataSet
            Dim typCostUpdate As New cls_MFG_CostUpdate

            typCostUpdate.CustomerID = lCustomerID
            typCostUpdate.CostDate = dteEffectiveDate
            typCostUpdate.CustomerCostFlag = YesNoType.Yes
            typCostUpdate.FormulaFlag = YesNoType.Yes

            typCostUpdate.LastUserID = typConnection.chlHandler.UserID
            typCostUpdate.ShowTheoryCols = YesNoType.Yes
            typCostUpdate.ShowVarianceCols = YesNoType.Yes
            typCostUpdate.DefaultMethod = 1
            typCostUpdate.ShowLabour = YesNoType.Yes
            typCostUpdate.ShowMaterial = YesNoType.Yes
            typCostUpdate.ShowLabour = YesNoType.Yes
            typCostUpdate.ShowOverhead = YesNoType.Yes
            typCostUpdate.ShowPackaging = YesNoType.Yes
            typCostUpdate.ShowExternal = YesNoType.Yes
            typCostUpdate.ShowTotal = YesNoType.Yes

            ' Sized to the product count; the caller returns early when no products are found, so
            ' at least one slot exists on that path.
            ReDim typCostUpdate.MFGCostUpdateLines(lstProducts.Count - 1)

            For I As Integer = 0 To lstProducts.Count - 1
                Dim typCostUpdateLine As New cls_MFG_CostUpdateLine

                typCostUpdateLine.ProductID = lstProducts(I)
                typCostUpdateLine.UpdateFlag = 1

                ' Only the first row of the theoretical cost result is read for each product.
                strSQL = clsMFG_CostUpdate.GetSQL_FMLTheoreticalCost(lstProducts(I), dteEffectiveDate, 1, 2, lCustomerID, typConnection)
                dtsProdCost = typConnection.dbcConnector.GetDataSet(strSQL)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsProdCost)

                    Case TrueFalseErrorType.False
                        Dim dblTotalCost As Decimal
                        'Has records, then populate the recommended cost for the raw material.
                        With dtsProdCost.Tables(0).Rows(0)
                            ' Each component is taken from the column's text and passed through
                            ' gcmlFunction.GetValue with iNumDigits. The external component comes
                            ' from a column named ExternalCost, not ExternalProcCost.
                            typCostUpdateLine.RecommMaterialCost = Mod_Common.gcmlFunction.GetValue(.Item("MaterialCost").ToString, iNumDigits)
                            typCostUpdateLine.RecommLabourCost = Mod_Common.gcmlFunction.GetValue(.Item("LabourCost").ToString, iNumDigits)
                            typCostUpdateLine.RecommOverheadCost = Mod_Common.gcmlFunction.GetValue(.Item("OverheadCost").ToString, iNumDigits)
                            typCostUpdateLine.RecommPackagingCost = Mod_Common.gcmlFunction.GetValue(.Item("PackagingCost").ToString, iNumDigits)
                            typCostUpdateLine.RecommExternalCost = Mod_Common.gcmlFunction.GetValue(.Item("ExternalCost").ToString, iNumDigits)

                            ' The total is the plain sum of the five values already processed by
                            ' GetValue; for example, 1.10 + 0.20 + 0.30 + 0.05 + 0.15 gives 1.80.
                            dblTotalCost = typCostUpdateLine.RecommMaterialCost + typCostUpdateLine.RecommLabourCost + typCostUpdateLine.RecommOverheadCost
                            dblTotalCost = dblTotalCost + (typCostUpdateLine.RecommPackagingCost + typCostUpdateLine.RecommExternalCost)
                            typCostUpdateLine.RecommTotalCost = dblTotalCost
                        End With
                    Case TrueFalseErrorType.Error
                        'Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                        Return False
                End Select
                typCostUpdate.MFGCostUpdateLines(I) = typCostUpdateLine
            Next
            ' The header and all its lines are passed to clsMFG_CostUpdate.InsertMFG_CostUpdate in
            ' one call, and its result becomes this method's result.
            Return clsMFG_CostUpdate.InsertMFG_CostUpdate(typCostUpdate, True, typConnection, True)

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Returns the cost row current on the given day for one customer and product, or a blank
    ''' object with ID 0 when none is effective on or before that day.
    ''' </summary>
    Public Shared Function GetCustomerProductCost(ByVal dteEffectiveDate As Date, ByVal lCustomerID As Long, ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As cls_CustomerProductCost

        Dim typCustomerProdCost As New cls_CustomerProductCost

        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_CustomerProductCost(dteEffectiveDate, typConnection)
            ' These filters are appended after the subquery's closing bracket, so they narrow the
            ' outer query; the unqualified column names are unambiguous there because only the
            ' outer table is in the FROM list.
            strSQL &= " AND CustomerID = " & lCustomerID
            strSQL &= " AND ProductID = " & lProductID

            typCustomerProdCost = Populate_CustomerProductCost(typConnection.dbcConnector.GetDataView(strSQL), typConnection, 0)

        Catch Excep As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)

        End Try

        Return typCustomerProdCost

    End Function

    ''' <summary>
    ''' Returns the latest cost applicable as at the selected (effective date). Much easier to use than the individual
    ''' product extraction as it only does one SQL for the customer and product list passed.
    ''' </summary>
    ''' <param name="dtvProducts">Product data view</param>
    ''' <param name="lCustomerID">The customer for which to return the cost.</param>
    ''' <param name="dteEffectiveDate">The effective date selected.</param>
    ''' <returns>An array of customer cost product array.</returns>
    Public Shared Function GetBatchCustProductCosts(ByVal dtvProducts As DataView, ByVal lCustomerID As Long, ByVal dteEffectiveDate As Date, ByVal typConnection As clsConnectionVars) As cls_CustomerProductCost()

        Try
            Dim strSQL As String = ""
            Dim strEffectiveDate As String
            Dim dtvCustomerProductCost As DataView
            Dim dtsCustomerprodcost As DataSet
            Dim arrCustProductCost() As cls_CustomerProductCost
            Dim iProductPtr As Integer

            strEffectiveDate = typConnection.dbcConnector.Date2SQL(dteEffectiveDate)

            'If there aren't any products then just return an empty array
            ReDim arrCustProductCost(-1)
            ' An empty product view returns an empty array rather than Nothing, so callers can
            ' loop over the result without a null check.
            If dtvProducts.Count = 0 Then Return arrCustProductCost

            'Get the Customer Cost for all the passed products.
            strSQL = GetSQL_CustomerProductCost(dteEffectiveDate, typConnection)
            strSQL &= " AND CustomerProductCost.CustomerID = " & lCustomerID
            ' The product IDs are inlined from the view's ProductID column, so the whole batch
            ' needs a single round trip to the database.
            strSQL &= " AND CustomerProductCost.ProductID IN ("

            For iProductPtr = 0 To dtvProducts.Count - 1

                strSQL &= dtvProducts(iProductPtr).Item("ProductID")
                If iProductPtr < dtvProducts.Count - 1 Then strSQL &= ", "

            Next
            'Close bracket
            strSQL &= " ) "
            'Sort the Data
            strSQL &= " ORDER BY CustomerProductCost.ProductID "

            dtsCustomerprodcost = typConnection.dbcConnector.GetDataSet(strSQL)

            ' Only an Error result stops the method; an empty result carries on, so every product
            ' then receives a blank object.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsCustomerprodcost) = TrueFalseErrorType.Error Then
                'Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Return arrCustProductCost
            End If

            dtvCustomerProductCost = New DataView(dtsCustomerprodcost.Tables(0))

            ' The array runs parallel to dtvProducts: entry i belongs to product row i, so a
            ' product listed twice gets two entries.
            ReDim arrCustProductCost(dtvProducts.Count - 1)
            'Populate the array with the returned values.
            For iProductPtr = 0 To dtvProducts.Count - 1

                ' The filter narrows the cached result to one product, and the subquery allows one
                ' current row per product, so Populate reads row 0. A product with no cost gets a
                ' new blank object, whose ID stays 0.
                dtvCustomerProductCost.RowFilter = "ProductID = " & dtvProducts(iProductPtr).Item("ProductID")
                If dtvCustomerProductCost.Count = 0 Then
                    arrCustProductCost(iProductPtr) = New cls_CustomerProductCost
                Else
                    arrCustProductCost(iProductPtr) = Populate_CustomerProductCost(dtvCustomerProductCost, typConnection, 0)
                End If

            Next

            Return arrCustProductCost

        Catch Excep As Exception
            'Error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)

        End Try

        ' Reached only after an exception, which returns Nothing, unlike the empty array returned
        ' for no products or for a query error.
        Return Nothing

    End Function

End Class

End Namespace
