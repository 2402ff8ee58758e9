Namespace DBStructure
    ''' <summary>
    ''' The client preferences of one group (table ClientPreferences: PrefGroup, PrefKey, DefaultID,
    ''' Value), read once when the object is made. DefaultID is the chosen entry (for a yes/no setting
    ''' the ID of a YES_NO row, for a list the ID of the chosen row, for a number the number itself);
    ''' Value is the setting as text.
    ''' </summary>
    Public Class clsDefaultValueVar

        Public Enum EnumReturnValue
            ID = 1
            Value = 2
        End Enum

        Private ReadOnly _dicValues As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal typConnection As clsConnectionVars, ByVal sGroup As String)
            Try
                Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet("SELECT PrefKey, DefaultID, Value FROM ClientPreferences WHERE PrefGroup = @p0 ORDER BY ID", sGroup)
                If typConnection.dbcConnector.DatasetIsEmpty(dstData) = DBConnector.TrueFalseErrorType.Error Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Exit Sub
                End If
                For Each dtrRow As DataRow In dstData.Tables(0).Rows
                    _dicValues(CStr(dtrRow("PrefKey"))) = dtrRow
                Next
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub

        ''' <summary>The DefaultID of a setting of the group (0 when the group has no such setting).</summary>
        Public Function GetValue_DefaultValue(ByVal sKey As String) As Long
            Dim dtrRow As DataRow = Nothing
            If Not _dicValues.TryGetValue(sKey, dtrRow) OrElse IsDBNull(dtrRow("DefaultID")) Then Return 0
            Return CLng(dtrRow("DefaultID"))
        End Function

        ''' <summary>A setting of the group: its DefaultID, or its Value text (the DefaultID when it has no text).</summary>
        Public Function GetValue(ByVal sKey As String, Optional ByVal eReturn As EnumReturnValue = EnumReturnValue.ID) As String
            Dim dtrRow As DataRow = Nothing
            If eReturn = EnumReturnValue.Value AndAlso _dicValues.TryGetValue(sKey, dtrRow) Then
                Dim sValue As String = If(IsDBNull(dtrRow("Value")), "", CStr(dtrRow("Value")))
                If sValue <> "" Then Return sValue
            End If
            Return CStr(GetValue_DefaultValue(sKey))
        End Function
    End Class

    ''' <summary>Client preferences read one at a time, by key, whatever their group.</summary>
    Public Class clsClientPreferences
        ''' <summary>The DefaultID of the client preference with this key (0 when there is none).</summary>
        Public Shared Function GetClientPrefDefaultID(ByVal sKey As String, ByVal typConnection As clsConnectionVars) As Long
            Try
                Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet("SELECT DefaultID FROM ClientPreferences WHERE PrefKey = @p0 ORDER BY ID", sKey)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                    Case DBConnector.TrueFalseErrorType.False
                        If Not IsDBNull(dstData.Tables(0).Rows(0)(0)) Then Return CLng(dstData.Tables(0).Rows(0)(0))
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                End Select
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
            Return 0
        End Function
    End Class
End Namespace
