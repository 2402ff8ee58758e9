' Declares the controls and private state of a partial Windows Forms class built on a custom form
' base, plus the Dispose override that releases its designer component container. The WithEvents
' fields let Handles clauses elsewhere in the class attach event handlers. The private fields hold
' their language defaults until other code assigns them.
#Region "Imports"
#End Region

Namespace Pricing
Partial Public Class frmProductPriceLevels
	Inherits ICS_DX_Controls.ICS_DX_Form

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	''' <summary>
	''' Because these fields are WithEvents, assigning a new control to one moves any Handles-bound
	''' handlers onto the new instance and detaches them from the old one.
	''' </summary>
	Friend WithEvents pnlExit As ICS_DX_Controls.ICS_DX_Panel
	Friend WithEvents btnExit As ICS_DX_Controls.ICS_DX_Button
	Friend WithEvents btnSave As ICS_DX_Controls.ICS_DX_Button
	Friend WithEvents chkSelectAll As ICS_DX_Controls.ICS_DX_Checkbox
	Friend WithEvents chkUnselectAll As ICS_DX_Controls.ICS_DX_Checkbox
	Friend WithEvents dtpEffectiveDate As ICS_DX_Controls.ICS_DX_DateEdit
	Friend WithEvents lblEffectiveDate As ICS_DX_Controls.ICS_DX_Label
	Friend WithEvents txtProductGroup As ICS_DX_Controls.ICS_DX_Textbox_Advanced
	Friend WithEvents lblProdGroup As ICS_DX_Controls.ICS_DX_Label
	Friend WithEvents btnBrowseProdGroup As ICS_DX_Controls.ICS_DX_Button
	Friend WithEvents txtProduct As ICS_DX_Controls.ICS_DX_Textbox_Advanced
	Friend WithEvents btnBrowseProduct As ICS_DX_Controls.ICS_DX_Button
	Friend WithEvents lblProduct As ICS_DX_Controls.ICS_DX_Label
	Friend WithEvents btnExport As ICS_DX_Controls.ICS_DX_Button
	Friend WithEvents btnPrint As ICS_DX_Controls.ICS_DX_Button
	Friend WithEvents frmProgress As AdvancedTextBox.frmProgressBar
	Friend WithEvents btnListProducts As ICS_DX_Controls.ICS_DX_Button
	Friend WithEvents picHandPointer As ICS_DX_Controls.ICS_DX_Picturebox
	''' <summary>
	''' A Windows Forms timer raises Tick on the UI thread, so its handlers can update these
	''' controls directly without marshalling.
	''' </summary>
	Friend WithEvents tmrHandPointer As System.Windows.Forms.Timer
	Friend WithEvents cmbRoundToNoOfDecimal As ICS_DX_Controls.ICS_DX_Combobox			'WR22020
	Friend WithEvents lblRoundResult As ICS_DX_Controls.ICS_DX_Label
	Friend WithEvents grbMethod As ICS_DX_Controls.ICS_DX_Groupbox
	Friend WithEvents btnPreviewResult As ICS_DX_Controls.ICS_DX_Button
	Friend WithEvents txtAmount As ICS_DX_Controls.ICS_DX_Textbox
	Friend WithEvents rdoSetAmountTo As ICS_DX_Controls.ICS_DX_RadioButton
	Friend WithEvents rdoDecreaseBy As ICS_DX_Controls.ICS_DX_RadioButton

#Region "Constants"
	' -------------------------------------------------------------------------------------------------------------------------
	' CONSTANTS:
	' -------------------------------------------------------------------------------------------------------------------------
#End Region

#Region "Variables"
	' -------------------------------------------------------------------------------------------------------------------------
	' VARIABLES:
	' -------------------------------------------------------------------------------------------------------------------------
	Private _typPriceLevel() As cls_PriceLevel
	''' <summary>
	''' Numeric fields here and below start at 0 and Boolean fields at False when the form is
	''' constructed.
	''' </summary>
	Private _lMaxRows As Long
	Private _bMovement As Boolean
	Private _iPrintObject As AdvancedSearch.iPrintInterface
	Private _bIsLoading As Boolean
	Private _bUseProductStyles As Boolean
	Private _bPriceLevelSelectionChanged As Boolean

	Private _eSystemType As DBStructure.WMS_CommonFunction.e_SystemType
	Private _typDefaultValueVar As DBStructure.clsDefaultValueVar
	Private _typDefaultInventoryPricing As DBStructure.clsDefaultValueVar
	''' <summary>
	''' Declared without bounds, this array is Nothing until it is assigned or ReDim'd, so it must
	''' be checked before indexing.
	''' </summary>
	Private _typRounding() As cls_Rounding																'WR22020
	Private _typConnection As DBStructure.clsConnectionVars												'WR22020
	Private _typRoundingDirectionVar As clsRoundingDirectionVariables

	Private _lLastPurchaseCostID As Long
	Private _bInitialised As Boolean
	Private _bExitOnUpdate As Boolean
	Private _eMode As ICS_Enums.enumFormOpeningMode
	Private _bPriceSalesAndAltSalesUOMsOnly As Boolean
#End Region

	'Form overrides dispose to clean up the component list.
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		' components stays Nothing when the designer adds nothing that needs a container, hence
		' the check. When disposing is False (the finalizer path), managed objects are left
		' untouched.
		If disposing AndAlso components IsNot Nothing Then
			components.Dispose()
		End If
		' Base cleanup sits outside the If so it runs on both the disposing and finalizer paths.
		MyBase.Dispose(disposing)
	End Sub

End Class
End Namespace
