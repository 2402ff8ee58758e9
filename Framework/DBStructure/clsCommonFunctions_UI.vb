Namespace DBStructure
    ' The screen helpers of clsCommonFunctions. The controls come from several control libraries
    ' (text boxes, look-up boxes, date edits, grids and their views), so they are taken As Object and
    ' reached by their members' names (Option Strict Off).
    Partial Public Class clsCommonFunctions

#Region "Read-only state"
        ''' <summary>Makes an editor read-only or editable: its ReadOnly, or else its Properties.ReadOnly.</summary>
        Private Shared Sub SetEditorReadOnly(ByVal ctlEditor As Object, ByVal bReadOnly As Boolean)
            Dim prpReadOnly As Reflection.PropertyInfo = ctlEditor.GetType.GetProperty("ReadOnly", GetType(Boolean))
            If prpReadOnly IsNot Nothing AndAlso prpReadOnly.CanWrite Then
                prpReadOnly.SetValue(ctlEditor, bReadOnly, Nothing)
            ElseIf ctlEditor.GetType.GetProperty("Properties") IsNot Nothing Then
                ctlEditor.Properties.ReadOnly = bReadOnly
            End If
        End Sub

        ''' <summary>A look-up box: read-only shows the control colour, editable the browse field colour.</summary>
        Public Shared Sub ChangeReadonlyAdvTextbox(ByVal txtBox As Object, ByVal bReadOnly As Boolean, ByVal typConnection As clsConnectionVars)
            Try
                SetEditorReadOnly(txtBox, bReadOnly)
                txtBox.BackColor = If(bReadOnly, SystemColors.Control, clsSystemColour.GetBrowseFieldColour(typConnection))
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub

        Public Shared Sub ChangeReadonlyTextbox(ByVal txtBox As Object, ByVal bReadOnly As Boolean, ByVal typConnection As clsConnectionVars)
            Try
                SetEditorReadOnly(txtBox, bReadOnly)
                txtBox.BackColor = If(bReadOnly, SystemColors.Control, SystemColors.Window)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub

        Public Shared Sub ChangeReadonlyDateEdit(ByVal dteEdit As Object, ByVal bReadOnly As Boolean, ByVal typConnection As clsConnectionVars)
            ChangeReadonlyTextbox(dteEdit, bReadOnly, typConnection)
        End Sub

        ''' <summary>A date edit and the text box shown with it.</summary>
        Public Shared Sub ChangeReadonlyDatePicker(ByVal dteEdit As Object, ByVal txtBox As Object, ByVal bReadOnly As Boolean, ByVal typConnection As clsConnectionVars)
            ChangeReadonlyTextbox(dteEdit, bReadOnly, typConnection)
            If txtBox IsNot Nothing Then ChangeReadonlyTextbox(txtBox, bReadOnly, typConnection)
        End Sub

        ''' <summary>A grid: its view stops (or starts) taking edits.</summary>
        Public Shared Sub ChangeReadonlyGrid(ByVal grdGrid As Object, ByVal bReadOnly As Boolean, ByVal typConnection As clsConnectionVars)
            Try
                grdGrid.MainView.OptionsBehavior.Editable = Not bReadOnly
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub

        ''' <summary>Every editor, look-up box, check box and grid on a form, and its Save/Add/Update/Delete buttons (other buttons, labels and containers keep their state).</summary>
        Public Shared Sub ChangeReadonlyForm(ByVal frmForm As Control, ByVal bReadOnly As Boolean, ByVal typConnection As clsConnectionVars)
            For Each ctlChild As Control In frmForm.Controls
                If ctlChild.GetType.GetProperty("MainView") IsNot Nothing Then
                    ChangeReadonlyGrid(ctlChild, bReadOnly, typConnection)
                ElseIf TypeOf ctlChild Is ICS_DX_Controls.ICS_DX_Textbox_Advanced Then
                    ChangeReadonlyAdvTextbox(ctlChild, bReadOnly, typConnection)
                ElseIf TypeOf ctlChild Is TextBoxBase Then
                    ChangeReadonlyTextbox(ctlChild, bReadOnly, typConnection)
                ElseIf ctlChild.GetType.GetProperty("Properties") IsNot Nothing Then
                    SetEditorReadOnly(ctlChild, bReadOnly)
                ElseIf TypeOf ctlChild Is CheckBox OrElse TypeOf ctlChild Is RadioButton Then
                    ctlChild.Enabled = Not bReadOnly
                ElseIf TypeOf ctlChild Is ButtonBase AndAlso {"btnSave", "btnAdd", "btnUpdate", "btnDelete"}.Contains(ctlChild.Name) Then
                    ctlChild.Enabled = Not bReadOnly
                ElseIf Not (TypeOf ctlChild Is ButtonBase OrElse TypeOf ctlChild Is Label) Then
                    ChangeReadonlyForm(ctlChild, bReadOnly, typConnection)
                End If
            Next
        End Sub

        Public Shared Sub SetRadioButtonValue(ByVal rdoButton As Object, ByVal bChecked As Boolean, ByVal typConnection As clsConnectionVars)
            Try
                rdoButton.Checked = bChecked
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub
#End Region

#Region "Grid columns"
        ''' <summary>The grid view of a grid, or the view itself.</summary>
        Private Shared Function GetView(ByVal oGridOrView As Object) As Object
            If oGridOrView.GetType.GetProperty("MainView") IsNot Nothing Then Return oGridOrView.MainView
            Return oGridOrView
        End Function

        Public Shared Sub ChangeReadOnlyColumn(ByVal gdvView As Object, ByVal sColumn As String, ByVal bReadOnly As Boolean, ByVal typConnection As clsConnectionVars)
            Try
                Dim colColumn As Object = GetView(gdvView).Columns(sColumn)
                If colColumn Is Nothing Then Exit Sub
                colColumn.OptionsColumn.ReadOnly = bReadOnly
                colColumn.OptionsColumn.AllowEdit = Not bReadOnly
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub

        Public Shared Sub HideColumn(ByVal oGridOrView As Object, ByVal sColumn As String, ByVal typConnection As clsConnectionVars)
            Try
                Dim colColumn As Object = GetView(oGridOrView).Columns(sColumn)
                If colColumn IsNot Nothing Then colColumn.Visible = False
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub

        ''' <summary>Shows a column, at iWidth when above 0 and under sCaption when given.</summary>
        Public Shared Sub MakeColumnVisible(ByVal oGridOrView As Object, ByVal sColumn As String, ByVal typConnection As clsConnectionVars, ByVal iWidth As Integer, Optional ByVal sCaption As String = "")
            Try
                Dim colColumn As Object = GetView(oGridOrView).Columns(sColumn)
                If colColumn Is Nothing Then Exit Sub
                colColumn.Visible = True
                If iWidth > 0 Then colColumn.Width = iWidth
                If sCaption <> "" Then colColumn.Caption = sCaption
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub

        ''' <summary>Puts the message sMessageKey (with its arguments) on a cell of the row iRowHandle, and focuses that cell.</summary>
        Public Shared Sub ShowCellError(ByVal sMessageKey As String, ByVal gdvView As Object, ByVal sColumn As String, ByVal iRowHandle As Integer, ByVal typConnection As clsConnectionVars, Optional ByVal oArguments As Object() = Nothing)
            Try
                Dim colColumn As Object = gdvView.Columns(sColumn)
                gdvView.FocusedRowHandle = iRowHandle
                gdvView.FocusedColumn = colColumn
                gdvView.SetColumnError(colColumn, typConnection.chlHandler.GetMLMessage(sMessageKey, If(oArguments, New Object() {})))
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub

        ''' <summary>Focuses a cell (row handle iRow) and opens its editor.</summary>
        Public Shared Sub SetCellFocus(ByVal gdvView As Object, ByVal sColumn As String, ByVal iRow As Integer, ByVal typConnection As clsConnectionVars)
            Try
                gdvView.FocusedRowHandle = iRow
                gdvView.FocusedColumn = gdvView.Columns(sColumn)
                gdvView.ShowEditor()
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub
#End Region

#Region "Validation and focus"
        ''' <summary>
        ''' Checks a look-up box before a save: cAVT_ID needs a record (a box that takes a new code as typed: text); cAVT_AnyNonZero lets it be empty
        ''' but text in it must be a record. A failure is told to the user (unless bSilent) and focused.
        ''' </summary>
        Public Shared Function ValidateAdvText(ByVal txtBox As Object, ByVal sLabel As String, ByVal eValidation As ICS_Enums.eValAdvText, ByVal typConnection As clsConnectionVars, Optional ByVal bSilent As Boolean = False) As Boolean
            Dim bValid As Boolean
            If eValidation = ICS_Enums.eValAdvText.cAVT_ID Then
                ' A box that takes its text as typed (a new code) holds a value once it has text.
                Dim txtAdvanced As ICS_DX_Controls.ICS_DX_Textbox_Advanced = TryCast(txtBox, ICS_DX_Controls.ICS_DX_Textbox_Advanced)
                bValid = Val(txtBox.ID) > 0 OrElse (txtAdvanced IsNot Nothing AndAlso txtAdvanced.AlwaysExactMatch AndAlso txtAdvanced.Text.Trim <> "")
            Else
                bValid = CStr(txtBox.Text).Trim = "" OrElse Val(txtBox.ID) > 0
            End If
            If Not bValid Then ReportInvalid(txtBox, If(CStr(txtBox.Text).Trim = "", "stdEmptyInvalid", "stdInvalid"), sLabel, typConnection, bSilent)
            Return bValid
        End Function

        ''' <summary>Checks a text box before a save: cSVT_ID needs text, Amounts a number.</summary>
        Public Shared Function ValidateStdText(ByVal txtBox As Object, ByVal sLabel As String, ByVal eValidation As ICS_Enums.eValStdText, ByVal typConnection As clsConnectionVars) As Boolean
            Dim sText As String = CStr(txtBox.Text).Trim
            Dim bValid As Boolean = If(eValidation = ICS_Enums.eValStdText.Amounts, IsNumeric(sText), sText <> "")
            If Not bValid Then ReportInvalid(txtBox, If(sText = "", "stdEmptyInvalid", "stdInvalid"), sLabel, typConnection, False)
            Return bValid
        End Function

        ''' <summary>Checks a number box: with bRequired it must hold a number above 0, otherwise it may be empty or any number from 0 up.</summary>
        Public Shared Function ValidateNumeric(ByVal txtBox As Object, ByVal sLabel As String, ByVal bRequired As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
            Dim sText As String = CStr(txtBox.Text).Trim
            Dim bValid As Boolean
            If sText = "" Then
                bValid = Not bRequired
            Else
                bValid = IsNumeric(sText) AndAlso If(bRequired, CDec(sText) > 0, CDec(sText) >= 0)
            End If
            If Not bValid Then ReportInvalid(txtBox, If(sText = "", "stdEmptyInvalid", "stdInvalid"), sLabel, typConnection, False)
            Return bValid
        End Function

        Private Shared Sub ReportInvalid(ByVal ctlControl As Object, ByVal sMessageKey As String, ByVal sLabel As String, ByVal typConnection As clsConnectionVars, ByVal bSilent As Boolean)
            If Not bSilent Then typConnection.chlHandler.MLMsg_Handler(sMessageKey, MsgBoxStyle.Exclamation, sLabel.Replace("&", "").TrimEnd(":"c, " "c))
            SetControlFocus(ctlControl, typConnection)
        End Sub

        Public Shared Sub SetControlFocus(ByVal ctlControl As Object, ByVal typConnection As clsConnectionVars)
            Try
                If TypeOf ctlControl Is Control AndAlso CType(ctlControl, Control).CanFocus Then CType(ctlControl, Control).Focus()
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub

        Public Shared Function IsControlVisible(ByVal ctlControl As Control, ByVal typConnection As clsConnectionVars) As Boolean
            Return ctlControl IsNot Nothing AndAlso ctlControl.Visible
        End Function

        ''' <summary>Whether the key opens a look-up (F4).</summary>
        Public Shared Function IsBrowseKeyPressed(ByVal e As KeyEventArgs, Optional ByVal typConnection As clsConnectionVars = Nothing) As Boolean
            Return e.KeyCode = Keys.F4 AndAlso Not e.Alt
        End Function
#End Region

#Region "Last updated"
        ''' <summary>Shows who created and who last changed a record, and when, on a label and its tool tip.</summary>
        Public Shared Sub ShowLastUpdatedMessage(ByVal ttpToolTip As ToolTip, ByVal lCreatedByID As Long, ByVal lUpdatedByID As Long, ByVal dteCreated As Date, ByVal dteUpdated As Date, ByVal lblLabel As Control, ByVal typConnection As clsConnectionVars, Optional ByVal bDateOnly As Boolean = False, Optional ByVal bHideCreated As Boolean = False)
            Try
                Dim sUpdated As String = DescribeChange("Last updated", lUpdatedByID, dteUpdated, bDateOnly, typConnection)
                Dim sTip As String = If(bHideCreated, sUpdated, DescribeChange("Created", lCreatedByID, dteCreated, bDateOnly, typConnection) & vbNewLine & sUpdated)
                lblLabel.Text = sUpdated
                ' A record not saved yet (no dates) shows no label.
                lblLabel.Visible = dteCreated.Year > 1900 OrElse dteUpdated.Year > 1900
                If ttpToolTip IsNot Nothing Then ttpToolTip.SetToolTip(lblLabel, sTip)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub

        ''' <summary>Shows who created a record that was never changed, and when (no label for a record not saved yet).</summary>
        Public Shared Sub ShowLastUpdatedMessage(ByVal ttpToolTip As ToolTip, ByVal lCreatedByID As Long, ByVal dteCreated As Date, ByVal lblLabel As Control, ByVal bDateOnly As Boolean, ByVal typConnection As clsConnectionVars)
            Try
                lblLabel.Text = DescribeChange("Created", lCreatedByID, dteCreated, bDateOnly, typConnection)
                lblLabel.Visible = dteCreated.Year > 1900
                If ttpToolTip IsNot Nothing Then ttpToolTip.SetToolTip(lblLabel, lblLabel.Text)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub

        Private Shared Function DescribeChange(ByVal sWhat As String, ByVal lUserID As Long, ByVal dteWhen As Date, ByVal bDateOnly As Boolean, ByVal typConnection As clsConnectionVars) As String
            Dim sWhen As String = typConnection.chlHandler.MultiLingualObject.FormatDate(dteWhen, If(bDateOnly, "Date_Short", "DATE_AndTime"))
            Dim dtrUser As DataRow = clsMasterDetails.GetFirstRow("SELECT UserName FROM SystemUser WHERE ID = " & lUserID, typConnection, "ShowLastUpdatedMessage")
            If dtrUser Is Nothing Then Return sWhat & ": " & sWhen
            Return sWhat & ": " & sWhen & " by " & dtrUser(0).ToString
        End Function
#End Region

    End Class

    ''' <summary>
    ''' Keeps a grid view's place over a reload: the focused row (by its key column) and the top
    ''' visible row are saved before and put back after.
    ''' </summary>
    Public Class clsXtraGridRefreshHelper
        Private ReadOnly _typConnection As clsConnectionVars
        Private ReadOnly _sKeyField As String
        Private _oFocusedKey As Object
        Private _iTopRowIndex As Integer

        ''' <summary>The view whose place is kept (the grid's view changes when a grid is rebuilt).</summary>
        Public Property GridView As Object

        Public Sub New(ByVal typConnection As clsConnectionVars, ByVal gdvView As Object, ByVal sKeyField As String)
            _typConnection = typConnection
            GridView = gdvView
            _sKeyField = sKeyField
        End Sub

        Public Sub SaveViewInfo()
            Try
                If GridView Is Nothing Then Exit Sub
                _oFocusedKey = GridView.GetFocusedRowCellValue(_sKeyField)
                _iTopRowIndex = GridView.TopRowIndex
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub

        Public Sub LoadViewInfo()
            Try
                If GridView Is Nothing Then Exit Sub
                If _oFocusedKey IsNot Nothing AndAlso Not IsDBNull(_oFocusedKey) Then
                    For iRow As Integer = 0 To CInt(GridView.RowCount) - 1
                        If Object.Equals(GridView.GetRowCellValue(iRow, _sKeyField), _oFocusedKey) Then
                            GridView.FocusedRowHandle = iRow
                            Exit For
                        End If
                    Next
                End If
                GridView.TopRowIndex = _iTopRowIndex
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            End Try
        End Sub
    End Class
End Namespace
