Namespace DBStructure
    ''' <summary>Shared helpers of the module: the connection, the screen controls and SQL pieces.</summary>
    Partial Public Class clsCommonFunctions

        Public Shared Function InitialiseConnectionVar(ByVal chlHandler As CentralHandlerLibrary.Handler, ByVal dbcConnector As DBConnector.iDatabaseInterface, ByVal mlpProcessor As Multilingual.MLProcessor, ByVal prmParameters As ManageParameters.clsManageParameters) As clsConnectionVars
            Dim typConnection As New clsConnectionVars
            typConnection.chlHandler = chlHandler
            typConnection.dbcConnector = If(dbcConnector, If(chlHandler Is Nothing, Nothing, chlHandler.DatabaseObject))
            typConnection.mlpProcessor = mlpProcessor
            typConnection.prmParameters = prmParameters
            clsDocumentFunctions.DefaultConnection = typConnection
            Return typConnection
        End Function

        ''' <summary>A key value that no record has: marks the end of the rows of a list.</summary>
        Public Const csNullKeyField As String = "<NULL>"

        Public Enum enumIPAddressType
            IPv4 = 1
            IPv6 = 2
        End Enum

        ''' <summary>Runs a batch inside a transaction of its own: committed when it succeeds, rolled back (and reported) when it fails.</summary>
        Public Shared Function CompleteTransaction(ByVal typConnection As clsConnectionVars, ByVal sSQL As String) As Boolean
            With typConnection.dbcConnector
                Try
                    If Not .BeginTransaction() Then
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException)
                        Return False
                    End If
                    If .ExecTransaction(sSQL) AndAlso .CommitTransaction() Then Return True
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException)
                Catch ex As Exception
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
                End Try
                .RollbackTransaction()
            End With
            Return False
        End Function

        ''' <summary>Writes a line to the debug output.</summary>
        Public Shared Sub DebugWriteline(ByVal oText As Object)
            Debug.WriteLine(oText)
        End Sub

        ''' <summary>What a unit of measure measures (the eUOMType of its UNIT_OF_MEASURE row).</summary>
        Public Shared Function GetUOMType(ByVal typConnection As clsConnectionVars, ByVal lUOMID As Long) As eUOMType
            Return CType(clsParamVar.GetEnum(typConnection, "UNIT_OF_MEASURE", lUOMID), eUOMType)
        End Function

        Public Shared Function BooleanToYesNo(ByVal bValue As Boolean, ByVal typConnection As clsConnectionVars) As DBConnector.YesNoType
            Return If(bValue, DBConnector.YesNoType.Yes, DBConnector.YesNoType.No)
        End Function

        ''' <summary>
        ''' A select-list item giving a column in the user's language: the multilingual table's value
        ''' (sMLAlias, joined by the caller for the current language) or else the base table's.
        ''' </summary>
        Public Shared Function GetSQL_MLField(ByVal typConnection As clsConnectionVars, ByVal sField As String, ByVal sAlias As String, ByVal sMLAlias As String, ByVal sAsName As String) As String
            Return "ISNULL([" & sMLAlias & "].[" & sField & "], [" & sAlias & "].[" & sField & "]) AS [" & sAsName & "] " & vbNewLine
        End Function

        ''' <summary>A whole number without decimals, any other number in the named format.</summary>
        Public Shared Function WholeOrFormat(ByVal decValue As Decimal, ByVal sFormatName As String, ByVal typConnection As clsConnectionVars) As String
            If decValue = Decimal.Truncate(decValue) Then Return decValue.ToString("0")
            Return typConnection.mlpProcessor.FormatNumber(decValue, sFormatName)
        End Function

        ''' <summary>
        ''' Compares two objects member by member (public fields and properties, into member objects
        ''' and lists), leaving out the names in sExclude; the names that differ go into lstDifferences.
        ''' Lists of a different length are unequal without a name.
        ''' </summary>
        Public Shared Function EqualClassValues(ByVal typConnection As clsConnectionVars, ByVal objFirst As Object, ByVal objSecond As Object, ByVal lstDifferences As List(Of String), Optional ByVal sExclude As String() = Nothing) As Boolean
            Dim iCount As Integer = lstDifferences.Count
            Dim bListsEqual As Boolean = CompareValues(objFirst, objSecond, "", lstDifferences, If(sExclude, New String() {}), 0)
            Return bListsEqual AndAlso lstDifferences.Count = iCount
        End Function

        Private Shared Function CompareValues(ByVal objFirst As Object, ByVal objSecond As Object, ByVal sName As String, ByVal lstDifferences As List(Of String), ByVal sExclude As String(), ByVal iDepth As Integer) As Boolean
            If objFirst Is Nothing OrElse objSecond Is Nothing Then
                If (objFirst Is Nothing) <> (objSecond Is Nothing) AndAlso sName <> "" AndAlso Not lstDifferences.Contains(sName) Then lstDifferences.Add(sName)
                Return True
            End If
            Dim typType As Type = objFirst.GetType
            If typType.IsPrimitive OrElse typType.IsEnum OrElse TypeOf objFirst Is String OrElse TypeOf objFirst Is Decimal OrElse TypeOf objFirst Is Date Then
                If Not objFirst.Equals(objSecond) AndAlso sName <> "" AndAlso Not lstDifferences.Contains(sName) Then lstDifferences.Add(sName)
                Return True
            End If
            If iDepth > 5 Then Return True
            If TypeOf objFirst Is IDictionary AndAlso TypeOf objSecond Is IDictionary Then
                objFirst = New ArrayList(CType(objFirst, IDictionary).Values)
                objSecond = New ArrayList(CType(objSecond, IDictionary).Values)
            End If
            If TypeOf objFirst Is IList AndAlso TypeOf objSecond Is IList Then
                Dim lstFirst As IList = CType(objFirst, IList), lstSecond As IList = CType(objSecond, IList)
                If lstFirst.Count <> lstSecond.Count Then Return False
                Dim bEqual As Boolean = True
                For i As Integer = 0 To lstFirst.Count - 1
                    bEqual = CompareValues(lstFirst(i), lstSecond(i), sName, lstDifferences, sExclude, iDepth + 1) AndAlso bEqual
                Next
                Return bEqual
            End If
            Dim bResult As Boolean = True
            For Each mbrMember As Reflection.MemberInfo In typType.GetMembers(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
                If sExclude.Contains(mbrMember.Name, StringComparer.OrdinalIgnoreCase) Then Continue For
                Select Case mbrMember.MemberType
                    Case Reflection.MemberTypes.Field
                        Dim fldMember As Reflection.FieldInfo = CType(mbrMember, Reflection.FieldInfo)
                        bResult = CompareValues(fldMember.GetValue(objFirst), fldMember.GetValue(objSecond), mbrMember.Name, lstDifferences, sExclude, iDepth + 1) AndAlso bResult
                    Case Reflection.MemberTypes.Property
                        Dim prpMember As Reflection.PropertyInfo = CType(mbrMember, Reflection.PropertyInfo)
                        If Not prpMember.CanRead OrElse prpMember.GetIndexParameters.Length > 0 Then Continue For
                        bResult = CompareValues(prpMember.GetValue(objFirst, Nothing), prpMember.GetValue(objSecond, Nothing), mbrMember.Name, lstDifferences, sExclude, iDepth + 1) AndAlso bResult
                End Select
            Next
            Return bResult
        End Function

        ''' <summary>This computer's first network address of the kind asked for ("" when it has none).</summary>
        Public Shared Function GetLocalIPAddress(ByVal typConnection As clsConnectionVars, Optional ByVal eType As enumIPAddressType = enumIPAddressType.IPv4) As String
            Try
                Dim eFamily As Net.Sockets.AddressFamily = If(eType = enumIPAddressType.IPv6, Net.Sockets.AddressFamily.InterNetworkV6, Net.Sockets.AddressFamily.InterNetwork)
                For Each ipAddress As Net.IPAddress In Net.Dns.GetHostAddresses(Net.Dns.GetHostName)
                    If ipAddress.AddressFamily = eFamily AndAlso Not Net.IPAddress.IsLoopback(ipAddress) Then Return ipAddress.ToString
                Next
            Catch ex As Net.Sockets.SocketException
                ' The host name does not resolve: the computer has no address to give.
            End Try
            Return ""
        End Function

    End Class
End Namespace
