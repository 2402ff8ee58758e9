Namespace DBStructure

    ''' <summary>Record locks (table RecordLock): a user holds a record of one lock type while editing it.</summary>
    Public Class clsRecordLock
        ''' <summary>
        ''' bCheckMine False: True when another user holds the lock (sLockedBy, sRecordCode and
        ''' lLockedByUserID then tell who and on what). bCheckMine True: True when this user holds it.
        ''' </summary>
        Public Shared Function CheckLock(ByVal lLockTypeID As Long, ByVal lRecordID As Long, ByVal bCheckMine As Boolean, ByVal typConnection As clsConnectionVars, ByRef sLockedBy As String, ByRef sRecordCode As String, ByRef lLockedByUserID As Long) As DBConnector.TrueFalseErrorType
            Try
                Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet("SELECT UserID, UserName, RecordCode, LockDate FROM RecordLock WHERE LockTypeID = " & lLockTypeID & " AND RecordID = " & lRecordID)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                        Return DBConnector.TrueFalseErrorType.Error
                    Case DBConnector.TrueFalseErrorType.True
                        Return DBConnector.TrueFalseErrorType.False
                End Select
                With dstData.Tables(0).Rows(0)
                    lLockedByUserID = CLng(Val(.Item("UserID").ToString))
                    sLockedBy = .Item("UserName").ToString & " (" & .Item("LockDate").ToString & ")"
                    sRecordCode = .Item("RecordCode").ToString
                End With
                Dim bMine As Boolean = (lLockedByUserID = CLng(Val(typConnection.chlHandler.UserID)))
                Return If(bMine = bCheckMine, DBConnector.TrueFalseErrorType.True, DBConnector.TrueFalseErrorType.False)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return DBConnector.TrueFalseErrorType.Error
        End Function

        ''' <summary>Takes the lock for this user; False when another user holds it or on error.</summary>
        Public Shared Function LockRecord(ByVal lLockTypeID As Long, ByVal lRecordID As Long, ByVal typConnection As clsConnectionVars, ByVal sRecordCode As String) As Boolean
            Select Case CheckLock(lLockTypeID, lRecordID, False, typConnection, "", "", 0)
                Case DBConnector.TrueFalseErrorType.True, DBConnector.TrueFalseErrorType.Error
                    Return False
            End Select
            With typConnection.dbcConnector
                Dim strSQL As String = "DELETE FROM RecordLock WHERE LockTypeID = " & lLockTypeID & " AND RecordID = " & lRecordID &
                    " INSERT INTO RecordLock (LockTypeID, RecordID, RecordCode, UserID, UserName, LockDate) VALUES (" & lLockTypeID & ", " & lRecordID & ", " &
                    .Str2SQL(sRecordCode) & ", " & clsParamVar.SqlNumber(typConnection.chlHandler.UserID) & ", " & .Str2SQL(typConnection.chlHandler.UserName) & ", GETDATE())"
                If .ExecSQL(strSQL) Then Return True
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException)
            End With
            Return False
        End Function

        ''' <summary>Releases this user's lock on the record.</summary>
        Public Shared Sub UnLockRecord(ByVal lLockTypeID As Long, ByVal lRecordID As Long, ByVal typConnection As clsConnectionVars)
            With typConnection.dbcConnector
                If Not .ExecSQL("DELETE FROM RecordLock WHERE LockTypeID = " & lLockTypeID & " AND RecordID = " & lRecordID & " AND UserID = " & clsParamVar.SqlNumber(typConnection.chlHandler.UserID)) Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException)
                End If
            End With
        End Sub
    End Class

    ''' <summary>Report definitions (table PrintReport), printed images (table PrintImage) and the office details (table OfficeDetails).</summary>
    Public Class clsPrinting
        ''' <summary>
        ''' Reads report sReportName: its layout into sReportFile ("" when there is no such report), its
        ''' query (with every %token% of hshParameters replaced) run into dsData, and the office's
        ''' details (lOfficeID, 0 = the first office) into hshOfficeDetails by column name.
        ''' </summary>
        Public Shared Sub GetPrintingData(ByVal sReportName As String, ByRef dsData As DataSet, ByRef sReportFile As String, ByRef hshOfficeDetails As Hashtable, ByVal typConnection As clsConnectionVars, ByVal hshParameters As Hashtable, ByVal lOfficeID As Long)
            Try
                sReportFile = ""
                Dim dtrReport As DataRow = clsMasterDetails.GetFirstRow("SELECT ReportXML, ReportSQL FROM PrintReport WHERE ReportName = @p0", typConnection, "GetPrintingData", True, {sReportName})
                If dtrReport Is Nothing Then Exit Sub

                Dim sSQL As String = dtrReport("ReportSQL").ToString
                If hshParameters IsNot Nothing Then
                    For Each entToken As DictionaryEntry In hshParameters
                        sSQL = Replace(sSQL, CStr(entToken.Key), Convert.ToString(entToken.Value, Globalization.CultureInfo.InvariantCulture), , , CompareMethod.Text)
                    Next
                End If
                dsData = typConnection.dbcConnector.GetDataSet(sSQL)
                If typConnection.dbcConnector.DatasetIsEmpty(dsData) = DBConnector.TrueFalseErrorType.Error Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Exit Sub
                End If

                If hshOfficeDetails Is Nothing Then hshOfficeDetails = New Hashtable
                Dim dtrOffice As DataRow = clsMasterDetails.GetFirstRow("SELECT * FROM OfficeDetails" & If(lOfficeID > 0, " WHERE ID = " & lOfficeID, "") & " ORDER BY ID", typConnection, "GetPrintingData")
                If dtrOffice IsNot Nothing Then
                    For Each dtcColumn As DataColumn In dtrOffice.Table.Columns
                        hshOfficeDetails(dtcColumn.ColumnName) = If(IsDBNull(dtrOffice(dtcColumn)), "", dtrOffice(dtcColumn).ToString)
                    Next
                End If
                sReportFile = dtrReport("ReportXML").ToString
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub

        ''' <summary>Adds to hshImages (by name) every image that the page shows (the NAME or Image attribute of an IMAGE element) and that is not in it yet.</summary>
        Public Shared Sub GetPrintingImages(ByVal sPage As String, ByRef hshImages As Hashtable, ByVal typConnection As clsConnectionVars)
            Try
                If hshImages Is Nothing Then hshImages = New Hashtable
                For Each mtcImage As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(sPage, "<IMAGE\b[^>]*\b(?:NAME|IMAGE)\s*=\s*""([^""]+)""", Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Dim sName As String = mtcImage.Groups(1).Value
                    If hshImages.ContainsKey(sName) Then Continue For
                    Dim dtrImage As DataRow = clsMasterDetails.GetFirstRow("SELECT ImageData FROM PrintImage WHERE ImageName = @p0", typConnection, "GetPrintingImages", False, {sName})
                    If dtrImage Is Nothing OrElse IsDBNull(dtrImage(0)) Then Continue For
                    Using stmImage As New IO.MemoryStream(CType(dtrImage(0), Byte()))
                        hshImages(sName) = New Bitmap(Image.FromStream(stmImage))
                    End Using
                Next
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub
    End Class

    ''' <summary>Prints a grid as a screen shows it: its visible columns over its rows, under a title.</summary>
    Public Class clsPrintObject
        Implements AdvancedSearch.iPrintInterface

        ''' <summary>Lays the grid out as a report (title, column captions, one line per row) and shows it in the print preview.</summary>
        Public Sub Print(ByVal frmOwner As Form, ByVal grdGrid As ICSGrid.XtraDBGrid, ByVal ePaperLayout As ICS_Enums.enumPaperLayoutType, ByVal chlHandler As CentralHandlerLibrary.Handler, Optional ByVal sHeaderText As String = "", Optional ByVal oPrintOptions As Object = Nothing) Implements AdvancedSearch.iPrintInterface.Print
            Try
                Dim bLandscape As Boolean = (ePaperLayout = ICS_Enums.enumPaperLayoutType.Landscape)
                Dim oView As Object = CObj(grdGrid).MainView
                Dim lstColumns As New List(Of Object)
                For Each oColumn As Object In oView.Columns
                    If oColumn.Visible Then lstColumns.Add(oColumn)
                Next
                lstColumns = lstColumns.OrderBy(Function(c) CInt(c.VisibleIndex)).ToList
                If lstColumns.Count = 0 Then Exit Sub

                Dim dsData As New DataSet, dtbRows As DataTable = dsData.Tables.Add("Rows")
                For i As Integer = 0 To lstColumns.Count - 1
                    dtbRows.Columns.Add("C" & i, GetType(String))
                Next
                For iRow As Integer = 0 To CInt(oView.RowCount) - 1
                    dtbRows.Rows.Add(lstColumns.Select(Function(c) CObj(CStr(oView.GetRowCellDisplayText(iRow, c)))).ToArray)
                Next

                Dim sngWidth As Single = If(bLandscape, 297, 210) - Print_Preview.PrintingMargin.Left - Print_Preview.PrintingMargin.Right
                Dim sngTotal As Single = lstColumns.Sum(Function(c) Math.Max(CSng(c.Width), 1))
                Dim sbHeader As New System.Text.StringBuilder, sbBody As New System.Text.StringBuilder
                Dim sngX As Single = 0
                For i As Integer = 0 To lstColumns.Count - 1
                    Dim sngColumn As Single = sngWidth * Math.Max(CSng(lstColumns(i).Width), 1) / sngTotal
                    Dim sPlace As String = String.Format(Globalization.CultureInfo.InvariantCulture, "X=""{0:0.##}"" WIDTH=""{1:0.##}""", sngX, sngColumn)
                    sbHeader.Append("<LABEL " & sPlace & " Y=""10"" HEIGHT=""5"" FONT-BOLD=""true"">" & Security.SecurityElement.Escape(CStr(lstColumns(i).Caption)) & "</LABEL>")
                    sbBody.Append("<DATA FIELD=""C" & i & """ " & sPlace & " Y=""0"" HEIGHT=""5""/>")
                    sngX += sngColumn
                Next
                Dim sTitle As String = If(sHeaderText <> "", sHeaderText, If(frmOwner Is Nothing, "", frmOwner.Text))
                Dim sReport As String = "<REPORT><HEADER HEIGHT=""17""><LABEL X=""0"" Y=""0"" WIDTH=""" & CInt(sngWidth) & """ HEIGHT=""8"" FONT-SIZE=""12"" FONT-BOLD=""true"">" &
                    Security.SecurityElement.Escape(sTitle) & "</LABEL>" & sbHeader.ToString & "<LINE X1=""0"" Y1=""16"" X2=""" & CInt(sngWidth) & """ Y2=""16""/></HEADER>" &
                    "<BODY HEIGHT=""5"">" & sbBody.ToString & "</BODY>" &
                    "<FOOTER HEIGHT=""6""><LABEL X=""0"" Y=""1"" WIDTH=""" & CInt(sngWidth) & """ HEIGHT=""5"" ALIGN=""RIGHT"">%CurPage% / %NumPages%</LABEL></FOOTER></REPORT>"
                Dim prvPreview As New Print_Preview.PrintPreview(bLandscape)
                prvPreview.PrintPreview(sReport, dsData, frmOwner, New Hashtable, oPrintOptions)
            Catch ex As Exception
                chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub
    End Class

    ''' <summary>Screen colours (Param SYSTEM_COLOUR: Code = use, TextField1 = colour name).</summary>
    Public Class clsSystemColour
        ''' <summary>The back colour of a field the user fills by browsing (light yellow when none is set).</summary>
        Public Shared Function GetBrowseFieldColour(ByVal typConnection As clsConnectionVars) As Color
            Dim sColour As String = clsParamVar.GetWhereValue(typConnection, "SYSTEM_COLOUR", "Code = 'BROWSE_FIELD'", "TextField1")
            If sColour = "" Then Return Color.LightYellow
            Return Color.FromName(sColour)
        End Function
    End Class

    ''' <summary>Number formats of named fields (Param NUMERIC_FORMAT: Code = field, TextField1 = format name).</summary>
    Public Class clsFormat
        ''' <summary>The format name set for a field, or sDefaultFormat when it has none.</summary>
        Public Shared Function FormatNumericValue(ByVal sField As String, ByVal typConnection As clsConnectionVars, ByVal sDefaultFormat As String) As String
            Dim sFormat As String = clsParamVar.GetWhereValue(typConnection, "NUMERIC_FORMAT", "Code = @p1 AND Active = 1", "TextField1", sField)
            Return If(sFormat = "", sDefaultFormat, sFormat)
        End Function
    End Class

    ''' <summary>The modules of the system that are installed (table ModulesInstalled: ModuleID = enumICSModules value, Installed 0/1).</summary>
    Public Class clsModulesInstalled
        Public Shared Function IsModuleInst(ByVal eModule As ICS_Enums.enumICSModules, ByVal typConnection As clsConnectionVars, Optional ByVal bShowMessage As Boolean = False) As Boolean
            Try
                Dim dtrRow As DataRow = clsMasterDetails.GetFirstRow("SELECT Installed FROM ModulesInstalled WHERE ModuleID = " & CInt(eModule), typConnection, "IsModuleInst")
                If dtrRow IsNot Nothing AndAlso Not IsDBNull(dtrRow(0)) AndAlso CInt(dtrRow(0)) = 1 Then Return True
                If bShowMessage Then typConnection.chlHandler.Msg_Handler("Module " & eModule.ToString & " is not installed.", MsgBoxStyle.Information)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return False
        End Function
    End Class

    ''' <summary>What differs between the system kinds that share the product screens.</summary>
    Public Class WMS_CommonFunction
        Public Enum e_SystemType
            CoreDistribution = 1
            ICS_IMS = 2
            IMS = 3
            Transaction = 4
            WMS_System = 5
        End Enum

        ''' <summary>
        ''' The principal whose products the inventory system sells (client preference IMS_PRINCIPAL);
        ''' "-1" (any principal) for the warehouse system, whose products belong to many principals.
        ''' </summary>
        Public Shared Function GetIMS_PrincipalID(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
            If eSystemType = e_SystemType.WMS_System Then Return "-1"
            Return CStr(clsClientPreferences.GetClientPrefDefaultID("IMS_PRINCIPAL", typConnection))
        End Function

        ''' <summary>
        ''' The menu key of the product listing that the product look-up browses: the one the designers name, which
        ''' lists the products of the look-up's principal (GetIMS_PrincipalID; every principal's for the warehouse system).
        ''' </summary>
        Public Shared Function GetProduct_MenuName_Listbox(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
            Return "mnuIMS_Product_Listbox"
        End Function
    End Class

    ''' <summary>Kinds of pricing table fields (the PRICING_TABLE_TYPE_ENUM values of those tables).</summary>
    Public Class clsPricingCodeInfo
        Public Enum enumFieldType
            Product = 31
            ProductUOMQty = 32
            TotalCubicRange = 39
            TotalItemRange = 42
            SubContrZone = 18
        End Enum
    End Class

    ''' <summary>The pricing codes (Param PRICING_CODE), read once and looked up by code.</summary>
    Public Class PricingCodeInformation
        Private ReadOnly _typConnection As clsConnectionVars
        Private ReadOnly _dtbCodes As DataTable

        Public Sub New(ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal prmParameters As ManageParameters.clsManageParameters)
            _typConnection = New clsConnectionVars With {.chlHandler = chlHandler, .dbcConnector = chlHandler.DatabaseObject, .prmParameters = prmParameters}
            Dim dstData As DataSet = clsParamVar.GetDataset(_typConnection, "PRICING_CODE", False, False)
            If dstData IsNot Nothing AndAlso dstData.Tables.Count > 0 Then _dtbCodes = dstData.Tables(0)
        End Sub

        ''' <summary>A column (eReturn) of the pricing code with this code; 0 when there is none.</summary>
        Public Function GetData(ByVal sCode As String, ByVal eReturn As [Enum]) As Object
            Try
                If _dtbCodes IsNot Nothing Then
                    For Each dtrRow As DataRow In _dtbCodes.Rows
                        If String.Equals(dtrRow("Code").ToString, sCode, StringComparison.OrdinalIgnoreCase) Then Return dtrRow(clsParamVar.ParamColumn(eReturn))
                    Next
                End If
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return 0
        End Function
    End Class

    ''' <summary>Stock revaluations (table WMS_StockRevaluation) written when a product's cost changes.</summary>
    Public Class clsWMS_StockRevaluation
        ''' <summary>Writes the revaluation once for every active warehouse, inside the caller's transaction.</summary>
        Public Shared Function InsertStockRevaluationForAllWarehouses(ByVal typRevaluation As cls_WMS_StockRevaluation, ByVal typConnection As clsConnectionVars) As Boolean
            Try
                With typConnection.dbcConnector
                    Dim strSQL As String = "INSERT INTO WMS_StockRevaluation (WarehouseID, ProductID, UpdatedDate, UpdatedBy, PrevCostPrice, NewCostPrice)" &
                        " SELECT ID, " & typRevaluation.ProductID & ", " & .Date2SQL(typRevaluation.UpdatedDate) & ", " & .Str2SQL(typRevaluation.UpdatedBy) & ", " &
                        clsParamVar.SqlNumber(typRevaluation.PrevCostPrice) & ", " & clsParamVar.SqlNumber(typRevaluation.NewCostPrice) & " FROM WMS_Warehouse WHERE Active = 1"
                    If .ExecTransaction(strSQL) Then Return True
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException)
                End With
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return False
        End Function
    End Class

    ''' <summary>Carries a product cost change into the documents that hold the product's cost (sales order lines).</summary>
    Public Class clsUpdateProductCosts
        ''' <summary>
        ''' The products whose cost changes from dteEffective. With bAskUser the user is told how many
        ''' lines of sales orders not despatched before that date hold them and asked whether to go on;
        ''' a No sets CancelSave.
        ''' </summary>
        Public Shared Function GetProductsToUpdate(ByVal lstProductIDs As List(Of Long), ByVal eDocumentType As eUpdateDocumentType, ByVal bAskUser As Boolean, ByVal dteEffective As Date, ByVal typConnection As clsConnectionVars) As cls_UpdateProductCost
            Dim typUpdate As New cls_UpdateProductCost
            Try
                typUpdate.DocumentType = eDocumentType
                typUpdate.EffectiveDate = dteEffective
                typUpdate.ProductIDs = New List(Of Long)(lstProductIDs)
                If Not bAskUser OrElse lstProductIDs.Count = 0 Then Return typUpdate
                Dim dstData As DataSet = clsDocumentFunctions.GetData("SELECT COUNT(*) FROM SalesOrderLine INNER JOIN SalesOrder ON SalesOrder.ID = SalesOrderLine.SalesOrderID" &
                    GetSQL_Where(typUpdate, typConnection), typConnection, "GetProductsToUpdate")
                If dstData Is Nothing Then
                    typUpdate.CancelSave = True
                ElseIf CLng(dstData.Tables(0).Rows(0)(0)) > 0 Then
                    typUpdate.CancelSave = typConnection.chlHandler.Msg_Handler(dstData.Tables(0).Rows(0)(0).ToString & " sales order lines will take the new cost. Continue?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes
                End If
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
                typUpdate.CancelSave = True
            End Try
            Return typUpdate
        End Function

        ''' <summary>
        ''' Sets the lines of sales orders not despatched before the effective date that hold the products to
        ''' their product's cost on the order's despatch (or order) date, inside the caller's transaction.
        ''' </summary>
        Public Shared Function UpdateProductCosts(ByVal typUpdate As cls_UpdateProductCost, ByVal typConnection As clsConnectionVars) As Boolean
            Try
                If typUpdate Is Nothing OrElse typUpdate.ProductIDs Is Nothing OrElse typUpdate.ProductIDs.Count = 0 Then Return True
                Dim strSQL As String = "UPDATE SalesOrderLine SET UnitCost = ISNULL((SELECT TOP 1 CostPrice FROM ProductCost WHERE ProductCost.ProductID = SalesOrderLine.ProductID" &
                    " AND EffectiveDate <= ISNULL(SalesOrder.DespatchDate, SalesOrder.OrderDate) ORDER BY EffectiveDate DESC), SalesOrderLine.UnitCost)" &
                    " FROM SalesOrderLine INNER JOIN SalesOrder ON SalesOrder.ID = SalesOrderLine.SalesOrderID" & GetSQL_Where(typUpdate, typConnection)
                If typConnection.dbcConnector.ExecTransaction(strSQL) Then Return True
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return False
        End Function

        Private Shared Function GetSQL_Where(ByVal typUpdate As cls_UpdateProductCost, ByVal typConnection As clsConnectionVars) As String
            Dim sDate As String = typConnection.dbcConnector.Date2SQL(typUpdate.EffectiveDate)
            Return " WHERE SalesOrderLine.ProductID IN (" & String.Join(", ", typUpdate.ProductIDs) & ") AND ISNULL(SalesOrder.DespatchDate, " & sDate & ") >= " & sDate
        End Function
    End Class

    ''' <summary>Manufacturing cost updates (tables MFG_CostUpdate and MFG_CostUpdateLine) and the theoretical cost of a formula product.</summary>
    Public Class clsMFG_CostUpdate
        ''' <summary>
        ''' SQL giving the theoretical MaterialCost, LabourCost, OverheadCost, PackagingCost and
        ''' ExternalCost of iQty units of a product made by its active formula on dteEffective: the
        ''' sum over the formula lines of line quantity times the component's cost, per unit of the
        ''' formula's batch. iCostSource 1 takes the component's ProductCost; 2 takes the customer's
        ''' CustomerProductCost where it has one.
        ''' </summary>
        Public Shared Function GetSQL_FMLTheoreticalCost(ByVal lProductID As Long, ByVal dteEffective As Date, ByVal iQty As Integer, ByVal iCostSource As Integer, ByVal lCustomerID As Long, ByVal typConnection As clsConnectionVars) As String
            Dim sDate As String = typConnection.dbcConnector.Date2SQL(dteEffective)
            Dim lstColumns As New List(Of String)
            For Each sPair As String() In {New String() {"MaterialCost", "MaterialCost"}, New String() {"LabourCost", "LabourCost"}, New String() {"OverheadCost", "OverheadCost"},
                                            New String() {"PackagingCost", "PackagingCost"}, New String() {"ExternalCost", "ExternalProcCost"}}
                Dim sCost As String = "ISNULL(PC." & sPair(1) & ", 0)"
                If iCostSource = 2 Then sCost = "ISNULL(CPC." & sPair(1) & ", " & sCost & ")"
                lstColumns.Add("SUM(L.Quantity * " & sCost & ") * " & iQty & " / F.BatchQty AS " & sPair(0))
            Next
            Dim strSQL As String = "SELECT " & String.Join(", ", lstColumns) &
                " FROM FML_FormulaProduct FP INNER JOIN FML_Formula F ON F.ID = FP.FormulaID AND F.Active = 1" &
                " INNER JOIN FML_FormulaLine L ON L.FormulaID = F.ID" &
                " LEFT JOIN ProductCost PC ON PC.ProductID = L.ProductID AND PC.EffectiveDate = (SELECT MAX(EffectiveDate) FROM ProductCost WHERE ProductID = L.ProductID AND EffectiveDate <= " & sDate & ")"
            If iCostSource = 2 Then
                strSQL &= " LEFT JOIN CustomerProductCost CPC ON CPC.ProductID = L.ProductID AND CPC.CustomerID = " & lCustomerID &
                    " AND CPC.EffectiveDate = (SELECT MAX(EffectiveDate) FROM CustomerProductCost WHERE ProductID = L.ProductID AND CustomerID = " & lCustomerID & " AND EffectiveDate <= " & sDate & ")"
            End If
            Return strSQL & " WHERE FP.ProductID = " & lProductID & " GROUP BY F.ID, F.BatchQty"
        End Function

        ''' <summary>Writes a cost update (and with bWithLines its lines) in one batch; with bOwnTransaction inside a transaction of its own.</summary>
        Public Shared Function InsertMFG_CostUpdate(ByVal typCostUpdate As cls_MFG_CostUpdate, ByVal bWithLines As Boolean, ByVal typConnection As clsConnectionVars, ByVal bOwnTransaction As Boolean) As Boolean
            Try
                Dim strSQL As New System.Text.StringBuilder("DECLARE @CostUpdateID BIGINT ")
                strSQL.AppendLine(clsDocumentFunctions.GetSQL_Save("MFG_CostUpdate", typCostUpdate, 0, csHeaderColumns, typConnection))
                strSQL.AppendLine("SET @CostUpdateID = @@IDENTITY")
                If bWithLines AndAlso typCostUpdate.MFGCostUpdateLines IsNot Nothing Then
                    For Each typLine As cls_MFG_CostUpdateLine In typCostUpdate.MFGCostUpdateLines
                        If typLine Is Nothing Then Continue For
                        strSQL.AppendLine(clsDocumentFunctions.GetSQL_Save("MFG_CostUpdateLine", typLine, 0, csLineColumns, typConnection).Replace("] (", "] ([CostUpdateID], ").Replace("VALUES (", "VALUES (@CostUpdateID, "))
                    Next
                End If
                With typConnection.dbcConnector
                    If bOwnTransaction Then Return clsCommonFunctions.CompleteTransaction(typConnection, strSQL.ToString)
                    If .ExecSQL(strSQL.ToString) Then Return True
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException)
                End With
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return False
        End Function

        Private Shared ReadOnly csHeaderColumns As String() = {"CustomerID", "CostDate", "CustomerCostFlag", "FormulaFlag", "LastUserID", "ShowTheoryCols", "ShowVarianceCols",
            "DefaultMethod", "ShowLabour", "ShowMaterial", "ShowOverhead", "ShowPackaging", "ShowExternal", "ShowTotal"}
        Private Shared ReadOnly csLineColumns As String() = {"ProductID", "UpdateFlag", "RecommMaterialCost", "RecommLabourCost", "RecommOverheadCost", "RecommPackagingCost",
            "RecommExternalCost", "RecommTotalCost"}
    End Class
End Namespace
