Namespace ManageParameters
    ''' <summary>
    ''' One row of the Param table: a setting of a parameter (Param = its name), found by ID or code.
    ''' </summary>
    Public Class cls_Param
        ''' <summary>
        ''' ID 0 marks a blank row: GetParamClass returns a fresh cls_Param when no row matches, so
        ''' callers test ID rather than Nothing.
        ''' </summary>
        Public Property ID As Long
        Public Property Param As String = ""
        Public Property Code As String = ""
        Public Property Description As String = ""
        ''' <summary>
        ''' GetParamDataset with bActiveOnly keeps only rows whose Active is exactly 1, so any other
        ''' value counts as inactive there.
        ''' </summary>
        Public Property Active As Integer
        Public Property TextField1 As String = ""
        Public Property TextField2 As String = ""
        Public Property TextField3 As String = ""
        Public Property TextField4 As String = ""
        Public Property TextField5 As String = ""
        ''' <summary>
        ''' PopulateParam fills each writable property whose name matches a column of the row and
        ''' whose value is not DBNull. The NumFieldN properties are also counted by name into
        ''' clsManageParameters.NumFieldCount (13 here), so adding or renaming one changes the range
        ''' Numfield accepts.
        ''' </summary>
        Public Property NumField1 As Double
        Public Property NumField2 As Double
        Public Property NumField3 As Double
        Public Property NumField4 As Double
        Public Property NumField5 As Double
        Public Property NumField6 As Double
        Public Property NumField7 As Double
        Public Property NumField8 As Double
        Public Property NumField9 As Double
        Public Property NumField10 As Double
        Public Property NumField11 As Double
        Public Property NumField12 As Double
        Public Property NumField13 As Double
        Public Property FlagField1 As Integer
        Public Property FlagField2 As Integer
        Public Property FlagField3 As Integer
        Public Property FlagField4 As Integer
        Public Property FlagField5 As Integer
        Public Property DateField1 As Date
        Public Property LastUpdated As Date
        Public Property UserID As Long
        Public Property IsModified As Integer
        Public Property RowBackColour As String = ""

        ''' <summary>NumField1 .. NumField13 by number.</summary>
        Public Function Numfield(ByVal iField As Integer) As Double
            ' Example: Numfield(3) reads NumField3 by name through CallByName. Numfield(0) or
            ' Numfield(14) throws before the lookup, since only NumField1 .. NumField13 match the
            ' counting pattern.
            If iField < 1 OrElse iField > clsManageParameters.NumFieldCount Then Throw New ArgumentOutOfRangeException(NameOf(iField), iField, "Param has NumField1 to NumField" & clsManageParameters.NumFieldCount)
            Return CDbl(CallByName(Me, "NumField" & iField, CallType.Get))
        End Function
    End Class
End Namespace
