Namespace ManageParameters
    ''' <summary>
    ''' A column of the Param table: the column a row is found by, or the one returned.
    ''' </summary>
    Public Enum ReturnTypes
        Code = 1
        Description = 2
        ID = 6
        TextField1 = 11
        TextField2 = 12
        TextField3 = 13
        TextField4 = 14
        TextField5 = 15
        NumField1 = 21
        NumField2 = 22
        NumField3 = 23
        NumField4 = 24
        NumField5 = 25
        NumField6 = 26
        NumField7 = 27
        NumField8 = 28
        NumField9 = 29
        NumField10 = 30
        NumField11 = 31
        NumField12 = 32
        NumField13 = 33
        FlagField1 = 41
        FlagField2 = 42
        FlagField3 = 43
        FlagField4 = 44
        FlagField5 = 45
        DateField1 = 51
    End Enum

    ''' <summary>How GetParamID / SearchParamID find a row of a parameter, and what they return.</summary>
    Public Enum SearchParam_Types
        ''' <summary>By Code; returns the ID.</summary>
        Code = 0
        ''' <summary>By NumField1 (the row's number/enum value); returns the ID.</summary>
        NumField1 = 1
        ''' <summary>By ID; returns the ID.</summary>
        ID = 2
        ''' <summary>By Code; returns the colour held in TextField1.</summary>
        Colour = 3
        ''' <summary>By Code; returns the Description (the name).</summary>
        Param_Name = 4
    End Enum

    ''' <summary>The order in which rows are taken when several match (the first one wins).</summary>
    Public Enum SearchParam_SortByTypes
        ''' <summary>By ID.</summary>
        SortByDefault = 0
        ''' <summary>By Code.</summary>
        Sort_Param_Value = 1
        ''' <summary>By Description.</summary>
        PRM_SORT_BY_DESC = 2
    End Enum
End Namespace
