<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dialogUpdates
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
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
        Me.b1 = New System.Windows.Forms.Button
        Me.bt2 = New System.Windows.Forms.Button
        Me.gb1 = New System.Windows.Forms.GroupBox
        Me.lb3 = New System.Windows.Forms.Label
        Me.lb4 = New System.Windows.Forms.Label
        Me.rb3 = New System.Windows.Forms.RadioButton
        Me.rb2 = New System.Windows.Forms.RadioButton
        Me.rb1 = New System.Windows.Forms.RadioButton
        Me.fp1 = New System.Windows.Forms.FlowLayoutPanel
        Me.u1 = New GalroLix.Controls.TextBoxes.TextBox
        Me.lb9 = New GalroLix.Controls.LinkLabel
        Me.u2 = New GalroLix.Controls.TextBoxes.TextBox
        Me.lb10 = New GalroLix.Controls.LinkLabel
        Me.hl1 = New GalroLix.Controls.HeaderLabel
        Me.ls1 = New GalroLix.Controls.LineSeparator
        Me.gb1.SuspendLayout()
        Me.fp1.SuspendLayout()
        Me.SuspendLayout()
        '
        'b1
        '
        Me.b1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.b1.AutoSize = True
        Me.b1.Enabled = False
        Me.b1.Location = New System.Drawing.Point(457, 251)
        Me.b1.Name = "b1"
        Me.b1.Size = New System.Drawing.Size(75, 23)
        Me.b1.TabIndex = 1
        Me.b1.Text = Global.GalroLix.library.get_translation("OK")
        Me.b1.UseVisualStyleBackColor = True
        '
        'bt2
        '
        Me.bt2.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.bt2.AutoSize = True
        Me.bt2.Location = New System.Drawing.Point(538, 251)
        Me.bt2.Name = "bt2"
        Me.bt2.Size = New System.Drawing.Size(75, 23)
        Me.bt2.TabIndex = 9
        Me.bt2.Text = Global.GalroLix.library.get_translation("Cancel")
        Me.bt2.UseVisualStyleBackColor = True
        '
        'gb1
        '
        Me.gb1.Controls.Add(Me.u1)
        Me.gb1.Controls.Add(Me.lb3)
        Me.gb1.Controls.Add(Me.lb9)
        Me.gb1.Controls.Add(Me.lb4)
        Me.gb1.Controls.Add(Me.u2)
        Me.gb1.Enabled = False
        Me.fp1.SetFlowBreak(Me.gb1, True)
        Me.gb1.Location = New System.Drawing.Point(21, 55)
        Me.gb1.Margin = New System.Windows.Forms.Padding(21, 6, 3, 6)
        Me.gb1.Name = "gb1"
        Me.gb1.Size = New System.Drawing.Size(580, 99)
        Me.gb1.TabIndex = 4
        Me.gb1.TabStop = False
        Me.gb1.Text = Global.GalroLix.library.get_translation("Account credentials")
        '
        'lb3
        '
        Me.lb3.AutoEllipsis = True
        Me.lb3.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lb3.Location = New System.Drawing.Point(6, 16)
        Me.lb3.Name = "lb3"
        Me.lb3.Size = New System.Drawing.Size(63, 25)
        Me.lb3.TabIndex = 7
        Me.lb3.Text = Global.GalroLix.library.get_translation("Username") & ":"
        Me.lb3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lb4
        '
        Me.lb4.AutoEllipsis = True
        Me.lb4.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lb4.Location = New System.Drawing.Point(6, 47)
        Me.lb4.Name = "lb4"
        Me.lb4.Size = New System.Drawing.Size(63, 25)
        Me.lb4.TabIndex = 8
        Me.lb4.Text = Global.GalroLix.library.get_translation("Password:")
        Me.lb4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'rb3
        '
        Me.rb3.AutoSize = True
        Me.rb3.Location = New System.Drawing.Point(3, 163)
        Me.rb3.Name = "rb3"
        Me.rb3.Size = New System.Drawing.Size(143, 17)
        Me.rb3.TabIndex = 8
        Me.rb3.TabStop = True
        Me.rb3.Text = Global.GalroLix.library.get_translation("Never check for updates")
        Me.rb3.UseVisualStyleBackColor = True
        '
        'rb2
        '
        Me.rb2.AutoSize = True
        Me.fp1.SetFlowBreak(Me.rb2, True)
        Me.rb2.Location = New System.Drawing.Point(3, 3)
        Me.rb2.Margin = New System.Windows.Forms.Padding(3, 3, 3, 6)
        Me.rb2.Name = "rb2"
        Me.rb2.Size = New System.Drawing.Size(185, 17)
        Me.rb2.TabIndex = 2
        Me.rb2.TabStop = True
        Me.rb2.Text = Global.GalroLix.library.get_translation("Notify when updates are available")
        Me.rb2.UseVisualStyleBackColor = True
        '
        'rb1
        '
        Me.rb1.AutoSize = True
        Me.rb1.Dock = System.Windows.Forms.DockStyle.Left
        Me.rb1.Location = New System.Drawing.Point(3, 29)
        Me.rb1.Name = "rb1"
        Me.rb1.Size = New System.Drawing.Size(233, 17)
        Me.rb1.TabIndex = 3
        Me.rb1.TabStop = True
        Me.rb1.Text = Global.GalroLix.library.get_translation("Install updates automatically (recommended)")
        Me.rb1.UseVisualStyleBackColor = True
        '
        'fp1
        '
        Me.fp1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fp1.Controls.Add(Me.rb2)
        Me.fp1.Controls.Add(Me.rb1)
        Me.fp1.Controls.Add(Me.lb10)
        Me.fp1.Controls.Add(Me.gb1)
        Me.fp1.Controls.Add(Me.rb3)
        Me.fp1.Location = New System.Drawing.Point(12, 51)
        Me.fp1.Name = "fp1"
        Me.fp1.Size = New System.Drawing.Size(615, 184)
        Me.fp1.TabIndex = 101
        '
        'u1
        '
        Me.u1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.u1.Location = New System.Drawing.Point(75, 19)
        Me.u1.MaxLength = 16
        Me.u1.Name = "u1"
        Me.u1.Size = New System.Drawing.Size(239, 20)
        Me.u1.Cue = Global.GalroLix.library.get_translation("Username used for sign in")
        Me.u1.TabIndex = 5
        '
        'lb9
        '
        Me.lb9.AutoSize = True
        Me.lb9.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.lb9.Location = New System.Drawing.Point(74, 77)
        Me.lb9.Name = "lb9"
        Me.lb9.Size = New System.Drawing.Size(95, 13)
        Me.lb9.TabIndex = 7
        Me.lb9.Text = Global.GalroLix.library.get_translation("Create an account")
        '
        'u2
        '
        Me.u2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.u2.Location = New System.Drawing.Point(75, 50)
        Me.u2.MaxLength = 20
        Me.u2.Name = "u2"
        Me.u2.PasswordChar = Global.Microsoft.VisualBasic.ChrW(8226)
        Me.u2.Size = New System.Drawing.Size(239, 20)
        Me.u2.Cue = Global.GalroLix.library.get_translation("Password used for sign in")
        Me.u2.TabIndex = 6
        '
        'lb10
        '
        Me.lb10.AutoSize = True
        Me.lb10.Dock = System.Windows.Forms.DockStyle.Left
        Me.fp1.SetFlowBreak(Me.lb10, True)
        Me.lb10.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.lb10.Location = New System.Drawing.Point(242, 26)
        Me.lb10.Name = "lb10"
        Me.lb10.Size = New System.Drawing.Size(86, 23)
        Me.lb10.TabIndex = 9
        Me.lb10.Text = Global.GalroLix.library.get_translation("Change account")
        Me.lb10.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lb10.Visible = False
        '
        'hl1
        '
        Me.hl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.hl1.Location = New System.Drawing.Point(0, 0)
        Me.hl1.MinimumSize = New System.Drawing.Size(50, 45)
        Me.hl1.Name = "hl1"
        Me.hl1.Size = New System.Drawing.Size(627, 45)
        Me.hl1.TabIndex = 100
        Me.hl1.TabStop = False
        Me.hl1.Text = Global.GalroLix.library.get_translation("Choose how GalroLix updates")
        '
        'ls1
        '
        Me.ls1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ls1.Location = New System.Drawing.Point(0, 241)
        Me.ls1.MinimumSize = New System.Drawing.Size(50, 2)
        Me.ls1.Name = "ls1"
        Me.ls1.Size = New System.Drawing.Size(627, 2)
        Me.ls1.TabIndex = 100
        Me.ls1.TabStop = False
        '
        'dialogUpdates
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(627, 283)
        Me.Controls.Add(Me.fp1)
        Me.Controls.Add(Me.hl1)
        Me.Controls.Add(Me.ls1)
        Me.Controls.Add(Me.b1)
        Me.Controls.Add(Me.bt2)
        Me.Icon = My.Resources.Resources.iconUpdate
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "dialogUpdates"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = Global.GalroLix.library.get_translation("Update Options")
        Me.gb1.ResumeLayout(False)
        Me.gb1.PerformLayout()
        Me.fp1.ResumeLayout(False)
        Me.fp1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents b1 As System.Windows.Forms.Button
    Friend WithEvents bt2 As System.Windows.Forms.Button
    Friend ls1 As GalroLix.Controls.LineSeparator
    Friend WithEvents hl1 As GalroLix.Controls.HeaderLabel
    Friend WithEvents rb3 As System.Windows.Forms.RadioButton
    Friend WithEvents rb2 As System.Windows.Forms.RadioButton
    Friend WithEvents rb1 As System.Windows.Forms.RadioButton
    Friend WithEvents u1 As GalroLix.Controls.TextBoxes.TextBox
    Friend WithEvents lb3 As System.Windows.Forms.Label
    Friend WithEvents lb4 As System.Windows.Forms.Label
    Friend WithEvents u2 As GalroLix.Controls.TextBoxes.TextBox
    Friend WithEvents lb9 As GalroLix.Controls.LinkLabel
    Friend WithEvents gb1 As System.Windows.Forms.GroupBox
    Friend WithEvents lb10 As GalroLix.Controls.LinkLabel
    Friend WithEvents fp1 As System.Windows.Forms.FlowLayoutPanel

End Class
