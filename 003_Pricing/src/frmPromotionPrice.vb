' Part of a partial form class that declares its private per-instance state fields and releases
' the designer component container on dispose. The fields are only declared here, and the other
' parts of the class read and write them.
#Region " Imports "
Imports DBConnector.dbConnectionClass
Imports DBStructure
Imports CentralHandlerLibrary
Imports DBStructure.CollectionConvertor
Imports ICS_Enums
#End Region
Namespace Pricing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmPromotionPrice
    Inherits ICS_DX_Controls.ICS_DX_Form
    Implements IDocumentID

#Region " Member Variables "
    Private _bIsLoading As Boolean
    Private _lPromotionPriceID As Long 'Incoming object ID
    Private _eMode As ICS_Enums.enumFormOpeningMode  'addding or amending
    Private _lLockTypeID As Long 'Used when record locked
    Private _iLastToolTipRow As Integer
    Private _bToolTipDisplayed As Boolean
    Private _sMultiplierMessage As String
    Private _sMinOrderMessage As String
    Private _typConnection As DBStructure.clsConnectionVars
    Private _typSalesOrderPriceDefaults As DBStructure.clsDefaultValueVar
#End Region

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form still disposes if releasing the components
        ' throws.
        Try
            ' Components are released only on an explicit dispose, and the container may be
            ' Nothing if no designer components were created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

End Class
End Namespace
