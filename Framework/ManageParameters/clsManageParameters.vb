Namespace ManageParameters
    ''' <summary>
    ''' Reads the Param table: parameter rows by group, code and ID.
    ''' </summary>
    Public Class clsManageParameters
        Public Property CentralHandler As CentralHandlerLibrary.Handler

        ''' <summary>How many NumFieldN columns a Param row has (NumField1 .. NumFieldN).</summary>
        Friend Shared ReadOnly NumFieldCount As Integer = GetType(cls_Param).GetProperties.Count(Function(p) p.Name Like "NumField#*")

        Public ReadOnly Property GetNumberNumFields As Integer
            Get
                Return NumFieldCount
            End Get
        End Property

#Region "Reading"
        Private ReadOnly Property Database As DBConnector.iDatabaseInterface
            Get
                If CentralHandler Is Nothing OrElse CentralHandler.DatabaseObject Is Nothing Then Throw New InvalidOperationException("clsManageParameters has no CentralHandler with a database")
                Return CentralHandler.DatabaseObject
            End Get
        End Property

        ''' <summary>The Param column a ReturnTypes member names.</summary>
        Public Shared Function ParamColumn(ByVal eColumn As ReturnTypes) As String
            Select Case eColumn
                Case ReturnTypes.ID : Return "ID"
                Case ReturnTypes.Code : Return "Code"
                Case ReturnTypes.Description : Return "Description"
                Case ReturnTypes.DateField1 : Return "DateField1"
                Case ReturnTypes.TextField1 To ReturnTypes.TextField5 : Return "TextField" & (eColumn - ReturnTypes.TextField1 + 1)
                Case ReturnTypes.NumField1 To ReturnTypes.NumField13 : Return "NumField" & (eColumn - ReturnTypes.NumField1 + 1)
                Case ReturnTypes.FlagField1 To ReturnTypes.FlagField5 : Return "FlagField" & (eColumn - ReturnTypes.FlagField1 + 1)
            End Select
            Throw New ArgumentException("ReturnTypes " & CInt(eColumn) & " names no Param column")
        End Function

        ''' <summary>
        ''' The rows of one parameter, optionally only the active ones, narrowed by one column = value,
        ''' in the given order.
        ''' </summary>
        Private Function ReadRows(ByVal sParam As String, ByVal bActiveOnly As Boolean, ByVal sColumn As String, ByVal oValue As Object, ByVal sOrderBy As String) As DataSet
            Dim strSQL As String = "SELECT * FROM [Param] WHERE [Param] = @p0"
            If bActiveOnly Then strSQL &= " AND [Active] = 1"
            If sColumn <> "" Then strSQL &= " AND [" & sColumn & "] = @p1"
            strSQL &= " ORDER BY " & sOrderBy
            Dim dstData As DataSet = If(sColumn = "", Database.GetDataSet(strSQL, sParam), Database.GetDataSet(strSQL, sParam, oValue))
            If Database.DatasetIsEmpty(dstData) = DBConnector.TrueFalseErrorType.Error Then
                CentralHandler.Err_Handler("clsManageParameters." & sParam, Database.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            End If
            Return dstData
        End Function

        Private Shared Function SortColumn(ByVal eSort As SearchParam_SortByTypes) As String
            Select Case eSort
                Case SearchParam_SortByTypes.Sort_Param_Value : Return "[Code], [ID]"
                Case SearchParam_SortByTypes.PRM_SORT_BY_DESC : Return "[Description], [ID]"
            End Select
            Return "[ID]"
        End Function

        Private Function FirstRow(ByVal sParam As String, ByVal sColumn As String, ByVal oValue As Object, ByVal sOrderBy As String) As DataRow
            Dim dstData As DataSet = ReadRows(sParam, False, sColumn, oValue, sOrderBy)
            If dstData Is Nothing OrElse dstData.Tables.Count = 0 OrElse dstData.Tables(0).Rows.Count = 0 Then Return Nothing
            Return dstData.Tables(0).Rows(0)
        End Function
#End Region

#Region "Public members"
        ''' <summary>The rows of a parameter (only the active ones, ordered by code or by ID).</summary>
        Public Function GetParamDataset(ByVal sParam As String, Optional ByVal bActiveOnly As Boolean = True, Optional ByVal bOrderByCode As Boolean = False) As DataSet
            Try
                Return ReadRows(sParam, bActiveOnly, "", Nothing, If(bOrderByCode, "[Code], [ID]", "[ID]"))
            Catch ex As Exception
                CentralHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return Nothing
        End Function

        Public Function GetParamDataView(ByVal sParam As String, Optional ByVal bActiveOnly As Boolean = True, Optional ByVal bOrderByCode As Boolean = False) As DataView
            Dim dstData As DataSet = GetParamDataset(sParam, bActiveOnly, bOrderByCode)
            If dstData Is Nothing OrElse dstData.Tables.Count = 0 Then Return Nothing
            Return New DataView(dstData.Tables(0))
        End Function

        ''' <summary>Row iRow of a dataset of Param rows as a cls_Param (every column the row has); Nothing when there is no such row.</summary>
        Public Function PopulateParam(ByVal dstData As DataSet, Optional ByVal iRow As Integer = 0) As cls_Param
            If dstData Is Nothing OrElse dstData.Tables.Count = 0 OrElse iRow < 0 OrElse dstData.Tables(0).Rows.Count <= iRow Then Return Nothing
            Dim prmReturn As New cls_Param
            Try
                Dim dtrRow As DataRow = dstData.Tables(0).Rows(iRow)
                For Each prop As Reflection.PropertyInfo In GetType(cls_Param).GetProperties
                    If prop.CanWrite AndAlso dtrRow.Table.Columns.Contains(prop.Name) AndAlso Not IsDBNull(dtrRow(prop.Name)) Then
                        prop.SetValue(prmReturn, Convert.ChangeType(dtrRow(prop.Name), prop.PropertyType, Globalization.CultureInfo.InvariantCulture))
                    End If
                Next
            Catch ex As Exception
                CentralHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return prmReturn
        End Function

        ''' <summary>
        ''' The row of a parameter with the given ID; without an ID, the first row whose NumField1 is
        ''' oNumField1 (an enum value). A blank cls_Param (ID 0) when there is none.
        ''' </summary>
        Public Function GetParamClass(ByVal sParam As String, Optional ByVal lID As Long = 0, Optional ByVal oNumField1 As Object = Nothing) As cls_Param
            Try
                Dim dtrRow As DataRow
                If lID <> 0 OrElse oNumField1 Is Nothing Then
                    dtrRow = FirstRow(sParam, "ID", lID, "[ID]")
                Else
                    dtrRow = FirstRow(sParam, "NumField1", CDbl(oNumField1), "[ID]")
                End If
                If dtrRow IsNot Nothing Then
                    Dim dstRow As New DataSet
                    dstRow.Tables.Add(dtrRow.Table.Clone)
                    dstRow.Tables(0).ImportRow(dtrRow)
                    Return PopulateParam(dstRow, 0)
                End If
            Catch ex As Exception
                CentralHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return New cls_Param
        End Function

        ''' <summary>
        ''' Finds the first row of a parameter by the search type (Code, NumField1 or ID) in the given
        ''' order, and returns its ID (0 when none), or for Colour its TextField1 and for Param_Name its
        ''' Description ("" when none).
        ''' </summary>
        Public Function GetParamID(ByVal sParam As String, ByVal eSearchType As SearchParam_Types, ByVal oValue As Object, Optional ByVal eSortBy As SearchParam_SortByTypes = SearchParam_SortByTypes.SortByDefault) As Object
            Try
                Dim dtrRow As DataRow
                Select Case eSearchType
                    Case SearchParam_Types.NumField1 : dtrRow = FirstRow(sParam, "NumField1", CDbl(Val(oValue)), SortColumn(eSortBy))
                    Case SearchParam_Types.ID : dtrRow = FirstRow(sParam, "ID", CLng(Val(oValue)), SortColumn(eSortBy))
                    Case Else : dtrRow = FirstRow(sParam, "Code", CStr(oValue), SortColumn(eSortBy))
                End Select
                Select Case eSearchType
                    Case SearchParam_Types.Colour : Return If(dtrRow Is Nothing, "", dtrRow("TextField1").ToString)
                    Case SearchParam_Types.Param_Name : Return If(dtrRow Is Nothing, "", dtrRow("Description").ToString)
                End Select
                Return If(dtrRow Is Nothing, 0L, CLng(dtrRow("ID")))
            Catch ex As Exception
                CentralHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
            Return If(eSearchType = SearchParam_Types.Colour OrElse eSearchType = SearchParam_Types.Param_Name, CObj(""), CObj(0L))
        End Function

        ''' <summary>
        ''' Shows in a look-up box the row of a parameter found by the search type (by ID: lValue is the
        ''' ID): its ID, code and description; the box is cleared when there is no such row.
        ''' </summary>
        Public Sub SearchParamID(ByVal sParam As String, ByVal eSearchType As SearchParam_Types, ByVal txtBox As ICS_DX_Controls.ICS_DX_Textbox_Advanced, ByVal lValue As Long)
            Try
                Dim dtrRow As DataRow
                Select Case eSearchType
                    Case SearchParam_Types.NumField1 : dtrRow = FirstRow(sParam, "NumField1", CDbl(lValue), "[ID]")
                    Case SearchParam_Types.ID : dtrRow = FirstRow(sParam, "ID", lValue, "[ID]")
                    Case Else : dtrRow = FirstRow(sParam, "Code", CStr(lValue), "[ID]")
                End Select
                If dtrRow Is Nothing Then
                    txtBox.ID = 0
                    txtBox.Code = ""
                    txtBox.Description = ""
                Else
                    txtBox.ID = CLng(dtrRow("ID"))
                    txtBox.Code = dtrRow("Code").ToString
                    txtBox.Description = dtrRow("Description").ToString
                End If
            Catch ex As Exception
                CentralHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End Sub
#End Region
    End Class

    ''' <summary>Look-up of one Param row without a clsManageParameters at hand.</summary>
    Public Class clsParam
        Public Shared Function GetParam(ByVal lID As Long, ByVal sParam As String, ByVal chlHandler As CentralHandlerLibrary.Handler) As cls_Param
            Dim prmParameters As New clsManageParameters With {.CentralHandler = chlHandler}
            Return prmParameters.GetParamClass(sParam, lID)
        End Function
    End Class
End Namespace
