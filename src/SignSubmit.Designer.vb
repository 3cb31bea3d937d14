Partial Class SignSubmit
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If components IsNot Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents cbxFacility As Infragistics.Win.UltraWinGrid.UltraCombo
    Friend WithEvents cbxProgramCode As Infragistics.Win.UltraWinGrid.UltraCombo
    Friend WithEvents rbFirstTime As System.Windows.Forms.RadioButton
    Friend WithEvents rbAdditional As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents lblUsername As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents chkSavePassword As System.Windows.Forms.CheckBox
    Friend WithEvents btnSubmit As System.Windows.Forms.Button
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents lblFacilityId As System.Windows.Forms.Label
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents lblFacilityName As System.Windows.Forms.Label
    Friend WithEvents toolTip As System.Windows.Forms.ToolTip
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents statusStrip As Infragistics.Win.UltraWinStatusBar.UltraStatusBar
    <DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SignSubmit))
        Dim Appearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance2 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance7 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance8 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance9 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance3 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance4 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance5 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance6 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance10 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance11 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance12 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance13 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance14 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance15 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance16 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance17 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance18 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance19 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance20 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance21 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance22 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance23 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance24 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim UltraStatusPanel1 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel
        Dim UltraStatusPanel2 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel
        Me.lblUsername = New System.Windows.Forms.Label
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.lblPassword = New System.Windows.Forms.Label
        Me.chkSavePassword = New System.Windows.Forms.CheckBox
        Me.btnSubmit = New System.Windows.Forms.Button
        Me.txtUser = New System.Windows.Forms.TextBox
        Me.lblFacilityId = New System.Windows.Forms.Label
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnSave = New System.Windows.Forms.Button
        Me.cbxFacility = New Infragistics.Win.UltraWinGrid.UltraCombo
        Me.cbxProgramCode = New Infragistics.Win.UltraWinGrid.UltraCombo
        Me.rbFirstTime = New System.Windows.Forms.RadioButton
        Me.rbAdditional = New System.Windows.Forms.RadioButton
        Me.lblFacilityName = New System.Windows.Forms.Label
        Me.statusStrip = New Infragistics.Win.UltraWinStatusBar.UltraStatusBar
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker
        Me.Label1 = New System.Windows.Forms.Label
        CType(Me.cbxFacility, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cbxProgramCode, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.statusStrip, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblUsername
        '
        resources.ApplyResources(Me.lblUsername, "lblUsername")
        Me.lblUsername.Name = "lblUsername"
        '
        'txtPassword
        '
        resources.ApplyResources(Me.txtPassword, "txtPassword")
        Me.txtPassword.Name = "txtPassword"
        Me.toolTip.SetToolTip(Me.txtPassword, resources.GetString("txtPassword.ToolTip"))
        '
        'lblPassword
        '
        resources.ApplyResources(Me.lblPassword, "lblPassword")
        Me.lblPassword.Name = "lblPassword"
        '
        'chkSavePassword
        '
        resources.ApplyResources(Me.chkSavePassword, "chkSavePassword")
        Me.chkSavePassword.Name = "chkSavePassword"
        '
        'btnSubmit
        '
        resources.ApplyResources(Me.btnSubmit, "btnSubmit")
        Me.btnSubmit.Name = "btnSubmit"
        '
        'txtUser
        '
        resources.ApplyResources(Me.txtUser, "txtUser")
        Me.txtUser.Name = "txtUser"
        Me.toolTip.SetToolTip(Me.txtUser, resources.GetString("txtUser.ToolTip"))
        '
        'lblFacilityId
        '
        resources.ApplyResources(Me.lblFacilityId, "lblFacilityId")
        Me.lblFacilityId.Name = "lblFacilityId"
        '
        'btnSave
        '
        resources.ApplyResources(Me.btnSave, "btnSave")
        Me.btnSave.Name = "btnSave"
        Me.toolTip.SetToolTip(Me.btnSave, resources.GetString("btnSave.ToolTip"))
        '
        'cbxFacility
        '
        Appearance1.BackColor = System.Drawing.SystemColors.Window
        Appearance1.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.cbxFacility.DisplayLayout.Appearance = Appearance1
        Me.cbxFacility.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.cbxFacility.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        Appearance2.BackColor = System.Drawing.SystemColors.ActiveBorder
        Appearance2.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance2.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance2.BorderColor = System.Drawing.SystemColors.Window
        Me.cbxFacility.DisplayLayout.GroupByBox.Appearance = Appearance2
        Appearance7.ForeColor = System.Drawing.SystemColors.GrayText
        Me.cbxFacility.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance7
        Me.cbxFacility.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Appearance8.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance8.BackColor2 = System.Drawing.SystemColors.Control
        Appearance8.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance8.ForeColor = System.Drawing.SystemColors.GrayText
        Me.cbxFacility.DisplayLayout.GroupByBox.PromptAppearance = Appearance8
        Me.cbxFacility.DisplayLayout.MaxColScrollRegions = 1
        Me.cbxFacility.DisplayLayout.MaxRowScrollRegions = 1
        Appearance9.BackColor = System.Drawing.SystemColors.Window
        Appearance9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbxFacility.DisplayLayout.Override.ActiveCellAppearance = Appearance9
        Appearance3.BackColor = System.Drawing.SystemColors.Highlight
        Appearance3.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.cbxFacility.DisplayLayout.Override.ActiveRowAppearance = Appearance3
        Me.cbxFacility.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.cbxFacility.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        Appearance4.BackColor = System.Drawing.SystemColors.Window
        Me.cbxFacility.DisplayLayout.Override.CardAreaAppearance = Appearance4
        Appearance5.BorderColor = System.Drawing.Color.Silver
        Appearance5.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.cbxFacility.DisplayLayout.Override.CellAppearance = Appearance5
        Me.cbxFacility.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.cbxFacility.DisplayLayout.Override.CellPadding = 0
        Appearance6.BackColor = System.Drawing.SystemColors.Control
        Appearance6.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance6.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance6.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance6.BorderColor = System.Drawing.SystemColors.Window
        Me.cbxFacility.DisplayLayout.Override.GroupByRowAppearance = Appearance6
        resources.ApplyResources(Appearance10, "Appearance10")
        Me.cbxFacility.DisplayLayout.Override.HeaderAppearance = Appearance10
        Me.cbxFacility.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
        Me.cbxFacility.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
        Appearance11.BackColor = System.Drawing.SystemColors.Window
        Appearance11.BorderColor = System.Drawing.Color.Silver
        Me.cbxFacility.DisplayLayout.Override.RowAppearance = Appearance11
        Me.cbxFacility.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        Appearance12.BackColor = System.Drawing.SystemColors.ControlLight
        Me.cbxFacility.DisplayLayout.Override.TemplateAddRowAppearance = Appearance12
        Me.cbxFacility.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.cbxFacility.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.cbxFacility.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.cbxFacility.DropDownStyle = Infragistics.Win.UltraWinGrid.UltraComboStyle.DropDownList
        resources.ApplyResources(Me.cbxFacility, "cbxFacility")
        Me.cbxFacility.MaxDropDownItems = 10
        Me.cbxFacility.Name = "cbxFacility"
        Me.toolTip.SetToolTip(Me.cbxFacility, resources.GetString("cbxFacility.ToolTip"))
        '
        'cbxProgramCode
        '
        Appearance13.BackColor = System.Drawing.SystemColors.Window
        Appearance13.BorderColor = System.Drawing.SystemColors.InactiveCaption
        Me.cbxProgramCode.DisplayLayout.Appearance = Appearance13
        Me.cbxProgramCode.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Me.cbxProgramCode.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.[False]
        Appearance14.BackColor = System.Drawing.SystemColors.ActiveBorder
        Appearance14.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance14.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
        Appearance14.BorderColor = System.Drawing.SystemColors.Window
        Me.cbxProgramCode.DisplayLayout.GroupByBox.Appearance = Appearance14
        Appearance15.ForeColor = System.Drawing.SystemColors.GrayText
        Me.cbxProgramCode.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance15
        Me.cbxProgramCode.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
        Appearance16.BackColor = System.Drawing.SystemColors.ControlLightLight
        Appearance16.BackColor2 = System.Drawing.SystemColors.Control
        Appearance16.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance16.ForeColor = System.Drawing.SystemColors.GrayText
        Me.cbxProgramCode.DisplayLayout.GroupByBox.PromptAppearance = Appearance16
        Me.cbxProgramCode.DisplayLayout.MaxColScrollRegions = 1
        Me.cbxProgramCode.DisplayLayout.MaxRowScrollRegions = 1
        Appearance17.BackColor = System.Drawing.SystemColors.Window
        Appearance17.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cbxProgramCode.DisplayLayout.Override.ActiveCellAppearance = Appearance17
        Appearance18.BackColor = System.Drawing.SystemColors.Highlight
        Appearance18.ForeColor = System.Drawing.SystemColors.HighlightText
        Me.cbxProgramCode.DisplayLayout.Override.ActiveRowAppearance = Appearance18
        Me.cbxProgramCode.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
        Me.cbxProgramCode.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
        Appearance19.BackColor = System.Drawing.SystemColors.Window
        Me.cbxProgramCode.DisplayLayout.Override.CardAreaAppearance = Appearance19
        Appearance20.BorderColor = System.Drawing.Color.Silver
        Appearance20.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
        Me.cbxProgramCode.DisplayLayout.Override.CellAppearance = Appearance20
        Me.cbxProgramCode.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
        Me.cbxProgramCode.DisplayLayout.Override.CellPadding = 0
        Appearance21.BackColor = System.Drawing.SystemColors.Control
        Appearance21.BackColor2 = System.Drawing.SystemColors.ControlDark
        Appearance21.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
        Appearance21.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
        Appearance21.BorderColor = System.Drawing.SystemColors.Window
        Me.cbxProgramCode.DisplayLayout.Override.GroupByRowAppearance = Appearance21
        resources.ApplyResources(Appearance22, "Appearance22")
        Me.cbxProgramCode.DisplayLayout.Override.HeaderAppearance = Appearance22
        Me.cbxProgramCode.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortMulti
        Me.cbxProgramCode.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
        Appearance23.BackColor = System.Drawing.SystemColors.Window
        Appearance23.BorderColor = System.Drawing.Color.Silver
        Me.cbxProgramCode.DisplayLayout.Override.RowAppearance = Appearance23
        Me.cbxProgramCode.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.[False]
        Appearance24.BackColor = System.Drawing.SystemColors.ControlLight
        Me.cbxProgramCode.DisplayLayout.Override.TemplateAddRowAppearance = Appearance24
        Me.cbxProgramCode.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
        Me.cbxProgramCode.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
        Me.cbxProgramCode.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
        Me.cbxProgramCode.DropDownStyle = Infragistics.Win.UltraWinGrid.UltraComboStyle.DropDownList
        resources.ApplyResources(Me.cbxProgramCode, "cbxProgramCode")
        Me.cbxProgramCode.Name = "cbxProgramCode"
        Me.toolTip.SetToolTip(Me.cbxProgramCode, resources.GetString("cbxProgramCode.ToolTip"))
        '
        'rbFirstTime
        '
        resources.ApplyResources(Me.rbFirstTime, "rbFirstTime")
        Me.rbFirstTime.Name = "rbFirstTime"
        Me.rbFirstTime.TabStop = True
        Me.toolTip.SetToolTip(Me.rbFirstTime, resources.GetString("rbFirstTime.ToolTip"))
        Me.rbFirstTime.UseVisualStyleBackColor = True
        '
        'rbAdditional
        '
        resources.ApplyResources(Me.rbAdditional, "rbAdditional")
        Me.rbAdditional.Name = "rbAdditional"
        Me.rbAdditional.TabStop = True
        Me.rbAdditional.UseVisualStyleBackColor = True
        '
        'lblFacilityName
        '
        resources.ApplyResources(Me.lblFacilityName, "lblFacilityName")
        Me.lblFacilityName.Name = "lblFacilityName"
        '
        'statusStrip
        '
        resources.ApplyResources(Me.statusStrip, "statusStrip")
        Me.statusStrip.Name = "statusStrip"
        UltraStatusPanel1.Key = "statusText"
        UltraStatusPanel1.Width = 200
        UltraStatusPanel2.Key = "progressBar"
        UltraStatusPanel2.Style = Infragistics.Win.UltraWinStatusBar.PanelStyle.ProgressBar
        UltraStatusPanel2.Visible = False
        Me.statusStrip.Panels.AddRange(New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel() {UltraStatusPanel1, UltraStatusPanel2})
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'SignSubmit
        '
        Me.AcceptButton = Me.btnSave
        resources.ApplyResources(Me, "$this")
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.rbAdditional)
        Me.Controls.Add(Me.rbFirstTime)
        Me.Controls.Add(Me.cbxProgramCode)
        Me.Controls.Add(Me.cbxFacility)
        Me.Controls.Add(Me.statusStrip)
        Me.Controls.Add(Me.lblFacilityName)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.lblFacilityId)
        Me.Controls.Add(Me.btnSubmit)
        Me.Controls.Add(Me.chkSavePassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblUsername)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.lblPassword)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SignSubmit"
        CType(Me.cbxFacility, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cbxProgramCode, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.statusStrip, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
