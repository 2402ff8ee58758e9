Namespace DBStructure
    ''' <summary>
    ''' The rows of parameter YES_NO: one row per YesNoType value (its NumField1). Settings that hold a
    ''' yes/no choice store the ID of one of these rows.
    ''' </summary>
    Public Class clsYesNoVar

        ''' <summary>The ID of the YES_NO row for "Yes".</summary>
        Public Shared Function Yes(ByVal typConnection As clsConnectionVars) As Long
            Return clsParamVar.GetID(typConnection, csParam, DBConnector.YesNoType.Yes)
        End Function

        ''' <summary>A column (default: the ID) of the YES_NO row for a YesNoType value: a number, or text for a text column.</summary>
        Public Shared Function GetValue(ByVal typConnection As clsConnectionVars, ByVal eYesNo As [Enum], Optional ByVal eReturn As [Enum] = Nothing) As Object
            Dim sColumn As String = clsParamVar.ParamColumn(eReturn)
            If sColumn = "ID" Then Return clsParamVar.GetID(typConnection, csParam, Convert.ToInt32(eYesNo))
            Dim sValue As String = clsParamVar.GetValue(typConnection, csParam, Nothing, clsParamVar.GetID(typConnection, csParam, Convert.ToInt32(eYesNo)), eReturn)
            If sColumn = "Code" OrElse sColumn = "Description" OrElse sColumn.StartsWith("TextField") Then Return sValue
            Return CLng(Val(sValue))
        End Function

        Private Const csParam As String = "YES_NO"
    End Class
End Namespace
