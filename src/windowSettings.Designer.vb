<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class windowSettings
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
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.tt1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.menu_other = New System.Windows.Forms.ContextMenu()
        Me.menustrip_other_updates = New System.Windows.Forms.MenuItem()
        Me.pn1 = New GalroLix.Controls.Panel()
        Me.fp4 = New System.Windows.Forms.FlowLayoutPanel()
        Me.rb15 = New System.Windows.Forms.RadioButton()
        Me.rb16 = New System.Windows.Forms.RadioButton()
        Me.rb17 = New System.Windows.Forms.RadioButton()
        Me.rb18 = New System.Windows.Forms.RadioButton()
        Me.ne4 = New GalroLix.Controls.InPlaceNotify()
        Me.ne3 = New GalroLix.Controls.InPlaceNotify()
        Me.gp4 = New GalroLix.Controls.GroupHeader()
        Me.fp3 = New System.Windows.Forms.FlowLayoutPanel()
        Me.rb7 = New System.Windows.Forms.RadioButton()
        Me.rb11 = New System.Windows.Forms.RadioButton()
        Me.rb13 = New System.Windows.Forms.RadioButton()
        Me.rb14 = New System.Windows.Forms.RadioButton()
        Me.rb12 = New System.Windows.Forms.RadioButton()
        Me.rb19 = New System.Windows.Forms.RadioButton()
        Me.rb20 = New System.Windows.Forms.RadioButton()
        Me.cb10 = New System.Windows.Forms.CheckBox()
        Me.ne1 = New GalroLix.Controls.InPlaceNotify()
        Me.ne2 = New GalroLix.Controls.InPlaceNotify()
        Me.gp3 = New GalroLix.Controls.GroupHeader()
        Me.fp2 = New System.Windows.Forms.FlowLayoutPanel()
        Me.rb9 = New System.Windows.Forms.RadioButton()
        Me.rb1 = New System.Windows.Forms.RadioButton()
        Me.rb6 = New System.Windows.Forms.RadioButton()
        Me.rb5 = New System.Windows.Forms.RadioButton()
        Me.cb3 = New System.Windows.Forms.CheckBox()
        Me.cb2 = New System.Windows.Forms.CheckBox()
        Me.cb1 = New System.Windows.Forms.CheckBox()
        Me.ne5 = New GalroLix.Controls.InPlaceNotify()
        Me.gp2 = New GalroLix.Controls.GroupHeader()
        Me.fp1 = New System.Windows.Forms.FlowLayoutPanel()
        Me.rb8 = New System.Windows.Forms.RadioButton()
        Me.rb2 = New System.Windows.Forms.RadioButton()
        Me.rb3 = New System.Windows.Forms.RadioButton()
        Me.cb5 = New System.Windows.Forms.CheckBox()
        Me.cb4 = New System.Windows.Forms.CheckBox()
        Me.gp1 = New GalroLix.Controls.GroupHeader()
        Me.actionmenu = New GalroLix.Controls.ToolStrip()
        Me.b_toggleoff = New System.Windows.Forms.ToolStripButton()
        Me.b_help = New System.Windows.Forms.ToolStripButton()
        Me.b_more = New System.Windows.Forms.ToolStripButton()
        Me.pb1 = New GalroLix.Controls.ToolStripProgressBar()
        Me.pb2 = New System.Windows.Forms.ToolStripProgressBar()
        Me.pn1.SuspendLayout()
        Me.fp4.SuspendLayout()
        Me.fp3.SuspendLayout()
        Me.fp2.SuspendLayout()
        Me.fp1.SuspendLayout()
        Me.actionmenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'menu_other
        '
        Me.menu_other.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.menustrip_other_updates})
        '
        'menustrip_other_updates
        '
        Me.menustrip_other_updates.Index = 0
        Me.menustrip_other_updates.Text = library.get_translation("Update options")
        '
        'pn1
        '
        Me.pn1.AutoScroll = True
        Me.pn1.BackColor = System.Drawing.Color.White
        Me.pn1.Controls.Add(Me.fp4)
        Me.pn1.Controls.Add(Me.ne4)
        Me.pn1.Controls.Add(Me.ne3)
        Me.pn1.Controls.Add(Me.gp4)
        Me.pn1.Controls.Add(Me.fp3)
        Me.pn1.Controls.Add(Me.ne1)
        Me.pn1.Controls.Add(Me.ne2)
        Me.pn1.Controls.Add(Me.gp3)
        Me.pn1.Controls.Add(Me.fp2)
        Me.pn1.Controls.Add(Me.ne5)
        Me.pn1.Controls.Add(Me.gp2)
        Me.pn1.Controls.Add(Me.fp1)
        Me.pn1.Controls.Add(Me.gp1)
        Me.pn1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pn1.ForeColor = System.Drawing.Color.Black
        Me.pn1.Location = New System.Drawing.Point(0, 32)
        Me.pn1.Name = "pn1"
        Me.pn1.Padding = New System.Windows.Forms.Padding(10, 0, 10, 0)
        Me.pn1.Size = New System.Drawing.Size(764, 330)
        Me.pn1.TabIndex = 0
        '
        'fp4
        '
        Me.fp4.AutoSize = True
        Me.fp4.Controls.Add(Me.rb15)
        Me.fp4.Controls.Add(Me.rb16)
        Me.fp4.Controls.Add(Me.rb17)
        Me.fp4.Controls.Add(Me.rb18)
        Me.fp4.Dock = System.Windows.Forms.DockStyle.Top
        Me.fp4.Location = New System.Drawing.Point(10, 1113)
        Me.fp4.Name = "fp4"
        Me.fp4.Size = New System.Drawing.Size(727, 212)
        Me.fp4.TabIndex = 32
        '
        'rb15
        '
        Me.rb15.Checked = True
        Me.rb15.Image = My.Resources.Resources.effect_none_menu
        Me.rb15.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb15.Location = New System.Drawing.Point(3, 3)
        Me.rb15.Name = "rb15"
        Me.rb15.Size = New System.Drawing.Size(235, 100)
        Me.rb15.TabIndex = 33
        Me.rb15.Text = library.get_translation("Multi-effects only")
        Me.rb15.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb15.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb15, library.get_translation("Only multiple choice effects will be enabled") & ".")
        Me.rb15.UseMnemonic = False
        Me.rb15.UseVisualStyleBackColor = True
        '
        'rb16
        '
        Me.rb16.Image = My.Resources.Resources.effect_menu_fold
        Me.rb16.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb16.Location = New System.Drawing.Point(244, 3)
        Me.rb16.Name = "rb16"
        Me.rb16.Size = New System.Drawing.Size(235, 100)
        Me.rb16.TabIndex = 34
        Me.rb16.Text = library.get_translation("Fold")
        Me.rb16.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb16.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb16, library.get_translation("Hides start menu by folding up vertically, and unfolds when showing") & ".")
        Me.rb16.UseMnemonic = False
        Me.rb16.UseVisualStyleBackColor = True
        '
        'rb17
        '
        Me.rb17.Image = My.Resources.Resources.effect_menu_jellify
        Me.rb17.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb17.Location = New System.Drawing.Point(485, 3)
        Me.rb17.Name = "rb17"
        Me.rb17.Size = New System.Drawing.Size(235, 100)
        Me.rb17.TabIndex = 35
        Me.rb17.Text = library.get_translation("Jellify")
        Me.rb17.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb17.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb17, library.get_translation("Perspectively wiggles start menu in when showing, and out when hiding") & ".")
        Me.rb17.UseMnemonic = False
        Me.rb17.UseVisualStyleBackColor = True
        '
        'rb18
        '
        Me.rb18.Image = My.Resources.Resources.effect_menu_aurora
        Me.rb18.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb18.Location = New System.Drawing.Point(3, 109)
        Me.rb18.Name = "rb18"
        Me.rb18.Size = New System.Drawing.Size(235, 100)
        Me.rb18.TabIndex = 36
        Me.rb18.Text = library.get_translation("Aurora")
        Me.rb18.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb18.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb18, library.get_translation("Start menu diffusingly fades in when showing, and out when hiding") & ".")
        Me.rb18.UseMnemonic = False
        Me.rb18.UseVisualStyleBackColor = True
        '
        'ne4
        '
        Me.ne4.Dock = System.Windows.Forms.DockStyle.Top
        Me.ne4.Location = New System.Drawing.Point(10, 1079)
        Me.ne4.Name = "ne4"
        Me.ne4.Size = New System.Drawing.Size(727, 34)
        Me.ne4.Style = GalroLix.Controls.InPlaceNotify.styles.[Warning]
        Me.ne4.TabIndex = 31
        Me.ne4.TabStop = False
        Me.ne4.Text = library.get_translation("Effects below modify start menu opening and closing behaviour") & "."
        Me.tt1.SetToolTip(Me.ne4, library.get_translation("Those effects change how start menu behaves when opening and closing") & ".")
        '
        'ne3
        '
        Me.ne3.Dock = System.Windows.Forms.DockStyle.Top
        Me.ne3.Location = New System.Drawing.Point(10, 1045)
        Me.ne3.Name = "ne3"
        Me.ne3.Size = New System.Drawing.Size(727, 34)
        Me.ne3.Style = GalroLix.Controls.InPlaceNotify.styles.[Error]
        Me.ne3.TabIndex = 30
        Me.ne3.TabStop = False
        Me.ne3.Text = library.get_translation("Methods required by effects bellow are not supported on this machine") & "."
        Me.tt1.SetToolTip(Me.ne3, library.get_translation("Effects are unavailable as one or more of methods required by effects below is not supported on this machine") & ".")
        Me.ne3.Visible = False
        '
        'gp4
        '
        Me.gp4.Counter = 3
        Me.gp4.Dock = System.Windows.Forms.DockStyle.Top
        Me.gp4.Line = True
        Me.gp4.Location = New System.Drawing.Point(10, 1022)
        Me.gp4.MinimumSize = New System.Drawing.Size(50, 10)
        Me.gp4.Name = "gp4"
        Me.gp4.ShowCounter = True
        Me.gp4.Size = New System.Drawing.Size(727, 23)
        Me.gp4.Subgroup = False
        Me.gp4.TabIndex = 29
        Me.gp4.TabStop = False
        Me.gp4.Text = library.get_translation("Start menu")
        Me.tt1.SetToolTip(Me.gp4, library.get_translation("Effects which apply to minimized, restored, closed or created windows"))
        '
        'fp3
        '
        Me.fp3.AutoSize = True
        Me.fp3.Controls.Add(Me.rb7)
        Me.fp3.Controls.Add(Me.rb11)
        Me.fp3.Controls.Add(Me.rb13)
        Me.fp3.Controls.Add(Me.rb14)
        Me.fp3.Controls.Add(Me.rb12)
        Me.fp3.Controls.Add(Me.rb19)
        Me.fp3.Controls.Add(Me.rb20)
        Me.fp3.Controls.Add(Me.cb10)
        Me.fp3.Dock = System.Windows.Forms.DockStyle.Top
        Me.fp3.Location = New System.Drawing.Point(10, 704)
        Me.fp3.Name = "fp3"
        Me.fp3.Size = New System.Drawing.Size(727, 318)
        Me.fp3.TabIndex = 20
        '
        'rb7
        '
        Me.rb7.Checked = True
        Me.rb7.Image = My.Resources.Resources.effect_none
        Me.rb7.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb7.Location = New System.Drawing.Point(3, 3)
        Me.rb7.Name = "rb7"
        Me.rb7.Size = New System.Drawing.Size(235, 100)
        Me.rb7.TabIndex = 21
        Me.rb7.Text = library.get_translation("System and multi-effects only")
        Me.rb7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb7.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb7, library.get_translation("Only system and multiple choice effects will be enabled") & ".")
        Me.rb7.UseMnemonic = False
        Me.rb7.UseVisualStyleBackColor = True
        '
        'rb11
        '
        Me.rb11.Image = My.Resources.Resources.effect_fold
        Me.rb11.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb11.Location = New System.Drawing.Point(244, 3)
        Me.rb11.Name = "rb11"
        Me.rb11.Size = New System.Drawing.Size(235, 100)
        Me.rb11.TabIndex = 22
        Me.rb11.Text = library.get_translation("Fold")
        Me.rb11.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb11.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb11, library.get_translation("Hides windows by folding up horizontally, and unfolds when showing") & ".")
        Me.rb11.UseMnemonic = False
        Me.rb11.UseVisualStyleBackColor = True
        '
        'rb13
        '
        Me.rb13.Image = My.Resources.Resources.effect_liquify
        Me.rb13.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb13.Location = New System.Drawing.Point(485, 3)
        Me.rb13.Name = "rb13"
        Me.rb13.Size = New System.Drawing.Size(235, 100)
        Me.rb13.TabIndex = 23
        Me.rb13.Text = library.get_translation("Liquify")
        Me.rb13.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb13.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb13, library.get_translation("Liquifies (melts) windows when hiding, and solidifies (by filling up) when showing") & ".")
        Me.rb13.UseMnemonic = False
        Me.rb13.UseVisualStyleBackColor = True
        '
        'rb14
        '
        Me.rb14.Image = My.Resources.Resources.effect_twirl
        Me.rb14.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb14.Location = New System.Drawing.Point(3, 109)
        Me.rb14.Name = "rb14"
        Me.rb14.Size = New System.Drawing.Size(235, 100)
        Me.rb14.TabIndex = 24
        Me.rb14.Text = library.get_translation("Twirl")
        Me.rb14.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb14.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb14, library.get_translation("Twirls windows in when hiding, and out when showing") & ".")
        Me.rb14.UseMnemonic = False
        Me.rb14.UseVisualStyleBackColor = True
        '
        'rb12
        '
        Me.rb12.Image = My.Resources.Resources.effect_jellify
        Me.rb12.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb12.Location = New System.Drawing.Point(244, 109)
        Me.rb12.Name = "rb12"
        Me.rb12.Size = New System.Drawing.Size(235, 100)
        Me.rb12.TabIndex = 25
        Me.rb12.Text = library.get_translation("Jellify")
        Me.rb12.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb12.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb12, library.get_translation("Perspectively wiggles window in when showing, and out when hiding") & ".")
        Me.rb12.UseMnemonic = False
        Me.rb12.UseVisualStyleBackColor = True
        '
        'rb19
        '
        Me.rb19.Image = My.Resources.Resources.effect_aurora
        Me.rb19.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb19.Location = New System.Drawing.Point(485, 109)
        Me.rb19.Name = "rb19"
        Me.rb19.Size = New System.Drawing.Size(235, 100)
        Me.rb19.TabIndex = 26
        Me.rb19.Text = library.get_translation("Aurora")
        Me.rb19.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb19.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb19, library.get_translation("Window diffusingly fades in when showing, and out when hiding") & ".")
        Me.rb19.UseMnemonic = False
        Me.rb19.UseVisualStyleBackColor = True
        '
        'rb20
        '
        Me.rb20.Image = My.Resources.Resources.effect_shuffle
        Me.rb20.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb20.Location = New System.Drawing.Point(3, 215)
        Me.rb20.Name = "rb20"
        Me.rb20.Size = New System.Drawing.Size(235, 100)
        Me.rb20.TabIndex = 27
        Me.rb20.Text = library.get_translation("Shuffle")
        Me.rb20.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb20.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb20, library.get_translation("Fades in and shuffles window parts out when showing, and stacks those while fading out when hiding") & ".")
        Me.rb20.UseMnemonic = False
        Me.rb20.UseVisualStyleBackColor = True
        '
        'cb10
        '
        Me.cb10.Image = My.Resources.Resources.effect_puff
        Me.cb10.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cb10.Location = New System.Drawing.Point(244, 215)
        Me.cb10.Name = "cb10"
        Me.cb10.Size = New System.Drawing.Size(235, 100)
        Me.cb10.TabIndex = 28
        Me.cb10.Text = library.get_translation("Close puff")
        Me.cb10.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.cb10, library.get_translation("Displays puff cloud below cursor when window is closed") & ".")
        Me.cb10.UseVisualStyleBackColor = True
        '
        'ne1
        '
        Me.ne1.Dock = System.Windows.Forms.DockStyle.Top
        Me.ne1.Location = New System.Drawing.Point(10, 670)
        Me.ne1.Name = "ne1"
        Me.ne1.Size = New System.Drawing.Size(727, 34)
        Me.ne1.Style = GalroLix.Controls.InPlaceNotify.styles.[Warning]
        Me.ne1.TabIndex = 19
        Me.ne1.TabStop = False
        Me.ne1.Text = library.get_translation("Effects below modify windows minimize, restore, close and create behaviour") & "."
        Me.tt1.SetToolTip(Me.ne1, library.get_translation("Those effects change how windows behave when minimized, restored, closed or created") & ".")
        '
        'ne2
        '
        Me.ne2.Dock = System.Windows.Forms.DockStyle.Top
        Me.ne2.Location = New System.Drawing.Point(10, 636)
        Me.ne2.Name = "ne2"
        Me.ne2.Size = New System.Drawing.Size(727, 34)
        Me.ne2.Style = GalroLix.Controls.InPlaceNotify.styles.[Error]
        Me.ne2.TabIndex = 18
        Me.ne2.TabStop = False
        Me.ne2.Text = library.get_translation("Methods required by some effects bellow are not supported on this machine") & "."
        Me.tt1.SetToolTip(Me.ne2, library.get_translation("Some effects are unavailable as one or more of methods required by effects below is not supported on this machine") & ".")
        Me.ne2.Visible = False
        '
        'gp3
        '
        Me.gp3.Counter = 7
        Me.gp3.Dock = System.Windows.Forms.DockStyle.Top
        Me.gp3.Line = True
        Me.gp3.Location = New System.Drawing.Point(10, 613)
        Me.gp3.MinimumSize = New System.Drawing.Size(50, 10)
        Me.gp3.Name = "gp3"
        Me.gp3.ShowCounter = True
        Me.gp3.Size = New System.Drawing.Size(727, 23)
        Me.gp3.Subgroup = False
        Me.gp3.TabIndex = 17
        Me.gp3.TabStop = False
        Me.gp3.Text = library.get_translation("Windows minimize, restore, close and create")
        Me.tt1.SetToolTip(Me.gp3, library.get_translation("Effects which apply to minimized, restored, closed or created windows"))
        '
        'fp2
        '
        Me.fp2.AutoSize = True
        Me.fp2.Controls.Add(Me.rb9)
        Me.fp2.Controls.Add(Me.rb1)
        Me.fp2.Controls.Add(Me.rb6)
        Me.fp2.Controls.Add(Me.rb5)
        Me.fp2.Controls.Add(Me.cb3)
        Me.fp2.Controls.Add(Me.cb2)
        Me.fp2.Controls.Add(Me.cb1)
        Me.fp2.Dock = System.Windows.Forms.DockStyle.Top
        Me.fp2.Location = New System.Drawing.Point(10, 295)
        Me.fp2.Margin = New System.Windows.Forms.Padding(0)
        Me.fp2.Name = "fp2"
        Me.fp2.Size = New System.Drawing.Size(727, 318)
        Me.fp2.TabIndex = 9
        '
        'rb9
        '
        Me.rb9.Checked = True
        Me.rb9.Image = My.Resources.Resources.effect_none
        Me.rb9.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb9.Location = New System.Drawing.Point(3, 3)
        Me.rb9.Name = "rb9"
        Me.rb9.Size = New System.Drawing.Size(235, 100)
        Me.rb9.TabIndex = 10
        Me.rb9.Text = library.get_translation("Multi-effects only")
        Me.rb9.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb9.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb9, library.get_translation("Only multiple choice effects will be enabled") & ".")
        Me.rb9.UseVisualStyleBackColor = True
        '
        'rb1
        '
        Me.rb1.Image = My.Resources.Resources.effect_fade
        Me.rb1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb1.Location = New System.Drawing.Point(244, 3)
        Me.rb1.Name = "rb1"
        Me.rb1.Size = New System.Drawing.Size(235, 100)
        Me.rb1.TabIndex = 11
        Me.rb1.Text = library.get_translation("Fade on move or resize")
        Me.rb1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb1, library.get_translation("Fades window transparent while its moved or resized") & ".")
        Me.rb1.UseVisualStyleBackColor = True
        '
        'rb6
        '
        Me.rb6.Image = My.Resources.Resources.effect_warp
        Me.rb6.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb6.Location = New System.Drawing.Point(485, 3)
        Me.rb6.Name = "rb6"
        Me.rb6.Size = New System.Drawing.Size(235, 100)
        Me.rb6.TabIndex = 12
        Me.rb6.Text = library.get_translation("Warp on edges")
        Me.rb6.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb6, library.get_translation("Horizontally warps window to opposite screen edge when moved outside its bounds") & ".")
        Me.rb6.UseVisualStyleBackColor = True
        '
        'rb5
        '
        Me.rb5.Image = My.Resources.Resources.effect_jelly
        Me.rb5.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb5.Location = New System.Drawing.Point(3, 109)
        Me.rb5.Name = "rb5"
        Me.rb5.Size = New System.Drawing.Size(235, 100)
        Me.rb5.TabIndex = 13
        Me.rb5.Text = library.get_translation("Jelly windows")
        Me.rb5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb5.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb5, library.get_translation("Makes moved window wiggle like being made from jelly") & ".")
        Me.rb5.UseVisualStyleBackColor = True
        '
        'cb3
        '
        Me.cb3.Image = My.Resources.Resources.effect_kinesis
        Me.cb3.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cb3.Location = New System.Drawing.Point(244, 109)
        Me.cb3.Name = "cb3"
        Me.cb3.Size = New System.Drawing.Size(235, 100)
        Me.cb3.TabIndex = 14
        Me.cb3.Text = library.get_translation("Keep momentum")
        Me.cb3.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.cb3, library.get_translation("Window conserves move momentum") & ".")
        Me.cb3.UseVisualStyleBackColor = True
        '
        'cb2
        '
        Me.cb2.Image = My.Resources.Resources.effect_kinetic
        Me.cb2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cb2.Location = New System.Drawing.Point(485, 109)
        Me.cb2.Name = "cb2"
        Me.cb2.Size = New System.Drawing.Size(235, 100)
        Me.cb2.TabIndex = 15
        Me.cb2.Text = library.get_translation("Push other windows")
        Me.cb2.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.cb2, library.get_translation("Makes moved or resized window push other windows") & ".")
        Me.cb2.UseVisualStyleBackColor = True
        '
        'cb1
        '
        Me.cb1.Image = My.Resources.Resources.effect_pixi
        Me.cb1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cb1.Location = New System.Drawing.Point(3, 215)
        Me.cb1.Name = "cb1"
        Me.cb1.Size = New System.Drawing.Size(235, 100)
        Me.cb1.TabIndex = 16
        Me.cb1.Text = library.get_translation("Pixie dust trail")
        Me.cb1.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.cb1, library.get_translation("Makes moved window to leave a trail of twinkling pixie dust") & ".")
        Me.cb1.UseVisualStyleBackColor = True
        '
        'ne5
        '
        Me.ne5.Dock = System.Windows.Forms.DockStyle.Top
        Me.ne5.Location = New System.Drawing.Point(10, 261)
        Me.ne5.MinimumSize = New System.Drawing.Size(100, 20)
        Me.ne5.Name = "ne5"
        Me.ne5.Size = New System.Drawing.Size(727, 34)
        Me.ne5.Style = GalroLix.Controls.InPlaceNotify.styles.[Error]
        Me.ne5.TabIndex = 8
        Me.ne5.TabStop = False
        Me.ne5.Text = library.get_translation("Methods required by some effects bellow are not supported on this machine") & "."
        Me.tt1.SetToolTip(Me.ne5, library.get_translation("Some effects are unavailable as one or more of methods required by effects below is not supported on this machine") & ".")
        Me.ne5.Visible = False
        '
        'gp2
        '
        Me.gp2.Counter = 6
        Me.gp2.Dock = System.Windows.Forms.DockStyle.Top
        Me.gp2.Line = True
        Me.gp2.Location = New System.Drawing.Point(10, 238)
        Me.gp2.MinimumSize = New System.Drawing.Size(50, 10)
        Me.gp2.Name = "gp2"
        Me.gp2.ShowCounter = True
        Me.gp2.Size = New System.Drawing.Size(727, 23)
        Me.gp2.Subgroup = False
        Me.gp2.TabIndex = 7
        Me.gp2.TabStop = False
        Me.gp2.Text = library.get_translation("Windows move and resize")
        Me.tt1.SetToolTip(Me.gp2, library.get_translation("Effects which apply to moved or resized windows") & ".")
        '
        'fp1
        '
        Me.fp1.AutoSize = True
        Me.fp1.Controls.Add(Me.rb8)
        Me.fp1.Controls.Add(Me.rb2)
        Me.fp1.Controls.Add(Me.rb3)
        Me.fp1.Controls.Add(Me.cb5)
        Me.fp1.Controls.Add(Me.cb4)
        Me.fp1.Dock = System.Windows.Forms.DockStyle.Top
        Me.fp1.Location = New System.Drawing.Point(10, 23)
        Me.fp1.Margin = New System.Windows.Forms.Padding(0)
        Me.fp1.Name = "fp1"
        Me.fp1.Size = New System.Drawing.Size(727, 215)
        Me.fp1.TabIndex = 1
        '
        'rb8
        '
        Me.rb8.Checked = True
        Me.rb8.Image = My.Resources.Resources.effect_none
        Me.rb8.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb8.Location = New System.Drawing.Point(3, 3)
        Me.rb8.Name = "rb8"
        Me.rb8.Size = New System.Drawing.Size(235, 100)
        Me.rb8.TabIndex = 2
        Me.rb8.Text = library.get_translation("Multi-effects only")
        Me.rb8.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb8.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb8, library.get_translation("Only multiple choice effects will be enabled") & ".")
        Me.rb8.UseVisualStyleBackColor = True
        '
        'rb2
        '
        Me.rb2.Image = My.Resources.Resources.effect_fade_inactive
        Me.rb2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb2.Location = New System.Drawing.Point(244, 3)
        Me.rb2.Name = "rb2"
        Me.rb2.Size = New System.Drawing.Size(235, 103)
        Me.rb2.TabIndex = 3
        Me.rb2.Text = library.get_translation("Transparent inactive")
        Me.rb2.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb2, library.get_translation("Makes inactive windows become transparent") & ".")
        Me.rb2.UseVisualStyleBackColor = True
        '
        'rb3
        '
        Me.rb3.Image = My.Resources.Resources.effect_contrast_screen
        Me.rb3.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.rb3.Location = New System.Drawing.Point(485, 3)
        Me.rb3.Name = "rb3"
        Me.rb3.Size = New System.Drawing.Size(235, 100)
        Me.rb3.TabIndex = 4
        Me.rb3.Text = library.get_translation("Contrast screen")
        Me.rb3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.rb3.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.rb3, library.get_translation("Active window is placed above dimmed field, with inactive windows underneath") & ".")
        Me.rb3.UseVisualStyleBackColor = True
        '
        'cb5
        '
        Me.cb5.Image = My.Resources.Resources.effect_bounce
        Me.cb5.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cb5.Location = New System.Drawing.Point(3, 112)
        Me.cb5.Name = "cb5"
        Me.cb5.Size = New System.Drawing.Size(235, 100)
        Me.cb5.TabIndex = 5
        Me.cb5.Text = library.get_translation("Bounce")
        Me.cb5.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.cb5, library.get_translation("Windows will bounce upon receiving  focus") & ".")
        Me.cb5.UseVisualStyleBackColor = True
        '
        'cb4
        '
        Me.cb4.Image = My.Resources.Resources.effect_shift
        Me.cb4.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cb4.Location = New System.Drawing.Point(244, 112)
        Me.cb4.Name = "cb4"
        Me.cb4.Size = New System.Drawing.Size(235, 100)
        Me.cb4.TabIndex = 6
        Me.cb4.Text = library.get_translation("Reorder shuffle")
        Me.cb4.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.tt1.SetToolTip(Me.cb4, library.get_translation("When activating not maximized window, not maximized windows below it will shuffle and then return to previous position") & ".")
        Me.cb4.UseVisualStyleBackColor = True
        '
        'gp1
        '
        Me.gp1.Counter = 4
        Me.gp1.Dock = System.Windows.Forms.DockStyle.Top
        Me.gp1.Line = True
        Me.gp1.Location = New System.Drawing.Point(10, 0)
        Me.gp1.MinimumSize = New System.Drawing.Size(50, 10)
        Me.gp1.Name = "gp1"
        Me.gp1.ShowCounter = True
        Me.gp1.Size = New System.Drawing.Size(727, 23)
        Me.gp1.Subgroup = False
        Me.gp1.TabIndex = 0
        Me.gp1.TabStop = False
        Me.gp1.Text = library.get_translation("Windows focus")
        Me.tt1.SetToolTip(Me.gp1, library.get_translation("Effects which apply on windows focus change") & ".")
        '
        'actionmenu
        '
        Me.actionmenu.GripMargin = New System.Windows.Forms.Padding(0)
        Me.actionmenu.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.actionmenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.b_toggleoff, Me.b_help, Me.b_more, Me.pb1, Me.pb2})
        Me.actionmenu.Location = New System.Drawing.Point(0, 0)
        Me.actionmenu.MaximumSize = New System.Drawing.Size(0, 32)
        Me.actionmenu.MinimumSize = New System.Drawing.Size(0, 32)
        Me.actionmenu.Name = "actionmenu"
        Me.actionmenu.Padding = New System.Windows.Forms.Padding(3, 2, 3, 3)
        Me.actionmenu.Size = New System.Drawing.Size(764, 32)
        Me.actionmenu.TabIndex = 37
        '
        'b_toggleoff
        '
        Me.b_toggleoff.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.b_toggleoff.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.b_toggleoff.Margin = New System.Windows.Forms.Padding(0)
        Me.b_toggleoff.Name = "b_toggleoff"
        Me.b_toggleoff.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.b_toggleoff.Size = New System.Drawing.Size(102, 27)
        Me.b_toggleoff.Text = library.get_translation("Disable all effects")
        Me.b_toggleoff.ToolTipText = library.get_translation("Turn off all enabled effects") & "."
        '
        'b_help
        '
        Me.b_help.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.b_help.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.b_help.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.b_help.Margin = New System.Windows.Forms.Padding(0)
        Me.b_help.Name = "b_help"
        Me.b_help.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.b_help.Padding = New System.Windows.Forms.Padding(3, 0, 4, 0)
        Me.b_help.Size = New System.Drawing.Size(34, 27)
        Me.b_help.ToolTipText = library.get_translation("Check for help online") & "."
        '
        'b_more
        '
        Me.b_more.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.b_more.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.b_more.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.b_more.Margin = New System.Windows.Forms.Padding(0)
        Me.b_more.Name = "b_more"
        Me.b_more.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.b_more.Size = New System.Drawing.Size(23, 27)
        Me.b_more.Text = library.get_translation("»")
        Me.b_more.ToolTipText = library.get_translation("Show additional options") & "."
        '
        'pb1
        '
        Me.pb1.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.pb1.AutoSize = False
        Me.pb1.Maximum = 100
        Me.pb1.Name = "pb1"
        Me.pb1.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.pb1.Size = New System.Drawing.Size(60, 9)
        Me.pb1.ToolTipText = library.get_translation("Reload progress") & "."
        Me.pb1.Value = 50
        Me.pb1.Visible = False
        '
        'pb2
        '
        Me.pb2.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.pb2.Name = "pb2"
        Me.pb2.Overflow = System.Windows.Forms.ToolStripItemOverflow.Never
        Me.pb2.Size = New System.Drawing.Size(100, 24)
        Me.pb2.ToolTipText = library.get_translation("Reload progress") & "."
        Me.pb2.Visible = False
        '
        'windowSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(764, 362)
        Me.Controls.Add(Me.pn1)
        Me.Controls.Add(Me.actionmenu)
        Me.Icon = My.Resources.Resources.icon
        Me.MinimumSize = New System.Drawing.Size(540, 200)
        Me.Name = "ncenter"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = library.get_translation("Effects settings")
        Me.pn1.ResumeLayout(False)
        Me.pn1.PerformLayout()
        Me.fp4.ResumeLayout(False)
        Me.fp3.ResumeLayout(False)
        Me.fp2.ResumeLayout(False)
        Me.fp1.ResumeLayout(False)
        Me.actionmenu.ResumeLayout(False)
        Me.actionmenu.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend menu_other As System.Windows.Forms.ContextMenu
    Friend WithEvents rb1 As System.Windows.Forms.RadioButton
    Friend WithEvents rb5 As System.Windows.Forms.RadioButton
    Friend WithEvents cb1 As System.Windows.Forms.CheckBox
    Friend WithEvents cb2 As System.Windows.Forms.CheckBox
    Friend WithEvents cb3 As System.Windows.Forms.CheckBox
    Friend WithEvents rb2 As System.Windows.Forms.RadioButton
    Friend WithEvents rb3 As System.Windows.Forms.RadioButton
    Friend WithEvents cb4 As System.Windows.Forms.CheckBox
    Friend WithEvents cb5 As System.Windows.Forms.CheckBox
    Friend WithEvents rb7 As System.Windows.Forms.RadioButton
    Friend WithEvents rb8 As System.Windows.Forms.RadioButton
    Friend WithEvents rb9 As System.Windows.Forms.RadioButton
    Friend WithEvents fp1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents fp2 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents fp3 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents pn1 As GalroLix.Controls.Panel
    Friend WithEvents tt1 As System.Windows.Forms.ToolTip
    Friend WithEvents rb6 As System.Windows.Forms.RadioButton
    Friend WithEvents gp1 As GalroLix.Controls.GroupHeader
    Friend WithEvents gp3 As GalroLix.Controls.GroupHeader
    Friend WithEvents gp2 As GalroLix.Controls.GroupHeader
    Friend WithEvents actionmenu As GalroLix.Controls.ToolStrip
    Friend WithEvents b_toggleoff As System.Windows.Forms.ToolStripButton
    Friend WithEvents b_more As System.Windows.Forms.ToolStripButton
    Friend WithEvents b_help As System.Windows.Forms.ToolStripButton
    Friend WithEvents pb1 As GalroLix.Controls.ToolStripProgressBar
    Friend WithEvents pb2 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents menustrip_other_updates As System.Windows.Forms.MenuItem
    Friend WithEvents cb10 As System.Windows.Forms.CheckBox
    Friend WithEvents ne1 As GalroLix.Controls.InPlaceNotify
    Friend WithEvents ne2 As GalroLix.Controls.InPlaceNotify
    Friend WithEvents rb11 As System.Windows.Forms.RadioButton
    Friend WithEvents rb12 As System.Windows.Forms.RadioButton
    Friend WithEvents rb13 As System.Windows.Forms.RadioButton
    Friend WithEvents rb14 As System.Windows.Forms.RadioButton
    Friend WithEvents fp4 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents rb15 As System.Windows.Forms.RadioButton
    Friend WithEvents rb16 As System.Windows.Forms.RadioButton
    Friend WithEvents rb17 As System.Windows.Forms.RadioButton
    Friend WithEvents gp4 As GalroLix.Controls.GroupHeader
    Friend WithEvents ne3 As GalroLix.Controls.InPlaceNotify
    Friend WithEvents ne4 As GalroLix.Controls.InPlaceNotify
    Friend WithEvents ne5 As GalroLix.Controls.InPlaceNotify
    Friend WithEvents rb18 As System.Windows.Forms.RadioButton
    Friend WithEvents rb19 As System.Windows.Forms.RadioButton
    Friend WithEvents rb20 As System.Windows.Forms.RadioButton
End Class
