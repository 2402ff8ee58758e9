' Shows price levels in a grid bound to a DataView and lets the user edit, extend and save them.
' Load reads the maximum number of levels from the default values, binds the grid, and keeps one
' blank trailing row for a new level while the row count is below that maximum. Each change of
' current cell locks or unlocks the editable columns for that row and may append another blank
' row. Save checks that the filled levels are consecutive, converts the view to price level
' objects, saves them and reloads the grid. Initialise must be called to build the column style,
' and each method except the constructor passes exceptions to the connection's error handler.
Imports DBConnector
Imports ICSGrid
Imports DBStructure
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraEditors


Namespace Pricing
Public Class frmPriceLevel
    Inherits ICS_DX_Controls.ICS_DX_Form
#Region "[Declarations]"

    ''' <summary>
    ''' Reads settings under the "PRICE_LEVEL" key; used in Load to fetch MAX_PRICE_LEVEL.
    ''' </summary>
    Private _typDefaultValueVar As clsDefaultValueVar

    ''' <summary>
    ''' Caps the number of grid rows including the blank one, and rows at an index equal to or above
    ''' it are locked.
    ''' </summary>
    Private _iMaxPriceLevel As Integer

    ''' <summary>
    ''' Filled by SaveFormToClass and then handed to SavePriceLevels, so the two must run in that
    ''' order.
    ''' </summary>
    Private _typPriceLevel() As cls_PriceLevel
    Private _typConnection As clsConnectionVars

#End Region

    Public Sub New(ByVal typConnection As clsConnectionVars)
        MyBase.New()

        _typConnection = typConnection
        _typDefaultValueVar = New clsDefaultValueVar(typConnection, "PRICE_LEVEL")

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region "[Form Procedures]"

    ''' <summary>
    ''' Exits early when a style already exists, so calling Initialise more than once does not add a
    ''' second style.
    ''' </summary>
    Private Sub SetTableStyle()
        ' Define Table Style for the price levels
        Try

            ' define table style
            If grdPriceLevel.TableStyles.Count() > 0 Then
                Exit Sub
            End If

            Dim tblstyle As New DataGridTableStyle()
            ' The style only applies when the bound table's name matches "Table".
            tblstyle.MappingName = "Table"
            tblstyle.AllowSorting = True
            tblstyle.RowHeadersVisible = False

            ' define text boxes
            Dim txtIsDefault As New DataGridTextBoxColumn

            Dim txtCode As New DataGridTextBoxColumn
            Mod_Common.gcmlFunction.SetGridCol(txtCode, "Code", "Code", 150, HorizontalAlignment.Left, "", 1)

            Dim txtDescription As New DataGridTextBoxColumn
            Mod_Common.gcmlFunction.SetGridCol(txtDescription, "Description", "Description", 200, HorizontalAlignment.Left, "", 1)

            Dim txtDefaultDiscount As New DataGridTextBoxColumn
            Mod_Common.gcmlFunction.SetGridCol(txtDefaultDiscount, "DefaultDiscount", "Default Discount", 100, HorizontalAlignment.Right, "", 1)
            txtDefaultDiscount.Format = _typConnection.chlHandler.Language.Formats("Decimal")

            Dim txtMarkUpPercent As New DataGridTextBoxColumn
            Mod_Common.gcmlFunction.SetGridCol(txtMarkUpPercent, "MarkUpPercent", "Markup Percent", 100, HorizontalAlignment.Right, "", 1)
            txtMarkUpPercent.Format = _typConnection.chlHandler.Language.Formats("Decimal")

            Dim txtDiscountLevel As New DataGridTextBoxColumn
            Mod_Common.gcmlFunction.SetGridCol(txtDiscountLevel, "DiscountLevel", "Level", 100, HorizontalAlignment.Center, "", 1)

            Dim bcActive As New DataGridBoolCol
            Mod_Common.gcmlFunction.SetGridCol(bcActive, "Active", "Active", 0, HorizontalAlignment.Left, "", 1)
            ' New rows hold DBNull in this column, so NotSet is what such cells show.
            bcActive.NullValue = YesNoType.NotSet

            Dim bcEditable As New DataGridBoolCol
            Mod_Common.gcmlFunction.SetGridCol(bcEditable, "Editable", "", 0, HorizontalAlignment.Left, "", 1)
            bcEditable.NullValue = YesNoType.NotSet

            Mod_Common.gcmlFunction.SetGridCol(txtIsDefault, "IsDefault", "", 0, HorizontalAlignment.Left, "", 1)

            Dim txtID As New DataGridTextBoxColumn
            Mod_Common.gcmlFunction.SetGridCol(txtID, "ID", "", 0, HorizontalAlignment.Left, "", 1)

            ' add styles
            With tblstyle.GridColumnStyles
                .Add(txtCode)
                .Add(txtDescription)
                .Add(txtDiscountLevel)
                .Add(txtDefaultDiscount)
                .Add(txtMarkUpPercent)
                .Add(bcActive)
                .Add(bcEditable)
                .Add(txtIsDefault)
                .Add(txtID)

            End With

            grdPriceLevel.TableStyles.Add(tblstyle)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ' enable on load event

    Private Sub frmPriceLevel_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Val gives 0 for text that does not start with a number, so a missing setting makes
            ' the limit zero; then no blank row is added and every row locks. The limit must be
            ' read before LoadPriceLevelToGrid, which compares against it.
            _iMaxPriceLevel = CInt(Val(_typDefaultValueVar.GetValue("MAX_PRICE_LEVEL", clsDefaultValueVar.EnumReturnValue.Value)))
            LoadPriceLevelToGrid()
            ' Starts with every editable column locked, markup included, until the user moves to a
            ' cell.
            SetGridColumnsReadOnly(True, False)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    Private Sub grdPriceLevel_Resize(sender As Object, e As EventArgs) Handles grdPriceLevel.Resize
        Try
            ' 200 matches the width given to Description in SetTableStyle.
            Mod_Common.gcmlFunction.ResizeGrid(grdPriceLevel, grdPriceLevel.ColIndex("Description"), 200)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    Private Sub LoadPriceLevelToGrid()
        Try

            ' Replaces the whole source, so after a save any unsaved edits are dropped and a fresh
            ' blank line is added.
            grdPriceLevel.DataSource = clsPriceLevel.GetPriceLevel(_typConnection)

            AddNewPriceLevelLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

#End Region

#Region "[Other]"

    Public Sub Initialise()
        Try

            SetTableStyle()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ' Button Exit click event

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try

            Me.Close()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ' price level grid current cell changed event

    Private Sub grdPriceLevel_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdPriceLevel.CurrentCellChanged
        Try

            Dim grd As XtraDBGrid = grdPriceLevel
            Dim iCurrentRow As Integer = grd.CurrentRowIndex

            ' No current row gives a negative index.
            If iCurrentRow < 0 Then Exit Sub

            ' With a limit of 5, row index 5, the sixth row, locks; a row whose IsDefault is "1"
            ' also locks. A new row's IsDefault is DBNull, whose text is empty and whose Val is 0,
            ' so the blank row stays editable.
            Dim bReadOnly As Boolean = (Val(grd.Item(iCurrentRow, grd.ColIndex("IsDefault")).ToString) > 0 Or iCurrentRow >= _iMaxPriceLevel)
            ' Passing True keeps MarkUpPercent editable even on locked rows.
            SetGridColumnsReadOnly(bReadOnly, True)

            ' Once a code is typed into the blank row, the next cell change appends another blank
            ' row.
            AddNewPriceLevelLine()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ' set grid columns read only

    Private Sub SetGridColumnsReadOnly(ByVal bReadOnly As Boolean, ByVal bAsFirstRow As Boolean)
        Try

            ' Only these five columns change; Active, Editable, IsDefault and ID keep their state.
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "Code", bReadOnly, _typConnection)
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "Description", bReadOnly, _typConnection)
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "DefaultDiscount", bReadOnly, _typConnection)
            clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "DiscountLevel", bReadOnly, _typConnection)

            If bAsFirstRow Then
                ' markup is always editable when create more level
                clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "MarkUpPercent", False, _typConnection)
            Else
                clsCommonFunctions.ChangeReadOnlyColumn(gdvPriceLevel, "MarkUpPercent", bReadOnly, _typConnection)
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ' button save clicked event

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            SavePriceLevel()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ' validate form before saving

    Private Function ValidateForm() As Boolean

        ' Stays False if an exception occurs, so a conversion error blocks the save.
        ValidateForm = False

        Try

            'arrange Level in asending order and compare for consecutiveness
            Dim rsPrice = CType(grdPriceLevel.DataSource, DataView).Cast(Of DataRowView).Where(
                Function(row)
                    Return Not String.IsNullOrEmpty(row("Code").ToString())
                End Function).OrderBy(
                Function(row)
                    Return Convert.ToInt32(row("DiscountLevel"))
                End Function).ToList()

            'check for consecutiveness
            If rsPrice.Count > 0 Then
                Dim iFirstValue As Integer = Convert.ToInt32(rsPrice(0)("DiscountLevel"))
                For iRow As Integer = 0 To rsPrice.Count - 1
                    Dim iCurrentValue As Integer = Convert.ToInt32(rsPrice(iRow)("DiscountLevel"))
                    ' Each level must equal the lowest plus its position. Levels 2, 3, 5 fail at
                    ' position 2, which expects 4; levels 2, 2 fail at position 1, which expects
                    ' 3. The first level need not be 1.
                    If (iCurrentValue <> iFirstValue + iRow) Then
                        _typConnection.chlHandler.MLMsg_Handler("frmPriceLevel_1", MsgBoxStyle.Exclamation)
                        Return False
                    End If
                Next
            End If

            ValidateForm = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    Private Function SaveFormToClass() As Boolean

        SaveFormToClass = False

        Try

            If Not ValidateForm() Then
                Exit Function
            End If

            ' Passes the whole view, blank trailing row included.
            _typPriceLevel = clsPriceLevel.GetPriceLevels(CType(grdPriceLevel.DataSource, DataView), _typConnection)

            ' An empty result counts as failure, so SavePriceLevel then saves nothing.
            SaveFormToClass = (_typPriceLevel.Length > 0)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    Private Sub SavePriceLevel()
        Try

            ' validate data and save to class
            If Not SaveFormToClass() Then
                Exit Sub
            End If

            ' The grid is reloaded and the message shown only after a successful save; on failure
            ' the edited rows stay in the grid.
            If clsPriceLevel.SavePriceLevels(_typPriceLevel, _typConnection) Then
                LoadPriceLevelToGrid()
                _typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ' add new price level line

    Private Sub AddNewPriceLevelLine()
        Try

            ' check add new line

            If grdPriceLevel.DataSource Is Nothing Then Exit Sub
            Dim dv As DataView = CType(grdPriceLevel.DataSource, DataView)
            ' The count includes any blank row, so with a limit of 3 and 3 rows nothing is added.
            If dv.Count >= _iMaxPriceLevel Then Exit Sub

            Dim bAddNewLine As Boolean

            If dv.Count = 0 Then
                bAddNewLine = True
            Else
                ' A blank row's code is DBNull, whose text is empty, so a new row is added only
                ' after the last one gets a code; this stops blank rows from piling up.
                If dv(dv.Count - 1)("Code").ToString <> "" Then
                    bAddNewLine = True
                End If

            End If

            ' add new line
            If bAddNewLine Then
                ' The row goes into the underlying table, so it reaches the grid through the view.
                dv.Table.Rows.Add(dv.Table.NewRow())
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

#End Region

End Class
End Namespace
