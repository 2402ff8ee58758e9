' Reads and writes ProductCost rows. Each row holds a product's cost price and its labour,
' overhead, material, external processing and packaging parts as of an effective date. Lookups
' build SQL text, run it through the connector in a clsConnectionVars, and pass the resulting
' DataSet or DataView to Populate_ProductCost, which copies one row into a cls_ProductCost. Saves,
' updates and deletes match a row by ProductID plus the day of EffectiveDate. The sundry methods
' split a price across the five parts using percentages read from the Param table. Failures go to
' the handler's Err_Handler, and most methods then still return an empty object, an empty string
' or False.
Namespace Pricing
''' <summary>
''' Every member is Shared, so the class keeps no state between calls. Each call gets its database
''' access from a clsConnectionVars that is either passed in or built from the handler and
''' parameters.
''' </summary>
Public Class clsProductCost
    ''' <summary>
    ''' Responsibilty   : Populate a fully populated cls_ProductCost obj from a (multi-row) dataset
    ''' </summary>
    Friend Shared Function Populate_ProductCost(ByVal dtsDataset As DataSet, _
                                                ByVal typConnection As DBStructure.clsConnectionVars, _
                                                Optional ByVal lRow As Long = 0) As cls_ProductCost

        ' declare local variables
        Dim dtrDataRow As DataRow           ' datarow within dataset
        ' Created before the Try so that an empty dataset, an error or an exception still returns
        ' an object, holding whatever fields were set before the failure.
        Dim typProductCost As New cls_ProductCost

        Try

            ' test for empty dataset
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' Error is reported with the connector's last exception. True (no rows) falls
                ' through, so the untouched object is returned with its default values.
                Case DBConnector.TrueFalseErrorType.Error
                    ' error condition
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                    ' return empty type
                Case DBConnector.TrueFalseErrorType.False
                    With typProductCost
                        ' lRow defaults to 0, so single-row callers read the first row; an index
                        ' past the last row throws and lands in the catch below.
                        dtrDataRow = dtsDataset.Tables(0).Rows(lRow)

                        ' Only EffectiveDate, LastUpdated and ReasonID are tested for DBNull. A
                        ' null in any other column makes its assignment throw, and the catch
                        ' reports it while the object keeps the fields already copied.
                        .ID = dtrDataRow.Item("ID")
                        .ProductID = dtrDataRow.Item("ProductID")
                        If Not IsDBNull(dtrDataRow.Item("EffectiveDate")) Then .EffectiveDate = dtrDataRow.Item("EffectiveDate")
                        .CostPrice = dtrDataRow.Item("CostPrice")
                        If Not IsDBNull(dtrDataRow.Item("LastUpdated")) Then .LastUpdated = dtrDataRow.Item("LastUpdated")
                        .UserID = dtrDataRow.Item("UserID")
                        .LabourCost = dtrDataRow.Item("LabourCost")
                        .OverheadCost = dtrDataRow.Item("OverheadCost")
                        .MaterialCost = dtrDataRow.Item("MaterialCost")
                        .ExternalProcCost = dtrDataRow.Item("ExternalProcCost")
                        .PackagingCost = dtrDataRow.Item("PackagingCost")
                        .ProvisionalFlag = dtrDataRow.Item("ProvisionalFlag")
                        .ReferenceTypeID = dtrDataRow.Item("ReferenceTypeID")
                        .ReferenceID = dtrDataRow.Item("ReferenceID")
                        .FloorCost = dtrDataRow.Item("FloorCost")
                        If Not IsDBNull(dtrDataRow.Item("ReasonID")) Then .ReasonID = dtrDataRow.Item("ReasonID")

                    End With

                    ' tidy up
                    dtrDataRow = Nothing

                Case Else
                    ' do nothing

            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)

        End Try

        Return typProductCost

    End Function

    ''' <summary>
    ''' Uses the same column mapping as the DataSet overload, but reads row lRow of a DataView, so
    ''' the view's current RowFilter and sort decide which row that is. GetBatchProductCosts relies
    ''' on this by filtering the view to one product and reading row 0.
    ''' </summary>
    Friend Shared Function Populate_ProductCost(ByVal typConnection As DBStructure.clsConnectionVars, _
                                      ByVal dtvView As DataView, _
                                      ByVal lRow As Long) As cls_ProductCost

        ' declare local variables
        Dim typProductCost As New cls_ProductCost       ' return type
        Dim drvDataRow As DataRowView       ' row from view

        Try

            ' error condition
            If dtvView Is Nothing Then
                ' A missing view is reported with the connector's last error, and Exit Try skips
                ' straight to returning the empty object.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
                Exit Try
            End If

            With typProductCost
                ' Indexes into the filtered, sorted rows of the view rather than the underlying
                ' table; an out-of-range lRow throws into the catch.
                drvDataRow = dtvView.Item(lRow)

                ' Null handling matches the DataSet overload: only the three tested columns may be
                ' DBNull without throwing.
                .ID = drvDataRow.Item("ID")
                .ProductID = drvDataRow.Item("ProductID")
                If Not IsDBNull(drvDataRow.Item("EffectiveDate")) Then .EffectiveDate = drvDataRow.Item("EffectiveDate")
                .CostPrice = drvDataRow.Item("CostPrice")
                If Not IsDBNull(drvDataRow.Item("LastUpdated")) Then .LastUpdated = drvDataRow.Item("LastUpdated")
                .UserID = drvDataRow.Item("UserID")
                .LabourCost = drvDataRow.Item("LabourCost")
                .OverheadCost = drvDataRow.Item("OverheadCost")
                .MaterialCost = drvDataRow.Item("MaterialCost")
                .ExternalProcCost = drvDataRow.Item("ExternalProcCost")
                .PackagingCost = drvDataRow.Item("PackagingCost")
                .ProvisionalFlag = drvDataRow.Item("ProvisionalFlag")
                .ReferenceTypeID = drvDataRow.Item("ReferenceTypeID")
                .ReferenceID = drvDataRow.Item("ReferenceID")
                .FloorCost = drvDataRow.Item("FloorCost")
                If Not IsDBNull(drvDataRow.Item("ReasonID")) Then .ReasonID = drvDataRow.Item("ReasonID")

            End With

            ' tidy up
            drvDataRow = Nothing

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)

        End Try

        Return typProductCost

    End Function

    ''' <summary>
    ''' Purpose : returns the SQL used to select the single row from a table
    '''           given an ID or criteria
    ''' </summary>
    Friend Shared Function GetSQL_ProductCost(ByVal dteEffectiveDate As Date, _
                                              ByVal typConnection As DBStructure.clsConnectionVars) As String

        ' declare local variables (used when passing date or strings into SQL statements)
        Dim strDate As String = ""      ' ProductCost.EffectiveDate 

        ' Stays empty if building fails, so callers then receive an empty string.
        Dim strSQL As String = ""       ' return value - SQL string

        Try

            ' get date and format for SQL 
            strDate = typConnection.dbcConnector.Date2SQL(dteEffectiveDate.Date)

            ' and assemble SQL string
            strSQL = " SELECT "
            strSQL &= "  [ProductCost].[ID] "
            strSQL &= ", [ProductID] "
            strSQL &= ", [EffectiveDate] "
            strSQL &= ", [CostPrice] "
            strSQL &= ", [LabourCost] "
            strSQL &= ", [OverheadCost] "
            strSQL &= ", [MaterialCost] "
            strSQL &= ", [ExternalProcCost] "
            strSQL &= ", [PackagingCost] "
            strSQL &= ", [ProvisionalFlag] "
            strSQL &= ", [ReferenceTypeID] "
            strSQL &= ", [ReferenceID] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [UserID] "
            strSQL &= ", [FloorCost] "
            strSQL &= ", [ReasonID] "
            strSQL &= " FROM [ProductCost] "
            strSQL &= "   WHERE "
            ' The correlated subquery keeps, for each product, only the row whose ID matches the
            ' latest EffectiveDate on or before the given date. Example: rows effective on day 10
            ' and day 40, with a requested day of 25, return the day-10 row. A product with no row
            ' on or before that day returns nothing.
            strSQL &= "       [ID] = (SELECT TOP 1 [ID] FROM [ProductCost] ProdCostInner "
            strSQL &= "       WHERE ProdCostInner.ProductID = ProductCost.ProductID"
            ' The string ends inside the WHERE clause, so callers may append further AND
            ' conditions, as GetProductCost does with ProductID.
            strSQL &= "       AND [EffectiveDate] <= " & strDate & " ORDER BY EffectiveDate DESC) " & vbNewLine

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Purpose : returns the SQL to save a row given the object
    ''' </summary>
    Public Shared Function GetSQL_SaveProductCost(ByVal typProductCost As cls_ProductCost, _
                                                  ByVal chlHandler As CentralHandlerLibrary.Handler, _
                                                  ByVal prmParameters As ManageParameters.clsManageParameters) As String


        ' local variables
        Dim typConnection As DBStructure.clsConnectionVars
        Dim strSQL As String = ""           'return value

        Try

            ' This public method is given no clsConnectionVars, so it builds its own from the
            ' handler and parameters. The same vars are passed into the update and insert builders
            ' below.
            typConnection = DBStructure.clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameters)

            ' see whether the effective date  exists or not.. if so update, else insert
            strSQL &= " IF EXISTS("
            ' The generated batch is an upsert keyed on ProductID and the day of EffectiveDate. If
            ' a row exists for that pair it is updated in place, otherwise a new row is inserted.
            ' The string is only returned here, not executed.
            strSQL &= "   SELECT "
            strSQL &= "       ID "
            strSQL &= "   FROM "
            strSQL &= "       [ProductCost] "
            strSQL &= "   WHERE "
            strSQL &= "       ProductID = " & typProductCost.ProductID
            strSQL &= "       AND EffectiveDate = " & typConnection.dbcConnector.Date2SQL(typProductCost.EffectiveDate.Date)
            strSQL &= " ) " & vbNewLine
            strSQL &= " BEGIN " & vbNewLine
            ' Both branches are generated in full every time; only the server chooses which one
            ' runs.
            strSQL &= GetSQL_UpdateProductCost(typProductCost, typConnection) & vbNewLine
            strSQL &= " END " & vbNewLine
            strSQL &= " ELSE " & vbNewLine
            strSQL &= " BEGIN " & vbNewLine
            strSQL &= GetSQL_InsertProductCost(typProductCost, typConnection) & vbNewLine
            strSQL &= " END " & vbNewLine

        Catch excError As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        ' An exception while building yields whatever portion of the string was built before it.
        Return strSQL

    End Function

    ''' <summary>
    ''' Purpose : returns the SQL used to insert a row given the object
    ''' </summary>
    Private Shared Function GetSQL_InsertProductCost(ByVal typProductCost As cls_ProductCost, ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            ' use 'with' as it saves some typing
            With typProductCost
                ' The column order listed here must match the order of the VALUES list below, one
                ' value per column.
                strSQL &= " INSERT INTO [ProductCost] "
                strSQL &= " ( "
                strSQL &= "  ProductID "
                strSQL &= " ,EffectiveDate "
                strSQL &= " ,CostPrice "
                strSQL &= " ,LastUpdated "
                strSQL &= " ,UserID "
                strSQL &= ", [LabourCost] "
                strSQL &= ", [OverheadCost] "
                strSQL &= ", [MaterialCost] "
                strSQL &= ", [ExternalProcCost] "
                strSQL &= ", [PackagingCost] "
                strSQL &= ", [ProvisionalFlag] "
                strSQL &= ", [ReferenceTypeID] "
                strSQL &= ", [ReferenceID] "
                strSQL &= ", [FloorCost] "
                strSQL &= ", [ReasonID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                ' ID is left out of both lists, so its value comes from the database.
                strSQL &= " " & .ProductID
                strSQL &= " ," & typConnection.dbcConnector.Date2SQL(.EffectiveDate.Date)
                ' InvariantCulture keeps the decimal separator a dot whatever the machine's
                ' locale. For example, 12.5 is written as 12.5 rather than 12,5, which the SQL
                ' would read as two values.
                strSQL &= " ," & .CostPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' LastUpdated takes the server's clock and UserID comes from the handler's current
                ' user, so the object's own LastUpdated and UserID are not written.
                strSQL &= " ,getdate() "
                strSQL &= " ," & typConnection.chlHandler.UserID
                strSQL &= ", " & .LabourCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .OverheadCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .MaterialCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .ExternalProcCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .PackagingCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' These four fields are concatenated with VB's default string conversion, unlike
                ' the cost fields, which use the invariant culture.
                strSQL &= ", " & .ProvisionalFlag
                strSQL &= ", " & .ReferenceTypeID
                strSQL &= ", " & .ReferenceID
                strSQL &= ", " & .FloorCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .ReasonID
                strSQL &= " ) " & vbNewLine

            End With
            ' end use of 'with'

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Purpose : This function will attempt to insert the instance of cls_ProductCost
    '''           to the database. 
    ''' </summary>
    Public Shared Function InsertProductCost(ByVal typProductCost As cls_ProductCost, _
                                            ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        ' Stays False unless ExecSQL reports success.
        Dim blnReturn As Boolean = False
        Try

            ' Get the SQL script
            Dim strSQL As String = ""
            ' Runs a plain INSERT with no existence check, so unlike GetSQL_SaveProductCost it
            ' never switches to an update when a row for that product and day already exists.
            strSQL = GetSQL_InsertProductCost(typProductCost, typConnection)

            ' Try to execute the SQL
            If typConnection.dbcConnector.ExecSQL(strSQL) Then
                blnReturn = True
            Else
                ' An error has occured with the ExecSQL
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    typConnection.dbcConnector.GetErrorException, _
                                                    MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Purpose : returns the SQL to delete a row given the object
    ''' </summary>
    Public Shared Function GetSQL_DeleteProductCost(ByVal typProductCost As cls_ProductCost, _
                                                  ByVal chlHandler As CentralHandlerLibrary.Handler, _
                                                  ByVal prmParameters As ManageParameters.clsManageParameters) As String
        Dim strSQL As String = ""           'return value
        Dim typConnection As DBStructure.clsConnectionVars

        Try

            ' Connection vars are built here so that Date2SQL can format the date.
            typConnection = DBStructure.clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameters)

            With typProductCost
                ' Matches on ProductID and the day of EffectiveDate rather than on ID, so every
                ' row with that product and day is removed; the object's other fields play no
                ' part.
                strSQL = "DELETE FROM ProductCost "
                strSQL &= " WHERE ProductID = " & typProductCost.ProductID
                strSQL &= " AND EffectiveDate = " & typConnection.dbcConnector.Date2SQL(.EffectiveDate.Date)
            End With

        Catch excError As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try


        Return strSQL

    End Function

    ''' <summary>
    ''' Purpose : returns the SQL used to update a row given the object
    ''' </summary>
    Private Shared Function GetSQL_UpdateProductCost(ByVal typProductCost As cls_ProductCost, _
                                                     ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            ' use 'with' as it saves some typing
            With typProductCost
                ' ProductID and EffectiveDate form the match key and are not in the SET list, so
                ' an update never moves a row to another product or day. ID is not used.
                strSQL &= " UPDATE [ProductCost] "
                strSQL &= " SET "
                strSQL &= "  [CostPrice] = " & .CostPrice.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' As with the insert, LastUpdated and UserID come from the server clock and the
                ' handler, not from the object.
                strSQL &= ", [LastUpdated] = getdate() "
                strSQL &= ", [UserID] = " & typConnection.chlHandler.UserID
                strSQL &= ", [LabourCost] = " & .LabourCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [OverheadCost] = " & .OverheadCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [MaterialCost] = " & .MaterialCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [ExternalProcCost] = " & .ExternalProcCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [PackagingCost] = " & .PackagingCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [ProvisionalFlag] = " & .ProvisionalFlag
                strSQL &= ", [ReferenceTypeID] = " & .ReferenceTypeID
                strSQL &= ", [ReferenceID] = " & .ReferenceID
                strSQL &= ", [FloorCost] = " & .FloorCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [ReasonID] = " & .ReasonID
                strSQL &= " WHERE "
                ' The date goes through .Date and Date2SQL exactly as in the EXISTS test of
                ' GetSQL_SaveProductCost, so the update targets the same row that test found.
                strSQL &= "  ProductID = " & .ProductID
                strSQL &= "  AND EffectiveDate = " & typConnection.dbcConnector.Date2SQL(.EffectiveDate.Date) & vbNewLine

            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Purpose : Returns the ProductCost given a date and product ID
    ''' </summary>
    Public Shared Function GetProductCost(ByVal dteEffectiveDate As Date, _
                                          ByVal lProductID As Long, _
                                          ByVal chlHandler As CentralHandlerLibrary.Handler, _
                                          ByVal prmParameters As ManageParameters.clsManageParameters) As cls_ProductCost
        ' Starts as an empty object, which is returned when the lookup finds nothing or fails.
        Dim typProductCost As New cls_ProductCost        ' local object variable
        Try

            ' declare local variables
            Dim strSQL As String = ""           ' SQL statement
            Dim typConnection As DBStructure.clsConnectionVars

            typConnection = DBStructure.clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameters)

            ' GetSQL_ProductCost selects the latest cost on or before the date for every product;
            ' the appended filter narrows the result to this product before Populate_ProductCost
            ' reads row 0.
            strSQL = GetSQL_ProductCost(dteEffectiveDate, typConnection)
            strSQL &= " AND ProductID = " & lProductID
            typProductCost = Populate_ProductCost(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

        Catch excError As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)

        End Try

        Return typProductCost
    End Function

    ''' <summary>
    ''' Purpose : Returns the ProductCost given an ID
    ''' </summary>
    Public Shared Function GetProductCost(ByVal lID As Long, _
                                      ByVal chlHandler As CentralHandlerLibrary.Handler, _
                                      ByVal prmParameters As ManageParameters.clsManageParameters) As cls_ProductCost
        Dim typProductCost As New cls_ProductCost        ' local object variable
        Try

            ' declare local variables
            Dim strSQL As String = ""           ' SQL statement
            Dim typConnection As DBStructure.clsConnectionVars

            typConnection = DBStructure.clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, prmParameters)

            ' SELECT * is enough because Populate_ProductCost reads columns by name. An ID with no
            ' row returns the empty object.
            strSQL = " SELECT * FROM [ProductCost] WHERE [ID] = " & lID
            typProductCost = Populate_ProductCost(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

        Catch excError As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)

        End Try

        Return typProductCost
    End Function

    ''' <summary>
    ''' Calculate a Product Cost for Sundry Products and splits by percentage specified by branch.
    ''' </summary>
    Public Shared Function GetSundryProductCost(ByVal decSalePrice As Decimal, _
                                                ByVal lProductID As Long, _
                                                ByVal typConnection As DBStructure.clsConnectionVars) _
                                      As cls_ProductCost

        Dim typProdCost As New cls_ProductCost       ' return variable
        ' ProductID 0 marks a result with no cost split; it is replaced by lProductID only after
        ' the percentages have been applied.
        typProdCost.ProductID = 0

        Try

            ' declare local variables
            Dim strSQL As String = ""           ' SQL statement
            Dim dstTemp As DataSet              ' temp dataset for populating
            Dim dtrTemp As DataRow              ' data row

            Dim decLabourPercent As Decimal     ' LabourCost percentage
            Dim decOverheadPercent As Decimal   ' OverheadCost percentage
            Dim decMaterialPercent As Decimal   ' MaterialCost percentage
            Dim decExternalPercent As Decimal   ' ExternalProcCost percentage
            Dim decPackagingPercent As Decimal  ' PackagingCost percentage

            ' get percentages from here 
            strSQL = "SELECT NumField2 as pctLabour, NumField3 as pctOverhead, NumField4 as pctMaterial, NumField5 as pctExternal, NumField6 as pctPackaging "
            strSQL &= " FROM Param "
            ' Percentages come from the active Param row whose NumField1 is the product. NumField2
            ' to NumField6 hold labour, overhead, material, external and packaging, in that order.
            strSQL &= " WHERE Param.PARAM = 'SUNDRY_PRODUCT_COSTING' "
            strSQL &= " AND NumField1 = " & lProductID
            strSQL &= " AND Active = 1 "
            dstTemp = typConnection.dbcConnector.GetDataSet(strSQL)

            ' Only the no-rows case returns early here, leaving ProductID at 0 and every cost part
            ' at its default.
            If typConnection.dbcConnector.DatasetIsEmpty(dstTemp) = DBConnector.TrueFalseErrorType.True Then
                ' Do we want to throw an error here?.. or just have the system come up with a big fat ZERO for a price?
                Return typProdCost
            End If


            ' If several active Param rows match the product, only the first one returned is used.
            dtrTemp = dstTemp.Tables(0).Rows(0)
            ' A DBNull percentage cannot convert to Decimal, so it throws into the catch, and the
            ' returned object keeps ProductID 0.
            decLabourPercent = dtrTemp.Item("pctLabour")
            decOverheadPercent = dtrTemp.Item("pctOverhead")
            decMaterialPercent = dtrTemp.Item("pctMaterial")
            decExternalPercent = dtrTemp.Item("pctExternal")
            decPackagingPercent = dtrTemp.Item("pctPackaging")

            ' calculate the split for the elements
            With typProdCost
                ' Each part is the sale price times its percentage over 100, rounded to 6 places.
                ' Example: a sale price of 200 with 10, 5, 60, 0 and 5 percent gives 20, 10, 120,
                ' 0 and 10.
                .LabourCost = Math.Round(CDec(decSalePrice) * (CDec(decLabourPercent) * 0.01), 6)
                .OverheadCost = Math.Round(CDec(decSalePrice) * (CDec(decOverheadPercent) * 0.01), 6)
                .MaterialCost = Math.Round(CDec(decSalePrice) * (CDec(decMaterialPercent) * 0.01), 6)
                .ExternalProcCost = Math.Round(CDec(decSalePrice) * (CDec(decExternalPercent) * 0.01), 6)
                .PackagingCost = Math.Round(CDec(decSalePrice) * (CDec(decPackagingPercent) * 0.01), 6)
                ' CostPrice is the sum of the rounded parts, 160 in that example, so it equals the
                ' sale price only when the five percentages add up to 100.
                .CostPrice = .LabourCost + .OverheadCost + .MaterialCost + .ExternalProcCost + .PackagingCost

                .ProductID = lProductID
                ' EffectiveDate is today's date with no time part.
                .EffectiveDate = Date.Today
            End With


        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                exError, _
                                                MsgBoxStyle.Critical)
        End Try

        Return typProdCost

    End Function

    ''' <summary>
    ''' Get the sundry pricing split in reverse, taking the material costing percentage only from the cost price.
    ''' </summary>
    Public Shared Function GetSundryProductCostSplit(ByVal decCostPrice As Decimal, _
                                                     ByVal lProductID As Long, _
                                                     ByVal typConnection As DBStructure.clsConnectionVars) _
                                      As cls_ProductCost
        Dim typProdCost As New cls_ProductCost       ' return variable
        ' As in GetSundryProductCost, ProductID 0 remains on the result only when the outer catch
        ' stops the method before any return path sets it.
        typProdCost.ProductID = 0

        Try

            ' declare local variables
            Dim strSQL As String = ""           ' SQL statement
            Dim dstTemp As DataSet              ' temp dataset for populating
            Dim dtrTemp As DataRow              ' data row

            Dim decLabourPercent As Decimal     ' LabourCost percentage
            Dim decOverheadPercent As Decimal   ' OverheadCost percentage
            Dim decMaterialPercent As Decimal   ' MaterialCost percentage
            Dim decExternalPercent As Decimal   ' ExternalProcCost percentage
            Dim decPackagingPercent As Decimal  ' PackagingCost percentage

            Dim decTotalPercent As Decimal      ' total percent
            Dim decTotalCost As Decimal         ' total sales price

            ' get percentages from here 
            strSQL = "SELECT NumField2 as pctLabour, NumField3 as pctOverhead, NumField4 as pctMaterial, NumField5 as pctExternal, NumField6 as pctPackaging "
            strSQL &= " FROM Param "
            strSQL &= " WHERE Param.PARAM = 'SUNDRY_PRODUCT_COSTING' "
            strSQL &= " AND NumField1 = " & lProductID
            strSQL &= " AND Active = 1 "
            dstTemp = typConnection.dbcConnector.GetDataSet(strSQL)

            ' Only an Error result takes this path. With no rows, the Rows(0) read below throws
            ' into the inner catch, which leads to the same all-materials result.
            If typConnection.dbcConnector.DatasetIsEmpty(dstTemp) = DBConnector.TrueFalseErrorType.Error Then
                ' return whole thing as materials..
                typProdCost.MaterialCost = CDec(decCostPrice)
                typProdCost.CostPrice = CDec(decCostPrice)
                typProdCost.ProductID = lProductID
                typProdCost.EffectiveDate = Date.Today
                Return typProdCost
            End If

            ' This inner Try turns any failure in reading or dividing into a zero total. Control
            ' then falls through to the all-materials fallback below instead of reaching the outer
            ' catch.
            Try

                dtrTemp = dstTemp.Tables(0).Rows(0)
                decLabourPercent = dtrTemp.Item("pctLabour")
                decOverheadPercent = dtrTemp.Item("pctOverhead")
                decMaterialPercent = dtrTemp.Item("pctMaterial")
                decExternalPercent = dtrTemp.Item("pctExternal")
                decPackagingPercent = dtrTemp.Item("pctPackaging")

                ' The percentage total tells what share of the full cost the given cost price
                ' represents.
                decTotalPercent = decLabourPercent + decOverheadPercent + decMaterialPercent + decExternalPercent + decPackagingPercent

                ' find the total cost (which has the percentages set as the materials part of the cost)
                decTotalCost = CDec(decCostPrice) / (CDec(decTotalPercent) * 0.01)

            Catch excError As Exception
                ' A zero total makes the division fail and a DBNull percentage fails its
                ' conversion; both cases end here with a total of 0.
                decTotalPercent = 0
            End Try

            ' A zero or negative total, including one set by the catch above, books the whole
            ' price as material.
            If decTotalPercent <= 0 Then
                ' Return whole thing as materials..
                typProdCost.MaterialCost = CDec(decCostPrice)
                typProdCost.CostPrice = CDec(decCostPrice)
                typProdCost.ProductID = lProductID
                typProdCost.EffectiveDate = Date.Today
                Return typProdCost
            End If

            ' calculate the split for the elements
            With typProdCost
                ' Each part is the full cost times its percentage, so in the example 200 gives 20,
                ' 10, 120, 0 and 10. No rounding is applied, unlike GetSundryProductCost.
                .LabourCost = decTotalCost * (CDec(decLabourPercent) * 0.01)
                .OverheadCost = decTotalCost * (CDec(decOverheadPercent) * 0.01)
                .MaterialCost = decTotalCost * (CDec(decMaterialPercent) * 0.01)
                .ExternalProcCost = decTotalCost * (CDec(decExternalPercent) * 0.01)
                .PackagingCost = decTotalCost * (CDec(decPackagingPercent) * 0.01)
                ' The parts sum back to the input cost price, 160 in the example, apart from
                ' floating-point error from the Double 0.01 factors.
                .CostPrice = .LabourCost + .OverheadCost + .MaterialCost + .ExternalProcCost + .PackagingCost

                .ProductID = lProductID
                .EffectiveDate = Date.Today
            End With


        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                exError, _
                                                MsgBoxStyle.Critical)
        End Try

        Return typProdCost


    End Function

    ''' <summary>
    ''' Purpose : returns an empty array if no prodcucts, else [Max] elements in array
    '''           Each element corresponds to an element in the dataview
    '''           Therefore if no results are available for the current date it has a blank entry
    ''' </summary>
    Public Shared Function GetBatchProductCosts(ByVal dbcConnector As DBConnector.iDatabaseInterface, _
                                                ByVal chlHandler As CentralHandlerLibrary.Handler, _
                                                ByVal dtvProducts As DataView, _
                                                ByVal dteEffectiveDate As Date) As cls_ProductCost()
        Try
            ' declare local variables
            Dim typBatchProductCosts() As cls_ProductCost
            Dim lIndex As Integer
            Dim strSQL As String = ""               ' SQL statement
            Dim strLastDate As String = ""          ' last date to use
            Dim dstCostData As DataSet              ' dataset with costs in it
            Dim dtvBatchProdCosts As DataView       ' Batch product costs at the date (can then be filtered)
            ' Built directly from the passed connector and handler rather than through
            ' InitialiseConnectionVar. Only these two members are set, and they are the only ones
            ' the DataView overload of Populate_ProductCost uses.
            Dim typConnectionVars As New DBStructure.clsConnectionVars         ' type of connection variables

            ' add values to structure.
            typConnectionVars.chlHandler = chlHandler
            typConnectionVars.dbcConnector = dbcConnector


            ' Unlike GetSQL_ProductCost, this passes the date to Date2SQL with its time part.
            strLastDate = dbcConnector.Date2SQL(dteEffectiveDate)

            ' Gives a zero-length array rather than Nothing, which is what an empty product view
            ' returns.
            ReDim typBatchProductCosts(-1)

            If dtvProducts.Count = 0 Then Return typBatchProductCosts

            ' get sql and execute
            strSQL = " SELECT "
            strSQL &= "   [ProductCost].[ID] "
            strSQL &= ",  [ProductCost].[ProductID] "
            strSQL &= ",  [ProductCost].[EffectiveDate] "
            strSQL &= ",  [ProductCost].[CostPrice] "
            strSQL &= ",  [ProductCost].[LabourCost] "
            strSQL &= ",  [ProductCost].[OverheadCost] "
            strSQL &= ",  [ProductCost].[MaterialCost] "
            strSQL &= ",  [ProductCost].[ExternalProcCost] "
            strSQL &= ",  [ProductCost].[PackagingCost] "
            strSQL &= ",  [ProductCost].[ProvisionalFlag] "
            strSQL &= ",  [ProductCost].[ReferenceTypeID] "
            strSQL &= ",  [ProductCost].[ReferenceID] "
            strSQL &= ",  [ProductCost].[LastUpdated] "
            strSQL &= ",  [ProductCost].[UserID] "
            strSQL &= ",  [ProductCost].[FloorCost] "
            strSQL &= ",  [ProductCost].[ReasonID] "
            strSQL &= " FROM [ProductCost] "
            strSQL &= " WHERE "
            ' Uses the same latest-on-or-before subquery as GetSQL_ProductCost, written out here
            ' so the product list can be added to the same WHERE clause.
            strSQL &= "   [ID] = (SELECT TOP 1 [ID] FROM [ProductCost] ProdCostInner "
            strSQL &= "       WHERE ProdCostInner.ProductID = ProductCost.ProductID"
            strSQL &= "       AND [EffectiveDate] <= " & strLastDate & " ORDER BY EffectiveDate DESC) " & vbNewLine
            strSQL &= "   AND ProductCost.ProductID IN ("
            ' Builds a comma-separated IN list from the view's ProductID column; for products 5, 9
            ' and 12 it appends 5, 9, 12. Values are concatenated as they stand, so they must be
            ' numeric.
            For lIndex = 0 To dtvProducts.Count - 1
                strSQL &= dtvProducts.Item(lIndex).Item("ProductID")
                If lIndex < dtvProducts.Count - 1 Then strSQL &= ", "
            Next
            strSQL &= " ) "
            ' The ORDER BY does not affect the per-product matching below, which filters the view
            ' by ProductID.
            strSQL &= " ORDER BY ProductCost.ProductID "

            ' Get the dataset
            dstCostData = dbcConnector.GetDataSet(strSQL)

            ' check for empty dataset
            If dbcConnector.DatasetIsEmpty(dstCostData) = DBConnector.TrueFalseErrorType.Error Then
                ' A query error is reported and the empty array returned. An empty result is not
                ' treated as an error and yields an array of empty objects below.
                chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return typBatchProductCosts
            End If

            ' everything OK, convert the dataset to a dataview
            dtvBatchProdCosts = New DataView(dstCostData.Tables(0))
            ' Resized to one slot per product, so element i always corresponds to row i of
            ' dtvProducts.
            ReDim typBatchProductCosts(dtvProducts.Count - 1)
            ' now as products may not have an entry for the date specified
            ' we will return an array of the same length as the dtvProducts dataview
            ' each array element corresponds to a dtvProducts element
            For lIndex = 0 To dtvProducts.Count - 1
                ' sort and filter dataview by new product ID
                dtvBatchProdCosts.RowFilter = "ProductID = " & dtvProducts.Item(lIndex).Item("ProductID")
                ' Example: if product 9 has no cost on or before the date, the result for products
                ' 5, 9 and 12 is the cost for 5, an empty object, then the cost for 12.
                If dtvBatchProdCosts.Count = 0 Then
                    ' no entry so find a new empty object
                    typBatchProductCosts(lIndex) = New cls_ProductCost
                Else
                    ' get cost for first entry
                    typBatchProductCosts(lIndex) = Populate_ProductCost(typConnectionVars, _
                                                                        dtvBatchProdCosts, _
                                                                        0)
                End If
            Next

            ' set return value
            Return typBatchProductCosts

        Catch excError As Exception
            ' After reporting, execution reaches the end of the function with no Return, so the
            ' caller gets Nothing rather than an array.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function
End Class
End Namespace
