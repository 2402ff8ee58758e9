Option Explicit On

Imports DBStructure
Imports DevExpress.XtraGrid.Views.Base
Namespace Pricing
Public Class frmRounding
    Inherits ICS_DX_Controls.ICS_DX_Form
    ''' <summary>
    ''' Stays at 10 (ROUND_DIGITS 1) until Load works out the real limit.
    ''' </summary>
    Private _iMaxDigit As Integer = 10
    Private txtBrowseTextBox As New ICS_DX_Controls.ICS_DX_Textbox_Advanced
    Private _typRounding() As cls_Rounding
    Private _insRoundingClass As clsRounding
    Private _typClientPreferences As clsDefaultValueVar
    Private _typConnection As DBStructure.clsConnectionVars
    Private _bIsLoading As Boolean

    ''' <summary>
    ''' The Resize handler uses _typConnection, so it is stored before InitializeComponent.
    ''' </summary>
    Public Sub New(ByVal typConnection As DBStructure.clsConnectionVars)
        _typConnection = typConnection
        _insRoundingClass = New clsRounding(typConnection)
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Set the table style for the grid
    ''' </summary>
    ''' <remarks></remarks>

    Private Sub SetTableStyle()
        ' Resize fires many times, so this must stay idempotent.
        Try

            'make sure we haven't already set the table style
            If grdRounding.TableStyles.Count > 0 Then Exit Sub

            Dim gridTableStyle As New DataGridTableStyle
            ' This must match the table name in the bound view, or the styled columns are not
            ' applied.
            gridTableStyle.MappingName = "Table"

            gridTableStyle.AllowSorting = True
            gridTableStyle.RowHeadersVisible = False

            Dim tscDigit As New DataGridTextBoxColumn
            Dim tscDirectionCode As New ICSGrid.DataGridTextColumn
            Dim tscNearestVal As New DataGridTextBoxColumn
            Dim tscDirectionID As New DataGridTextBoxColumn
            Dim tscID As New DataGridTextBoxColumn

            'these set the text and the width of the columns

            gcmlFunction.SetGridCol(tscDigit, "Digit", "Digit", 60, HorizontalAlignment.Center)
            gcmlFunction.SetGridCol(tscDirectionCode, "DirectionCode", "Direction", 200, HorizontalAlignment.Left)
            gcmlFunction.SetGridCol(tscNearestVal, "NearestValue", "Nearest Value", 80, HorizontalAlignment.Center)
            gcmlFunction.SetGridCol(tscDirectionID, "DirectionID")  'dont show this column, only the Code will be shown
            gcmlFunction.SetGridCol(tscID, "ID")

            'direction column background color
            tscDirectionCode.TextBox.BackColor = Color.GhostWhite

            tscDigit.ReadOnly = True
            tscID.ReadOnly = True
            tscDirectionID.ReadOnly = True


            gridTableStyle.GridColumnStyles.Add(tscDigit)
            gridTableStyle.GridColumnStyles.Add(tscDirectionCode)
            gridTableStyle.GridColumnStyles.Add(tscNearestVal)
            gridTableStyle.GridColumnStyles.Add(tscDirectionID)
            gridTableStyle.GridColumnStyles.Add(tscID)

            'show table style
            grdRounding.TableStyles.Add(gridTableStyle)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Sub frmRounding_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            txtBrowseTextBox.CentralHandler = _typConnection.chlHandler

            grdRounding.DataSource = _insRoundingClass.GetRoundingDataView

            'get the client preference ROUND_DIGITS value, at least 1
            Dim iUserDigit As Integer = Val(_typClientPreferences.GetValue("ROUND_DIGITS", clsDefaultValueVar.EnumReturnValue.Value))


            ' Val returns 0 for a missing or non-numeric setting, so this clamp keeps at least one
            ' editable row.
            If iUserDigit < 1 Then iUserDigit = 1

            'calculate the total number to be drawn on for the current default
            _iMaxDigit = 10 ^ iUserDigit


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub frmRounding_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Try
            ' Load reads _typClientPreferences, and it is only created here, so a Resize must come
            ' before Load.
            If _typClientPreferences Is Nothing Then _typClientPreferences = New clsDefaultValueVar(_typConnection, "ROUNDING")
            SetTableStyle()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub grdRounding_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdRounding.Resize
        Try
            gcmlFunction.ResizeGrid(grdRounding, grdRounding.ColIndex("DirectionCode"), 100)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub SetGridColumnsReadOnly(ByVal bReadOnly As Boolean)
        Try
            ' Make "Direction" and "Nearest Value" columns editable only on the rows below the maximum digit
            clsCommonFunctions.ChangeReadOnlyColumn(gdvRounding, "DirectionCode", bReadOnly, _typConnection)
            clsCommonFunctions.ChangeReadOnlyColumn(gdvRounding, "NearestValue", bReadOnly, _typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    Private Sub grdRounding_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles grdRounding.CurrentCellChanged
        Try
            Dim iRowID As Integer = grdRounding.CurrentRowIndex
            ' CurrentRowIndex is -1 when there is no current row.
            If iRowID < 0 Then Exit Sub

            ' Rows at or past _iMaxDigit are locked. With _iMaxDigit 10, row 9 is editable and row
            ' 10 is not.
            SetGridColumnsReadOnly(iRowID >= _iMaxDigit)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub gdvRounding_CellValueChanged(ByVal sender As Object, ByVal e As CellValueChangedEventArgs) Handles gdvRounding.CellValueChanged
        Try
            ' Writing DirectionID and DirectionCode back into the grid raises this event again.
            ' The flag stops that write from starting a second lookup.
            If _bIsLoading Or grdRounding.DataSource Is Nothing Then Exit Sub

            _bIsLoading = True
            If gdvRounding.ActiveEditor IsNot Nothing Then
                gdvRounding.CloseEditor()
            End If

            Select Case e.Column.FieldName
                Case "DirectionCode" 'Rounding Direction Value
                    colDirection_ValueChanged(sender, New EventArgs)
            End Select

            _bIsLoading = False
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' The flag is cleared on failure too, or every later edit would be ignored.
            _bIsLoading = False
        End Try
    End Sub

    Private Sub grdRounding_ProcessGridKey(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles grdRounding.ProcessGridKey
        Try
            ' Browse keys are ignored while a write-back is running or when the view cannot be
            ' edited.
            If _bIsLoading Or Not gdvRounding.OptionsBehavior.Editable Or gdvRounding.OptionsBehavior.ReadOnly Then Exit Sub

            If gcmlFunction.IsBrowseKeyPressed(e) Then
                If gdvRounding.ActiveEditor IsNot Nothing Then
                    gdvRounding.CloseEditor()
                End If
                ' The flag is set here because colDirection_KeyDown writes into the grid, and the
                ' lookup in CellValueChanged must not run again on that write.
                _bIsLoading = True
                ' Marks the key as handled, so the grid does not act on the browse key as well.
                e.Handled = True

                Select Case gdvRounding.FocusedColumn.FieldName
                    Case "DirectionCode" 'Rounding Direction Value
                        colDirection_KeyDown(sender, e)
                End Select

                _bIsLoading = False
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            _bIsLoading = False
        End Try
    End Sub

    Private Sub gdvRounding_ShownEditor(sender As Object, e As EventArgs) Handles gdvRounding.ShownEditor
        Try
            If gdvRounding.OptionsBehavior.ReadOnly Then Exit Sub

            Select Case gdvRounding.FocusedColumn.FieldName
                Case "DirectionCode"
                    ' The Direction column takes the browse-field colour, and other columns get
                    ' the normal window colour.
                    gdvRounding.ActiveEditor.BackColor = clsSystemColour.GetBrowseFieldColour(_typConnection)
                Case Else
                    gdvRounding.ActiveEditor.BackColor = SystemColors.Window
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub colDirection_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            If Not clsCommonFunctions.IsBrowseKeyPressed(e, _typConnection) Then Exit Sub

            'only allow browse on the rows below the maximum digit
            If grdRounding.ReadOnly Or grdRounding.CurrentCell.RowNumber >= _iMaxDigit Then Exit Sub
            'need to get the ID for this Direction record that has been selected

            With txtBrowseTextBox
                ' The browse textbox is shared by both lookups, so state from an earlier call is
                ' cleared first.
                .MenuName = "" 'Reset menu name
                .ParamName = "ROUNDING_DIRECTION"
                .Text = grdRounding.Item(grdRounding.CurrentCell)
                .LookupCode(True)
                ' ID is only trusted when positive; otherwise the row is left as it was.
                Dim iDirectionID As Long = .ID

                'set the direction ID and code on the current row
                If iDirectionID > 0 Then
                    With grdRounding
                        .Item(.CurrentRowIndex, .ColIndex("DirectionID")) = iDirectionID
                        .Item(.CurrentRowIndex, .ColIndex("DirectionCode")) = txtBrowseTextBox.Code
                    End With
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>Runs when the Direction column has changed for a row</summary>
    ''' <remarks></remarks>
    Private Sub colDirection_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If grdRounding.ReadOnly Then Exit Sub

            'null out the direction ID
            With grdRounding
                ' The ID is cleared first. A typed code that does not resolve then leaves 0, and
                ' ValidateForm rejects that.
                .Item(.CurrentRowIndex, .ColIndex("DirectionID")) = 0
            End With

            With txtBrowseTextBox
                .MenuName = "" 'Reset menu name
                .ParamName = "ROUNDING_DIRECTION"
                .Text = grdRounding.Item(grdRounding.CurrentCell)
                .LookupCode(False)
                Dim iDirectionID As Long = .ID

                'set the direction ID and code on the current row
                If iDirectionID > 0 Then
                    With grdRounding
                        .Item(.CurrentRowIndex, .ColIndex("DirectionID")) = iDirectionID
                        ' The matched code is written back, so the cell shows the code the lookup
                        ' returned, not the raw text that was typed.
                        .Item(.CurrentRowIndex, .ColIndex("DirectionCode")) = txtBrowseTextBox.Code
                    End With
                End If
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            SaveRounding()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Validate the form
    ''' </summary>
    ''' <returns>Returns true if the form is valid for saving otherwise false.</returns>
    ''' <remarks></remarks>
    Private Function ValidateForm() As Boolean
        ValidateForm = False
        Try
            'enforce direction inputs on the rows below the maximum digit
            With CType(grdRounding.DataSource, DataView)
                ' This assumes the view holds at least _iMaxDigit rows. Rows past that are never
                ' checked or saved.
                For iRow As Integer = 0 To _iMaxDigit - 1
                    If .Item(iRow).Item("DirectionID") < 1 Then
                        _typConnection.chlHandler.MLMsg_Handler("frmRounding_1", MsgBoxStyle.Exclamation) 'Please enter a Direction
                        ' It stops at the first row without a direction and moves focus to its
                        ' Direction cell.
                        grdRounding.CurrentCell = New DataGridCell(iRow, grdRounding.ColIndex("DirectionCode"))
                        Exit Function
                    End If
                Next
            End With
            'validation done if this point is reached
            ValidateForm = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Saves the data from the screen to the class array variable
    ''' </summary>
    ''' <returns>Boolean value. True if has been saved or it is valid otherwise it returns false.</returns>
    ''' <remarks></remarks>
    Private Function SaveFormToClass() As Boolean
        SaveFormToClass = False
        Try
            'do some validation on input
            If Not ValidateForm() Then Exit Function

            'redimension the class array
            ReDim _typRounding(_iMaxDigit - 1)

            For iRow As Integer = 0 To _iMaxDigit - 1
                _typRounding(iRow) = New cls_Rounding
                'save the values from the screen to the class
                With CType(grdRounding.DataSource, DataView)
                    ' Val of an empty string is 0, so a null cell is stored as 0, not raised as an
                    ' error.
                    _typRounding(iRow).ID = Val(.Item(iRow).Item("ID").ToString)
                    _typRounding(iRow).Digit = Val(.Item(iRow).Item("Digit").ToString)
                    _typRounding(iRow).DirectionID = Val(.Item(iRow).Item("DirectionID").ToString)
                    _typRounding(iRow).NearestValue = Val(.Item(iRow).Item("NearestValue").ToString)
                End With
            Next
            'all saved successfully
            SaveFormToClass = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Saves the rounding data to the database
    ''' </summary>
    ''' <remarks>Calls SaveFormToClass() which validates the data</remarks>
    Private Sub SaveRounding()
        Try
            ' OrElse means the database save runs only if validation and the copy succeeded. The
            ' saved message appears only if both steps pass.
            If Not SaveFormToClass() OrElse Not _insRoundingClass.SaveRounding(_typRounding) Then Exit Sub
            _typConnection.chlHandler.MLMsg_Handler("stdSaved", MsgBoxStyle.Information) 'Changes have been saved
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
End Namespace
