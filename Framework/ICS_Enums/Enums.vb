Namespace ICS_Enums
    ''' <summary>How a screen is opened: for a new record, for an existing one, read-only, or as a listing.</summary>
    Public Enum enumFormOpeningMode
        ''' <summary>A new record.</summary>
        Entry = 0
        ''' <summary>An existing record, changeable.</summary>
        Edit = 1
        ''' <summary>An existing record, read-only.</summary>
        View = 2
        ''' <summary>A listing that opens the records (its grid menus open them for edit or view).</summary>
        Listing = 3
        ''' <summary>A listing to pick one record from (modal; Select returns the row).</summary>
        Listbox = 4
        ''' <summary>Edit by a system administrator (settings otherwise locked).</summary>
        SysAdminEdit = 5
        ''' <summary>Opened to set security (the permission columns are changeable).</summary>
        Security = 6
        ''' <summary>Navigation only: records can be browsed but not saved.</summary>
        NavigationReadOnly = 7
        ''' <summary>Built to lay the form out (designer); no data is loaded.</summary>
        FormDesigner = 8
        ''' <summary>Built to send the screen's content by e-mail; no interaction.</summary>
        EmailMode = 9
    End Enum

    ''' <summary>Page orientation of a printout.</summary>
    Public Enum enumPaperLayoutType
        Portrait = 0
        Landscape = 1
    End Enum

    ''' <summary>How a look-up box (ICS_DX_Textbox_Advanced) is validated before a save.</summary>
    Public Enum eValAdvText
        ''' <summary>The box must hold a record (ID above zero).</summary>
        cAVT_ID = 0
        ''' <summary>The box may be empty; text in it must resolve to a record (ID above zero).</summary>
        cAVT_AnyNonZero = 1
    End Enum

    ''' <summary>How a plain text box is validated before a save.</summary>
    Public Enum eValStdText
        ''' <summary>The text must not be empty.</summary>
        cSVT_ID = 0
        ''' <summary>The text must be a number.</summary>
        Amounts = 1
    End Enum

    ''' <summary>Modules of the ERP whose installation the pricing module checks.</summary>
    Public Enum enumICSModules
        SalesOrd = 2
        Manufacturing = 7
    End Enum

    ''' <summary>Fixed parameter codes the module looks up by number.</summary>
    Public Enum enumParameters_Types
        ''' <summary>The PRODUCT_COST_TYPE row for a cost entered on the product cost screen.</summary>
        PRODUCT_COST_TYPE = 4
    End Enum
End Namespace

Namespace ICS_Enums.ICS_Enums.Enums
    ''' <summary>The flag field of a parameter row (FlagField1 .. FlagField5) a look-up reads.</summary>
    Public Enum CodeFlagFields
        FLAG1 = 1
        FLAG4 = 4
    End Enum
End Namespace
