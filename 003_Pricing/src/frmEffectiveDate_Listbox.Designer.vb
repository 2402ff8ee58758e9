Namespace Pricing
Partial Class frmEffectiveDate_Listbox
    Inherits ICS_DX_Controls.ICS_DX_Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents Splitter2 As ICS_DX_Controls.ICS_DX_Splitter
    Friend WithEvents Splitter1 As ICS_DX_Controls.ICS_DX_Splitter
    Friend WithEvents pnlExit As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents btnExit As ICS_DX_Controls.ICS_DX_Button
    Friend WithEvents Panel1 As ICS_DX_Controls.ICS_DX_Panel
    Friend WithEvents grdEffectiveDate As ICSGrid.XtraDBGrid
    Friend WithEvents gdvEffectiveDate As ICSGrid.XtraDBGridView

    Friend WithEvents btnSelect As ICS_DX_Controls.ICS_DX_Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmEffectiveDate_Listbox))
        Me.Splitter2 = New ICS_DX_Controls.ICS_DX_Splitter()
        Me.Splitter1 = New ICS_DX_Controls.ICS_DX_Splitter()
        Me.pnlExit = New ICS_DX_Controls.ICS_DX_Panel()
        Me.btnSelect = New ICS_DX_Controls.ICS_DX_Button()
        Me.btnExit = New ICS_DX_Controls.ICS_DX_Button()
        Me.Panel1 = New ICS_DX_Controls.ICS_DX_Panel()
        Me.grdEffectiveDate = New ICSGrid.XtraDBGrid()
        Me.gdvEffectiveDate = New ICSGrid.XtraDBGridView()
        CType(Me.pnlExit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlExit.SuspendLayout()
        CType(Me.Panel1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.grdEffectiveDate, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gdvEffectiveDate, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Splitter2
        '
        Me.Splitter2.Enabled = False
        Me.Splitter2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Splitter2.Location = New System.Drawing.Point(0, 0)
        Me.Splitter2.Name = "Splitter2"
        Me.Splitter2.Size = New System.Drawing.Size(10, 423)
        Me.Splitter2.TabIndex = 37
        Me.Splitter2.TabStop = False
        '
        'Splitter1
        '
        Me.Splitter1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Splitter1.Enabled = False
        Me.Splitter1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Splitter1.Location = New System.Drawing.Point(482, 0)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(10, 423)
        Me.Splitter1.TabIndex = 36
        Me.Splitter1.TabStop = False
        '
        'pnlExit
        '
        Me.pnlExit.Controls.Add(Me.btnSelect)
        Me.pnlExit.Controls.Add(Me.btnExit)
        Me.pnlExit.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlExit.Location = New System.Drawing.Point(0, 423)
        Me.pnlExit.Name = "pnlExit"
        Me.pnlExit.Size = New System.Drawing.Size(492, 43)
        Me.pnlExit.TabIndex = 1
        '
        'btnSelect
        '
        Me.btnSelect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSelect.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSelect.Appearance.Options.UseFont = True
        Me.btnSelect.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnSelect.Location = New System.Drawing.Point(332, 9)
        Me.btnSelect.Name = "btnSelect"
        Me.btnSelect.Size = New System.Drawing.Size(72, 25)
        Me.btnSelect.TabIndex = 0
        Me.btnSelect.Text = "&Select"
        Me.btnSelect.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnSelect.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Appearance.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnExit.Appearance.Options.UseFont = True
        Me.btnExit.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnExit.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnExit.Location = New System.Drawing.Point(412, 9)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(72, 25)
        Me.btnExit.TabIndex = 1
        Me.btnExit.Text = "E&xit"
        Me.btnExit.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnExit.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        '
        'Panel1
        '
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(10, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(472, 9)
        Me.Panel1.TabIndex = 53
        '
        'grdEffectiveDate
        '
        Me.grdEffectiveDate.ColourCache = CType(resources.GetObject("grdEffectiveDate.ColourCache"), System.Collections.Generic.Dictionary(Of String, System.Drawing.Color))
        Me.grdEffectiveDate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdEffectiveDate.FieldCalculationObject = Nothing
        Me.grdEffectiveDate.GetDataTime = New Decimal(New Integer() {0, 0, 0, 0})
        Me.grdEffectiveDate.GridColumnInfo = Nothing
        Me.grdEffectiveDate.HeaderForeColor = System.Drawing.SystemColors.ControlText
        Me.grdEffectiveDate.Location = New System.Drawing.Point(10, 9)
        Me.grdEffectiveDate.MainView = Me.gdvEffectiveDate
        Me.grdEffectiveDate.Name = "grdEffectiveDate"
        Me.grdEffectiveDate.NextControl = Nothing
        Me.grdEffectiveDate.PreviousControl = Nothing
        Me.grdEffectiveDate.QueryObject = Nothing
        Me.grdEffectiveDate.ReadOnly = False
        Me.grdEffectiveDate.SelectFullRow = True
        Me.grdEffectiveDate.ShowTopRow = 0
        Me.grdEffectiveDate.Size = New System.Drawing.Size(472, 414)
        Me.grdEffectiveDate.TabIndex = 0
        Me.grdEffectiveDate.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gdvEffectiveDate})
        '
        'gdvEffectiveDate
        '
        Me.gdvEffectiveDate.AllowDetailRowResizing = True
        Me.gdvEffectiveDate.DontAutoResizeGridConfig = False
        Me.gdvEffectiveDate.GridControl = Me.grdEffectiveDate
        Me.gdvEffectiveDate.GridInit = Nothing
        Me.gdvEffectiveDate.Name = "gdvEffectiveDate"
        Me.gdvEffectiveDate.OptionsBehavior.Editable = False
        Me.gdvEffectiveDate.OptionsBehavior.FocusLeaveOnTab = True
        Me.gdvEffectiveDate.OptionsCustomization.AllowFilter = False
        Me.gdvEffectiveDate.OptionsCustomization.AllowGroup = False
        Me.gdvEffectiveDate.OptionsCustomization.AllowQuickHideColumns = False
        Me.gdvEffectiveDate.OptionsNavigation.EnterMoveNextColumn = True
        Me.gdvEffectiveDate.OptionsNavigation.UseTabKey = False
        Me.gdvEffectiveDate.OptionsSelection.EnableAppearanceFocusedCell = False
        Me.gdvEffectiveDate.OptionsView.ShowGroupPanel = False
        Me.gdvEffectiveDate.OptionsView.ShowIndicator = False
        Me.gdvEffectiveDate.ShowBackColourOnSelectedRows = False
        '
        'frmEffectiveDate_Listbox
        '
        Me.Appearance.Options.UseFont = True
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.CancelButton = Me.btnExit
        Me.ClientSize = New System.Drawing.Size(492, 466)
        Me.Controls.Add(Me.grdEffectiveDate)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Splitter2)
        Me.Controls.Add(Me.Splitter1)
        Me.Controls.Add(Me.pnlExit)
        Me.IconOptions.Icon = CType(resources.GetObject("frmEffectiveDate_Listbox.IconOptions.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(494, 498)
        Me.Name = "frmEffectiveDate_Listbox"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Effective Date"
        Me.Theme = ICS_DX_Controls.enumTheme.Blue
        CType(Me.pnlExit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlExit.ResumeLayout(False)
        CType(Me.Panel1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.grdEffectiveDate, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gdvEffectiveDate, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
