Imports System.Reflection

Namespace DBStructure
    ''' <summary>
    ''' Shared helpers of the document classes: fill a document from a database row by name and
    ''' read rows through the connection.
    ''' </summary>
    Public Class clsDocumentFunctions

        Private Shared ReadOnly _dicMembers As New Dictionary(Of Type, List(Of MemberInfo))

        ''' <summary>The connection used by documents that load their own details (Customer ...)
        ''' when none was handed to them.</summary>
        Public Shared DefaultConnection As clsConnectionVars

        ''' <summary>
        ''' Sets every public field or writable property of objTarget whose name equals a column of
        ''' drRow (case-insensitive). NULL columns and members of class types are left alone.
        ''' </summary>
        Public Shared Sub PopulateFromRow(ByVal objTarget As Object, ByVal drRow As DataRow)
            If objTarget Is Nothing OrElse drRow Is Nothing Then Exit Sub
            Dim dtcColumns As DataColumnCollection = drRow.Table.Columns
            For Each mbrMember As MemberInfo In GetMembers(objTarget.GetType)
                If Not dtcColumns.Contains(mbrMember.Name) Then Continue For
                Dim oValue As Object = drRow(mbrMember.Name)
                If oValue Is Nothing OrElse IsDBNull(oValue) Then Continue For
                If TypeOf mbrMember Is FieldInfo Then
                    Dim fldMember As FieldInfo = DirectCast(mbrMember, FieldInfo)
                    fldMember.SetValue(objTarget, ConvertValue(oValue, fldMember.FieldType))
                Else
                    Dim prpMember As PropertyInfo = DirectCast(mbrMember, PropertyInfo)
                    prpMember.SetValue(objTarget, ConvertValue(oValue, prpMember.PropertyType), Nothing)
                End If
            Next
        End Sub

        ''' <summary>Fills a new T from each row of the first table of dstData.</summary>
        Public Shared Function PopulateList(Of T As New)(ByVal dstData As DataSet) As List(Of T)
            Dim lstReturn As New List(Of T)
            If dstData Is Nothing OrElse dstData.Tables.Count = 0 Then Return lstReturn
            For Each drRow As DataRow In dstData.Tables(0).Rows
                Dim typItem As New T
                PopulateFromRow(typItem, drRow)
                lstReturn.Add(typItem)
            Next
            Return lstReturn
        End Function

        ''' <summary>
        ''' Runs sSQL and returns its data set, or Nothing when the query failed (the error is
        ''' reported through the handler).
        ''' </summary>
        Public Shared Function GetData(ByVal sSQL As String, ByVal typConnection As clsConnectionVars, ByVal sCaller As String, ByVal ParamArray oParameters() As Object) As DataSet
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL, oParameters)
            If typConnection.dbcConnector.DatasetIsEmpty(dstData) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(sCaller, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            End If
            Return dstData
        End Function

        ''' <summary>The first row of the first table, or Nothing when there is none.</summary>
        Public Shared Function FirstRow(ByVal dstData As DataSet) As DataRow
            If dstData Is Nothing OrElse dstData.Tables.Count = 0 OrElse dstData.Tables(0).Rows.Count = 0 Then Return Nothing
            Return dstData.Tables(0).Rows(0)
        End Function

        ''' <summary>
        ''' Inserts (lID = 0) or updates row lID of sTable: the named columns take the values of the
        ''' members of objSource with the same names, as parameters. False (error reported) on failure.
        ''' </summary>
        Public Shared Function SaveRow(ByVal sTable As String, ByVal objSource As Object, ByVal lID As Long, ByVal sColumns() As String, ByVal typConnection As clsConnectionVars, ByVal sCaller As String) As Boolean
            Dim oValues As New List(Of Object)
            Dim lstNames As New List(Of String)
            For i As Integer = 0 To sColumns.Length - 1
                Dim oValue As Object = GetMemberValue(objSource, sColumns(i))
                If TypeOf oValue Is [Enum] Then oValue = Convert.ToInt64(oValue)
                If TypeOf oValue Is Boolean Then oValue = If(CBool(oValue), 1, 0)
                oValues.Add(oValue)
                lstNames.Add(If(lID = 0, "@p" & i, "[" & sColumns(i) & "] = @p" & i))
            Next
            Dim sSQL As String
            If lID = 0 Then
                sSQL = "INSERT INTO [" & sTable & "] ([" & String.Join("], [", sColumns) & "]) VALUES (" & String.Join(", ", lstNames) & ")"
            Else
                oValues.Add(lID)
                sSQL = "UPDATE [" & sTable & "] SET " & String.Join(", ", lstNames) & " WHERE [ID] = @p" & sColumns.Length
            End If
            If typConnection.dbcConnector.GetDataSet(sSQL, oValues.ToArray) Is Nothing Then
                typConnection.chlHandler.Err_Handler(sCaller, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            Return True
        End Function

        ''' <summary>A value as T-SQL text: numbers invariant, text and dates through the connector's quoting.</summary>
        Public Shared Function Value2SQL(ByVal oValue As Object, ByVal typConnection As clsConnectionVars) As String
            If oValue Is Nothing OrElse IsDBNull(oValue) Then Return "NULL"
            If TypeOf oValue Is Date Then Return typConnection.dbcConnector.Date2SQL(CDate(oValue))
            If TypeOf oValue Is String Then Return typConnection.dbcConnector.Str2SQL(CStr(oValue))
            If TypeOf oValue Is [Enum] Then oValue = Convert.ToInt64(oValue)
            If TypeOf oValue Is Boolean Then Return If(CBool(oValue), "1", "0")
            Return Convert.ToString(oValue, Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The INSERT (lID = 0) or UPDATE text of the named columns of sTable from the members of
        ''' objSource with the same names, for batches that cannot take parameters.
        ''' </summary>
        Public Shared Function GetSQL_Save(ByVal sTable As String, ByVal objSource As Object, ByVal lID As Long, ByVal sColumns() As String, ByVal typConnection As clsConnectionVars) As String
            Dim lstValues As List(Of String) = sColumns.Select(Function(c) Value2SQL(GetMemberValue(objSource, c), typConnection)).ToList
            If lID = 0 Then Return "INSERT INTO [" & sTable & "] ([" & String.Join("], [", sColumns) & "]) VALUES (" & String.Join(", ", lstValues) & ")"
            Return "UPDATE [" & sTable & "] SET " & String.Join(", ", sColumns.Select(Function(c, i) "[" & c & "] = " & lstValues(i))) & " WHERE [ID] = " & lID
        End Function

        Private Shared Function GetMemberValue(ByVal objSource As Object, ByVal sName As String) As Object
            For Each mbrMember As MemberInfo In GetMembers(objSource.GetType, False)
                If String.Equals(mbrMember.Name, sName, StringComparison.OrdinalIgnoreCase) Then
                    If TypeOf mbrMember Is FieldInfo Then Return DirectCast(mbrMember, FieldInfo).GetValue(objSource)
                    Return DirectCast(mbrMember, PropertyInfo).GetValue(objSource, Nothing)
                End If
            Next
            Return Nothing
        End Function

        Private Shared Function GetMembers(ByVal typType As Type, Optional ByVal bWritable As Boolean = True) As List(Of MemberInfo)
            Dim lstMembers As List(Of MemberInfo) = Nothing
            SyncLock _dicMembers
                If Not _dicMembers.TryGetValue(typType, lstMembers) Then
                    lstMembers = New List(Of MemberInfo)
                    For Each fldMember As FieldInfo In typType.GetFields(BindingFlags.Public Or BindingFlags.Instance)
                        If IsSimpleType(fldMember.FieldType) Then lstMembers.Add(fldMember)
                    Next
                    For Each prpMember As PropertyInfo In typType.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                        If prpMember.GetIndexParameters.Length = 0 AndAlso IsSimpleType(prpMember.PropertyType) Then lstMembers.Add(prpMember)
                    Next
                    _dicMembers(typType) = lstMembers
                End If
            End SyncLock
            If bWritable Then Return lstMembers.Where(Function(m) TypeOf m Is FieldInfo OrElse DirectCast(m, PropertyInfo).CanWrite).ToList
            Return lstMembers
        End Function

        Private Shared Function IsSimpleType(ByVal typType As Type) As Boolean
            Return typType.IsPrimitive OrElse typType.IsEnum OrElse typType Is GetType(String) OrElse typType Is GetType(Decimal) _
                OrElse typType Is GetType(Date) OrElse typType Is GetType(Object)
        End Function

        Private Shared Function ConvertValue(ByVal oValue As Object, ByVal typTarget As Type) As Object
            If typTarget Is GetType(Object) Then Return oValue
            If typTarget.IsEnum Then Return [Enum].ToObject(typTarget, Convert.ToInt64(oValue, Globalization.CultureInfo.InvariantCulture))
            If typTarget Is GetType(Boolean) AndAlso TypeOf oValue Is String Then Return CBool(oValue)
            If typTarget Is GetType(Date) AndAlso TypeOf oValue Is String Then Return CDate(oValue)
            Return Convert.ChangeType(oValue, typTarget, Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class
End Namespace
