<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dialogLicenseAgreement
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
	  Try
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
			lcs = Nothing
        End If
		Finally
		MyBase.Dispose(disposing)
	End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Me.dsgrbtn = New System.Windows.Forms.Button()
    Me.lcs = New System.Windows.Forms.TextBox()
    Me.ch1 = New System.Windows.Forms.CheckBox()
	Me.bgn = New System.Windows.Forms.Panel()
    Me.bgn.SuspendLayout(	)
	Me.SuspendLayout()
	'
    'dsgrbtn
    '
    Me.dsgrbtn.Anchor = System.Windows.Forms.AnchorStyles.Right
    Me.dsgrbtn.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.dsgrbtn.Location = New System.Drawing.Point(515, 8)
    Me.dsgrbtn.Name = "dsgrbtn"
    Me.dsgrbtn.Size = New System.Drawing.Size(67, 23)
    Me.dsgrbtn.TabIndex = 1
    Me.dsgrbtn.Text = get_translation("I disagree")
    '
    'lcs
    '
    Me.lcs.BackColor = System.Drawing.SystemColors.ControlLightLight
    Me.lcs.BorderStyle = System.Windows.Forms.BorderStyle.None
    Me.lcs.Cursor = System.Windows.Forms.Cursors.Default
    Me.lcs.Dock = System.Windows.Forms.DockStyle.Fill
	Me.lcs.Font = New System.Drawing.Font(usedFont, 8.25!)
    Me.lcs.Location = New System.Drawing.Point(0, 0)
    Me.lcs.Multiline = True
    Me.lcs.Name = "lcs"
    Me.lcs.ReadOnly = True
    Me.lcs.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    Me.lcs.Size = New System.Drawing.Size(594, 337)
    Me.lcs.TabIndex = 1
    '
    'ch1
    '
    Me.ch1.Anchor = System.Windows.Forms.AnchorStyles.Left
    Me.ch1.AutoSize = True
    Me.ch1.Location = New System.Drawing.Point(12, 12)
    Me.ch1.Name = "ch1"
    Me.ch1.Size = New System.Drawing.Size(405, 17)
    Me.ch1.TabIndex = 2
    Me.ch1.Text = get_translation("I acknowledge that I have read and accepted this license terms and agreements")
    Me.ch1.UseVisualStyleBackColor = true
    '
    'bgn
    '
    Me.bgn.BackColor = System.Drawing.SystemColors.Control
    Me.bgn.Controls.Add(ch1)
    Me.bgn.Controls.Add(dsgrbtn)
    Me.bgn.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.bgn.Location = New System.Drawing.Point(0, 337)
    Me.bgn.Name = "bgn"
    Me.bgn.Size = New System.Drawing.Size(594, 38)
    Me.bgn.TabIndex = 34
    '
    'windows_license_agreement
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.CancelButton = dsgrbtn
    Me.ClientSize = New System.Drawing.Size(594, 375)
    Me.Controls.Add(lcs)
    Me.Controls.Add(bgn)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.ImeMode = System.Windows.Forms.ImeMode.Off
    Me.MaximizeBox = false
    Me.MinimizeBox = false
    Me.Name = "windows_license_agreement"
	Me.Icon = My.Resources.Resources.icon
    Me.TopMost = True
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Text = get_translation("License Agreement")
	Me.bgn.ResumeLayout(	false)
	Me.bgn.PerformLayout(	)
	Me.ResumeLayout(false)
	Me.PerformLayout()
    End Sub
	Friend WithEvents dsgrbtn As System.Windows.Forms.Button
    Friend WithEvents lcs As System.Windows.Forms.TextBox
    Friend WithEvents ch1 As System.Windows.Forms.CheckBox
	Friend WithEvents bgn As System.Windows.Forms.Panel
End Class
