<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class windowLicense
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
        Me.lcs = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'lcs
        '
        Me.lcs.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.lcs.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lcs.Cursor = System.Windows.Forms.Cursors.Default
        Me.lcs.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lcs.Location = New System.Drawing.Point(0, 0)
        Me.lcs.Multiline = True
        Me.lcs.Name = "lcs"
        Me.lcs.ReadOnly = True
        Me.lcs.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.lcs.ShortcutsEnabled = False
        Me.lcs.Size = New System.Drawing.Size(594, 372)
        Me.lcs.TabIndex = 0
        '
        'windows_license
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(594, 372)
        Me.Controls.Add(Me.lcs)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = My.Resources.Resources.icon
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(600, 400)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(600, 400)
        Me.Name = "windows_license"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = library.get_translation("License")
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lcs As System.Windows.Forms.TextBox
End Class
