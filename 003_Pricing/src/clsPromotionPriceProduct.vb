' Reads and writes PromotionPriceProduct rows, each tying a PromotionPriceID to a ProductID,
' ProductGroupID, ProductStyleID and UOMID, along with a Multiplier, MinOrderDays and Quantity.
' The GetSQL_ builders produce SQL text, and Insert, Update and Save execute it through
' typConnection.dbcConnector. The Get functions turn a DataView into records through
' Populate_PromotionPriceProduct, taking either the first row or, in GetPromotionProducts, every
' row of one promotion. The two Decimal columns are written with invariant-culture formatting,
' while the other numbers go through CStr. Every function catches its own exceptions and passes
' them to typConnection.chlHandler.Err_Handler.
Namespace Pricing
Public Class clsPromotionPriceProduct
#Region " Populate Data "
    ''' <summary>
    ''' Follows the same rule as the customer version: row iRow is copied only when iRow &lt; Count,
    ''' and otherwise a record with default fields is returned. Multiplier and Quantity are read as
    ''' Decimal and MinOrderDays as Integer, so a MinOrderDays value beyond Integer range throws in
    ''' CInt and is caught, leaving the later fields at their defaults.
    ''' </summary>
    Public Shared Function Populate_PromotionPriceProduct(ByVal dtvLines As DataView, _
     ByVal iRow As Integer, ByVal typConnection As DBStructure.clsConnectionVars) As cls_PromotionPriceProduct
        Dim aRowView As DataRowView
        Dim typPromotionPriceProduct As cls_PromotionPriceProduct

        typPromotionPriceProduct = New cls_PromotionPriceProduct
            Try
                ' A null view or table is treated as a failed query: the connector's last error
                ' exception is reported, and Exit Try returns the empty record.
                If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
                End If

                If iRow < dtvLines.Count Then
                    aRowView = dtvLines.Item(iRow)
                    typPromotionPriceProduct.ID = CLng(aRowView("ID"))
                    typPromotionPriceProduct.PromotionPriceID = CLng(aRowView("PromotionPriceID"))
                    typPromotionPriceProduct.ProductID = CLng(aRowView("ProductID"))
                    typPromotionPriceProduct.ProductGroupID = CLng(aRowView("ProductGroupID"))
                    typPromotionPriceProduct.UOMID = CLng(aRowView("UOMID"))
                    ' Any DBNull column makes its conversion throw; the Catch below keeps the
                    ' fields set before it, and the rest stay at their defaults.
                    typPromotionPriceProduct.Multiplier = CDec(aRowView("Multiplier"))
                    typPromotionPriceProduct.MinOrderDays = CInt(aRowView("MinOrderDays"))
                    typPromotionPriceProduct.Quantity = CDec(aRowView("Quantity"))
                    typPromotionPriceProduct.ProductStyleID = CLng(aRowView("ProductStyleID"))
                    aRowView = Nothing
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)

            End Try

        Return typPromotionPriceProduct

    End Function

#End Region

#Region " Update Data "
    ''' <summary>
    ''' Rewrites every non-key column of the row whose ID matches the record. It returns ExecSQL's
    ''' result and reports the connector's error exception when that result is False.
    ''' </summary>
    Public Shared Function UpdatePromotionPriceProduct(ByVal typPromotionPriceProduct As cls_PromotionPriceProduct, _
     ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Dim sSQL As String
        Dim bResult As Boolean
        bResult = False
            Try
                sSQL = GetSQL_Update_PromotionPriceProduct(typPromotionPriceProduct, typConnection)
                bResult = typConnection.dbcConnector.ExecSQL(sSQL)

                If Not bResult Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)

            End Try

        Return bResult

    End Function

#End Region

#Region " Insert Data "
    ''' <summary>
    ''' Adds a new row from the record without writing its ID. The ID is not set afterwards either,
    ''' so the object does not learn the new row's ID. It returns ExecSQL's result and reports the
    ''' connector's error when that result is False.
    ''' </summary>
    Public Shared Function InsertPromotionPriceProduct(ByVal typPromotionPriceProduct As cls_PromotionPriceProduct, _
     ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Dim sSQL As String
        Dim bResult As Boolean
        bResult = False
            Try
                sSQL = GetSQL_Insert_PromotionPriceProduct(typPromotionPriceProduct, typConnection)
                bResult = typConnection.dbcConnector.ExecSQL(sSQL)

                If Not bResult Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)

            End Try

        Return bResult

    End Function

#End Region


#Region " Save "
    ''' <summary>
    ''' Replaces all product rows of a promotion. It deletes by PromotionPriceID, then inserts each
    ''' entry of typPromotionPrice.Products after stamping it with the promotion's ID, each
    ''' statement going through its own ExecTransaction call. Any exception returns False.
    ''' </summary>
    Public Shared Function SavePromotionProducts(typPromotionPrice As cls_PromotionPrice,
                                                 typConnection As DBStructure.clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim bResult = New Boolean
            sSQL = GetSQL_Delete_PromotionPriceProduct(typPromotionPrice.ID, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Inserts run only when the delete succeeded; a failed delete returns False without
            ' inserting anything.
            If bResult Then
                For Each typProduct As cls_PromotionPriceProduct In typPromotionPrice.Products
                    typProduct.PromotionPriceID = typPromotionPrice.ID

                    sSQL = GetSQL_Insert_PromotionPriceProduct(typProduct, typConnection)
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If Not bResult Then
                        ' The first failed insert ends the loop and returns False. Products
                        ' inserted before it stay, since the delete has already run. An empty
                        ' Products list returns the delete's result and leaves the promotion with
                        ' no product rows.
                        Exit For
                    End If
                Next
            End If
            Return bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

#Region " Get "
    ''' <summary>
    ''' The argument is matched against PromotionPriceID, so it takes the parent promotion's ID. The
    ''' function returns every product row of that promotion, in the order the view yields them, and
    ''' no matching rows gives an empty list.
    ''' </summary>
    Public Shared Function GetPromotionProducts(ByVal lPromotionProductID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As List(Of cls_PromotionPriceProduct)
        Dim aPromotionProductList As List(Of cls_PromotionPriceProduct)
        Dim typPromotionProduct As cls_PromotionPriceProduct
        aPromotionProductList = New List(Of cls_PromotionPriceProduct)

        Try
            Dim sSQL As String = ""
            Dim dtvPromotionProduct As DataView
            ' The & operator turns the Long into text; for example, 12 gives FROM
            ' [PromotionPriceProduct] WHERE PromotionPriceID = 12.
            sSQL = GetSQL_PromotionPriceProduct(typConnection, "WHERE PromotionPriceID = " & lPromotionProductID)
            dtvPromotionProduct = typConnection.dbcConnector.GetDataView(sSQL)

            ' A null view is reported here, and the empty list is returned so callers can iterate
            ' without checking for Nothing.
            If dtvPromotionProduct Is Nothing OrElse dtvPromotionProduct.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return aPromotionProductList
            End If

            ' Populate_PromotionPriceProduct catches its own errors, so a row that fails partway
            ' is still added, holding the fields read before the error.
            For i = 0 To dtvPromotionProduct.Count - 1
                typPromotionProduct = Populate_PromotionPriceProduct(dtvPromotionProduct, i, typConnection)
                aPromotionProductList.Add(typPromotionProduct)
            Next
        Catch ex As Exception
            ' After an exception, the list holds whatever was added before it.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return aPromotionProductList
    End Function

#End Region

#Region " SQL "
    ''' <summary>
    ''' Builds an INSERT of eight columns. Multiplier and Quantity use InvariantCulture so their
    ''' decimal separator is always a point. Under a culture that uses a comma, a Multiplier of 1.5
    ''' would otherwise be written as 1,5 and push every later value one column to the right.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PromotionPriceProduct(ByVal typPromotionPriceProduct As cls_PromotionPriceProduct, _
     ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String
        sSQL = ""
            Try
                With typPromotionPriceProduct
                    sSQL = " INSERT INTO [PromotionPriceProduct] "
                    sSQL += " ( "
                    sSQL += "  [PromotionPriceID] "
                    sSQL += ", [ProductID] "
                    sSQL += ", [ProductGroupID] "
                    sSQL += ", [UOMID] "
                    sSQL += ", [Multiplier] "
                    sSQL += ", [MinOrderDays] "
                    sSQL += ", [Quantity] "
                    sSQL += ", [ProductStyleID] "
                    sSQL += " ) "
                    sSQL += " VALUES "
                    sSQL += " ( "
                    sSQL += "  " & CStr(.PromotionPriceID)
                    sSQL += ", " & CStr(.ProductID)
                    sSQL += ", " & CStr(.ProductGroupID)
                    sSQL += ", " & CStr(.UOMID)
                    sSQL += ", " & .Multiplier.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    sSQL += ", " & CStr(.MinOrderDays)
                    sSQL += ", " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    sSQL += ", " & CStr(.ProductStyleID)
                    sSQL += " ) "
                End With

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)

            End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Sets the eight non-key columns of the row whose ID equals the record's ID, formatting the
    ''' two Decimal columns in the same invariant way as the insert so commas never split a value.
    ''' </summary>
    Public Shared Function GetSQL_Update_PromotionPriceProduct(ByVal typPromotionPriceProduct As cls_PromotionPriceProduct, _
     ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String
        sSQL = ""
            Try
                With typPromotionPriceProduct
                    sSQL = " UPDATE [PromotionPriceProduct] "
                    sSQL += " SET "
                    sSQL += "  [PromotionPriceID] = " & CStr(.PromotionPriceID)
                    sSQL += ", [ProductID] = " & CStr(.ProductID)
                    sSQL += ", [ProductGroupID] = " & CStr(.ProductGroupID)
                    sSQL += ", [UOMID] = " & CStr(.UOMID)
                    sSQL += ", [Multiplier] = " & .Multiplier.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    sSQL += ", [MinOrderDays] = " & CStr(.MinOrderDays)
                    sSQL += ", [Quantity] = " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                    sSQL += ", [ProductStyleID] = " & CStr(.ProductStyleID)
                    sSQL += " WHERE "
                    sSQL += " [ID] "
                    sSQL += " = "
                    sSQL += CStr(.ID)
                End With

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)

            End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Removes every product row of one promotion, keyed on PromotionPriceID; SavePromotionProducts
    ''' runs this before reinserting.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PromotionPriceProduct(ByVal lPromotionPriceID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As String
        Dim sSQL As String
        sSQL = ""
        Try
            sSQL = " DELETE [PromotionPriceProduct] "
            sSQL += " WHERE "
            sSQL += " [PromotionPriceID] = " & CStr(lPromotionPriceID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
             ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended directly after the FROM clause and must supply its own keyword;
    ''' GetPromotionProducts, for example, passes WHERE PromotionPriceID = n. The default empty
    ''' string selects the whole table.
    ''' </summary>
    Public Shared Function GetSQL_PromotionPriceProduct(ByVal typConnection As DBStructure.clsConnectionVars, _
     Optional ByVal sCondition As String = "") As String
        Dim sSQL As String

        sSQL = ""
            Try
                sSQL = " SELECT "
                sSQL += "  [ID] "
                sSQL += ", [PromotionPriceID] "
                sSQL += ", [ProductID] "
                sSQL += ", [ProductGroupID] "
                sSQL += ", [UOMID] "
                sSQL += ", [Multiplier] "
                sSQL += ", [MinOrderDays] "
                sSQL += ", [Quantity] "
                sSQL += ", [ProductStyleID] "
                sSQL += " FROM [PromotionPriceProduct] "
                sSQL += sCondition

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)

            End Try

        Return sSQL

    End Function

#End Region

#Region " Get "
    ''' <summary>
    ''' Fetches one product row by its ID through the string overload. An unmatched ID returns a new
    ''' record with ID 0.
    ''' </summary>
    Public Shared Function GetPromotionPriceProduct(ByVal lPromotionPriceProductID As Long, _
      ByVal typConnection As DBStructure.clsConnectionVars) As cls_PromotionPriceProduct
        Dim typPromotionPriceProduct As cls_PromotionPriceProduct
        typPromotionPriceProduct = New cls_PromotionPriceProduct

            Try
                typPromotionPriceProduct = GetPromotionPriceProduct(" WHERE [ID] = " & CStr(lPromotionPriceProductID), _
                 typConnection)

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)

            End Try

        Return typPromotionPriceProduct

    End Function
    ''' <summary>
    ''' Runs the SELECT with the caller's clause and keeps only the first row, ignoring any further
    ''' matches. A null view is reported inside Populate_PromotionPriceProduct.
    ''' </summary>
    Public Shared Function GetPromotionPriceProduct(ByVal sSearchClause As String, _
     ByVal typConnection As DBStructure.clsConnectionVars) As cls_PromotionPriceProduct
        Dim sSQL As String
        Dim dtvLines As DataView
        Dim typPromotionPriceProduct As cls_PromotionPriceProduct
        typPromotionPriceProduct = New cls_PromotionPriceProduct

        sSQL = ""
            Try
                sSQL = GetSQL_PromotionPriceProduct(typConnection, sSearchClause)
                dtvLines = typConnection.dbcConnector.GetDataView(sSQL)
                typPromotionPriceProduct = Populate_PromotionPriceProduct(dtvLines, 0, typConnection)

            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                 ex, MsgBoxStyle.Critical)

            End Try

        Return typPromotionPriceProduct

    End Function
#End Region


End Class
End Namespace
