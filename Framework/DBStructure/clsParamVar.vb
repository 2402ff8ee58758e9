Namespace DBStructure
    ''' <summary>
    ''' Reads the settings rows of table Param (one parameter = all rows with the same [Param] name).
    ''' A row is found by one of its columns (ID, Code, enum value ...) and one column of it is
    ''' returned, or the whole row as a cls_Param. The column is named by a ReturnTypes member.
    ''' </summary>
    Public Class clsParamVar

#Region "Columns"
        ''' <summary>The Param column that a ReturnTypes member stands for ("" for the whole row).</summary>
        Friend Shared Function ParamColumn(ByVal eType As [Enum]) As String
            If eType Is Nothing Then Return "ID"
            Dim sName As String = [Enum].GetName(eType.GetType, eType)
            If sName Is Nothing Then Throw New ArgumentException("Unknown return type " & eType.ToString)
            Dim sKey As String = sName.ToUpperInvariant.Replace("_", "")
            Select Case sKey
                Case "ID" : Return "ID"
                Case "CODE" : Return "Code"
                Case "DESCRIPTION" : Return "Description"
                Case "ALL" : Return ""
            End Select
            ' NumFieldN, TextFieldN, FlagFieldN (also FLAGn of CodeFlagFields), DateFieldN
            For Each sPrefix As String In New String() {"NUMFIELD", "TEXTFIELD", "FLAGFIELD", "DATEFIELD", "FLAG"}
                If sKey.StartsWith(sPrefix) AndAlso IsNumeric(sKey.Substring(sPrefix.Length)) Then
                    Dim sBase As String = If(sPrefix = "FLAG", "FLAGFIELD", sPrefix)
                    Return sBase.Substring(0, 1) & sBase.Substring(1, sBase.Length - 6).ToLowerInvariant & "Field" & sKey.Substring(sPrefix.Length)
                End If
            Next
            Throw New ArgumentException("Return type " & sName & " names no column of Param")
        End Function

        Private Shared Function IsTextColumn(ByVal sColumn As String) As Boolean
            Return sColumn = "Code" OrElse sColumn = "Description" OrElse sColumn.StartsWith("TextField")
        End Function

        ''' <summary>A search value as a query parameter: text for a text column, a whole or decimal number otherwise.</summary>
        Private Shared Function ParamValue(ByVal sColumn As String, ByVal oValue As Object) As Object
            If IsTextColumn(sColumn) Then Return If(oValue Is Nothing, "", CStr(oValue))
            Dim decValue As Decimal = CDec(SqlNumber(oValue))
            If decValue = Decimal.Truncate(decValue) Then Return CLng(decValue)
            Return CDbl(decValue)
        End Function

        Friend Shared Function SqlNumber(ByVal oValue As Object) As String
            Dim decValue As Decimal
            If oValue Is Nothing OrElse IsDBNull(oValue) Then
                decValue = 0
            ElseIf TypeOf oValue Is String Then
                decValue = CDec(Val(oValue))
            Else
                decValue = Convert.ToDecimal(oValue, Globalization.CultureInfo.InvariantCulture)
            End If
            Return decValue.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function
#End Region

#Region "Reading"
        ''' <summary>
        ''' The rows of a parameter (@p0), optionally only the active ones and narrowed by a WHERE
        ''' fragment (which may end in its own ORDER BY, and may use @p1 ... for oValues).
        ''' </summary>
        Private Shared Function ReadRows(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal bActiveOnly As Boolean, ByVal bOrderByCode As Boolean, ByVal sWhere As String, ByVal ParamArray oValues() As Object) As DataSet
            Dim strSQL As New System.Text.StringBuilder
            strSQL.Append("SELECT * FROM Param WHERE Param = @p0")
            If bActiveOnly Then strSQL.Append(" AND Active = 1")
            Dim sOrder As String = If(bOrderByCode, " ORDER BY Code", " ORDER BY ID")
            If sWhere IsNot Nothing AndAlso sWhere.Trim <> "" Then
                Dim sCondition As String = sWhere.Trim
                If sCondition.StartsWith("WHERE ", StringComparison.OrdinalIgnoreCase) Then sCondition = sCondition.Substring(6)
                Dim iOrder As Integer = sCondition.IndexOf("ORDER BY", StringComparison.OrdinalIgnoreCase)
                If iOrder >= 0 Then
                    sOrder = " " & sCondition.Substring(iOrder)
                    sCondition = sCondition.Substring(0, iOrder).Trim
                End If
                If sCondition <> "" Then strSQL.Append(" AND (" & sCondition & ")")
            End If
            strSQL.Append(sOrder)
            Dim lstValues As New List(Of Object) From {sParam}
            If oValues IsNot Nothing Then lstValues.AddRange(oValues)
            Return typConnection.dbcConnector.GetDataSet(strSQL.ToString, lstValues.ToArray)
        End Function

        ''' <summary>The first row of the parameter whose column equals the value, or Nothing.</summary>
        Private Shared Function FindRow(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal sColumn As String, ByVal oValue As Object, ByVal bActiveOnly As Boolean, ByVal bShowError As Boolean) As DataRow
            Return FindRow(typConnection, sParam, "[" & sColumn & "] = @p1", bActiveOnly, bShowError, ParamValue(sColumn, oValue))
        End Function

        Private Shared Function FindRow(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal sWhere As String, ByVal bActiveOnly As Boolean, ByVal bShowError As Boolean, ByVal ParamArray oValues() As Object) As DataRow
            Dim dstData As DataSet = ReadRows(typConnection, sParam, bActiveOnly, False, sWhere, oValues)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case DBConnector.TrueFalseErrorType.False
                    Return dstData.Tables(0).Rows(0)
                Case DBConnector.TrueFalseErrorType.True
                    If bShowError Then typConnection.chlHandler.Err_Handler("clsParamVar", New ApplicationException("Parameter " & sParam & ": no row where " & sWhere & If(oValues IsNot Nothing AndAlso oValues.Length > 0, " (" & Convert.ToString(oValues(0)) & ")", "")))
                Case Else
                    typConnection.chlHandler.Err_Handler("clsParamVar", typConnection.dbcConnector.GetErrorException)
            End Select
            Return Nothing
        End Function

        ''' <summary>A column of a row as text: "" for a missing text value, "0" for a missing number.</summary>
        Private Shared Function ColumnText(ByVal dtrRow As DataRow, ByVal sColumn As String) As String
            Dim oValue As Object = If(dtrRow Is Nothing, DBNull.Value, dtrRow(sColumn))
            If IsDBNull(oValue) Then Return If(IsTextColumn(sColumn), "", "0")
            If TypeOf oValue Is IFormattable Then Return CType(oValue, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
            Return oValue.ToString
        End Function

        ''' <summary>A row as a cls_Param (a cls_PRICING_CODE for PRICING_CODE); a blank one (ID 0) when there is no row.</summary>
        Private Shared Function ToParam(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal dtrRow As DataRow) As ManageParameters.cls_Param
            Dim typParam As New ManageParameters.cls_Param
            If dtrRow IsNot Nothing Then
                Dim dstRow As New DataSet
                dstRow.Tables.Add(dtrRow.Table.Clone)
                dstRow.Tables(0).ImportRow(dtrRow)
                If typConnection.prmParameters Is Nothing Then
                    typConnection.prmParameters = New ManageParameters.clsManageParameters With {.CentralHandler = typConnection.chlHandler}
                End If
                typParam = typConnection.prmParameters.PopulateParam(dstRow, 0)
            End If
            If sParam.ToUpperInvariant = "PRICING_CODE" Then Return cls_PRICING_CODE.FromParam(typParam)
            Return typParam
        End Function
#End Region

#Region "Public members"
        ''' <summary>One column of the first row that meets a WHERE fragment.</summary>
        Friend Shared Function GetWhereValue(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal sWhere As String, ByVal sReturnColumn As String, ByVal ParamArray oValues() As Object) As String
            Try
                Return ColumnText(FindRow(typConnection, sParam, sWhere, False, False, oValues), sReturnColumn)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return ""
        End Function

        ''' <summary>One column (eReturn, default the ID) of the first row whose sSearchColumn equals oValue.</summary>
        Friend Shared Function GetColumnValue(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal sSearchColumn As String, ByVal oValue As Object, Optional ByVal eReturn As [Enum] = Nothing) As String
            Try
                Return ColumnText(FindRow(typConnection, sParam, sSearchColumn, oValue, False, False), ParamColumn(eReturn))
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' One column (eReturn, default the ID) of the row found by eSearchBy = oSearchValue; without
        ''' eSearchBy the row is found by its enum value (NumField1).
        ''' </summary>
        Public Shared Function GetValue(ByVal typConnection As clsConnectionVars, ByVal sParam As String, Optional ByVal eSearchBy As [Enum] = Nothing, Optional ByVal oSearchValue As Object = Nothing, Optional ByVal eReturn As [Enum] = Nothing, Optional ByVal bActiveOnly As Boolean = False, Optional ByVal bShowError As Boolean = False) As String
            Try
                Dim sColumn As String = ParamColumn(eReturn)
                Return ColumnText(FindRow(typConnection, sParam, If(eSearchBy Is Nothing, "NumField1", ParamColumn(eSearchBy)), oSearchValue, bActiveOnly, bShowError), sColumn)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return ""
        End Function

        ''' <summary>One column of the first row that meets a WHERE fragment.</summary>
        Public Shared Function GetValue(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal sWhere As String, ByVal eReturn As [Enum]) As String
            Try
                Dim sColumn As String = ParamColumn(eReturn)
                Return ColumnText(FindRow(typConnection, sParam, sWhere, False, False), sColumn)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return ""
        End Function

        ''' <summary>As GetValue, read as a number (0 when missing).</summary>
        Public Shared Function GetNumericValue(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal eSearchBy As [Enum], ByVal oSearchValue As Object, Optional ByVal eReturn As [Enum] = Nothing, Optional ByVal bActiveOnly As Boolean = False, Optional ByVal bShowError As Boolean = False) As Decimal
            Return CDec(Val(GetValue(typConnection, sParam, eSearchBy, oSearchValue, eReturn, bActiveOnly, bShowError)))
        End Function

        ''' <summary>The ID of the row whose enum value (NumField1, or the column eSearchBy names) is oValue; 0 when there is none.</summary>
        Public Shared Function GetID(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal oValue As Object, Optional ByVal eSearchBy As [Enum] = Nothing, Optional ByVal bShowError As Boolean = False) As Long
            Try
                Dim sColumn As String = If(eSearchBy Is Nothing, "NumField1", ParamColumn(eSearchBy))
                Dim dtrRow As DataRow = FindRow(typConnection, sParam, sColumn, oValue, False, bShowError)
                If dtrRow IsNot Nothing Then Return CLng(dtrRow("ID"))
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' The enum value (NumField1) of the row with ID lID; 0 when there is none. The callers pass, after
        ''' the ID, a ReturnTypes naming the enum value or the ID: every one of them asks for the enum of a row
        ''' they hold the ID of, so the row is always found by its ID.
        ''' </summary>
        Public Shared Function GetEnum(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal lID As Object, Optional ByVal eValueKind As [Enum] = Nothing, Optional ByVal bShowError As Boolean = False) As Integer
            Try
                Return CInt(Val(ColumnText(FindRow(typConnection, sParam, "ID", lID, False, bShowError), "NumField1")))
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return 0
        End Function

        ''' <summary>Whether a flag column of the row found by eSearchBy = oSearchValue is set (1).</summary>
        Public Shared Function GetFlag(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal eSearchBy As [Enum], ByVal oSearchValue As Object, ByVal eFlagField As [Enum], Optional ByVal bShowError As Boolean = False) As Boolean
            Return Val(GetValue(typConnection, sParam, eSearchBy, oSearchValue, eFlagField, False, bShowError)) = 1
        End Function

        ''' <summary>Whether a flag column of the row with ID lID is set (1).</summary>
        Public Shared Function GetFlag(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal eFlagField As [Enum], ByVal lID As Long) As Boolean
            Return GetFlag(typConnection, sParam, Nothing, lID, eFlagField)
        End Function

        ''' <summary>The row found by eSearchBy (default: ID) = oValue as a cls_Param; a blank one (ID 0) when there is none.</summary>
        Public Shared Function GetClass(ByVal typConnection As clsConnectionVars, ByVal sParam As String, Optional ByVal eSearchBy As [Enum] = Nothing, Optional ByVal oValue As Object = Nothing, Optional ByVal bShowError As Boolean = False) As ManageParameters.cls_Param
            Try
                Dim sColumn As String = ParamColumn(eSearchBy)
                If sColumn = "" Then sColumn = "ID"
                Return ToParam(typConnection, sParam, FindRow(typConnection, sParam, sColumn, oValue, False, bShowError))
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return Nothing
        End Function

        ''' <summary>The row with ID lID as a cls_Param; a blank one (ID 0) when there is none.</summary>
        Public Shared Function GetClass(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal lID As Long, Optional ByVal bShowError As Boolean = False) As ManageParameters.cls_Param
            Return GetClass(typConnection, sParam, Nothing, lID, bShowError)
        End Function

        ''' <summary>Every row of a parameter (by ID, or by Code).</summary>
        Public Shared Function GetDataset(ByVal typConnection As clsConnectionVars, ByVal sParam As String, Optional ByVal bActiveOnly As Boolean = True, Optional ByVal bOrderByCode As Boolean = False, Optional ByVal bShowError As Boolean = False) As DataSet
            Return GetDataset(typConnection, sParam, bActiveOnly, bOrderByCode, "", bShowError)
        End Function

        ''' <summary>The rows of a parameter that meet a WHERE fragment (which may end in its own ORDER BY).</summary>
        Public Shared Function GetDataset(ByVal typConnection As clsConnectionVars, ByVal sParam As String, ByVal bActiveOnly As Boolean, ByVal bOrderByCode As Boolean, ByVal sWhere As String, Optional ByVal bShowError As Boolean = False) As DataSet
            Dim dstData As DataSet = ReadRows(typConnection, sParam, bActiveOnly, bOrderByCode, sWhere)
            If bShowError AndAlso typConnection.dbcConnector.DatasetIsEmpty(dstData) = DBConnector.TrueFalseErrorType.True Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, New ApplicationException("Parameter " & sParam & " has no rows"))
            End If
            Return dstData
        End Function

        Public Shared Function GetParamDataView(ByVal typConnection As clsConnectionVars, ByVal sParam As String, Optional ByVal bActiveOnly As Boolean = True, Optional ByVal bOrderByCode As Boolean = False) As DataView
            Dim dstData As DataSet = ReadRows(typConnection, sParam, bActiveOnly, bOrderByCode, "")
            If dstData Is Nothing OrElse dstData.Tables.Count = 0 Then Return Nothing
            Return dstData.Tables(0).DefaultView
        End Function
#End Region

    End Class

    ''' <summary>A row of parameter PRICING_CODE.</summary>
    Public Class cls_PRICING_CODE
        Inherits ManageParameters.cls_Param

        ''' <summary>The same row as a cls_PRICING_CODE (every public field and property copied).</summary>
        Friend Shared Function FromParam(ByVal typParam As ManageParameters.cls_Param) As cls_PRICING_CODE
            If typParam Is Nothing Then Return Nothing
            Dim typCode As New cls_PRICING_CODE
            For Each fld As Reflection.FieldInfo In GetType(ManageParameters.cls_Param).GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
                fld.SetValue(typCode, fld.GetValue(typParam))
            Next
            Return typCode
        End Function
    End Class
End Namespace
