Namespace Pricing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRounding
    Inherits ICS_DX_Controls.ICS_DX_Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents pnlExit As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents btnExit As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents grdRounding As ICSGrid.XtraDBGrid
    Friend WithEvents gdvRounding As ICSGrid.XtraDBGridView
    Friend WithEvents btnSave As ICS_DX_Controls.ICS_DX_Button


    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRounding))
        Me.pnlExit = New ICS_DX_Controls.ICS_DX_Panel()
        Me.btnExit = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnSave = New ICS_DX_Controls.ICS_DX_Button()
        Me.grdRounding = New ICSGrid.XtraDBGrid()
        Me.gdvRounding = New ICSGrid.XtraDBGridView()
        Me.pnlExit.SuspendLayout()
        CType(Me.grdRounding, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvRounding, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pnlExit
        '
        Me.pnlExit.Controls.Add(Me.btnExit)
        Me.pnlExit.Controls.Add(Me.btnSave)
        Me.pnlExit.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlExit.Location = New System.Drawing.Point(0, 411)
        Me.pnlExit.Name = "pnlExit"
        Me.pnlExit.Size = New System.Drawing.Size(616, 40)
        Me.pnlExit.TabIndex = 2
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Location = New System.Drawing.Point(536, 8)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 24)
        Me.btnExit.TabIndex = 4
        Me.btnExit.Text = "E&xit"
        '
        'btnSave
        '
        Me.btnSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSave.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSave.Location = New System.Drawing.Point(451, 8)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(76, 24)
        Me.btnSave.TabIndex = 3
        Me.btnSave.Text = "&Save"
        '
        'grdRounding
        '
        Me.grdRounding.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.grdRounding.ColourCache = CType(resources.GetObject("grdRounding.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdRounding.FieldCalculationObject = Nothing
        Me.grdRounding.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdRounding.GridColumnInfo = Nothing
        Me.grdRounding.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdRounding.Location = New System.Drawing.Point(5, 5)
        Me.grdRounding.MainView = Me.gdvRounding
        Me.grdRounding.Name = "grdRounding"
        Me.grdRounding.NextControl = Nothing
        Me.grdRounding.PreviousControl = Nothing
        Me.grdRounding.QueryObject = Nothing
        Me.grdRounding.ReadOnly = False
        Me.grdRounding.ShowTopRow = CType(0, Long)
        Me.grdRounding.Size = New System.Drawing.Size(604, 405)
        Me.grdRounding.TabIndex = 3
        Me.grdRounding.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvRounding})
        '
        'gdvRounding
        '
        Me.gdvRounding.AllowDetailRowResizing = True
        Me.gdvRounding.DontAutoResizeGridConfig = False
        Me.gdvRounding.GridControl = Me.grdRounding
        Me.gdvRounding.GridInit = Nothing
        Me.gdvRounding.Name = "gdvRounding"
        Me.gdvRounding.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvRounding.OptionsCustomization.AllowFilter = False
        Me.gdvRounding.OptionsCustomization.AllowGroup = False
        Me.gdvRounding.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvRounding.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvRounding.OptionsNavigation.UseTabKey = False
        Me.gdvRounding.OptionsView.ShowGroupPanel = False
        Me.gdvRounding.OptionsView.ShowIndicator = False
        Me.gdvRounding.ShowBackColourOnSelectedRows = False
        '
        'frmRounding
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(616, 451)
        Me.Controls.Add(Me.grdRounding)
        Me.Controls.Add(Me.pnlExit)
        Me.Name = "frmRounding"
        Me.Text = "Rounding"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.pnlExit.ResumeLayout(False)
        CType(Me.grdRounding, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvRounding, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
