' Lets the user choose window effects with radio buttons and check boxes, stores the choice under
' "ef" in the shared database, and reloads it into the shared context. Any click on an option
' starts a background progress thread, or rewinds one that is already running. That thread ticks
' every 30 ms, recolours the bar at fixed tick counts, saves on the UI thread through Invoke,
' waits on a shared event and then hides the bar. The flag working silences the CheckedChanged
' handlers while code changes controls itself, so the restriction handlers and the timer do not
' re-enter one another. update_dwm enables or disables the thumbnail-only effects as DWM comes and
' goes, and the shared RequestClose and RequestRestore let other threads close or restore the
' form.
Partial Public Class windowSettings

#Region "Restrictings"
    ''' <summary>
    ''' Set by WndProc on WM_SIZE and read by Restore, so un-minimizing returns to the state the
    ''' window had before it was minimized.
    ''' </summary>
    Friend Shared was_maximized As Boolean
#End Region

#Region "Preview"
    ''' <summary>
    ''' is_themed caches Application.RenderWithVisualStyles and decides whether pb1 or pb2 shows
    ''' progress.
    ''' </summary>
    Private is_themed, was_themed As Boolean
    ''' <summary>
    ''' Starts False, so a first update_dwm on a system with thumbnails skips the enable block and
    ''' keeps the designer state. Without thumbnails the disable block runs once, and later calls
    ''' act only when the thumbnail state actually flips.
    ''' </summary>
    Private wasnt_dwm As Boolean
    ''' <summary>
    ''' Set by OnResizeEnd and cleared whenever "ws" and "sw" are written, either in
    ''' save_loaded_effects or in OnFormClosing.
    ''' </summary>
    Private had_position_changed As Boolean

    ''' <summary>
    ''' Shared so the shared ActivateToTop can reach it; it is assigned in OnLoad.
    ''' </summary>
    Private Shared window_handle As IntPtr

    ''' <summary>
    ''' Assigned in the constructor to sub_close and sub_restore, which marshal onto the UI thread
    ''' with Invoke, so other threads may call them; each new instance overwrites both.
    ''' </summary>
    Friend Shared RequestClose As MethodInvoker, RequestRestore As MethodInvoker
    Private deg_close As MethodInvoker = AddressOf Close
    Private deg_restore As MethodInvoker = AddressOf Restore

    Private Const total_time_ok As Integer = 1000
    Private Const total_time_prepare As Integer = 1000
    Private Const total_time_action As Integer = 1100
    Private Const total_time_cool_off As Integer = 200
    ''' <summary>
    ''' The phase lengths in milliseconds sum to 1000 + 1000 + 1100 + 200 = 3300.
    ''' </summary>
    Private Const total_time As Integer = total_time_ok + total_time_prepare + total_time_action + total_time_cool_off
    ''' <summary>
    ''' At one tick per 30 ms sleep, 110 ticks last about 3.3 s plus Invoke time. Tick 33 (about 1
    ''' s) turns the bar yellow, tick 66 (about 2 s) turns it red and saves, tick 102 waits for the
    ''' shared event, and tick 110 hides the bar.
    ''' </summary>
    Private Const total_ticks As Integer = 110
    Private Const total_ticks_prepare As Integer = 33
    Private Const total_ticks_action As Integer = 66
    Private Const total_ticks_cool_off As Integer = 102
    ''' <summary>
    ''' Written by the progress thread and reset to 0 on the UI thread by update_just_start.
    ''' </summary>
    Private ticks As Integer
    ''' <summary>
    ''' True from the start of a progress thread until progress_hide. While it holds, closing is
    ''' refused and clicks rewind the running thread instead of starting another.
    ''' </summary>
    Private is_thread As Boolean
    Private working As Boolean

    ''' <summary>
    ''' These delegates are kept so that each Invoke from the progress thread reuses the same
    ''' instance.
    ''' </summary>
    Private safe_save_loaded_effects As MethodInvoker = AddressOf save_loaded_effects
    Private safe_progress_update As MethodInvoker = AddressOf progress_update
    Private Delegate Sub deg_progress_change_state(ByVal state As GalroLix.Controls.ToolStripProgressBar.state)
    Private safe_progress_change_state As deg_progress_change_state = AddressOf progress_change_state
    Private safe_progress_hide As MethodInvoker = AddressOf progress_hide

    ''' <summary>
    ''' When blurChanged is False, nothing happens. working stays True for the duration, so the
    ''' control changes below neither trigger the restriction handlers nor start the save timer.
    ''' </summary>
    Private Sub update_dwm(Optional ByVal blurChanged As Boolean = True)
        If blurChanged Then
            working = True
            Try
                If library.lib_system_related.is_dwm_thumbnails Then
                    If wasnt_dwm Then
                        wasnt_dwm = False
                        rb11.Enabled = True
                        rb12.Enabled = True
                        rb19.Enabled = True
                        rb20.Enabled = True
                        rb13.Enabled = True
                        rb14.Enabled = True
                        ' rb7 and rb15 are among the options b_toggleoff selects as defaults, so
                        ' the groups return to that default selection.
                        rb7.Checked = True
                        rb15.Checked = True
                        rb7.Enabled = True
                        fp4.Enabled = True
                        ne5.Visible = False
                        ne2.Visible = False
                        ' Warp and jelly windows come back only where keep momentum and transparent
                        ' inactive leave them free.
                        rb6.Enabled = Not cb3.Checked
                        rb5.Enabled = Not rb2.Checked
                        ne3.Visible = False
                        ne4.Visible = Not library.lib_system_related.v_nt62p

                        ' These counts drop by 2, 6 and 3 in the branch below, matching rb5 and
                        ' rb6, the six fade options rb11 to rb14, rb19 and rb20, and fp4, which
                        ' hold the thumbnail-only effects.
                        gp2.Counter = 6
                        gp3.Counter = 7
                        gp4.Counter = 3
                    End If
                Else
                    If wasnt_dwm = False Then
                        wasnt_dwm = True
                        rb11.Enabled = False
                        rb12.Enabled = False
                        rb13.Enabled = False
                        rb14.Enabled = False
                        rb19.Enabled = False
                        rb20.Enabled = False
                        rb7.Enabled = False
                        fp4.Enabled = False
                        ' Each thumbnail-only option is unchecked before it is disabled, and rb15
                        ' and rb7 are then selected so their groups still have a selection. The
                        ' start-menu options rb16 to rb18 are not unchecked, only their panel fp4
                        ' is disabled.
                        rb6.Checked = False
                        rb6.Enabled = False
                        rb5.Enabled = False
                        rb5.Checked = False
                        rb11.Checked = False
                        rb12.Checked = False
                        rb13.Checked = False
                        rb14.Checked = False
                        rb19.Checked = False
                        rb20.Checked = False
                        rb15.Checked = True
                        rb7.Checked = True
                        ne5.Visible = True
                        ne2.Visible = True

                        If Not library.lib_system_related.v_nt62p Then
                            ne3.Visible = True
                        End If

                        ne4.Visible = True

                        gp2.Counter = 4
                        ' Headers count usable effects. Without DWM, fp3 keeps only close puff
                        ' (cb10), hence 1, and the start-menu group keeps none.
                        gp3.Counter = 1
                        gp4.Counter = 0
                    End If
                End If
            Finally
                working = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Jelly windows (rb5) excludes push (cb2), momentum (cb3) and fade inactive (rb2). Checking it
    ''' clears and disables those three, and unchecking it enables them again. OnLoad and
    ''' b_toggleoff also call this directly while working is False.
    ''' </summary>
    Private Sub rb5_CheckedChanged()
        If working = False Then
            working = True
            Dim _enabled As Boolean
            Try
                ' _enabled is True when rb5 is not checked.
                _enabled = rb5.Checked = False
                cb2.Enabled = _enabled
                cb3.Enabled = _enabled

                If _enabled = False Then
                    cb2.Checked = False
                    cb3.Checked = False
                    ' cb3_CheckedChanged is held off by working, so warp, which a checked cb3 had
                    ' disabled, is enabled here.
                    rb6.Enabled = Not wasnt_dwm

                    ' rb2 is cleared through rb8 before it is disabled, so a disabled option is
                    ' never left selected.
                    If rb2.Checked Then rb8.Checked = True
                    rb2.Enabled = False
                Else
                    rb2.Enabled = True
                End If
            Finally
                working = False
                _enabled = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This is the mirror of rb5_CheckedChanged. Checking fade inactive moves the group from jelly
    ''' windows to rb9 and disables rb5, and unchecking it enables rb5 again.
    ''' </summary>
    Private Sub rb2_CheckedChanged()
        If working = False Then
            working = True
            Dim _enabled As Boolean
            Try
                _enabled = rb2.Checked = False

                If _enabled = False AndAlso rb5.Checked Then rb9.Checked = True
                ' Without DWM thumbnails rb5 stays disabled, as update_dwm left it.
                rb5.Enabled = _enabled AndAlso Not wasnt_dwm
            Finally
                working = False
                _enabled = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Warp (rb6) and keep momentum (cb3) exclude each other: checking one clears and disables the
    ''' other. rb6 is a RadioButton, grouped with rb9, rb1 and rb5 in fp2, so a checked cb3 moves
    ''' that group to rb9.
    ''' </summary>
    Private Sub rb6_CheckedChanged()
        If working = False Then
            working = True
            Dim _enabled As Boolean
            Try
                _enabled = rb6.Checked = False

                If _enabled = False Then
                    ' Because working is True, clearing cb3 here does not run cb3_CheckedChanged's
                    ' logic.
                    cb3.Checked = False
                End If
                cb3.Enabled = _enabled
            Finally
                working = False
                _enabled = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' This is the mirror of rb6_CheckedChanged. A checked momentum option moves the group off warp
    ''' to rb9 and disables warp, and an unchecked one enables warp again.
    ''' </summary>
    Private Sub cb3_CheckedChanged()
        If working = False Then
            working = True
            Dim _enabled As Boolean
            Try
                _enabled = cb3.Checked = False

                If _enabled = False AndAlso rb6.Checked Then
                    rb9.Checked = True
                End If
                ' Without DWM thumbnails rb6 stays disabled, as update_dwm left it.
                rb6.Enabled = _enabled AndAlso Not wasnt_dwm
            Finally
                working = False
                _enabled = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' OnLoad calls this after update_event_handlers, so on these four controls update_just_start
    ''' runs first and starts the timer. The restriction handler then runs with working True, so the
    ''' controls it changes do not restart the timer.
    ''' </summary>
    Private Sub watch_for_restricted_combinations()
        AddHandler rb2.CheckedChanged, AddressOf rb2_CheckedChanged
        AddHandler cb3.CheckedChanged, AddressOf cb3_CheckedChanged
        AddHandler rb6.CheckedChanged, AddressOf rb6_CheckedChanged
        AddHandler rb5.CheckedChanged, AddressOf rb5_CheckedChanged
    End Sub

    ''' <summary>
    ''' This undoes watch_for_restricted_combinations and is called from OnFormClosed.
    ''' </summary>
    Private Sub unwatch_for_restricted_combinations()
        RemoveHandler rb2.CheckedChanged, AddressOf rb2_CheckedChanged
        RemoveHandler cb3.CheckedChanged, AddressOf cb3_CheckedChanged
        RemoveHandler rb6.CheckedChanged, AddressOf rb6_CheckedChanged
        RemoveHandler rb5.CheckedChanged, AddressOf rb5_CheckedChanged
    End Sub

    ''' <summary>
    ''' It only acts while a progress thread runs: pb1 is shown when themed and pb2 otherwise.
    ''' </summary>
    Private Sub update_look()
        If is_themed Then
            If is_thread Then
                pb2.Visible = False
                pb1.Visible = True
            End If
        Else
            If is_thread Then
                pb1.Visible = False
                pb2.Visible = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' OnLoad calls this once. On v_nt62p, fp4, gp4, ne3 and ne4 are hidden; otherwise thumbnail
    ''' availability chooses between ne3 and ne4, and update_dwm may later change them again.
    ''' </summary>
    Private Sub update_look_check_OS()
        If library.lib_system_related.v_nt6p Then
            library.HideWindowFormIconTitlebar(window_handle)
        End If

        If library.lib_system_related.v_nt62p Then
            fp4.Visible = False
            gp4.Visible = False
            ne3.Visible = False
            ne4.Visible = False
        Else
            fp4.Visible = True
            gp4.Visible = True

            If library.lib_system_related.is_dwm_thumbnails Then
                ne3.Visible = False
                ne4.Visible = True
            Else
                ne3.Visible = True
                ne4.Visible = False
            End If
        End If
    End Sub

    Private Sub update_look_check()
        ' is_themed must be set before update_look reads it.
        is_themed = Application.RenderWithVisualStyles
        update_look()
        update_dwm(True)
    End Sub

    ''' <summary>
    ''' This reads the stored effect array and checks the matching control for each effect. When
    ''' "ef" is missing, the designer defaults stay, and any exception is swallowed with working
    ''' reset in Finally.
    ''' </summary>
    Private Sub update_loaded_effects()
        working = True
        Dim loaded As effects.effects_available()
        Try
            If library.database.tryGet("ef", loaded) Then
                If loaded.Contains(effects.effects_available.being_activated_fade_inactive) Then rb2.Checked = True
                If loaded.Contains(effects.effects_available.being_activated_focus) Then rb3.Checked = True
                If loaded.Contains(effects.effects_available.being_activated_bounce) Then cb5.Checked = True
                If loaded.Contains(effects.effects_available.being_activated_window_shift) Then cb4.Checked = True
                If loaded.Contains(effects.effects_available.move_and_resize_fade) Then rb1.Checked = True
                If loaded.Contains(effects.effects_available.move_and_resize_kinetic) Then cb3.Checked = True
                If loaded.Contains(effects.effects_available.move_and_resize_kinesis) Then cb2.Checked = True
                If loaded.Contains(effects.effects_available.move_and_resize_pixidust) Then cb1.Checked = True
                If loaded.Contains(effects.effects_available.visibility_close_puff) Then cb10.Checked = True

                ' Thumbnail-only effects are restored only when thumbnails are available now, even
                ' if they were saved earlier.
                If library.lib_system_related.is_dwm_thumbnails Then
                    If loaded.Contains(effects.effects_available.move_and_resize_jelly_windows) Then rb5.Checked = True
                    If loaded.Contains(effects.effects_available.move_and_resize_warp) Then rb6.Checked = True
                    If loaded.Contains(effects.effects_available.visibility_fade_fold) Then rb11.Checked = True
                    If loaded.Contains(effects.effects_available.visibility_fade_jellify) Then rb12.Checked = True
                    If loaded.Contains(effects.effects_available.visibility_fade_liquify) Then rb13.Checked = True
                    If loaded.Contains(effects.effects_available.visibility_fade_twirl) Then rb14.Checked = True
                    If loaded.Contains(effects.effects_available.visibility_fade_aurora) Then rb19.Checked = True
                    If loaded.Contains(effects.effects_available.visibility_fade_shuffle) Then rb20.Checked = True

                    If loaded.Contains(effects.effects_available.start_menu_fold) Then rb16.Checked = True
                    If loaded.Contains(effects.effects_available.start_menu_jellify) Then rb17.Checked = True
                    If loaded.Contains(effects.effects_available.start_menu_aurora) Then rb18.Checked = True
                End If
            End If
        Catch
        Finally
            working = False
            loaded = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread through Invoke at tick 66. It leaves working True and pn1 disabled, so
    ''' clicks are ignored until tick 110, when progress_thread clears working and progress_hide
    ''' enables pn1 again.
    ''' </summary>
    Private Sub save_loaded_effects()
        Dim _chosen As New System.Collections.Generic.List(Of effects.effects_available)
        working = True

        Try
            pn1.Enabled = False

            If rb2.Checked Then _chosen.Add(effects.effects_available.being_activated_fade_inactive)
            If rb3.Checked Then _chosen.Add(effects.effects_available.being_activated_focus)
            If cb5.Checked Then _chosen.Add(effects.effects_available.being_activated_bounce)
            If cb4.Checked Then _chosen.Add(effects.effects_available.being_activated_window_shift)
            If rb1.Checked Then _chosen.Add(effects.effects_available.move_and_resize_fade)
            If cb3.Checked Then _chosen.Add(effects.effects_available.move_and_resize_kinetic)
            If cb2.Checked Then _chosen.Add(effects.effects_available.move_and_resize_kinesis)
            If cb1.Checked Then _chosen.Add(effects.effects_available.move_and_resize_pixidust)
            If cb10.Checked Then _chosen.Add(effects.effects_available.visibility_close_puff)

            ' Thumbnail-only options are saved only when thumbnails are available, so start-menu
            ' checks that update_dwm left in place without DWM are not stored.
            If library.lib_system_related.is_dwm_thumbnails Then
                If rb5.Checked Then _chosen.Add(effects.effects_available.move_and_resize_jelly_windows)
                If rb6.Checked Then _chosen.Add(effects.effects_available.move_and_resize_warp)
                If rb11.Checked Then _chosen.Add(effects.effects_available.visibility_fade_fold)
                If rb12.Checked Then _chosen.Add(effects.effects_available.visibility_fade_jellify)
                If rb13.Checked Then _chosen.Add(effects.effects_available.visibility_fade_liquify)
                If rb14.Checked Then _chosen.Add(effects.effects_available.visibility_fade_twirl)
                If rb19.Checked Then _chosen.Add(effects.effects_available.visibility_fade_aurora)
                If rb20.Checked Then _chosen.Add(effects.effects_available.visibility_fade_shuffle)

                If rb16.Checked Then _chosen.Add(effects.effects_available.start_menu_fold)
                If rb17.Checked Then _chosen.Add(effects.effects_available.start_menu_jellify)
                If rb18.Checked Then _chosen.Add(effects.effects_available.start_menu_aurora)
            End If

            ' For example, unchecking the last effect gives an empty list. "ef" is then dropped,
            ' and the position and the database are saved only when drop returns True; otherwise
            ' had_position_changed stays set.
            If _chosen.Count = 0 Then
                If library.database.drop("ef") Then
                    If had_position_changed Then
                        had_position_changed = False
                        library.database.set("ws", WindowState = FormWindowState.Normal)
                        library.database.set("sw", Bounds)
                    End If
                    library.database.save()
                End If
            Else
                If had_position_changed Then
                    had_position_changed = False
                    library.database.set("ws", WindowState = FormWindowState.Normal)
                    library.database.set("sw", Bounds)
                End If
                library.database.set("ef", _chosen.ToArray)
                library.database.save()
            End If
            ' The shared context reloads effects after every save attempt, including an empty one.
            library.sharedContext.load_effects()
        Catch
        Finally
            _chosen = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' It hooks update_just_start to every RadioButton and CheckBox that is a direct child of the
    ''' panel. Nested controls are not visited, and any exception simply stops the loop.
    ''' </summary>
    Private Sub update_event_handlers_helper(ByVal panel As System.Windows.Forms.Control)
        Dim _c As System.Windows.Forms.Control
        Try
            For Each _c In panel.Controls
                If TypeOf _c Is RadioButton Then
                    AddHandler CType(_c, RadioButton).CheckedChanged, AddressOf update_just_start
                ElseIf TypeOf _c Is CheckBox Then
                    AddHandler CType(_c, CheckBox).CheckedChanged, AddressOf update_just_start
                End If
            Next
        Catch
        End Try
    End Sub

    Private Sub update_event_handlers()
        update_event_handlers_helper(fp1)
        update_event_handlers_helper(fp2)
        update_event_handlers_helper(fp3)
        update_event_handlers_helper(fp4)
    End Sub

    ''' <summary>
    ''' Only pb1 takes a colour state; pb2 shows just its value.
    ''' </summary>
    Private Sub progress_change_state(ByVal [state] As GalroLix.Controls.ToolStripProgressBar.state)
        If is_themed Then pb1.SetProgressState([state])
    End Sub

    ''' <summary>
    ''' This ends a run. Clearing is_thread lets the next click start a new thread and lets the form
    ''' close.
    ''' </summary>
    Private Sub progress_hide()
        pn1.Enabled = True

        pb1.Visible = False
        pb2.Visible = False
        is_thread = False
    End Sub

    ''' <summary>
    ''' Both bars get the value, though only one is visible.
    ''' </summary>
    Private Sub progress_update()
        pb1.Value = ticks
        pb2.Value = ticks
    End Sub

    ''' <summary>
    ''' The loop ends when ticks reaches 110. A click before tick 66 resets ticks to 0, so the save
    ''' is postponed. For example, a click at tick 50 makes the save happen about 66 ticks, roughly
    ''' 2 s, after that click.
    ''' </summary>
    Private Sub progress_thread()
        While ticks <> total_ticks
            ' Interlocked, so a reset to 0 by update_just_start on the UI thread is not lost.
            Threading.Interlocked.Increment(ticks) 'We need to increase ticks to track how many time passed

            Me.Invoke(safe_progress_update) 'Notify UI thread that we need to update progress

            ' The thresholds are distinct, so each phase runs once each time the count passes it.
            Select Case ticks
                Case total_ticks_prepare
                    Me.Invoke(safe_progress_change_state, GalroLix.Controls.ToolStripProgressBar.state.paused_yellow)
                Case total_ticks_action
                    Me.Invoke(safe_progress_change_state, GalroLix.Controls.ToolStripProgressBar.state.error_red)
                    Me.Invoke(safe_save_loaded_effects)
                Case total_ticks_cool_off
                    ' An infinite timeout blocks this thread until the shared locked event is
                    ' signaled; Set then leaves it signaled, and green appears only after that.
                    library.sharedContext.locked.WaitOne(-1, False)
                    library.sharedContext.locked.Set()
                    Me.Invoke(safe_progress_change_state, GalroLix.Controls.ToolStripProgressBar.state.normal_green)
                Case total_ticks
                    ' Clearing working on this thread, before the bar is hidden, lets option
                    ' clicks start a new run again.
                    working = False
                    Me.Invoke(safe_progress_hide)
            End Select

            System.Threading.Thread.Sleep(30) 'Sleep for 30ms
        End While
    End Sub

    ''' <summary>
    ''' Every option's CheckedChanged comes here, and the call is ignored while working is True. If
    ''' a thread is already running, only ticks and the colour are reset, which rewinds its
    ''' countdown.
    ''' </summary>
    Private Sub update_just_start()
        If working = False Then
            Try
                'Variables reset
                ticks = 0

                If is_thread = False Then 'no progress thread runs yet, so start a new one
                    is_thread = True

                    With pb1
                        .Maximum = total_ticks
                        .SetProgressState(GalroLix.Controls.ToolStripProgressBar.state.normal_green)
                        .Value = 0
                    End With

                    With pb2
                        .Maximum = total_ticks
                        .Value = 0
                    End With

                    ' pb1 is used only when themed and not v_nt62; every other case uses pb2.
                    If is_themed AndAlso (Not library.lib_system_related.v_nt62) Then
                        pb1.Visible = True
                    Else
                        pb2.Visible = True
                    End If

                    ' A background thread does not keep the process alive on exit; STA is set
                    ' before Start.
                    With New Threading.Thread(AddressOf progress_thread)
                        .IsBackground = True
                        .Priority = Threading.ThreadPriority.Lowest
                        .SetApartmentState(Threading.ApartmentState.STA)
                        .Start()
                    End With
                Else
                    ' A rewind returns the bar from yellow to green while the running thread keeps
                    ' counting from 0.
                    progress_change_state(GalroLix.Controls.ToolStripProgressBar.state.normal_green)
                End If
            Catch
            End Try
        End If
    End Sub
#End Region

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        Dim rect As Rectangle
        Try
            window_handle = Me.Handle

            ' "ws" stores whether the window was Normal, so saved bounds are applied only when it
            ' was saved in Normal state and "sw" exists.
            If library.database.get("ws", False) AndAlso library.database.tryGet("sw", rect) Then Me.Bounds = rect

            b_help.Image = library.DPI_variables.icon_help 'Loading help icon to window's toolbar

            'window look control
            update_look_check_OS()

            update_look_check()

            ' The stored effects are loaded before any handler is attached, so restoring them
            ' neither starts the timer nor applies restrictions.
            update_loaded_effects()
            ' No later click clears a stored jelly windows for push or momentum, as cb2 and cb3
            ' have no restriction handler, so its restriction is applied once here.
            If rb5.Checked Then rb5_CheckedChanged()

            Application.DoEvents()
            update_event_handlers()
            watch_for_restricted_combinations()

            ' The DWM change events are used only on v_nt6p systems, and OnFormClosed detaches
            ' them under the same condition.
            If library.lib_system_related.v_nt6p Then
                AddHandler library.lib_system_related.colorization_changed, AddressOf update_dwm
                AddHandler library.lib_system_related.blur_changed, AddressOf update_dwm
            End If
        Catch
        Finally
            rect = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' RequestRestore points here; Invoke runs Restore on the form's thread.
    ''' </summary>
    Private Sub sub_restore()
        Me.Invoke(deg_restore)
    End Sub

    ''' <summary>
    ''' Only a minimized window changes state, to maximized or normal according to was_maximized;
    ''' activation happens in every case.
    ''' </summary>
    Private Sub Restore()
        If WindowState = FormWindowState.Minimized Then
            If was_maximized Then
                WindowState = FormWindowState.Maximized
            Else
                WindowState = FormWindowState.Normal
            End If
        End If

        ActivateToTop()
    End Sub

    ''' <summary>
    ''' Shared so it works from window_handle alone; a failure to bring the window forward is
    ''' ignored.
    ''' </summary>
    Private Shared Sub ActivateToTop()
        Try
        library.SetForegroundWindow(window_handle)
        Catch
        End Try
    End Sub

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        MyBase.OnShown(e)
        ActivateToTop()
    End Sub

    Private Sub sub_close()
        Me.Invoke(deg_close)
    End Sub

    ''' <summary>
    ''' OptimizedDoubleBuffer reduces flicker while controls repaint. Publishing the delegates here
    ''' makes them usable before the form is shown.
    ''' </summary>
    Public Sub New()
        'Initiates shared controls
        InitializeComponent()

        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        Me.UpdateStyles()

        RequestClose = New MethodInvoker(AddressOf sub_close)

        RequestRestore = New MethodInvoker(AddressOf sub_restore)
    End Sub

    ''' <summary>
    ''' The library events are shared, so they are detached here to stop them calling update_dwm on
    ''' a closed form.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(ByVal e As System.Windows.Forms.FormClosedEventArgs)
        unwatch_for_restricted_combinations()

        If library.lib_system_related.v_nt6p Then
            RemoveHandler library.lib_system_related.colorization_changed, AddressOf update_dwm
            RemoveHandler library.lib_system_related.blur_changed, AddressOf update_dwm
        End If

        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' Closing is cancelled while a progress run is active, so the form stays open until its save
    ''' and cool-off finish. Otherwise a changed position is saved, and the base call runs in both
    ''' cases.
    ''' </summary>
    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)

        If is_thread Then
            e.Cancel = True
            MsgBox(library.get_translation("Application is currently busy, please wait") & ".", MsgBoxStyle.Exclamation, library.get_translation("Works in progress"))
        Else
            If had_position_changed Then
                had_position_changed = False

                With library.database
                    .set("ws", WindowState = FormWindowState.Normal)
                    .set("sw", Me.Bounds())
                    .save()
                End With
            End If
        End If
        MyBase.OnFormClosing(e)
    End Sub


#Region "Window as such, minimise and maximize operations"
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Only WM_SIZE is inspected, and every message still reaches the base class.
        ' SIZE_MINIMIZED (1) leaves was_maximized as it was, which is what Restore relies on.
        Select Case m.Msg
            Case 5 'WM_SIZE
                Select Case m.WParam.ToInt32
                    Case 2 'SIZE_MAXIMIZED, window was maximized, so restoring it later should maximize it again
                        was_maximized = True
                    Case 0 'SIZE_RESTORED, window was restored to normal size
                        was_maximized = False
                End Select
        End Select
        MyBase.WndProc(m)
    End Sub 'Memorize windowstate

    Private Sub menustrip_other_updates_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles menustrip_other_updates.Click

        ' The dialog is modal and Using disposes it when it closes.
        Using updatesWindow As New dialogUpdates : updatesWindow.ShowDialog() : End Using
    End Sub

    Private Sub b_help_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_help.Click
        library.run_process("http://help.example/Projects/Visuals/Help/", Nothing) 'Starts browser with given address
    End Sub

    ''' <summary>
    ''' Tag is True while the menu is being shown. The menu opens just under the button, one pixel
    ''' right of its left edge, in form coordinates. For example, bounds with Left 10 and Bottom 40
    ''' give (11, 40).
    ''' </summary>
    Private Sub b_more_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_more.Click
        Dim _l As Point
        Try
            With b_more
                .Tag = True
                With .Bounds
                    _l = New Point(.Left + 1, .Bottom)
                End With

                menu_other.Show(Me, _l)
                .Tag = False
            End With
        Catch
        Finally
            _l = Nothing
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Within the panel's direct children, the first RadioButton or CheckBox is skipped and every
    ''' later checked one is cleared. The function returns True when at least one was cleared, and
    ''' False when none was or an exception occurred.
    ''' </summary>
    Private Function disable_all_effects(ByVal panel As Control) As Boolean
        Dim _none_skipped, _unchecked As Boolean
        Try
            For Each _ctl As System.Windows.Forms.Control In panel.Controls
                If TypeOf _ctl Is RadioButton Then
                    With CType(_ctl, RadioButton)
                        If _none_skipped Then
                            If .Checked Then
                                .Checked = False
                                _unchecked = True
                            End If
                        Else
                            _none_skipped = True
                        End If
                    End With
                ElseIf TypeOf _ctl Is CheckBox Then
                    With CType(_ctl, CheckBox)
                        If _none_skipped Then
                            If .Checked Then
                                .Checked = False
                                _unchecked = True
                            End If
                        Else
                            _none_skipped = True
                        End If
                    End With
                End If
            Next

            Return _unchecked
        Catch
        Finally
            _unchecked = Nothing
        End Try
        Return False
    End Function

    Private Sub b_toggleoff_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles b_toggleoff.Click
        If working = False Then
            working = True

            ' Or, rather than OrElse, evaluates all four calls, so every panel is cleared even
            ' after the first one returns True.
            If disable_all_effects(fp1) Or _
                disable_all_effects(fp2) Or _
                disable_all_effects(fp3) Or _
                disable_all_effects(fp4) Then

                working = False
                ' The restriction handlers were held off while the effects were cleared, so they
                ' run now to enable again what the cleared effects had disabled.
                rb5_CheckedChanged()
                rb2_CheckedChanged()
                rb6_CheckedChanged()
                cb3_CheckedChanged()

                ' These selections may fire update_just_start; the explicit call below starts the
                ' timer even when they were already selected.
                rb7.Checked = True
                rb8.Checked = True
                rb9.Checked = True
                rb15.Checked = True

                update_just_start()
            Else
                working = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The visual-style flag is read again, and the bars are switched only when it actually
    ''' changed.
    ''' </summary>
    Protected Overrides Sub OnSystemColorsChanged(ByVal e As System.EventArgs)
        MyBase.OnSystemColorsChanged(e)

        Dim _theming As Boolean

        Try
            _theming = Application.RenderWithVisualStyles
            If _theming.Equals(is_themed) = False Then
                is_themed = _theming

                update_look()

            End If
        Catch
        Finally
            _theming = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' This marks the position as changed after a move or resize, so it is saved on the next save
    ''' or close.
    ''' </summary>
    Protected Overrides Sub OnResizeEnd(ByVal e As System.EventArgs)
        MyBase.OnResizeEnd(e)
        had_position_changed = True
    End Sub
End Class
