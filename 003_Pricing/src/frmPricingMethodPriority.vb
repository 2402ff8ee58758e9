' Shows pricing method priority records in a grid and decides per mode which columns can be
' edited. It checks that priorities form an unbroken sequence and then saves the rows. A caller
' builds the form with a connection, sets Mode, then calls Initialise, which builds the column
' layout, binds the data and records the row count. The Load and CurrentCellChanged handlers then
' set the read-only state of Code, Description and Priority from the mode and the current row.
' Save runs ValidateForm, converts the grid's DataView into an array, saves it, and reloads the
' grid if the save succeeds.
Namespace Pricing
Public Class frmPricingMethodPriority
    Inherits ICS_DX_Controls.ICS_DX_Form

#Region "Declarations"
    Private _typConnection As DBStructure.clsConnectionVars
    ''' <summary>
    ''' Row count taken in Initialise. Outside SysAdminEdit, rows at or beyond this index keep
    ''' Priority read-only.
    ''' </summary>
    Private _iMaxPricingMethodPriority As Integer
    ''' <summary>
    ''' Filled from the grid's DataView at save time and passed to SavePricingMethodPrioritys.
    ''' </summary>
    Private _typPricingMethodPriority() As cls_PricingMethodPriority
    ''' <summary>
    ''' Drives column visibility, read-only rules, the EnumID duplicate check and whether Save is
    ''' enabled.
    ''' </summary>
    Private _eMode As ICS_Enums.enumFormOpeningMode
#End Region

#Region "Constructor"
    ''' <summary>
    ''' The connection is stored before InitializeComponent, and every handler's error path in the
    ''' form uses it.
    ''' </summary>
    Public Sub New(ByVal typConnection As DBStructure.clsConnectionVars)
        'This call is required by the Windows Form Designer.
        _typConnection = typConnection
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub
#End Region

#Region "Properties"
    Public Property Mode() As ICS_Enums.enumFormOpeningMode
        Get
            Mode = _eMode
        End Get
        Set(ByVal Value As ICS_Enums.enumFormOpeningMode)
            ' Only NavigationReadOnly touches the button; setting any other mode leaves Save as it
            ' is.
            _eMode = Value
            If _eMode = ICS_Enums.enumFormOpeningMode.NavigationReadOnly Then
                btnSave.Enabled = False
            End If
        End Set
    End Property
#End Region

#Region "Initialisation"
    ''' <summary>
    ''' Builds the column layout at most once. It reads _eMode, so Mode has to be set before the
    ''' first Initialise call or the EnumID column gets the non-SysAdminEdit settings for good.
    ''' </summary>
    Private Sub SetTableStyle()
        Try

            ' If the grid has already been initialised, no need to do it again
            If grdPricingMethodPriority.TableStyles.Count() > 0 Then
                Exit Sub
            End If

            Dim _dgTablePricingMethodPriority As New DataGridTableStyle
            ' Define Table Style
            _dgTablePricingMethodPriority.MappingName = "Table"
            _dgTablePricingMethodPriority.AllowSorting = True
            _dgTablePricingMethodPriority.RowHeadersVisible = False

            Dim paCode As New DataGridTextBoxColumn
            Dim paDescription As New DataGridTextBoxColumn
            Dim paPriority As New DataGridTextBoxColumn
            Dim paEnumID As New DataGridTextBoxColumn
            Dim paID As New DataGridTextBoxColumn

            With paCode
                Call gcmlFunction.SetGridCol(paCode, "Code", "Code", 150, HorizontalAlignment.Left, "", 1)
            End With

            With paDescription
                Call gcmlFunction.SetGridCol(paDescription, "Description", "Description", 200, HorizontalAlignment.Left, "", 1)
            End With

            With paPriority
                Call gcmlFunction.SetGridCol(paPriority, "Priority", "Priority", 100, HorizontalAlignment.Center, "", 1)
            End With

            ' Only show enumID if form is opened in SYSADMINEDIT MODE
            With paEnumID
                ' Outside SysAdminEdit the EnumID column is given width 0 and no caption, but it
                ' stays in the style.
                If _eMode = ICS_Enums.enumFormOpeningMode.SysAdminEdit Then
                    Call gcmlFunction.SetGridCol(paEnumID, "EnumID", "Enum", 100, HorizontalAlignment.Center, "", 1)
                Else
                    Call gcmlFunction.SetGridCol(paEnumID, "EnumID", "", 0, HorizontalAlignment.Center, "", 1)
                End If
            End With

            With paID
                ' ID is likewise given width 0 and no caption.
                Call gcmlFunction.SetGridCol(paID, "ID", "", 0, HorizontalAlignment.Left, "", 1)
            End With

            ' Columns are shown in the order they are added to GridColumnStyles.
            With _dgTablePricingMethodPriority.GridColumnStyles
                Call .Add(paCode)
                Call .Add(paDescription)
                Call .Add(paPriority)
                Call .Add(paEnumID)
                Call .Add(paID)
            End With

            grdPricingMethodPriority.TableStyles.Add(_dgTablePricingMethodPriority)

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub frmPricingMethodPriority_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Until a cell becomes current, Code and Description are read-only only in Security
            ' mode, and Priority is read-only in every mode.
            Call SetGridColumnsReadOnly(_eMode = ICS_Enums.enumFormOpeningMode.Security, True)

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub grdPricingMethodPriority_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdPricingMethodPriority.Resize
        Try
            ' When the grid is resized force the description to resize to show a nice amount of text
            Call gcmlFunction.ResizeGrid(grdPricingMethodPriority, grdPricingMethodPriority.ColIndex("Description"), 200)

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadPricingMethodPriorityToGrid()
        Try
            ' Replaces the grid's data with a fresh query result, which drops unsaved edits.
            ' Initialise and ValidateForm treat this source as a DataView.
            grdPricingMethodPriority.DataSource = clsPricingMethodPriority.GetPricingMethodPriority(_typConnection)

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub Initialise()
        Try
            ' The style is set up before the data is bound, and the count is read only after
            ' binding.
            Call SetTableStyle()
            Call LoadPricingMethodPriorityToGrid()

            ' Store the current number of records; rows beyond this number cannot be edited
            ' outside SysAdminEdit mode
            _iMaxPricingMethodPriority = CType(grdPricingMethodPriority.DataSource, DataView).Count

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Routines"
    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub grdPricingMethodPriority_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdPricingMethodPriority.CurrentCellChanged
        Try
            Dim iRow As Integer
            ' to handle currentcellchanged event firing when the current row is refreshed
            iRow = grdPricingMethodPriority.CurrentRowIndex
            ' CurrentRowIndex is negative when the grid has no current row, so nothing is changed.
            If iRow < 0 Then Exit Sub

            Dim bReadOnly As Boolean
            Dim bReadOnlyPricingMethodPriority As Boolean

            ' Set the read only of the columns
            bReadOnly = Not (_eMode = ICS_Enums.enumFormOpeningMode.SysAdminEdit)

            ' In SysAdminEdit, Priority is editable on every row. Otherwise it is editable only in
            ' Security mode and only on a row that existed at Initialise. For example, with 4 rows
            ' loaded in Security mode, row 2 is editable but a new row 4 is not; in any other mode
            ' row 2 is read-only as well.
            If _eMode = ICS_Enums.enumFormOpeningMode.SysAdminEdit Then
                bReadOnlyPricingMethodPriority = False
            Else
                ' Records at or beyond the maximum cannot be edited
                bReadOnlyPricingMethodPriority = iRow >= _iMaxPricingMethodPriority

                If Not bReadOnlyPricingMethodPriority Then
                    bReadOnlyPricingMethodPriority = Not (_eMode = ICS_Enums.enumFormOpeningMode.Security)
                End If
            End If
            Call SetGridColumnsReadOnly(bReadOnly, bReadOnlyPricingMethodPriority)

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the flags to gdvPricingMethodPriority. Code and Description share one flag, and
    ''' Priority has its own.
    ''' </summary>
    Private Sub SetGridColumnsReadOnly(ByVal bReadOnly As Boolean, ByVal bReadOnlyPriority As Boolean)
        Try
            Call DBStructure.clsCommonFunctions.ChangeReadOnlyColumn(gdvPricingMethodPriority, "Code", bReadOnly, _typConnection)
            Call DBStructure.clsCommonFunctions.ChangeReadOnlyColumn(gdvPricingMethodPriority, "Description", bReadOnly, _typConnection)
            Call DBStructure.clsCommonFunctions.ChangeReadOnlyColumn(gdvPricingMethodPriority, "Priority", bReadOnlyPriority, _typConnection)

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            Call SavePricingMethodPriority()
        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region
#Region "validation of priority sequence"

    ''' <summary>
    ''' Returns True only when both checks pass. A failed check or an exception leaves the initial
    ''' False.
    ''' </summary>
    Private Function ValidateForm() As Boolean
        ValidateForm = False
        Try
            Dim iPricingMethodPriorityID As Integer
            Dim htPricingMethodPriorityID As New Hashtable
            Dim _dv As DataView

            ' Check for correct sequence of Priority values
            Dim iBack As Integer
            Dim i As Integer

            _dv = grdPricingMethodPriority.DataSource
            ' Sorting the bound view also reorders the grid. The sort is cleared before leaving on
            ' both the failure and the success path.
            _dv.Sort = "Priority"
            ' After sorting, each Priority must be exactly one more than the one before it, so
            ' gaps and repeats fail while the starting value is not checked. For example, 1,2,4
            ' fails at 4 because 2+1=3, and 3,4,5 passes. With zero or one row the loop does not
            ' run.
            For i = 1 To _dv.Count - 1
                ' Val turns an empty Priority into 0.
                iBack = Val(_dv(i - 1).Item("Priority").ToString)
                If CInt(Val(_dv(i).Item("Priority").ToString)) <> iBack + 1 Then
                    ' Error in Priority sequence
                    _dv.Sort = ""
                    _typConnection.chlHandler.MLMsg_Handler("frmPricingMethodPriority_1", MsgBoxStyle.Exclamation)

                    Exit Function
                End If
            Next i

            _dv.Sort = ""

            ' If in SysAdminEdit mode check that all of the enumerations are selected exactly once
            If _eMode = ICS_Enums.enumFormOpeningMode.SysAdminEdit Then
                ' Each EnumID is recorded in the hashtable, and a second sighting of the same
                ' value fails validation. Empty EnumIDs read as 0 through Val, so two blank rows
                ' count as a duplicate.
                For i = 0 To _dv.Count - 1
                    iPricingMethodPriorityID = Val(_dv(i).Item("EnumID").ToString)

                    If IsNothing(htPricingMethodPriorityID.Item(iPricingMethodPriorityID)) Then
                        htPricingMethodPriorityID.Item(iPricingMethodPriorityID) = iPricingMethodPriorityID
                    Else
                        ' Duplicate enumeration
                        _typConnection.chlHandler.MLMsg_Handler("frmPricingMethodPriority_2", MsgBoxStyle.Exclamation)

                        Exit Function
                    End If
                Next i
            End If

            _dv = Nothing
            ValidateForm = True

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
#Region "save form"
    Private Function SaveFormToClass() As Boolean
        SaveFormToClass = False
        Try
            ' No array is built unless validation passes.
            If ValidateForm() = False Then Exit Function

            ' The sort was cleared in ValidateForm, so the array follows the view's unsorted row
            ' order.
            _typPricingMethodPriority = clsPricingMethodPriority.GetPricingMethodPrioritys(CType(grdPricingMethodPriority.DataSource, DataView), _typConnection)

            ' An empty grid yields an empty array and a False result, so nothing is saved.
            SaveFormToClass = _typPricingMethodPriority.Length > 0

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Private Sub SavePricingMethodPriority()
        Try
            If SaveFormToClass() = False Then
                Exit Sub
            End If

            ' The grid is reloaded and the saved message shown only when the save reports True.
            ' _iMaxPricingMethodPriority keeps the count taken in Initialise, because this reload
            ' does not update it.
            If clsPricingMethodPriority.SavePricingMethodPrioritys(_typPricingMethodPriority, _typConnection) = True Then
                ' Load with the data
                Call LoadPricingMethodPriorityToGrid()

                _typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information)
            End If

        Catch ex As Exception
            Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region
End Class
End Namespace
