' Code-behind for the pricing form's buttons, checkbox and field layout. Each handler passes the
' click to a form-level routine (`RateSearch`, `BrowseEffectiveDate`, `SavePricing`,
' `ClearPricingScreen`) and sends any exception to the connection's error handler along with its
' own method name. `ShowOrHide` lays out optional label and input rows by stacking each visible
' row under the previous one. It tracks the previous row through two ByRef arguments that the
' caller carries from one call to the next.
Imports System.Data.SqlClient
Imports DBConnector.clsEnumQueryTypes
Imports ICS_Enums.ICS_Enums
Imports CommonLibrary.clsCommonFunctions
Imports ManageParameters
Imports DBStructure.clsCommonFunctions
Imports CentralHandlerLibrary.clsParam
Imports System.Math

Namespace Pricing
Partial Public Class frmPricing
    Inherits ICS_DX_Controls.ICS_DX_Form

#Region " Class Member Declarations "

#End Region

    Private Sub btnRateSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRateSearch.Click
        Try
            ' A rate search runs only when an effective date has been ticked in the picker;
            ' otherwise the user is sent to choose a date first.
            If dtpEffectiveDate.Checked Then
                RateSearch(True)
            Else
                BrowseEffectiveDate()
            End If

            ' Focus moves past the date picker on both branches.
            Me.MoveToNextField(dtpEffectiveDate.Name)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Try
            ' Save and Save As New both use `SavePricing` and differ only in the mode passed.
            SavePricing(EnumSaveMode.Save)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnSaveAsNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSaveAsNew.Click
        Try
            SavePricing(EnumSaveMode.SaveAsNew)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnClear_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClear.Click
        Try
            ClearPricingScreen()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub ClearPricingScreen()
        Try

            ' `PricingCodeInfo` is read here so the same object can be set back for the listed
            ' pricing types.
            Dim typPC As cls_Param = _typPricing.PricingCodeInfo

            Select Case _ePricingType
                Case enumPricingType.BasicProductPricing, enumPricingType.GeneralInfoPricing, enumPricingType.SupplierProductPricing
                    ' keep the set values of the Pricing Code if it's a first time entry, or a state-wide pricing, or a supplier/product pricing
                    _typPricing.PricingCodeInfo = typPC
                Case Else
                    ' For every other pricing type, the pricing-code browse button is made visible
                    ' again after a clear.
                    btnBrowsePricingCode.Visible = True
            End Select

            ' Lookup on the pricing code textbox is turned back on before the rest of the screen
            ' is reset.
            txtPricingCode.SuppressLookup = False

            ClearScreen(False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExit.Click
        Try
            Me.Close()
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub chkSupplierInit_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSupplierInit.CheckedChanged
        Try
            ' Supplier and claim amount become read-only when the box is unchecked, so they can
            ' only be edited while it is checked.
            ChangeReadonlyAdvTextbox(txtSupplier, Not chkSupplierInit.Checked, _typConnection)
            ChangeReadonlyTextbox(txtClaimAmount, Not chkSupplierInit.Checked, _typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#Region " Properties "
    ''' <summary>
    ''' `oLastLbl` and `oLastTxt` are ByRef so that each shown row updates them and the next call
    ''' stacks underneath. `oTxt` is an Object, so its members are resolved at run time.
    ''' </summary>
    Private Sub ShowOrHide(ByVal bShow As Boolean, ByRef oLbl As ICS_DX_Controls.ICS_DX_Label, ByVal sLabelText As String, ByVal oTxt As Object, _
                            ByRef oLastLbl As Control, ByRef oLastTxt As Control, ByVal bIsReference As Boolean, _
                            ByRef btnBrowseRef As ICS_DX_Controls.ICS_DX_Button, ByRef chkCheckRetain As ICS_DX_Controls.ICS_DX_Checkbox)
        Try
            If bShow Then
                If Not oLbl Is Nothing Then
                    With oLbl
                        .Text = sLabelText
                        .Visible = True
                        ' A label with no previous row keeps its designer Top and becomes the
                        ' first row.
                        If Not oLastLbl Is Nothing Then
                            If Not oLastTxt Is Nothing Then
                                ' Example: previous label Top 10 and previous input Height 20 put
                                ' this label at 34. Without a previous input, a previous label of
                                ' Height 13 gives 10 + 13 + 8 = 31.
                                .Top = oLastLbl.Top + oLastTxt.Height + 4
                            Else
                                .Top = oLastLbl.Top + oLastLbl.Height + 8
                            End If
                        End If
                    End With
                    oLastLbl = oLbl
                End If

                If Not oTxt Is Nothing Then
                    With oTxt
                        .Visible = True
                        If Not oLastTxt Is Nothing Then
                            .Top = oLastTxt.Top + oLastTxt.Height + 4
                        End If
                        ' The browse button is shown only for reference fields and is lined up
                        ' with the input's Top.
                        If bIsReference Then
                            If Not btnBrowseRef Is Nothing Then
                                btnBrowseRef.Visible = True
                            End If
                        Else
                            If Not btnBrowseRef Is Nothing Then
                                btnBrowseRef.Visible = False
                            End If
                        End If
                        If Not btnBrowseRef Is Nothing Then
                            btnBrowseRef.Top = .Top
                        End If
                    End With
                    oLastTxt = oTxt
                End If

                If Not IsNothing(chkCheckRetain) Then
                    If Not oTxt Is Nothing Then
                        With chkCheckRetain
                            .Visible = True
                            ' This centres the checkbox on the input. For example, input Top 50
                            ' and Height 20 with a checkbox Height 14 gives 50 + 3 = 53. A
                            ' half-pixel result is rounded when the Double is stored in Top.
                            .Top = oTxt.Top + (oTxt.Height - .Height) / 2
                        End With
                    Else
                        ' With no input on this row, the checkbox takes the row itself below the
                        ' previous input.
                        With chkCheckRetain
                            .Visible = True
                            .Top = oLastTxt.Top + oLastTxt.Height + 4
                        End With

                        ' The checkbox becomes both the last label and the last input, so the next
                        ' row is placed beneath it.
                        oLastTxt = chkCheckRetain
                        oLastLbl = chkCheckRetain
                    End If
                End If
            Else
                If Not oLbl Is Nothing Then
                    With oLbl
                        ' The label text is still set while the label is hidden.
                        .Text = sLabelText
                        .Visible = False
                    End With
                End If
                If Not oTxt Is Nothing Then
                    With oTxt
                        .Visible = False
                        ' A hidden `AdvancedTextBox` has its ID reset to 0 and its text blanked,
                        ' so a hidden field does not keep its previous selection. Other control
                        ' types keep their values.
                        If .GetType().Name = "AdvancedTextBox" Then
                            .ID = 0
                            .Text = ""
                        End If
                    End With
                End If
                If Not btnBrowseRef Is Nothing Then
                    btnBrowseRef.Visible = False
                End If
                If Not IsNothing(chkCheckRetain) Then
                    chkCheckRetain.Visible = False
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
End Namespace
