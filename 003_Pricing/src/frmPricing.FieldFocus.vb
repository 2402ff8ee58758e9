Option Explicit On

Imports DBStructure.Tables
Imports DBStructure.StoredProcedures
Imports DBConnector.DBConnection

Imports ManageParameters.clsManageParameters
Imports CommonLibrary.Common
Imports DBConnector
Imports ICS_Enums.Enums

Imports System.Security.Cryptography
Imports System.Data.SqlClient


Imports ICS_DX_Controls
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraBars
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.Controls

Namespace Pricing
Partial Public Class frmPricing : Inherits ICS_DX_Form
#Region "SetFocus"
    Private Sub SetFocus()
        Try
            If chkRetainPricingCode.Checked = False And chkRetainPricingCode.Visible = True Then
                txtPricingCode.Focus()
            ElseIf chkRetain1.Checked = False And chkRetain1.Visible = True Then
                txtPricingTable_1.Focus()
            ElseIf chkRetain2.Checked = False And chkRetain2.Visible = True Then
                txtPricingTable_2.Focus()
            ElseIf chkRetain3.Checked = False And chkRetain3.Visible = True Then
                txtPricingTable_3.Focus()
            ElseIf chkRetain4.Checked = False And chkRetain4.Visible = True Then
                txtPricingTable_4.Focus()
            ElseIf chkRetain5.Checked = False And chkRetain5.Visible = True Then
                txtPricingTable_5.Focus()
            ElseIf chkRetain6.Checked = False And chkRetain6.Visible = True Then
                txtPricingTable_6.Focus()
            ElseIf chkRetain7.Checked = False And chkRetain7.Visible = True Then
                txtPricingTable_7.Focus()
            ElseIf chkRetain8.Checked = False And chkRetain8.Visible = True Then
                txtPricingTable_8.Focus()
            ElseIf chkRetain9.Checked = False And chkRetain9.Visible = True Then
                txtPricingTable_9.Focus()
            ElseIf chkRetain10.Checked = False And chkRetain10.Visible = True Then
                txtPricingTable_10.Focus()
            ElseIf chkRetain11.Checked = False And chkRetain11.Visible = True Then
                txtPricingTable_11.Focus()
            ElseIf chkRetain12.Checked = False And chkRetain12.Visible = True Then
                txtPricingTable_12.Focus()
            ElseIf chkRetainEffectiveDate.Checked = False Then
                dtpEffectiveDate.Focus()
            ElseIf chkRetainEndDate.Checked = False Then
                dtpEndDate.Focus()
            ElseIf chkRetainReviewDate.Checked = False Then
                dtpReviewDate.Focus()
            ElseIf txtFixedValue.Visible Then
                txtFixedValue.Focus()
            ElseIf txtMinimumValue.Visible Then
                txtMinimumValue.Focus()
            ElseIf txtMaximumQtyType.Visible Then
                txtMaximumQtyType.Focus()
            ElseIf txtMaximumQty.Visible Then
                txtMaximumQty.Focus()
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub MoveToNextField(ByVal sObjectName As String)
        Try
            Dim c As Object = Nothing
            Select Case sObjectName
                Case txtPricingCode.Name
                    If chkRetain1.Checked = False And chkRetain1.Visible = True Then
                        c = txtPricingTable_1
                    ElseIf chkRetain2.Checked = False And chkRetain2.Visible = True Then
                        c = txtPricingTable_2
                    ElseIf chkRetain3.Checked = False And chkRetain3.Visible = True Then
                        c = txtPricingTable_3
                    ElseIf chkRetain4.Checked = False And chkRetain4.Visible = True Then
                        c = txtPricingTable_4
                    ElseIf chkRetain5.Checked = False And chkRetain5.Visible = True Then
                        c = txtPricingTable_5
                    ElseIf chkRetain6.Checked = False And chkRetain6.Visible = True Then
                        c = txtPricingTable_6
                    ElseIf chkRetain7.Checked = False And chkRetain7.Visible = True Then
                        c = txtPricingTable_7
                    ElseIf chkRetain8.Checked = False And chkRetain8.Visible = True Then
                        c = txtPricingTable_8
                    ElseIf chkRetain9.Checked = False And chkRetain9.Visible = True Then
                        c = txtPricingTable_9
                    ElseIf chkRetain10.Checked = False And chkRetain10.Visible = True Then
                        c = txtPricingTable_10
                    ElseIf chkRetain11.Checked = False And chkRetain11.Visible = True Then
                        c = txtPricingTable_11
                    ElseIf chkRetain12.Checked = False And chkRetain12.Visible = True Then
                        c = txtPricingTable_12
                    ElseIf chkRetainEffectiveDate.Checked = False Then
                        c = dtpEffectiveDate
                    ElseIf chkRetainEndDate.Checked = False Then
                        c = dtpEndDate
                    ElseIf chkRetainReviewDate.Checked = False Then
                        c = dtpReviewDate
                    End If
                Case txtPricingTable_1.Name
                    If chkRetain2.Checked = False And chkRetain2.Visible = True Then
                        c = txtPricingTable_2
                    ElseIf chkRetain3.Checked = False And chkRetain3.Visible = True Then
                        c = txtPricingTable_3
                    ElseIf chkRetain4.Checked = False And chkRetain4.Visible = True Then
                        c = txtPricingTable_4
                    ElseIf chkRetain5.Checked = False And chkRetain5.Visible = True Then
                        c = txtPricingTable_5
                    ElseIf chkRetain6.Checked = False And chkRetain6.Visible = True Then
                        c = txtPricingTable_6
                    ElseIf chkRetain7.Checked = False And chkRetain7.Visible = True Then
                        c = txtPricingTable_7
                    ElseIf chkRetain8.Checked = False And chkRetain8.Visible = True Then
                        c = txtPricingTable_8
                    ElseIf chkRetain9.Checked = False And chkRetain9.Visible = True Then
                        c = txtPricingTable_9
                    ElseIf chkRetain10.Checked = False And chkRetain10.Visible = True Then
                        c = txtPricingTable_10
                    ElseIf chkRetain11.Checked = False And chkRetain11.Visible = True Then
                        c = txtPricingTable_11
                    ElseIf chkRetain12.Checked = False And chkRetain12.Visible = True Then
                        c = txtPricingTable_12
                    ElseIf chkRetainEffectiveDate.Checked = False Then
                        c = dtpEffectiveDate
                    ElseIf chkRetainEndDate.Checked = False Then
                        c = dtpEndDate
                    ElseIf chkRetainReviewDate.Checked = False Then
                        c = dtpReviewDate
                    End If
                Case txtPricingTable_2.Name
                    If chkRetain3.Checked = False And chkRetain3.Visible = True Then
                        c = txtPricingTable_3
                    ElseIf chkRetain4.Checked = False And chkRetain4.Visible = True Then
                        c = txtPricingTable_4
                    ElseIf chkRetain5.Checked = False And chkRetain5.Visible = True Then
                        c = txtPricingTable_5
                    ElseIf chkRetain6.Checked = False And chkRetain6.Visible = True Then
                        c = txtPricingTable_6
                    ElseIf chkRetain7.Checked = False And chkRetain7.Visible = True Then
                        c = txtPricingTable_7
                    ElseIf chkRetain8.Checked = False And chkRetain8.Visible = True Then
                        c = txtPricingTable_8
                    ElseIf chkRetain9.Checked = False And chkRetain9.Visible = True Then
                        c = txtPricingTable_9
                    ElseIf chkRetain10.Checked = False And chkRetain10.Visible = True Then
                        c = txtPricingTable_10
                    ElseIf chkRetain11.Checked = False And chkRetain11.Visible = True Then
                        c = txtPricingTable_11
                    ElseIf chkRetain12.Checked = False And chkRetain12.Visible = True Then
                        c = txtPricingTable_12
                    ElseIf chkRetainEffectiveDate.Checked = False Then
                        c = dtpEffectiveDate
                    ElseIf chkRetainEndDate.Checked = False Then
                        c = dtpEndDate
                    ElseIf chkRetainReviewDate.Checked = False Then
                        c = dtpReviewDate
                    End If
                Case txtPricingTable_3.Name
                    If chkRetain4.Checked = False And chkRetain4.Visible = True Then
                        c = txtPricingTable_4
                    ElseIf chkRetain5.Checked = False And chkRetain5.Visible = True Then
                        c = txtPricingTable_5
                    ElseIf chkRetain6.Checked = False And chkRetain6.Visible = True Then
                        c = txtPricingTable_6
                    ElseIf chkRetain7.Checked = False And chkRetain7.Visible = True Then
                        c = txtPricingTable_7
                    ElseIf chkRetain8.Checked = False And chkRetain8.Visible = True Then
                        c = txtPricingTable_8
                    ElseIf chkRetain9.Checked = False And chkRetain9.Visible = True Then
                        c = txtPricingTable_9
                    ElseIf chkRetain10.Checked = False And chkRetain10.Visible = True Then
                        c = txtPricingTable_10
                    ElseIf chkRetain11.Checked = False And chkRetain11.Visible = True Then
                        c = txtPricingTable_11
                    ElseIf chkRetain12.Checked = False And chkRetain12.Visible = True Then
                        c = txtPricingTable_12
                    ElseIf chkRetainEffectiveDate.Checked = False Then
                        c = dtpEffectiveDate
                    ElseIf chkRetainEndDate.Checked = False Then
                        c = dtpEndDate
                    ElseIf chkRetainReviewDate.Checked = False Then
                        c = dtpReviewDate
                    End If
                Case txtPricingTable_4.Name
                    If chkRetain5.Checked = False And chkRetain5.Visible = True Then
                        c = txtPricingTable_5
                    ElseIf chkRetain6.Checked = False And chkRetain6.Visible = True Then
                        c = txtPricingTable_6
                    ElseIf chkRetain7.Checked = False And chkRetain7.Visible = True Then
                        c = txtPricingTable_7
                    ElseIf chkRetain8.Checked = False And chkRetain8.Visible = True Then
                        c = txtPricingTable_8
                    ElseIf chkRetain9.Checked = False And chkRetain9.Visible = True Then
                        c = txtPricingTable_9
                    ElseIf chkRetain10.Checked = False And chkRetain10.Visible = True Then
                        c = txtPricingTable_10
                    ElseIf chkRetain11.Checked = False And chkRetain11.Visible = True Then
                        c = txtPricingTable_11
                    ElseIf chkRetain12.Checked = False And chkRetain12.Visible = True Then
                        c = txtPricingTable_12
                    ElseIf chkRetainEffectiveDate.Checked = False Then
                        c = dtpEffectiveDate
                    ElseIf chkRetainEndDate.Checked = False Then
                        c = dtpEndDate
                    ElseIf chkRetainReviewDate.Checked = False Then
                        c = dtpReviewDate
                    End If
                Case txtPricingTable_5.Name
                    If chkRetain6.Checked = False And chkRetain6.Visible = True Then
                        c = txtPricingTable_6
                    ElseIf chkRetain7.Checked = False And chkRetain7.Visible = True Then
                        c = txtPricingTable_7
                    ElseIf chkRetain8.Checked = False And chkRetain8.Visible = True Then
                        c = txtPricingTable_8
                    ElseIf chkRetain9.Checked = False And chkRetain9.Visible = True Then
                        c = txtPricingTable_9
                    ElseIf chkRetain10.Checked = False And chkRetain10.Visible = True Then
                        c = txtPricingTable_10
                    ElseIf chkRetain11.Checked = False And chkRetain11.Visible = True Then
                        c = txtPricingTable_11
                    ElseIf chkRetain12.Checked = False And chkRetain12.Visible = True Then
                        c = txtPricingTable_12
                    ElseIf chkRetainEffectiveDate.Checked = False Then
                        c = dtpEffectiveDate
                    ElseIf chkRetainEndDate.Checked = False Then
                        c = dtpEndDate
                    ElseIf chkRetainReviewDate.Checked = False Then
                        c = dtpReviewDate
                    End If
                Case txtPricingTable_6.Name
                    If chkRetain7.Checked = False And chkRetain7.Visible = True Then
                        c = txtPricingTable_7
                    ElseIf chkRetain8.Checked = False And chkRetain8.Visible = True Then
                        c = txtPricingTable_8
                    ElseIf chkRetain9.Checked = False And chkRetain9.Visible = True Then
                        c = txtPricingTable_9
                    ElseIf chkRetain10.Checked = False And chkRetain10.Visible = True Then
                        c = txtPricingTable_10
                    ElseIf chkRetain11.Checked = False And chkRetain11.Visible = True Then
                        c = txtPricingTable_11
                    ElseIf chkRetain12.Checked = False And chkRetain12.Visible = True Then
                        c = txtPricingTable_12
                    ElseIf chkRetainEffectiveDate.Checked = False Then
                        c = dtpEffectiveDate
                    ElseIf chkRetainEndDate.Checked = False Then
                        c = dtpEndDate
                    ElseIf chkRetainReviewDate.Checked = False Then
                        c = dtpReviewDate
                    End If
                Case txtPricingTable_7.Name
                    If chkRetain8.Checked = False And chkRetain8.Visible = True Then
                        c = txtPricingTable_8
                    ElseIf chkRetain9.Checked = False And chkRetain9.Visible = True Then
                        c = txtPricingTable_9
                    ElseIf chkRetain10.Checked = False And chkRetain10.Visible = True Then
                        c = txtPricingTable_10
                    ElseIf chkRetain11.Checked = False And chkRetain11.Visible = True Then
                        c = txtPricingTable_11
                    ElseIf chkRetain12.Checked = False And chkRetain12.Visible = True Then
                        c = txtPricingTable_12
                    ElseIf chkRetainEffectiveDate.Checked = False Then
                        c = dtpEffectiveDate
                    ElseIf chkRetainEndDate.Checked = False Then
                        c = dtpEndDate
                    ElseIf chkRetainReviewDate.Checked = False Then
                        c = dtpReviewDate
                    End If
                Case txtPricingTable_8.Name
                    If chkRetain9.Checked = False And chkRetain9.Visible = True Then
                        c = txtPricingTable_9
                    ElseIf chkRetain10.Checked = False And chkRetain10.Visible = True Then
                        c = txtPricingTable_10
                    ElseIf chkRetain11.Checked = False And chkRetain11.Visible = True Then
                        c = txtPricingTable_11
                    ElseIf chkRetain12.Checked = False And chkRetain12.Visible = True Then
                        c = txtPricingTable_12
                    ElseIf chkRetainEffectiveDate.Checked = False Then
                        c = dtpEffectiveDate
                    ElseIf chkRetainEndDate.Checked = False Then
                        c = dtpEndDate
                    ElseIf chkRetainReviewDate.Checked = False Then
                        c = dtpReviewDate
                    End If
                Case txtPricingTable_9.Name
                    If chkRetain10.Checked = False And chkRetain10.Visible = True Then
                        c = txtPricingTable_10
                    ElseIf chkRetain11.Checked = False And chkRetain11.Visible = True Then
                        c = txtPricingTable_11
                    ElseIf chkRetain12.Checked = False And chkRetain12.Visible = True Then
                        c = txtPricingTable_12
                    ElseIf chkRetainEffectiveDate.Checked = False Then
                        c = dtpEffectiveDate
                    ElseIf chkRetainEndDate.Checked = False Then
                        c = dtpEndDate
                    ElseIf chkRetainReviewDate.Checked = False Then
                        c = dtpReviewDate
                    End If
                Case txtPricingTable_10.Name
                    If chkRetain11.Checked = False And chkRetain11.Visible = True Then
                        c = txtPricingTable_11
                    ElseIf chkRetain12.Checked = False And chkRetain12.Visible = True Then
                        c = txtPricingTable_12
                    ElseIf chkRetainEffectiveDate.Checked = False Then
                        c = dtpEffectiveDate
                    ElseIf chkRetainEndDate.Checked = False Then
                        c = dtpEndDate
                    ElseIf chkRetainReviewDate.Checked = False Then
                        c = dtpReviewDate
                    End If
                Case txtPricingTable_11.Name
                    If chkRetain12.Checked = False And chkRetain12.Visible = True Then
                        c = txtPricingTable_12
                    ElseIf chkRetainEffectiveDate.Checked = False Then
                        c = dtpEffectiveDate
                    ElseIf chkRetainEndDate.Checked = False Then
                        c = dtpEndDate
                    ElseIf chkRetainReviewDate.Checked = False Then
                        c = dtpReviewDate
                    End If
                Case txtPricingTable_12.Name
                    If chkRetainEffectiveDate.Checked = False Then
                        c = dtpEffectiveDate
                    ElseIf chkRetainEndDate.Checked = False Then
                        c = dtpEndDate
                    ElseIf chkRetainReviewDate.Checked = False Then
                        c = dtpReviewDate
                    End If
            End Select
            If Not IsNothing(c) Then
                c.Focus()
            Else
                If txtFixedValue.Visible Then
                    txtFixedValue.Focus()
                ElseIf txtMinimumValue.Visible Then
                    txtMinimumValue.Focus()
                ElseIf grdQtyBreak.Visible Then
                    grdQtyBreak.Focus()
                End If


            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


#End Region

#Region " txtPricingTable Event "
    Private Sub txtPricingTable_1_Changed(ByVal sender As Object) Handles txtPricingTable_1.EnterKey_Pressed, txtPricingTable_2.EnterKey_Pressed, txtPricingTable_3.EnterKey_Pressed, txtPricingTable_4.EnterKey_Pressed, txtPricingTable_5.EnterKey_Pressed, txtPricingTable_6.EnterKey_Pressed, txtPricingTable_7.EnterKey_Pressed, txtPricingTable_8.EnterKey_Pressed, txtPricingTable_9.EnterKey_Pressed, txtPricingTable_10.EnterKey_Pressed, txtPricingTable_11.EnterKey_Pressed, txtPricingTable_12.EnterKey_Pressed
        Dim ctl As ICS_DX_Textbox
        Try
            ctl = sender
            MoveToNextField(ctl.Name)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            ctl = Nothing
        End Try
    End Sub
#End Region


End Class
End Namespace
