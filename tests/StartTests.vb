''' <summary>
''' Drives the program from start-up through its windows and checks what reaches database. Most
''' tests begin with start_fresh, which starts core in a config location of its own and agrees to
''' the license unless told otherwise. start_again starts once more over the same data, after
''' database.Dispose, where a test checks what was kept. Dialogs and forms are found through
''' Application.OpenForms and worked by setting controls and calling PerformClick, and pump waits
''' for work that finishes later. SettingsRestrictionTests checks which choices in windowSettings
''' disable or clear others, with and without DWM thumbnails.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub Without_agreement_the_program_ends_and_stores_nothing()
        ' Closing the dialog without agreeing makes start return False and leaves no database file
        ' in the data folder.
        Assert.False(start_fresh(Sub(dialog) dialog.Close()))
        Assert.False(IO.File.Exists(paths_application_directory & "lib_database.dat"))
        ' Submitting with ch1 unticked is refused as well.
        Assert.False(start_again(Sub(dialog)
                                     dialog.ch1.Checked = False
                                     dialog.dsgrbtn.PerformClick()
                                 End Sub))
    End Sub

    <Fact>
    Public Sub An_agreement_once_stored_skips_the_dialog()
        Assert.True(start_fresh())
        database.Dispose()
        ' This answer closes any license dialog, which made start fail above, so True here shows
        ' that the stored agreement kept the dialog from showing.
        Assert.True(start_again(Sub(dialog) dialog.Close()))
    End Sub

    <Fact>
    Public Sub Settings_saves_a_changed_choice_that_survives_a_restart()
        Assert.True(start_fresh())
        sharedContext.open_settings()
        Dim settings As windowSettings = Application.OpenForms.OfType(Of windowSettings)().Single()
        settings.cb5.Checked = True
        ' Waits until the choice is stored under "ef" and pn1 is enabled again, so the window is
        ' not closed in the middle of a reload.
        pump(Function() stored_effects() IsNot Nothing AndAlso settings.pn1.Enabled)
        settings.Close()
        database.Dispose()
        ' start_again keeps the same config location, so this start reads the data that the first
        ' one left.
        Assert.True(start_again(AddressOf agree))
        ' Ticking cb5 stored being_activated_bounce, and the box is ticked again when Settings
        ' reopens.
        Assert.Equal({effects_available.being_activated_bounce}, stored_effects())
        sharedContext.open_settings()
        Assert.True(Application.OpenForms.OfType(Of windowSettings)().Single().cb5.Checked)
        Application.OpenForms.OfType(Of windowSettings)().Single().Close()
    End Sub

    <Fact>
    Public Sub A_second_launch_opens_settings_once()
        Assert.True(start_fresh())
        Dim next_instance = GetType(ApplicationServices.WindowsFormsApplicationBase).GetMethod("OnStartupNextInstance", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' OnStartupNextInstance is protected, so reflection calls it twice on the application, as
        ' a second and a third launch would. Settings must still open only once.
        next_instance.Invoke(GalroLix.My.MyProject.Application, {New ApplicationServices.StartupNextInstanceEventArgs(New ObjectModel.ReadOnlyCollection(Of String)({}), True)})
        next_instance.Invoke(GalroLix.My.MyProject.Application, {New ApplicationServices.StartupNextInstanceEventArgs(New ObjectModel.ReadOnlyCollection(Of String)({}), True)})
        Assert.Single(Application.OpenForms.OfType(Of windowSettings)())
        Application.OpenForms.OfType(Of windowSettings)().Single().Close()
    End Sub
End Class

Public Class UpdateOptionsTests
    ''' <summary>
    ''' Shows the dialog, lets choose set its controls, clicks b1 and returns the result. None means
    ''' b1 did not accept the input.
    ''' </summary>
    Private Function apply(ByVal choose As Action(Of dialogUpdates)) As DialogResult
        Using dialog As New dialogUpdates
            dialog.Show()
            choose(dialog)
            dialog.b1.PerformClick()
            Return dialog.DialogResult
        End Using
    End Function

    <Fact>
    Public Sub Each_mode_is_stored()
        Assert.True(start_fresh())
        Assert.Equal(DialogResult.OK, apply(Sub(dialog) dialog.rb3.Checked = True))
        ' rb3 stores 368 under nu and rb2 stores 0. The default of -1 tells a missing key apart
        ' from a stored 0.
        Assert.Equal(368, database.get("nu", 0))
        Assert.Equal(DialogResult.OK, apply(Sub(dialog) dialog.rb2.Checked = True))
        Assert.Equal(0, database.get("nu", -1))
        Assert.Equal(DialogResult.OK, apply(Sub(dialog)
                                                dialog.rb1.Checked = True
                                                dialog.u1.Text = "username1"
                                                dialog.u2.Text = "password12"
                                            End Sub))
        ' With an account chosen, nid holds a 40-character value, not the text that was typed.
        Assert.Equal(40, database.get("nid", "").Length)
        ' With an account, notify keeps it aside under "nidc" and automatic takes it back.
        Assert.Equal(DialogResult.OK, apply(Sub(dialog) dialog.rb2.Checked = True))
        Assert.True(database.contains("nidc") AndAlso Not database.contains("nid"))
        Assert.Equal(DialogResult.OK, apply(Sub(dialog) dialog.rb1.Checked = True))
        Assert.True(database.contains("nid") AndAlso Not database.contains("nidc"))
    End Sub

    <Theory>
    <InlineData("", "password12")>
    <InlineData("user", "password12")>
    <InlineData("user_name!", "password12")>
    <InlineData("username1", "")>
    <InlineData("username1", "pass")>
    <InlineData("username1", "password 12")>
    Public Sub Bad_account_fields_are_refused(ByVal user As String, ByVal password As String)
        Assert.True(start_fresh())
        Assert.Equal(DialogResult.None, apply(Sub(dialog)
                                                  dialog.rb1.Checked = True
                                                  dialog.u1.Text = user
                                                  dialog.u2.Text = password
                                              End Sub))
        Assert.False(database.contains("nid"))
    End Sub
End Class

Public Class TrayMenuTests
    Private Function menu_item(ByVal index As Integer) As MenuItem
        ' menu is a private field of core, read from sharedContext. These tests use item 0 for
        ' Settings, item 1 for the license and item 2 for exit.
        Dim menu = DirectCast(GetType(core).GetField("menu", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(sharedContext), ContextMenu)
        Return menu.MenuItems(index)
    End Function

    <Fact>
    Public Sub License_shows_the_license_text()
        Assert.True(start_fresh())
        DirectCast(sharedContext, Form).Show()
        menu_item(1).PerformClick()
        Dim license As windowLicense = Application.OpenForms.OfType(Of windowLicense)().Single()
        Assert.Equal(GalroLix.My.Resources.license, license.lcs.Text)
        ' Closing sharedContext is expected to close the license window as well, leaving no open
        ' forms.
        sharedContext.Close()
        Assert.Empty(Application.OpenForms)
    End Sub

    <Fact>
    Public Sub Exit_writes_a_pending_save()
        Assert.True(start_fresh())
        DirectCast(sharedContext, Form).Show()
        menu_item(0).PerformClick()
        Assert.Single(Application.OpenForms.OfType(Of windowSettings)())
        database.set("nu", 368)
        database.save()
        ' Exit runs while Settings is still open. A new lib_database that reads 368 shows that the
        ' saved value reached the file.
        menu_item(2).PerformClick()
        Assert.Equal(368, New lib_database("lib_database").get("nu", 0))
    End Sub
End Class

Public Class SettingsRestrictionTests
    ''' <summary>
    ''' Opens Settings as the tray does, on a machine with or without DWM thumbnails, over the
    ''' choices stored before.
    ''' </summary>
    Private Function open(ByVal dwm As Boolean, ByVal ParamArray stored As effects_available()) As windowSettings
        ' Both "ef" and the DWM flag are set before open_settings, so the window opens over them.
        database.set("ef", stored)
        lib_system_related.is_dwm_thumbnails = dwm
        sharedContext.open_settings()
        Return Application.OpenForms.OfType(Of windowSettings)().Single()
    End Function

    ''' <summary>
    ''' Waits for the reload a change started (Settings refuses to close during it), then closes.
    ''' </summary>
    Private Sub close(ByVal settings As windowSettings)
        ' Reset before the early return, so the shared flag goes back to False even when no window
        ' was opened.
        lib_system_related.is_dwm_thumbnails = False
        If settings Is Nothing OrElse settings.IsDisposed Then Return
        ' pn1 enabled with pb1 and pb2 hidden are the signs that the reload has ended.
        pump(Function() settings.pn1.Enabled AndAlso Not settings.pb1.Visible AndAlso Not settings.pb2.Visible)
        settings.Close()
    End Sub

    <Fact>
    Public Sub Stored_choices_keep_warp_momentum_and_jelly_windows_apart()
        Assert.True(start_fresh())
        Dim settings As windowSettings = Nothing
        Try
            settings = open(True, effects_available.move_and_resize_kinetic)
            ' With kinetic stored, choosing rb6 unticks cb3 and disables it.
            settings.rb6.Checked = True
            Assert.False(settings.cb3.Checked)
            Assert.False(settings.cb3.Enabled)
            close(settings)

            settings = open(True, effects_available.move_and_resize_warp)
            ' With warp stored, ticking cb3 moves the choice to rb9 and disables rb6.
            settings.cb3.Checked = True
            Assert.True(settings.rb9.Checked)
            Assert.False(settings.rb6.Checked)
            Assert.False(settings.rb6.Enabled)
            close(settings)

            settings = open(True, effects_available.move_and_resize_jelly_windows)
            ' A stored jelly windows choice comes back as rb5 and disables cb2, cb3 and rb2.
            Assert.True(settings.rb5.Checked)
            Assert.False(settings.cb2.Enabled OrElse settings.cb3.Enabled OrElse settings.rb2.Enabled)
        Finally
            close(settings)
        End Try
    End Sub

    <Fact>
    Public Sub Clearing_a_choice_frees_what_it_had_disabled()
        Assert.True(start_fresh())
        Dim settings As windowSettings = open(True)
        Try
            ' Jelly windows clears keep momentum, which had disabled warp.
            settings.cb3.Checked = True
            settings.rb5.Checked = True
            Assert.True(settings.rb6.Enabled)
            ' b_toggleoff unticks rb5 and enables each control it had disabled.
            settings.b_toggleoff.PerformClick()
            Assert.False(settings.rb5.Checked)
            Assert.True(settings.cb2.Enabled AndAlso settings.cb3.Enabled AndAlso settings.rb2.Enabled)
            ' After rb6 is chosen, a second toggle-off must free cb3 again.
            settings.rb6.Checked = True
            settings.b_toggleoff.PerformClick()
            Assert.True(settings.cb3.Enabled)
        Finally
            close(settings)
        End Try
    End Sub

    <Fact>
    Public Sub Without_DWM_thumbnails_warp_and_jelly_windows_stay_off_until_they_return()
        Assert.True(start_fresh())
        Dim settings As windowSettings = open(False)
        Try
            settings.rb2.Checked = True
            settings.rb8.Checked = True
            settings.cb3.Checked = True
            settings.cb3.Checked = False
            ' Without thumbnails, none of the choices above can enable rb5 or rb6, and ne3 is
            ' shown.
            Assert.False(settings.rb5.Enabled OrElse settings.rb6.Enabled)
            Assert.True(settings.ne3.Visible)

            ' On Windows a colorization or blur change calls update_dwm once thumbnails are back.
            settings.cb3.Checked = True
            lib_system_related.is_dwm_thumbnails = True
            ' update_dwm is private and is called with True, as a change would call it. rb5 comes
            ' back, but rb6 stays off because cb3 is ticked.
            GetType(windowSettings).GetMethod("update_dwm", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(settings, {True})
            Assert.False(settings.ne3.Visible)
            Assert.True(settings.ne4.Visible)
            Assert.True(settings.rb5.Enabled)
            Assert.False(settings.rb6.Enabled)
        Finally
            close(settings)
        End Try
    End Sub

    <Fact>
    Public Sub The_reload_bar_takes_the_colour_of_a_new_state()
        Assert.True(start_fresh())
        Using form As New Form, strip As New ToolStrip, bar As New Controls.ToolStripProgressBar
            bar.AutoSize = False
            bar.Size = New Drawing.Size(60, 20)
            strip.Items.Add(bar)
            form.Controls.Add(strip)
            form.Show()
            bar.Value = 100
            ' Samples the pixel 30 px in and 15 px down inside the bar, drawn after Value was set
            ' to 100.
            Dim middle = Function() As Drawing.Color
                             Using picture As New Drawing.Bitmap(strip.Width, strip.Height)
                                 strip.DrawToBitmap(picture, New Drawing.Rectangle(Drawing.Point.Empty, strip.Size))
                                 Return picture.GetPixel(bar.Bounds.X + 30, bar.Bounds.Y + 15)
                             End Using
                         End Function
            Assert.Equal(Drawing.Color.FromArgb(2, 150, 193).ToArgb(), middle().ToArgb())
            ' Switching to error_red is expected to repaint the same point in that state's colour.
            bar.SetProgressState(Controls.ToolStripProgressBar.state.error_red)
            Assert.Equal(Drawing.Color.FromArgb(237, 81, 109).ToArgb(), middle().ToArgb())
        End Using
    End Sub
End Class
