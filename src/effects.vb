' Window and start-menu animations are built on events raised by core and sharedContext: each
' effect class subscribes in its constructor and unsubscribes in Finalize. Every ancestor class
' below type_effect adds itself to effects_locks for each effect_type it handles, and
' adjust_effect_locks turns those counts into the effects_enabled flags. The concrete effects
' advance a progress value in steps of animation_fps_step. Some run frames on a background thread
' of their own, sleeping animation_fps_sleep between them; others queue work on the shared
' muxer_opacity and muxer_position animators. type_effect.Dispose runs Finalize once, and that is
' where handlers, counters, threads, thumbnails and bitmaps are released.
Imports System.Threading, sc = System.Windows.Forms, sd = System.Drawing, sdt = System.Drawing.Text, sd2 = System.Drawing.Drawing2D, sdi = System.Drawing.Imaging, scg = System.Collections.Generic, swf = System.Windows.Forms

Partial Module effects


#Region "effect types and their anchestor classes"

	''' <summary>
	''' Members take the values 0 to 11, and those values index effects_locks and effects_enabled
	''' directly.
	''' </summary>
	Enum effect_type As Byte
		move_or_size = 0
		activate
		deactivate
		blur
		visibility
		closed
		start_menu
		load
		postpone_window_visibility_events
		postpone_start_menu_visibility_events
		lib_thumbnail
		thumbnails
	End Enum

	''' <summary>
	''' effects_types equals the twelve members of effect_type; effects_types_loop is the last
	''' index, 11, which VB uses as the upper bound when sizing the two arrays, giving one slot per
	''' member.
	''' </summary>
	Private Const effects_types As Integer = 12
	Private Const effects_types_loop As Integer = 11

	''' <summary>
	''' A progress value that starts at 0 and grows by animation_fps_step (0.1) passes 0.99 after
	''' ten additions, which matches animation_fps_steps; frames are spaced by sleeping
	''' animation_fps_sleep milliseconds.
	''' </summary>
	Friend Const animation_fps As Integer = 30
	Friend Const animation_time As Integer = 330
	Friend Const animation_fps_sleep As Integer = 30
	Friend Const animation_fps_steps As Integer = 10
	Friend Const animation_fps_step As Double = 0.1

	''' <summary>
	''' Live counters per effect type: a constructor adds one to every slot its effect uses, and the
	''' matching Finalize subtracts the same slots, so the counts return to zero once every effect
	''' is disposed.
	''' </summary>
	Private effects_locks(effects_types_loop) As Integer
	Friend effects_enabled(effects_types_loop) As Boolean

	Friend effects_count As Integer

	''' <summary>
	''' Equals the twenty members of effects_available.
	''' </summary>
	Friend Const effects_count_total As Integer = 20
	Friend Const effects_count_nt62 As Integer = 17

	''' <summary>
	''' Returns True only when the visibility flag is set and the visibility counter is zero; a set
	''' flag with a count of 1, or a cleared flag, both return False.
	''' </summary>
	Friend Function were_visibility_effects_disabled() As Boolean
		If Not (effects_enabled(effect_type.visibility) AndAlso effects_locks(effect_type.visibility) = 0) Then
			Return False
		End If
		Return True
	End Function

	''' <summary>
	''' Flags change only here; constructors and Finalize touch nothing but the counters, so this
	''' must run after effects are created or disposed for effects_enabled to reflect them. A slot
	''' counted by two effects and a slot counted by one both read True.
	''' </summary>
	Friend Sub adjust_effect_locks()
		For I As Integer = 0 To effects_types_loop
			effects_enabled(I) = Not (effects_locks(I) = 0)
		Next
	End Sub

	''' <summary>
	''' Root of every effect: it carries the effect_type tag and funnels both Dispose paths into a
	''' single run of Finalize, which derived classes override to release what their constructors
	''' took.
	''' </summary>
	Public MustInherit Class type_effect : Implements IDisposable
		Friend type As effect_type
		Private disposed As Boolean
		Public Sub New()
			disposed = False
		End Sub
		Public Overridable Sub Finalize()
		End Sub
		''' <summary>
		''' The disposed flag makes a second Dispose call a no-op, so counters are never decremented
		''' twice for the same instance.
		''' </summary>
		Protected Friend Overridable Sub Dispose()
			If Not disposed Then
				disposed = True
				GC.SuppressFinalize(Me)
				Finalize()
			End If
		End Sub
		Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
			Me.Dispose()
		End Sub
	End Class

	' States that an effect is open_start_menu event using effect
	Public MustInherit Class type_effect_start_menu : Inherits type_effect
		''' <summary>
		''' Subscribing and counting happen together here and are undone together in Finalize; a
		''' subclass that skipped MyBase.Finalize would leave both the handlers and the start_menu
		''' count in place.
		''' </summary>
		Public Sub New()
			type = effect_type.start_menu
			AddHandler core.open_start_menu, AddressOf Me.open_start_menu
			AddHandler core.close_start_menu, AddressOf Me.close_start_menu
			effects_locks(effect_type.start_menu) += 1
		End Sub
		Public MustOverride Sub close_start_menu()
		Public MustOverride Sub open_start_menu()
		Public Overrides Sub Finalize()
			MyBase.Finalize()
			effects_locks(effect_type.start_menu) -= 1
			' RemoveHandler with AddressOf on the same instance and method matches the delegate
			' added in the constructor, so the instance stops receiving core events.
			RemoveHandler core.open_start_menu, AddressOf Me.open_start_menu
			RemoveHandler core.close_start_menu, AddressOf Me.close_start_menu
		End Sub
	End Class

	' States that an effect is a move or a resize effect 
	Public MustInherit Class type_effect_moving_or_sizing : Inherits type_effect
		Public Sub New()
			type = effect_type.move_or_size
			AddHandler core.start_changing, AddressOf Me.start_changing
			AddHandler core.stopped_changing, AddressOf Me.stopped_changing
			AddHandler core.changing, AddressOf Me.changing
			effects_locks(effect_type.move_or_size) += 1
		End Sub
		Public MustOverride Sub start_changing(ByRef window As window_information)
		Public MustOverride Sub stopped_changing(ByRef window As window_information, ByRef previous_position As Rect, size As Boolean)
		Public MustOverride Sub changing(ByRef window As window_information, ByRef previous_position As Rect, size As Boolean)
		Public Overrides Sub Finalize()
			MyBase.Finalize()
			effects_locks(effect_type.move_or_size) -= 1
			RemoveHandler core.start_changing, AddressOf Me.start_changing
			RemoveHandler core.stopped_changing, AddressOf Me.stopped_changing
			RemoveHandler core.changing, AddressOf Me.changing
		End Sub
	End Class

	' States that an effect is a move or a resize effect 
	Public MustInherit Class type_effect_only_moving_or_sizing : Inherits type_effect
		Public Sub New()
			type = effect_type.move_or_size
			AddHandler core.changing, AddressOf Me.changing
			effects_locks(effect_type.move_or_size) += 1
		End Sub
		Public Overrides Sub Finalize()
			MyBase.Finalize()
			effects_locks(effect_type.move_or_size) -= 1
			RemoveHandler core.changing, AddressOf Me.changing
		End Sub
		Public MustOverride Sub changing(ByRef window As window_information, ByRef previous_position As Rect, size As Boolean)
	End Class

	' States that an effect is a being activated or being blurred effect
	Public MustInherit Class type_effect_being_activated_and_blurred : Inherits type_effect
		''' <summary>
		''' The tag is blur, yet both the activate and blur slots are counted; Finalize releases
		''' exactly these two.
		''' </summary>
		Public Sub New()
			type = effect_type.blur
			AddHandler core.activated, AddressOf Me.activated
			AddHandler sharedContext.lost_all_focus, AddressOf Me.lost_all_focus
			effects_locks(effect_type.activate) += 1
			effects_locks(effect_type.blur) += 1
		End Sub
		Public Overrides Sub Finalize()
			MyBase.Finalize()
			effects_locks(effect_type.activate) -= 1
			effects_locks(effect_type.blur) -= 1
			RemoveHandler core.activated, AddressOf Me.activated
			RemoveHandler sharedContext.lost_all_focus, AddressOf Me.lost_all_focus
		End Sub
		Public MustOverride Sub activated(ByRef window As window_information)
		Public MustOverride Sub lost_all_focus()
	End Class

	' States that an effect is a being activated or being deactivated or being blurred effect
	Public MustInherit Class type_effect_being_activated_and_deactivated_and_blurred : Inherits type_effect
		''' <summary>
		''' Counts three slots (activate, blur, deactivate) and listens to one core event and two
		''' sharedContext events; Finalize mirrors each step.
		''' </summary>
		Public Sub New()
			type = effect_type.blur
			AddHandler core.activated, AddressOf Me.activated
			AddHandler sharedContext.lost_focus, AddressOf Me.lost_focus
			AddHandler sharedContext.lost_all_focus, AddressOf Me.lost_all_focus
			effects_locks(effect_type.activate) += 1
			effects_locks(effect_type.blur) += 1
			effects_locks(effect_type.deactivate) += 1
		End Sub
		Public Overrides Sub Finalize()
			MyBase.Finalize()
			effects_locks(effect_type.activate) -= 1
			effects_locks(effect_type.blur) -= 1
			effects_locks(effect_type.deactivate) -= 1
			RemoveHandler core.activated, AddressOf Me.activated
			RemoveHandler sharedContext.lost_focus, AddressOf Me.lost_focus
			RemoveHandler sharedContext.lost_all_focus, AddressOf Me.lost_all_focus
		End Sub
		Public MustOverride Sub activated(ByRef window As window_information)
		Public MustOverride Sub lost_focus(ByRef window As window_information)
		Public MustOverride Sub lost_all_focus()
	End Class

	' States that an effect is a being activated or being deactivated effect
	Public MustInherit Class type_effect_being_activated_and_deactivated : Inherits type_effect
		Public Sub New()
			type = effect_type.blur
			AddHandler core.activated, AddressOf Me.activated
			AddHandler sharedContext.lost_focus, AddressOf Me.lost_focus
			effects_locks(effect_type.activate) += 1
			effects_locks(effect_type.deactivate) += 1
		End Sub
		Public Overrides Sub Finalize()
			MyBase.Finalize()
			effects_locks(effect_type.activate) -= 1
			effects_locks(effect_type.deactivate) -= 1
			RemoveHandler core.activated, AddressOf Me.activated
			RemoveHandler sharedContext.lost_focus, AddressOf Me.lost_focus
		End Sub
		Public MustOverride Sub activated(ByRef window As window_information)
		Public MustOverride Sub lost_focus(ByRef window As window_information)
	End Class

	' States that an effect is a being activated effect
	Public MustInherit Class type_effect_being_activated : Inherits type_effect
		Public Sub New()
			type = effect_type.activate
			AddHandler core.activated, AddressOf Me.activated
			effects_locks(effect_type.activate) += 1
		End Sub
		Public Overrides Sub Finalize()
			MyBase.Finalize()
			effects_locks(effect_type.activate) -= 1
			RemoveHandler core.activated, AddressOf Me.activated
		End Sub
		Public MustOverride Sub activated(ByRef window As window_information)
	End Class

	' States that an effect is a being deactivated or being blurred effect
	Public MustInherit Class type_effect_being_deactivated_and_blurred : Inherits type_effect
		Public Sub New()
			type = effect_type.blur
			AddHandler sharedContext.lost_focus, AddressOf Me.lost_focus
			AddHandler sharedContext.lost_all_focus, AddressOf Me.lost_all_focus
			effects_locks(effect_type.blur) += 1
			effects_locks(effect_type.deactivate) += 1
		End Sub
		Public Overrides Sub Finalize()
			MyBase.Finalize()
			effects_locks(effect_type.blur) -= 1
			effects_locks(effect_type.deactivate) -= 1
			RemoveHandler sharedContext.lost_focus, AddressOf Me.lost_focus
			RemoveHandler sharedContext.lost_all_focus, AddressOf Me.lost_all_focus
		End Sub
		Public MustOverride Sub lost_focus(ByRef window As window_information)
		Public MustOverride Sub lost_all_focus()
	End Class

	' States that an effect is a being deactivated effect
	Public MustInherit Class type_effect_being_deactivated : Inherits type_effect
		''' <summary>
		''' Despite the narrower class name, this constructor subscribes to activated as well as
		''' lost_focus and counts activate, blur and deactivate, matching what Finalize releases.
		''' </summary>
		Public Sub New()
			type = effect_type.blur
			AddHandler core.activated, AddressOf Me.activated
			AddHandler sharedContext.lost_focus, AddressOf Me.lost_focus
			effects_locks(effect_type.activate) += 1
			effects_locks(effect_type.blur) += 1
			effects_locks(effect_type.deactivate) += 1
		End Sub
		Public Overrides Sub Finalize()
			MyBase.Finalize()
			effects_locks(effect_type.activate) -= 1
			effects_locks(effect_type.blur) -= 1
			effects_locks(effect_type.deactivate) -= 1
			RemoveHandler core.activated, AddressOf Me.activated
			RemoveHandler sharedContext.lost_focus, AddressOf Me.lost_focus
		End Sub
		Public MustOverride Sub activated(ByRef window As window_information)
		Public MustOverride Sub lost_focus(ByRef window As window_information)
	End Class

	' States that an effect is a visibility changed effect
	Public MustInherit Class type_effect_visibility_changed : Inherits type_effect
		''' <summary>
		''' Tagged closed while counting both the visibility and closed slots; subclasses must
		''' implement all four visibility callbacks because all four are subscribed.
		''' </summary>
		Public Sub New()
			type = effect_type.closed
			AddHandler core.show, AddressOf Me.show
			AddHandler core.hid, AddressOf Me.hid
			AddHandler core.closed, AddressOf Me.closed
			AddHandler core.close_canceled, AddressOf Me.close_canceled

			effects_locks(effect_type.visibility) += 1
			effects_locks(effect_type.closed) += 1
		End Sub
		Public Overrides Sub Finalize()
			MyBase.Finalize()
			effects_locks(effect_type.visibility) -= 1
			effects_locks(effect_type.closed) -= 1
			RemoveHandler core.show, AddressOf Me.show
			RemoveHandler core.hid, AddressOf Me.hid
			RemoveHandler core.closed, AddressOf Me.closed
			RemoveHandler core.close_canceled, AddressOf Me.close_canceled
		End Sub
		Public MustOverride Sub show(ByRef window As window_information, restore As Boolean)
		Public MustOverride Sub hid(ByRef window As window_information, minimize As Boolean)
		Public MustOverride Sub closed(ByRef window As window_information)
		Public MustOverride Sub close_canceled(ByRef window As window_information)
	End Class


#End Region


#Region "accessible effects"

	Enum effects_available
		visibility_fade_aurora = 1002
		visibility_fade_jellify = 10015
		visibility_fade_twirl = 10215
		visibility_fade_liquify = 10315
		visibility_fade_fold = 10415
		visibility_fade_shuffle = 10515
		visibility_close_puff = 10020
		start_menu_fold = 11015
		start_menu_jellify = 11020
		start_menu_aurora = 11025
		move_and_resize_fade = 1003
		move_and_resize_pixidust = 1004
		move_and_resize_kinesis = 1005
		move_and_resize_kinetic = 1006
		move_and_resize_warp = 10007
		move_and_resize_jelly_windows = 1008
		being_activated_window_shift = 1009
		being_activated_fade_inactive = 1010
		being_activated_bounce = 10011
		being_activated_focus = 1012
	End Enum


#Region "shader effects"

	Public Class type_effect_start_menu_shader : Inherits type_effect_start_menu
		Private shader As String
		''' <summary>
		''' animation_thread is created by its field initializer before this body runs, so it can be
		''' started here. It then blocks on lock_animation, which starts unsignaled, until the first
		''' capture callback sets it.
		''' </summary>
		Public Sub New(shader As String)
			Me.shader = shader
			With animation_thread
				.IsBackground = True
				.Priority = ThreadPriority.Normal
				.Start()
			End With
			' These two counters are released at the top of Finalize, before the thread and
			' thumbnail are torn down.
			effects_locks(effect_type.lib_thumbnail) += 1
			effects_locks(effect_type.postpone_start_menu_visibility_events) += 1
		End Sub
		Public Overrides Sub Finalize()
			effects_locks(effect_type.postpone_start_menu_visibility_events) -= 1
			effects_locks(effect_type.lib_thumbnail) -= 1
			' The wait handles are closed before the thread is stopped; the animation loop's Try
			' swallows any exception, so a failing wait simply ends that thread.
			Try
				lock_values.Close()
				lock_animation.Close()
			Catch
			Finally
				lock_animation = Nothing
				lock_values = Nothing
			End Try
			Try
				animation_thread.Abort()
				animation_thread.Join()
				If thumbnail IsNot Nothing Then thumbnail.Dispose()
				' A closed start menu is left at alpha 0 until it opens again.
				remove_layered(lib_handles.start_menu)
			Catch
			Finally
				animation_thread = Nothing
				thumbnail = Nothing
				callback = Nothing
				position = Nothing
				position_last = Nothing
			End Try
			MyBase.Finalize()
		End Sub

		''' <summary>
		''' Frame loop. lock_animation gates whether frames run at all, and lock_values, an
		''' AutoResetEvent created signaled, acts as a mutex around the fields shared with
		''' open_start_menu and close_start_menu.
		''' </summary>
		Private Sub animation()
			Try
				While lock_animation.WaitOne()
					With thumbnail
						lock_values.WaitOne(-1, False)
						value += animation_fps_step
						' Eased interpolation from valueFrom by valueOffset. Opening from fully
						' closed has valueFrom 0 and offset 1, so value 0.5 yields
						' cubic_bezier(0.5, easy_in) and the final frame gives about 1.
						valueCalculated = (valueFrom + (lib_animate.cubic_bezier(value, curve) * valueOffset))
						.value = valueCalculated
						.UpdateValue(valueCalculated)
						' Ten additions of 0.1 reach 0.9999999999999999, which passes this test,
						' so each animation lasts ten frames.
						If value > 0.99 Then
							.Hide()
							' Only a finished open makes the start menu an ordinary window again;
							' after a finished close it stays layered at alpha 0, as set by
							' captured_thumbnail.
							If (.flag And thumbnail_flag.show) = thumbnail_flag.show Then
								remove_layered(.windowHandle)
							End If
							lock_values.Set()
							' Resetting the manual event parks the loop until the next capture
							' callback sets it; lock_values is released first so callers waiting
							' on it are not blocked.
							lock_animation.Reset()
							With sharedContext
								' This pairs with the increment in open_start_menu or
								' close_start_menu. The counter only drops when the animation
								' reaches its end; an animation that gets interrupted and
								' restarted took no second increment.
								.lock_start_menu_on_screen -= 1
							End With
						Else
							lock_values.Set()
							' The sleep happens outside lock_values so open or close can take the
							' lock and retarget the animation between frames.
							Thread.Sleep(animation_fps_sleep)
						End If
					End With
				End While
			Catch
			End Try

		End Sub
		''' <summary>
		''' Start and span of the current animation, both captured from thumbnail.value when an open
		''' or close begins, so reversing midway continues from the shown state.
		''' </summary>
		Dim valueOffset As Double
		Dim valueFrom As Double
		' Above 0.99 no animation is running, so the next open or close takes its own count.
		Dim value As Double = 1
		Dim valueCalculated As Double

		Dim position As Rect
		Dim position_last As Rect
		Dim thumbnail As lib_thumbnail.thumbnail
		Dim thumbnail_picture As IntPtr

		''' <summary>
		''' ManualResetEvent: once set by captured_thumbnail it stays set across frames until the
		''' loop or a new request resets it.
		''' </summary>
		Dim lock_animation As New ManualResetEvent(False)
		Dim lock_values As New AutoResetEvent(True)
		Private animation_thread As New Thread(AddressOf Me.animation)
		Private curve As lib_animate.curve_shape
		Private callback As New lib_thumbnail.callback(AddressOf captured_thumbnail)

		''' <summary>
		''' Pauses the frame loop and holds lock_values while retargeting, then hands off to a
		''' capture whose callback restarts the loop.
		''' </summary>
		Public Overrides Sub open_start_menu()
			If Not lib_thumbnail.isInitialized Then Exit Sub
			' Reset comes before the lock so no new frame starts while the fields below are half
			' updated.
			lock_animation.Reset()
			lock_values.WaitOne(-1, False)
			GetWindowRect(lib_handles.start_menu, position)
			' A thumbnail is reused only if the start menu keeps the same handle and the same size
			' as at the last open; otherwise it is rebuilt at the new rectangle.
			If thumbnail IsNot Nothing Then
				If Not position.is_equal_size(position_last) OrElse
					Not thumbnail.windowHandle = lib_handles.start_menu Then
					thumbnail.Dispose()
					thumbnail = Nothing
				End If
			End If
			If thumbnail Is Nothing Then thumbnail = New lib_thumbnail.thumbnail(
					 lib_handles.start_menu, position.Left, position.Top, position.Width, position.Height, callback, shader, False, True)
			' A running animation is taken over, and its one count is given back when it ends.
			If value > 0.99 Then
				With sharedContext
					.lock_start_menu_on_screen += 1
				End With
			End If
			With thumbnail
				' Example: a close interrupted at .value 0.4 reopens with valueFrom 0.4 and
				' valueOffset 0.6, so the animation still ends at 1.
				.flag = thumbnail_flag.show
				curve = lib_animate.curve_shape.easy_in
				valueFrom = .value
				valueOffset = (1 - valueFrom)
				value = 0
			End With
			' Remembered so the next open can detect a size change.
			position_last = position

			' The lock is released before capturing; the callback only sets lock_animation and
			' does not take lock_values.
			lock_values.Set()
			lib_thumbnail.captureThumbnail(thumbnail)
		End Sub

		''' <summary>
		''' Runs only after a thumbnail exists, which means the menu has opened at least once with
		''' lib_thumbnail initialized.
		''' </summary>
		Public Overrides Sub close_start_menu()
			If thumbnail IsNot Nothing Then
				lock_animation.Reset()
				lock_values.WaitOne(-1, False)
				If value > 0.99 Then
					With sharedContext
						.lock_start_menu_on_screen += 1
					End With
				End If
				With thumbnail
					.flag = thumbnail_flag.close
					curve = lib_animate.curve_shape.easy_out
					valueFrom = .value
					' The offset is the negative of the current value, so a close always ends at
					' 0; from a fully open 1 it runs from 1 to 0.
					valueOffset = -valueFrom
					value = 0
				End With
				lock_values.Set()
				lib_thumbnail.captureThumbnail(thumbnail)
			End If
		End Sub

		''' <summary>
		''' For a close, the real start menu is made layered at alpha 0 so that only the thumbnail
		''' animation is visible; in every case the frame loop is then released.
		''' </summary>
		Private Sub captured_thumbnail(ByRef thumbnail As lib_thumbnail.thumbnail)
			With thumbnail
				If (.flag And thumbnail_flag.close) = thumbnail_flag.close Then
					set_layered(.windowHandle)
					set_transparent(.windowHandle, 0)
				End If
			End With
			lock_animation.Set()
		End Sub

	End Class

	' visibility changed effect, shader
	Public Class type_effect_visibility_changed_shader : Inherits type_effect_visibility_changed
		''' <summary>
		''' Hide, minimize, close and show are animated through one thumbnail per window. Each
		''' thumbnail is registered in thumbnails and driven by muxer, which reports per-frame
		''' values to muxer_changed and completions to muxer_finished. A request that arrives while
		''' a window already has a thumbnail retargets the existing animation by changing its flag
		''' and queuing a fade from its current value.
		''' </summary>
		Private shader As String
		Private extended As Boolean
		''' <summary>
		''' Keyed by window handle; an entry lives from the hid or show request until muxer_finished
		''' or close_canceled pops and disposes it.
		''' </summary>
		Private thumbnails As ConcurrentDictionary(Of IntPtr, lib_thumbnail.thumbnail)
		Private muxer As lib_muxer_handle
		Private ReadOnly callback_captured As New lib_thumbnail.callback(AddressOf captured_thumbnail)

		Public Sub New(shader As String, extended As Boolean)
			Me.shader = shader
			Me.extended = extended
			effects_locks(effect_type.postpone_window_visibility_events) += 1
			effects_locks(effect_type.lib_thumbnail) += 1
			thumbnails = New ConcurrentDictionary(Of IntPtr, lib_thumbnail.thumbnail)
			muxer = New lib_muxer_handle(AddressOf Me.muxer_changed, AddressOf Me.muxer_finished)
		End Sub
		''' <summary>
		''' MyBase.Finalize runs first, so the core handlers are removed before the muxer and
		''' thumbnails they use are disposed.
		''' </summary>
		Public Overrides Sub Finalize()
			MyBase.Finalize()
			effects_locks(effect_type.postpone_window_visibility_events) -= 1
			effects_locks(effect_type.lib_thumbnail) -= 1
			Try
				muxer.Dispose()
			Finally
				muxer = Nothing
			End Try
			Try
				For Each thumbnail As lib_thumbnail.thumbnail In thumbnails.Values
					thumbnail.Dispose()
				Next
			Catch
			Finally
				thumbnails = Nothing
			End Try
		End Sub

		''' <summary>
		''' Drains every finished handle. A finished show restores the window's own opacity and
		''' re-enables its animations; finished minimize and close leave the window at alpha 0.
		''' Every popped thumbnail is disposed.
		''' </summary>
		Private Sub muxer_finished(ByRef finished As Corral(Of IntPtr))
			Dim thumbnail As lib_thumbnail.thumbnail
			Dim window As window_information
			Dim handle As IntPtr
			Try
				Do While finished.Take(handle)
					If thumbnails.TryPopConcurrent(handle, thumbnail) Then
						With thumbnail
							If core.window_get(handle, window) Then
								If (.flag And thumbnail_flag.show) = thumbnail_flag.show Then
									With window
										.opacity = .default_opacity
										' A default of 255 means fully opaque, so the layered
										' style is removed instead of setting alpha 255.
										If .default_opacity = &HFF Then
											remove_layered(handle)
										Else
											set_transparent(handle, .opacity)
										End If
										.animations = True
									End With
								ElseIf (.flag And thumbnail_flag.minimize) = thumbnail_flag.minimize Then
								ElseIf ((.flag And thumbnail_flag.close) = thumbnail_flag.close) Then
								End If
							End If
							.Dispose()
						End With
					End If
				Loop
			Finally
				thumbnail = Nothing
				window = Nothing
				handle = Nothing
			End Try
		End Sub
		''' <summary>
		''' Pushes each frame value the muxer produces into the matching thumbnail; handles whose
		''' thumbnail is already gone are skipped.
		''' </summary>
		Private Sub muxer_changed(ByRef changed As DualCorral(Of IntPtr, Double))
			Dim thumbnail As lib_thumbnail.thumbnail
			Dim position As Double
			Dim handle As IntPtr
			Try
				Do While changed.Take(handle, position)
					If thumbnails.TryGetConcurrent(handle, thumbnail) Then
						With thumbnail
							.value = position
							.UpdateValue(position)
						End With
					End If
				Loop
			Finally
				thumbnail = Nothing
				handle = Nothing
				position = Nothing
			End Try
		End Sub

		''' <summary>
		''' Called once the thumbnail capture completes. It releases the lock_on_screen count taken
		''' in hid or show and, for show and minimize, starts the muxer fade from the thumbnail's
		''' current value.
		''' </summary>
		Private Sub captured_thumbnail(ByRef thumbnail As lib_thumbnail.thumbnail)
			Dim window As window_information
			Try
				With thumbnail
					If core.window_get(.windowHandle, window) Then
						If (.flag And thumbnail_flag.show) = thumbnail_flag.show Then
							With window
								.lock_on_screen -= 1
							End With
							' A fresh show thumbnail with value 0 fades by 1.0 to reach 1; one
							' reversed at 0.3 fades by 0.7.
							muxer.AddConcurrent(.windowHandle, .value, 1.0 - .value, lib_animate.curve_shape.easy_in, animation_fps_step)
						ElseIf ((.flag And thumbnail_flag.minimize) = thumbnail_flag.minimize) Then
							' From here on the thumbnail stands in for the window, which goes to
							' alpha 0 until a show animation ends.
							With window
								.lock_on_screen -= 1
								.opacity = 0
								set_layered(.handle)
								set_transparent(.handle, 0)
							End With
							muxer.AddConcurrent(.windowHandle, .value, -.value, lib_animate.curve_shape.easy_out, animation_fps_step)
						ElseIf ((.flag And thumbnail_flag.close) = thumbnail_flag.close) Then
							' No fade is queued for a close here; closed adds it, and the window
							' is only hidden behind the thumbnail.
							With window
								.lock_on_screen -= 1
								.opacity = 0
								set_layered(.handle)
								set_transparent(.handle, 0)
							End With
						End If
					End If
				End With
			Finally
				window = Nothing
			End Try
		End Sub

		''' <summary>
		''' Only a visible window is processed, and visible is cleared under the muxer lock so a
		''' concurrent show sees the new state.
		''' </summary>
		Public Overrides Sub hid(ByRef window As window_information, minimize As Boolean)
			With window
				If .visible Then
					Dim thumbnail As lib_thumbnail.thumbnail
					Try
						muxer.Aquire()
						.visible = False
						If thumbnails.TryGetConcurrent(.handle, thumbnail) Then
							With thumbnail
								If minimize Then
									' A close already fading toward 0 is just relabeled as a
									' minimize, since both end at 0; only a show in progress needs
									' a new fade from its current value.
									If .flag = thumbnail_flag.close Then
										.flag = thumbnail_flag.minimize
									ElseIf .flag <> thumbnail_flag.minimize Then
										.flag = thumbnail_flag.minimize
										muxer.Add(window.handle, .value, -.value, lib_animate.curve_shape.easy_out, animation_fps_step)
									End If
								Else
									' Mirror of the minimize case: an in-progress minimize becomes
									' a close without a new fade.
									If .flag <> thumbnail_flag.close Then
										If .flag = thumbnail_flag.minimize Then
											.flag = thumbnail_flag.close
										Else
											.flag = thumbnail_flag.close
											muxer.Add(window.handle, .value, -.value, lib_animate.curve_shape.easy_out, animation_fps_step)
										End If
									End If
								End If
							End With
							muxer.Release()
						Else
							' A window that cannot be captured gets no thumbnail and only has its
							' animations flag set back.
							If lib_thumbnail.checkIfCapturable(window) Then
								With window
									' Counted before the capture starts; captured_thumbnail
									' releases this count once the thumbnail is ready.
									.lock_on_screen += 1
								End With
								muxer.Release()
								' The window's own animations are switched off while the thumbnail
								' stands in; muxer_finished turns them back on after a show.
								.animations = False
								With window
									thumbnail = New lib_thumbnail.thumbnail(.handle, .position.Left, .position.Top, .position.Width, .position.Height, callback_captured, shader, extended, False)
									With thumbnail
										If minimize Then
											.flag = thumbnail_flag.minimize
										Else
											.flag = thumbnail_flag.close
										End If
										' Hide animations start from fully shown, so the later
										' fade spans -1.0.
										.value = 1.0
									End With
									thumbnails.AddUniqueConcurrent(thumbnail.windowHandle, thumbnail)
								End With
								lib_thumbnail.captureThumbnail(thumbnail)
							Else
								muxer.Release()
								.animations = True
							End If
						End If
					Finally
						thumbnail = Nothing
					End Try
				End If
			End With
		End Sub

		''' <summary>
		''' Discards a hide or close animation when the close is canceled. The thumbnail is removed
		''' only if the muxer still had an animation to drop for that handle.
		''' </summary>
		Public Overrides Sub close_canceled(ByRef window As window_information)
			With window
				If muxer.DropConcurrent(.handle) Then
					Dim thumbnail As lib_thumbnail.thumbnail
					Try
						If thumbnails.TryPopConcurrent(.handle, thumbnail) Then
							thumbnail.Dispose()
						End If
					Finally
						thumbnail = Nothing
					End Try
				End If
			End With
		End Sub

		''' <summary>
		''' Starts the close fade for a thumbnail created by hid; a window without a thumbnail is
		''' left untouched.
		''' </summary>
		Public Overrides Sub closed(ByRef window As window_information)
			muxer.Aquire()
			Dim thumbnail As lib_thumbnail.thumbnail
			Try
				With window
					If thumbnails.TryGetConcurrent(.handle, thumbnail) Then
						With thumbnail
							.flag = thumbnail_flag.close
							muxer.Add(.windowHandle, .value, -.value, lib_animate.curve_shape.easy_out, animation_fps_step)
						End With
					End If
				End With
			Finally
				muxer.Release()
				thumbnail = Nothing
			End Try
		End Sub

		''' <summary>
		''' Mirror of hid: reverses an existing animation, starts a captured show, or, when capture
		''' is not possible, restores the window's opacity directly.
		''' </summary>
		Public Overrides Sub show(ByRef window As window_information, restore As Boolean)
			With window
				If Not .visible Then
					Dim thumbnail As lib_thumbnail.thumbnail
					Try
						With window
							muxer.Aquire()
							.visible = True
							If thumbnails.TryGetConcurrent(.handle, thumbnail) Then
								With thumbnail
									' Example: a window hidden halfway through a minimize, with
									' value 0.4, is reshown with a fade of 0.6 using easy_in and
									' ends at 1.
									If .flag <> thumbnail_flag.show Then
										.flag = thumbnail_flag.show
										muxer.Add(window.handle, .value, 1 - .value, lib_animate.curve_shape.easy_in, animation_fps_step)
									End If
								End With
								muxer.Release()
							ElseIf lib_thumbnail.checkIfCapturable(window) Then
								.visible = True
								.lock_on_screen += 1
								muxer.Release()
								.animations = False
								thumbnail = New lib_thumbnail.thumbnail(
									.handle, .position.Left, .position.Top, .position.Width, .position.Height, callback_captured, shader, extended, False)
								With thumbnail
									.flag = thumbnail_flag.show
								End With
								thumbnails.AddUniqueConcurrent(thumbnail.windowHandle, thumbnail)
								lib_thumbnail.captureThumbnail(thumbnail)
							Else
								' Fallback when capture is not possible: the window reappears
								' immediately at its default opacity with no animation.
								muxer.Release()
								With window
									.visible = True
									.animations = True
									.opacity = .default_opacity
									If .default_opacity = &HFF Then
										remove_layered(.handle)
									Else
										set_transparent(.handle, .opacity)
									End If
								End With
							End If
						End With
					Finally
						thumbnail = Nothing
					End Try
				End If
			End With
		End Sub

	End Class

#End Region


#Region "move_and_resize_fade effect"

	''' <summary>
	''' Fades a window to half its default opacity while it is being moved or resized and back to
	''' its default afterwards, using the shared muxer_opacity.
	''' </summary>
	Public Class effect_move_and_resize_fade : Inherits type_effect_moving_or_sizing
		Public Sub New()
		End Sub
		Public Overrides Sub start_changing(ByRef window As window_information)
			With window
				' A right shift by one halves the byte: a default of 255 fades to 127.
				If .visible Then muxer_opacity.add(window, (.default_opacity >> 1))
			End With
		End Sub

		Public Overrides Sub stopped_changing(ByRef window As window_information, ByRef previous_position As Rect, size As Boolean)
			With window
				' Skips windows already fully opaque or already at their default, so a drag that
				' never faded queues nothing.
				If .visible AndAlso .opacity < &HFF AndAlso .opacity <> .default_opacity Then
					muxer_opacity.add(window, .default_opacity)
				End If
			End With
		End Sub

		Public Overrides Sub changing(ByRef window As window_information, ByRef previous_position As Rect, size As Boolean)
		End Sub

		''' <summary>
		''' Any window still mid-drag when the effect is removed is faded back to its default; the
		''' changing list stays locked while iterating.
		''' </summary>
		Public Overrides Sub Finalize()
			Dim window As window_information
			core.changing_window_list.Aquire()
			Try
				For Each handle As IntPtr In core.changing_window_list
					If core.window_get(handle, window) Then muxer_opacity.add(window, window.default_opacity)
				Next
			Catch
			Finally
				core.changing_window_list.Release()
				window = Nothing
			End Try
			MyBase.Finalize()
		End Sub
	End Class

#End Region


#Region "move_and_resize_pixidust effect"

	Public Class effect_move_and_resize_pixidust : Inherits type_effect_moving_or_sizing

		''' <summary>
		''' maximum_particles caps both the live particle count checked in changing and the corral's
		''' capacity.
		''' </summary>
		Private Const maximum_particles As Integer = 32
		Private Const rotation_angle As Single = 90
		Private Const rotation_maximum_angle As Single = 45
		''' <summary>
		''' Evaluates to (5 &lt;&lt; 1) + 20 = 30 px, the side of the source image drawn into each
		''' 40 px particle bitmap; the half-width below is 15.
		''' </summary>
		Private Const particle_side_width As Integer = (maximum_particle_speed << 1) + 20
		Private Const maximum_particle_speed As Integer = 5
		Private Const minimum_particle_scale As Single = 0.25
		Private Const angle_increment As Single = 9
		Private Const angle_minimum_steps As Integer = 10
		Private Const angle_minimum_steps_array As Integer = angle_minimum_steps - 1
		Private Const angle_maximum_step As Integer = angle_minimum_steps >> 1
		Private Const angle_array_steps As Integer = 14
		Private Const particle_side_width_half As Single = particle_side_width >> 1
		Private Const particle_diagonal_width As Integer = 40
		Private Const particle_side_offset As Single = 20
		Private Const angle_array_steps_value_incrementation As Double = 0.071
		Private Const scale_decrease As Single = 0.02

		''' <summary>
		''' Shared arrays that each construction rebuilds; particles read them by their current
		''' Step.
		''' </summary>
		Private Shared bitmap_particles() As GDIBitmap
		Private Shared frame_alpha() As Byte
		Private Shared frame_drop() As Integer

		''' <summary>
		''' One particle is a small display window animated through up to ten frames, then closed.
		''' Its first Animate call creates the window, and its last returns True to ask for removal.
		''' </summary>
		Private Class particle
			Private particle_display As display
			Private [Step], Speed, x, y, sx, sy, Time As Integer
			Private ThrowAngle As Double
			Dim Handle As IntPtr
			Private IsInitialized As Boolean
			Private Shared temp As Integer
			''' <summary>
			''' sx and sy keep the start point; x and y are recomputed from it every frame.
			''' </summary>
			Sub New(ByVal x As Integer, ByVal y As Integer, ByVal Handle As IntPtr, ByVal Speed As Integer, ByVal ThrowAngle As Double)
				With Me
					.Handle = Handle
					.x = x : .y = y
					.sx = x : .sy = y
					' Speed is clamped to 5, so in changing any drag faster than about 7 px per
					' event throws at the same speed.
					If Speed > maximum_particle_speed Then .Speed = maximum_particle_speed Else .Speed = Speed
					.ThrowAngle = ThrowAngle
				End With
			End Sub
			Public Function Animate() As Boolean
				If Not IsInitialized Then
					IsInitialized = True
					Try
						' Random.Next(0, 5) gives 0 to 4, so a particle shows between 6 and 10
						' frames before Step reaches 10.
						[Step] = random.Next(0, maximum_particle_speed)
						particle_display = New display()
						With particle_display
							.SetBounds(x, y, particle_diagonal_width, particle_diagonal_width)
							.Show()
							' Stacking the particle below the moved window keeps the window drawn
							' over its own trail; the handle is cleared afterwards because it is
							' needed only once.
							.ReorderBelow(Handle)
						End With
					Finally
						Handle = Nothing
					End Try
				ElseIf [Step] = 10 Then
					Try
						particle_display.Close()
						particle_display.Dispose()
					Finally
						particle_display = Nothing
						' Resetting the fields lets the instance read as uninitialized once it has
						' been removed from the corral.
						[Step] = 0 : Speed = 0 : x = 0 : y = 0 : ThrowAngle = 0 : IsInitialized = False
					End Try
					Return True
				End If
				With particle_display
					' Step indexes both the particle bitmaps and the 10-entry frame_alpha and frame_drop tables.
					' The Step = 10 test above ends the particle before an index past 9 is read.
					.Cast(bitmap_particles([Step]), frame_alpha([Step]))
					temp = (Speed * Time)
					' Distance is Speed * Time / 100 with Time growing 30 per frame. Speed 5 at
					' Time 60 moves the particle 3 px along the throw angle, and frame_drop
					' adds a small downward drop.
					x = sx - CInt((temp * System.Math.Cos(ThrowAngle)) \ &H64)
					' The horizontal term is subtracted and the vertical term added, both scaled
					' from the throw angle derived from the window's motion in changing.
					y = sy + CInt((temp * System.Math.Sin(ThrowAngle)) \ &H64) + frame_drop([Step])
					Time += animation_fps_sleep
					.SetDesktopLocation(x, y)
				End With
				[Step] += 1
				Return False
			End Function
		End Class

		Private particlesCount As Integer
		Private particles As New ConcurrentCorral(Of particle)(maximum_particles)
		Private thread_animation As Thread
		''' <summary>
		''' Single consumer thread. It sleeps on WaitForUpdate until changing adds a particle, then
		''' animates all particles each frame until the count falls to zero.
		''' </summary>
		Private Sub particles_animation()
			Dim particle As particle
			Try
				With particles
					.Aquire()
					Do While .WaitForUpdate(-1)
						Do
							Do While .Take(particle)
								' A particle that reports completion is removed with DropLast
								' right after it is taken; ReCorral then runs before the count is
								' read.
								If particle.Animate() Then
									.DropLast()
								End If
							Loop
							.ReCorral()
							particlesCount = .Count
							' Leaving with the lock held returns to WaitForUpdate instead of
							' running empty frames.
							If particlesCount = 0 Then Exit Do
							' The lock is dropped only during the sleep, so changing can add
							' particles between frames without blocking a frame.
							.Release()
							Thread.Sleep(animation_fps_sleep)
							.Aquire()
						Loop
					Loop
				End With
			Catch
			Finally
				particle = Nothing
			End Try
		End Sub

		''' <summary>
		''' Spawns at most one particle per move event, never during a resize and never once the
		''' live count reaches 32.
		''' </summary>
		Public Overrides Sub changing(ByRef window As window_information, ByRef previous_position As Rect, size As Boolean)
			If Not size AndAlso particlesCount < maximum_particles Then
				Dim start_X, start_Y, offsetX, offsetY As Integer
				Try
					' Moving right: a purely horizontal move starts the particle just left of the
					' window at a random height; a diagonal move picks a random x and places y
					' below or above the window depending on the vertical direction.
					If previous_position.Left < window.position.Left Then
						If previous_position.Top = window.position.Top Then
							start_X = window.position.Left - particle_diagonal_width
							start_Y = random.Next(window.position.Top, window.position.Bottom)
						Else
							start_X = random.Next(window.position.Left - particle_diagonal_width, window.position.Right)
							If start_X > window.position.Left Then
								' The previous Top being greater means the window moved up, so the
								' particle starts below the bottom edge, behind the motion.
								If previous_position.Top > window.position.Top Then
									start_Y = random.Next(window.position.Bottom, window.position.Bottom + particle_diagonal_width)
								Else
									start_Y = random.Next(window.position.Top - particle_diagonal_width, window.position.Top)
								End If
							Else
								If previous_position.Top > window.position.Top Then
									start_Y = random.Next(window.position.Top, window.position.Bottom + particle_diagonal_width)
								Else
									start_Y = random.Next(window.position.Top - particle_diagonal_width, window.position.Bottom)
								End If
							End If
						End If
					ElseIf previous_position.Left > window.position.Left Then
						' Moving left mirrors the rightward case, starting at or past the right
						' edge.
						If previous_position.Top = window.position.Top Then
							start_X = window.position.Right
							start_Y = random.Next(window.position.Top, window.position.Bottom)
						Else
							start_X = random.Next(window.position.Left, window.position.Right + particle_diagonal_width)
							If start_X < window.position.Right Then
								If previous_position.Top > window.position.Top Then
									start_Y = random.Next(window.position.Bottom, window.position.Bottom + particle_diagonal_width)
								Else
									start_Y = random.Next(window.position.Top - particle_diagonal_width, window.position.Top)
								End If
							Else
								If previous_position.Top > window.position.Top Then
									start_Y = random.Next(window.position.Top, window.position.Bottom + particle_diagonal_width)
								Else
									start_Y = random.Next(window.position.Top - particle_diagonal_width, window.position.Bottom)
								End If
							End If
						End If
					Else
						' Purely vertical move: a random x across the window, with y just below
						' the window when it moved up and just above it when it moved down.
						start_X = random.Next(window.position.Left, window.position.Right)
						If previous_position.Top > window.position.Top Then
							start_Y = window.position.Bottom
						Else
							start_Y = window.position.Top - particle_diagonal_width
						End If
					End If
					offsetX = window.position.Left - previous_position.Left
					offsetY = (window.position.Top - previous_position.Top)
					With particles
						If .Aquire() Then
							particlesCount += 1
							' Speed is the root of the mean squared offset: dx 6 and dy 8 give
							' sqrt(50), which rounds to 7 and is clamped to 5 in the particle
							' constructor. The angle is Atan2 of the move.
							.Put(New particle(start_X, start_Y, window.handle, CInt(Math.Sqrt((Math.Pow(offsetX, 2) + Math.Pow(offsetY, 2)) / 2)), Math.Atan2(offsetY, offsetX)))
							.Updated()
							.Release()
						End If
					End With
				Finally
					start_X = 0
					start_Y = 0
					offsetX = 0
					offsetY = 0
				End Try
			End If
		End Sub

		Public Overrides Sub start_changing(ByRef window As window_information)
		End Sub

		Public Overrides Sub stopped_changing(ByRef window As window_information, ByRef previous_position As Rect, size As Boolean)
		End Sub

		''' <summary>
		''' Pre-renders the rotated particle bitmaps and the per-frame alpha and drop tables, then
		''' starts the animation thread.
		''' </summary>
		Public Sub New()
			Dim rotation As Single
			Dim particle_bitmap As sd.Bitmap
			Dim temp As Integer
			Dim counter As Double
			Try
				frame_drop = New Integer(animation_fps_steps - 1) {}
				frame_alpha = New Byte(animation_fps_steps - 1) {}
				' The upper bound of angle_array_steps gives 15 bitmaps, indexes 0 to 14;
				' particles read only indexes 0 to 9 through Step.
				bitmap_particles = New GDIBitmap(angle_array_steps) {}
				Dim scale As Single = 1
				Using source_image As sd.Image = CType(My.Resources.effect_pixidust.Clone(), sd.Image)
					Dim i As Integer = 0
					Do
						particle_bitmap = New sd.Bitmap(particle_diagonal_width, particle_diagonal_width, sdi.PixelFormat.Format32bppPArgb)
						Using canvas As sd.Graphics = sd.Graphics.FromImage(particle_bitmap)
							With canvas
								.CompositingMode = sd2.CompositingMode.SourceOver
								.InterpolationMode = sd2.InterpolationMode.Bilinear
								.SmoothingMode = sd2.SmoothingMode.AntiAlias
								.CompositingQuality = sd2.CompositingQuality.HighQuality
								' The transforms centre the 30 px source on (20, 20) in the 40 px
								' bitmap, then scale and rotate about that centre: bitmap 0 has
								' scale 1 and 0°, bitmap 14 has scale 0.72 and 126°.
								.TranslateTransform(particle_side_offset, particle_side_offset)
								.ScaleTransform(scale, scale) : scale -= scale_decrease
								.RotateTransform(rotation)
								.TranslateTransform(-particle_side_width_half, -particle_side_width_half)
								.DrawImage(source_image, 0, 0, particle_side_width, particle_side_width)
								rotation += angle_increment
							End With
						End Using
						bitmap_particles(i) = New GDIBitmap(particle_bitmap)
						counter += angle_array_steps_value_incrementation
						i += 1
					Loop While i <= angle_array_steps
				End Using
				counter = 0
				For i As Integer = 0 To animation_fps_steps - 1
					' Alpha per frame follows reverse_parabole over progress 0 to 0.9, scaled to 0
					' to 255.
					frame_alpha(i) = CByte(&HFF * lib_animate.cubic_bezier(counter, lib_animate.curve_shape.reverse_parabole))
					' temp grows by 30 per frame, so the drop is (30·i)² integer-divided by 20000:
					' frames 0 to 4 give 0, frame 5 gives 22500 \ 20000 = 1, and frame 9 gives
					' 72900 \ 20000 = 3.
					frame_drop(i) = ((temp ^ 2) \ &H4E20)
					temp += particle_side_width
					counter += animation_fps_step
				Next
			Finally
				particle_bitmap = Nothing
				rotation = Nothing
				temp = Nothing
			End Try
			' An STA thread at the lowest priority, marked background so it does not keep the
			' process alive.
			thread_animation = New Thread(AddressOf particles_animation)
			With thread_animation
				.IsBackground = True
				.Priority = ThreadPriority.Lowest
				.SetApartmentState(System.Threading.ApartmentState.STA)
				.Start()
			End With
		End Sub
		''' <summary>
		''' Stops the animation thread before disposing the shared bitmaps it draws from.
		''' </summary>
		Public Overrides Sub Finalize()
			Try
				thread_animation.Abort()
				thread_animation.Join()
				For Each bmp As GDIBitmap In bitmap_particles
					bmp.Dispose()
				Next
			Catch
			Finally
				particles = Nothing
				thread_animation = Nothing
				bitmap_particles = Nothing
				frame_alpha = Nothing
				frame_drop = Nothing
			End Try
			MyBase.Finalize()
		End Sub
	End Class

#End Region


#Region "move_and_resize_jelly_windows effect"

	Partial Public Class effect_move_and_resize_jelly_windows : Inherits type_effect_moving_or_sizing

		''' <summary>
		''' Set to 1 / max_transform whenever a bendable thumbnail is created, so the transform
		''' arguments are fractions of the maximum bend.
		''' </summary>
		Private jelly_ratio As Double
		Private current_window As IntPtr
		''' <summary>
		''' is_busy marks a drag with a live thumbnail; check is armed by start_changing and
		''' consumed by the first move; is_cleaning defers disposal to the end of a running
		''' animation; noX and noY skip an axis that has settled at 0.
		''' </summary>
		Private is_busy, is_animating, is_cleaning, check, recalculate, recalculateY, noX, noY As Boolean
		''' <summary>
		''' position_current and position_currentY are the bends shown now; the _to_calculate fields
		''' carry new targets from changing; position_to and position_toY are where each bend
		''' relaxes to.
		''' </summary>
		Private position_to_calculate, position_to, position_current, position_diff, position_to_calculateY, position_toY, position_currentY, position_diffY As Integer
		Private animation_thread As New Thread(AddressOf animation)
		Private lock_animate As New AutoResetEvent(False)
		Private thumbnail_lock As New AutoResetEvent(True)
		''' <summary>
		''' Runs one frame under thumbnail_lock: it applies any pending targets, draws the bend,
		''' moves each bend a quarter of the way toward its rest value, and returns False once both
		''' axes are at 0.
		''' </summary>
		Private Function animate() As Boolean
			If recalculate Then
				recalculate = False
				noX = False
				' Horizontal bend is clamped to ±max_transform.
				If position_to_calculate > thumbnail.max_transform Then
					position_current = thumbnail.max_transform
				Else
					If position_to_calculate < -thumbnail.max_transform Then
						position_current = -thumbnail.max_transform
					Else
						position_current = position_to_calculate
					End If
				End If
			End If
			If recalculateY Then
				recalculateY = False
				noY = False
				If position_to_calculateY > thumbnail.max_transform Then
					position_currentY = thumbnail.max_transform
				Else
					' Vertical bend is clamped to 0 to max_transform, so only one vertical
					' direction bends.
					If position_to_calculateY < 0 Then
						position_currentY = 0
					Else
						position_currentY = position_to_calculateY
					End If
				End If
			End If

			If noX Then
				thumbnail.transformY(position_currentY * jelly_ratio)
				If position_toY > position_currentY Then
					' A quarter step with a minimum of 1 px: a bend of 40 relaxing toward 0 goes
					' 30, 23, 18, 14, 11, 9, 7, 6 and reaches 0 in single-pixel steps.
					position_diffY = (position_toY - position_currentY) >> 2
					If position_diffY < 1 Then position_diffY = 1
					position_currentY = position_currentY + position_diffY
					If position_currentY <= position_toY Then position_toY = 0
				Else
					position_diffY = (position_currentY - position_toY) >> 2
					If position_diffY < 1 Then position_diffY = 1
					position_currentY = position_currentY - position_diffY
					If position_currentY >= position_toY Then position_toY = 0
				End If
			Else
				If noY Then
					thumbnail.transformX(position_current * jelly_ratio)
					If position_to > position_current Then
						position_diff = (position_to - position_current) >> 2
						If position_diff < 1 Then position_diff = 1
						position_current = position_current + position_diff
						If position_current <= position_to Then position_to = 0
					Else
						position_diff = (position_current - position_to) >> 2
						If position_diff < 1 Then position_diff = 1
						position_current = position_current - position_diff
						If position_current >= position_to Then position_to = 0
					End If
				Else
					thumbnail.transform(position_current * jelly_ratio, position_currentY * jelly_ratio)
					If position_to > position_current Then
						position_diff = (position_to - position_current) >> 2
						If position_diff < 1 Then position_diff = 1
						position_current = position_current + position_diff
						If position_current <= position_to Then position_to = 0
					Else
						position_diff = (position_current - position_to) >> 2
						If position_diff < 1 Then position_diff = 1
						position_current = position_current - position_diff
						If position_current >= position_to Then position_to = 0
					End If
					If position_toY > position_currentY Then
						position_diffY = (position_toY - position_currentY) >> 2
						If position_diffY < 1 Then position_diffY = 1
						position_currentY = position_currentY + position_diffY
						If position_currentY <= position_toY Then position_toY = 0
					Else
						position_diffY = (position_currentY - position_toY) >> 2
						If position_diffY < 1 Then position_diffY = 1
						position_currentY = position_currentY - position_diffY
						If position_currentY >= position_toY Then position_toY = 0
					End If
				End If
			End If

			' Once both axes rest at 0 the transform is cleared; if the drag already ended, the
			' deferred cleanup runs here, including the lock_on_screen count taken in
			' stopped_changing.
			If position_current = 0 AndAlso position_to = 0 Then
				noX = True
				If position_currentY = 0 AndAlso position_toY = 0 Then
					noY = True
					thumbnail.transformClear()
					If is_cleaning Then
						Dim window As window_information
						Try
							If core.window_get(current_window, window) Then
								With window
									.lock_on_screen -= 1
								End With
							End If
						Finally
							window = Nothing
						End Try
						thumbnail.Dispose()
						thumbnail = Nothing
						current_window = Nothing
						is_cleaning = False
						is_busy = False
					End If
					Return False
				End If
			Else
				If position_currentY = 0 AndAlso position_toY = 0 Then
					noY = True
				End If
			End If
			Return True
		End Function
		''' <summary>
		''' Each lock_animate signal runs frames until animate returns False, taking thumbnail_lock
		''' for each frame and sleeping outside it, then clears is_animating so changing can signal
		''' again.
		''' </summary>
		Private Sub animation()
			Do While lock_animate.WaitOne(-1, False)
				Do While thumbnail_lock.WaitOne(-1, False)
					If animate() Then
						thumbnail_lock.Set()
						Thread.Sleep(animation_fps_sleep)
					Else
						thumbnail_lock.Set()
						Exit Do
					End If
				Loop
				is_animating = False
			Loop
			If is_animating Then
				Do While animate()
					Thread.Sleep(animation_fps_sleep)
				Loop
			End If
		End Sub
		''' <summary>
		''' Waits at most 30 ms for the lock; a move event that cannot get it in time is dropped
		''' rather than stalling the drag.
		''' </summary>
		Public Overrides Sub changing(ByRef window As window_information, ByRef previous_position As Rect, size As Boolean)
			If current_window = window.handle Then
				If thumbnail_lock.WaitOne(30, False) Then
					If is_busy Then
						' A resize throws away the bend state and rebuilds the thumbnail at the
						' new size; clearing is_animating and resetting lock_animate stops a
						' pending signal from restarting the animation.
						If size Then
							position_to_calculate = 0
							position_to = 0
							position_current = 0
							position_to_calculateY = 0
							position_toY = 0
							position_currentY = 0
							noX = True
							noY = True
							recalculate = True
							thumbnail.Dispose()
							thumbnail = Nothing
							With window
								thumbnail = New lib_thumbnail_DWM_basic.bendable(
									current_window, .position.Left, .position.Top, .position.Width, .position.Height, True)
								jelly_ratio = (1 / thumbnail.max_transform)
							End With
							If is_animating Then
								is_animating = False
								lock_animate.Reset()
							End If
						Else
							thumbnail.set_position(window.position.Left, window.position.Top)
							If window.position.Left <> previous_position.Left Then
								' The new target is the current bend minus twice the move:
								' dragging 10 px right from rest targets -20, so the thumbnail
								' bends against the direction of travel.
								position_to_calculate = position_current - ((window.position.Left - previous_position.Left) << 1)
								recalculate = True
							End If
							If window.position.Top <> previous_position.Top Then
								position_to_calculateY = position_currentY - ((window.position.Top - previous_position.Top) << 1)
								recalculateY = True
							End If
							If Not is_animating Then
								If recalculate OrElse recalculateY Then
									is_animating = True
									lock_animate.Set()
								End If
							End If
						End If
					ElseIf check AndAlso Not size Then
						check = False
						is_busy = True
						With window
							' Cancels any running opacity fade so the thumbnail is taken with the
							' window at its default opacity.
							If muxer_opacity.drop(current_window) Then
								If .opacity <> .default_opacity Then
									.opacity = .default_opacity
									If .default_opacity = &HFF Then
										remove_layered(.handle)
									Else
										set_transparent(.handle, .opacity)
									End If
								End If
							End If
							thumbnail = New lib_thumbnail_DWM_basic.bendable(
								current_window, .position.Left, .position.Top, .position.Width, .position.Height, True)
						End With
						jelly_ratio = (1 / thumbnail.max_transform)
					End If
					thumbnail_lock.Set()
				End If
			End If
		End Sub
		''' <summary>
		''' Arms the effect only when DWM thumbnails are available and the window is taller than 80
		''' px; the thumbnail itself is created on the first move.
		''' </summary>
		Public Overrides Sub start_changing(ByRef window As window_information)
			If Not is_busy Then
				If lib_system_related.is_dwm_thumbnails Then
					If window.position.Height > 80 Then
						check = True
						current_window = window.handle
					End If
				End If
			End If
		End Sub

		Public Overrides Sub stopped_changing(ByRef window As window_information, ByRef previous_position As Rect, size As Boolean)
			If is_busy AndAlso current_window = window.handle Then
				If thumbnail_lock.WaitOne(-1, False) Then
					With window
						thumbnail.set_position(.position.Left, .position.Top)
						' While the bend is still relaxing, cleanup is deferred to animate and the
						' window is held on screen with a lock_on_screen count that animate
						' releases.
						If is_animating Then
							If Not is_cleaning Then
								is_cleaning = True
								.lock_on_screen += 1
							End If
						Else
							thumbnail.Dispose()
							thumbnail = Nothing
							current_window = Nothing
							is_cleaning = False
							is_busy = False
						End If
					End With
					thumbnail_lock.Set()
				End If
			End If
		End Sub

		''' <summary>
		''' Under thumbnail_lock, a running animation is left to dispose its own thumbnail through
		''' is_cleaning; otherwise the thumbnail of a drag still in progress is disposed here before
		''' the thread is stopped.
		''' </summary>
		Public Overrides Sub Finalize()
			Try
				If thumbnail_lock.WaitOne(-1, False) Then
					If is_animating Then
						is_cleaning = True
						thumbnail_lock.Set()
					Else
						If is_busy Then
							thumbnail.Dispose()
							thumbnail = Nothing
						End If
					End If
				End If
				animation_thread.Abort()
				animation_thread.Join()
				lock_animate.Close()
				thumbnail_lock.Close()
			Finally
				animation_thread = Nothing
				thumbnail_lock = Nothing
				lock_animate = Nothing
				thumbnail = Nothing
				is_cleaning = False
				is_animating = False
				is_busy = False
			End Try
			effects_locks(effect_type.thumbnails) -= 1
			MyBase.Finalize()
		End Sub

		''' <summary>
		''' The animation thread runs at the highest priority so the bend keeps pace with the drag.
		''' </summary>
		Public Sub New()
			With animation_thread
				.IsBackground = True
				.Priority = ThreadPriority.Highest
				.Start()
			End With
			' Takes a lock on the thumbnails slot of effects_locks.
			' Finalize must release the same slot.
			effects_locks(effect_type.thumbnails) += 1
		End Sub

	End Class

#End Region


#Region "effect_being_activated_window_shift effect"

	Public Class effect_being_activated_window_shift : Inherits type_effect_being_activated

		Public Sub New()
		End Sub

		''' <summary>
		''' When a window that is not maximized is activated, each visible normal window that
		''' overlaps it without being inside it is pushed out along each axis by the amount of the
		''' overlap.
		''' </summary>
		Public Overrides Sub activated(ByRef window As window_information)
			If window.state <> window_state.maximized Then
				Dim was_moved As Boolean
				Dim queueX, queueY As Integer
				Dim window_next As window_information
				Try
					With muxer_position
						' muxer_position is locked before core.window_list and released after it;
						' Updated is called only if at least one move was queued.
						If .Aquire() Then
							If core.window_list.Aquire() Then
								For Each window_next In core.window_list.Values
									With window_next
										If .visible Then
											If .state = window_state.normal AndAlso .handle <> window.handle AndAlso Not window.position.is_inside(.position) AndAlso window.position.is_intersection(.position) Then
												With .position
													' Example: with the activated window's Left at 100,
													' a neighbour spanning 50 to 150 gets queueX = -(150
													' - 100) = -50, moving its right edge to 100.
													If .Left < window.position.Left AndAlso .Right > window.position.Left Then
														queueX = -(.Right - window.position.Left)
													ElseIf .Left < window.position.Right AndAlso .Right > window.position.Right Then
														queueX = window.position.Right - .Left
													Else
														queueX = 0
													End If
													If .Top < window.position.Top AndAlso .Bottom > window.position.Top Then
														queueY = -(.Bottom - window.position.Top)
													ElseIf .Top < window.position.Bottom AndAlso .Bottom > window.position.Bottom Then
														queueY = window.position.Bottom - .Top
													Else
														queueY = 0
													End If
												End With
												' The queued move starts at the neighbour's current
												' corner and uses reverse_parabole over steps of
												' animation_fps_step.
												If muxer_position.Add(.handle, .position.Left, .position.Top, queueX, queueY, lib_animate.curve_shape.reverse_parabole, animation_fps_step) Then was_moved = True
											End If
										End If
									End With
								Next
								core.window_list.Release()
								If was_moved Then .Updated()
							End If
							.Release()
						End If
					End With
				Finally
					queueX = 0
					queueY = 0
					was_moved = False
				End Try
			End If
		End Sub
	End Class

#End Region


#Region "move_and_resize_kinesis effect"

	Public Class effect_move_and_resize_kinesis : Inherits type_effect_only_moving_or_sizing

		Public Sub New()
		End Sub

		''' <summary>
		''' True when the vertical spans overlap, with touching edges counting; compare_X does the
		''' same horizontally.
		''' </summary>
		Private Function compare_Y(compare_with As Rect, compared As Rect) As Boolean
			Select Case compare_with.Top
				Case < compared.Top
					If compare_with.Bottom >= compared.Top Then
						Return True
					End If
				Case <= compared.Bottom
					If compare_with.Bottom >= compared.Bottom OrElse compare_with.Top >= compared.Top Then
						Return True
					End If
			End Select
			Return False
		End Function
		Private Function compare_X(compare_with As Rect, compared As Rect) As Boolean
			Select Case compare_with.Left
				Case < compared.Left
					If compare_with.Right >= compared.Left Then
						Return True
					End If
				Case <= compared.Right
					If compare_with.Right >= compared.Right OrElse compare_with.Left >= compared.Left Then
						Return True
					End If
			End Select
			Return False
		End Function


		''' <summary>
		''' Pushes other windows ahead of a moved or resized window by the same offset on each
		''' event, moving only the windows that lie in the strip the window swept into and that
		''' overlap its old span on the other axis.
		''' </summary>
		Public Overrides Sub changing(ByRef window As window_information, ByRef previous_position As Rect, size As Boolean)
			Dim left, right, top, bottom As Boolean
			Dim offsetX, offsetY As Integer
			If size Then
				' For a resize, the edge that moved gives the offset: with the left edge fixed,
				' the change of the right edge is used.
				If window.position.Left = previous_position.Left Then
					offsetX = window.position.Right - previous_position.Right
				Else
					offsetX = window.position.Left - previous_position.Left
				End If
				If window.position.Top = previous_position.Top Then
					offsetY = window.position.Bottom - previous_position.Bottom
				Else
					offsetY = window.position.Top - previous_position.Top
				End If
			Else
				offsetX = window.position.Left - previous_position.Left
				offsetY = window.position.Top - previous_position.Top
			End If
			Dim check As Boolean = True
			' left marks any horizontal change and right additionally marks a move to the left;
			' top and bottom do the same for vertical, with bottom meaning upward.
			Select Case offsetX
				Case > 0
					left = True
				Case < 0
					left = True
					right = True
			End Select
			Select Case offsetY
				Case > 0
					top = True
				Case < 0
					top = True
					bottom = True
			End Select
			core.window_list.Aquire()
			Try
				For Each window_next As window_information In core.window_list.Values
					With window_next.position
						If top Then
							If bottom Then
								' Example: moving up from Top 300 to Top 290 pushes a window whose
								' Bottom is between 290 and 300 up by 10, if it overlaps
								' horizontally.
								If .Bottom >= window.position.Top AndAlso .Bottom <= previous_position.Top Then
									If compare_X(window_next.position, previous_position) Then
										check = False
										.Top += offsetY
										.Bottom += offsetY
									End If
								End If
							ElseIf .Top <= window.position.Bottom AndAlso .Top >= previous_position.Bottom Then
								If compare_X(window_next.position, previous_position) Then
									check = False
									.Top += offsetY
									.Bottom += offsetY
								End If
							End If
						End If
						If left Then
							If right Then
								If .Right >= window.position.Left AndAlso .Right <= previous_position.Left Then
									If compare_Y(window_next.position, previous_position) Then
										check = False
										.Left += offsetX
										.Right += offsetX
									End If
								End If
							ElseIf .Left <= window.position.Right AndAlso .Left >= previous_position.Right Then
								If compare_Y(window_next.position, previous_position) Then
									check = False
									.Left += offsetX
									.Right += offsetX
								End If
							End If
						End If
						' check acts as a per-window flag: it is cleared when either axis shifted,
						' the window is moved once, and the flag is reset for the next window.
						If Not check Then
							check = True
							move(window_next.handle, .Left, .Top)
						End If
					End With
				Next
			Catch
			Finally
				core.window_list.Release()
			End Try
		End Sub

	End Class

#End Region


#Region "move_and_resize_kinetic effect"

	Public Class effect_move_and_resize_kinetic : Inherits type_effect_moving_or_sizing

		Dim change_stopwatch As New Stopwatch()
		Dim is_busy As Boolean
		Dim acceleration As Integer
		Dim current_handle As IntPtr
		Public Sub New()
		End Sub
		''' <summary>
		''' Throws a window by the offset and bounces it back from the working-area edge. Each pass
		''' queues one segment on muxer_position and the next pass handles an eighth of any
		''' overshoot, until both offsets are 0.
		''' </summary>
		Friend Sub kinetic_move(handle As IntPtr, position As Rect, offset_x As Integer, offset_y As Integer)
			Dim display_rect As Rect
			Dim newoff_x, newoff_y As Integer
			Dim moved_rect As Rect
			Dim was_moved As Boolean
			If offset_x <> 0 OrElse offset_y <> 0 Then
				Try
					With muxer_position
						If .Aquire() Then
							' Any animation already queued for this window is dropped before the
							' new segments are queued.
							.Drop(handle)
							Do
								display_rect = New Rect(Screen.FromHandle(handle).WorkingArea)
								moved_rect = New Rect(position.Left + offset_x, position.Top + offset_y, position.Right + offset_x, position.Bottom + offset_y)
								newoff_x = 0
								newoff_y = 0
								Select Case offset_x
									Case < 0
										If moved_rect.Left < display_rect.Left Then
											newoff_x = display_rect.Left - moved_rect.Left
										End If
									Case > 0
										If moved_rect.Right > display_rect.Right Then
											newoff_x = -(moved_rect.Right - display_rect.Right)
										End If
								End Select
								Select Case offset_y
									Case < 0
										If moved_rect.Top < display_rect.Top Then
											newoff_y = display_rect.Top - moved_rect.Top
										End If
									Case > 0
										If moved_rect.Bottom > display_rect.Bottom Then
											newoff_y = -(moved_rect.Bottom - display_rect.Bottom)
										End If
								End Select
								offset_x += newoff_x : offset_y += newoff_y
								If .Queue(handle, position.Left, position.Top, offset_x, offset_y, lib_animate.curve_shape.parabole, animation_fps_step) Then
									was_moved = True
								End If
								position.Offset(offset_x, offset_y)
								' Example: a throw that would pass the right edge by 40 px is cut
								' to stop at the edge, then -40 >> 3 = -5 queues a 5 px bounce
								' back in the next pass.
								offset_x = (newoff_x >> 3) : offset_y = (newoff_y >> 3)
								display_rect = Nothing
							Loop While offset_x <> 0 OrElse offset_y <> 0
							If was_moved Then .Updated()
							.Release()
						End If
					End With
				Finally
					moved_rect = Nothing
					display_rect = Nothing
					was_moved = False
					newoff_x = 0
					newoff_y = 0
				End Try
			End If
		End Sub
		''' <summary>
		''' acceleration keeps a running average, weighted three to one toward the old value, of a
		''' quarter of the milliseconds between move events: events 40 ms apart take it from 0
		''' through 2, 4, 5 and 6 to a steady 7.
		''' </summary>
		Public Overrides Sub changing(ByRef window As window_information, ByRef previous_position As Rect, size As Boolean)
			If is_busy AndAlso Not size Then
				acceleration = (CInt(change_stopwatch.ElapsedMilliseconds >> 2) + acceleration * 3) >> 2
				change_stopwatch.Reset()
				change_stopwatch.Start()
			End If
		End Sub
		Public Overrides Sub start_changing(ByRef window As window_information)
			If Not is_busy Then
				is_busy = True
				current_handle = window.handle
				change_stopwatch.Start()
			End If
		End Sub
		''' <summary>
		''' A release within 100 ms of the last move counts as a throw; a slower release ends the
		''' drag without one.
		''' </summary>
		Public Overrides Sub stopped_changing(ByRef window As window_information, ByRef previous_position As Rect, size As Boolean)
			If is_busy AndAlso current_handle = window.handle Then
				If Not size Then
					With change_stopwatch
						.Stop()
						If .ElapsedMilliseconds < 100 Then
							With window
								' The divisor is 1 plus a sixteenth of the average, so an average
								' of 7 gives 1 and 32 gives 3; the last step times 16 divided by
								' it is the throw, as when a 12 px step with divisor 1 throws 192
								' px.
								acceleration = (1 + (acceleration >> 4))
								kinetic_move(.handle, .position, ((.position.Left - previous_position.Left) << 4) \ acceleration, ((.position.Top - previous_position.Top) << 4) \ acceleration)
							End With
						End If
						.Reset()
					End With
				End If
				is_busy = False
			End If
		End Sub
		Public Overrides Sub Finalize()
			Try
				change_stopwatch.Stop()
			Catch
			Finally
				is_busy = Nothing
				acceleration = Nothing
				current_handle = Nothing
				change_stopwatch = Nothing
			End Try
			MyBase.Finalize()
		End Sub
	End Class

#End Region


#Region "move_and_resize_warp effect"

	Partial Public Class effect_move_and_resize_warp : Inherits type_effect_moving_or_sizing

		''' <summary>
		''' bounds is the screen area the window wraps across and boundsWorkarea the area it is
		''' finally placed in; both and limit come from update_data.
		''' </summary>
		Dim bounds, boundsWorkarea As Rect
		Dim is_busy, check, is_thumbnail_hidden As Boolean
		Dim current_window As IntPtr
		Dim limit As Integer
		''' <summary>
		''' The window's opacity as a fraction of 255, used when the thumbnail is made visible
		''' again.
		''' </summary>
		Dim default_opacity As Double

		''' <summary>
		''' On release during an edge crossing, the window either slides fully off and lands on the
		''' opposite side, or slides back inside. The cursor moves with the window and switches to
		''' the thumbnail once it leaves bounds.
		''' </summary>
		Public Overrides Sub stopped_changing(ByRef window As window_information, ByRef previous_position As Rect, size As Boolean)
			If is_busy AndAlso current_window = window.handle Then
				If (Not is_thumbnail_hidden AndAlso Not size) Then
					Dim cursorX, TransitionX, cursorOffsetX As Integer
					Dim cursorPosition As Point
					Dim cursor_on_thumbnail As Boolean
					Dim thumbnailX, shift, windowX, oldX, workX As Integer
					Try
						' Example: with bounds.Left 0 and the window spanning -300 to 100, a limit
						' above 100 wraps it, sliding it 100 px further left and then placing it
						' at boundsWorkarea.Right minus its width; a smaller limit slides it 300
						' px right to Left 0.
						If window.position.Left < bounds.Left Then
							oldX = bounds.Width + window.position.Left
							If bounds.Left > window.position.Right - limit Then
								TransitionX = window.position.Right - bounds.Left
								workX = boundsWorkarea.Right - window.position.Width
							Else
								TransitionX = window.position.Left - bounds.Left
								workX = bounds.Left
							End If
						Else
							If window.position.Right > bounds.Right Then
								oldX = window.position.Left - bounds.Width
								If bounds.Right < window.position.Left + limit Then
									TransitionX = window.position.Left - bounds.Right
									workX = boundsWorkarea.Left
								Else
									TransitionX = window.position.Right - bounds.Right
									workX = bounds.Right - window.position.Width
								End If
							End If
						End If

						' The cursor's offset inside the window is kept so the window stays under
						' the same grab point after every move.
						GetCursorPos(cursorPosition)
						cursorOffsetX = (cursorPosition.X - window.position.Left)
						' easy_out spreads the slide over the frames, with window, thumbnail and
						' cursor moved together in each frame.
						For i As Double = 0 To 1 Step animation_fps_step
							shift = CInt(TransitionX * lib_animate.cubic_bezier(i, lib_animate.curve_shape.easy_out))
							windowX = window.position.Left - shift
							thumbnailX = oldX - shift
							If cursor_on_thumbnail Then
								cursorX = thumbnailX + cursorOffsetX
							Else
								cursorX = windowX + cursorOffsetX
								If cursorX < bounds.Left OrElse cursorX > bounds.Right Then
									cursor_on_thumbnail = True
									cursorX = thumbnailX + cursorOffsetX
								End If
							End If
							move(window.handle, windowX, window.position.Top)
							thumbnail.set_position(thumbnailX, window.position.Top)
							SetCursorPos(cursorX, cursorPosition.Y)
							Thread.Sleep(animation_fps_sleep)
						Next

						' Final placement: cursor and window jump to workX, and then clear
						' disposes the thumbnail.
						SetCursorPos(workX + cursorOffsetX, cursorPosition.Y)
						move(window.handle, workX, window.position.Top)
					Finally
						thumbnailX = 0
						windowX = 0
						cursorX = 0
						oldX = 0
						TransitionX = 0
						cursorOffsetX = 0
						workX = 0
						shift = 0
						cursorPosition = Nothing
						cursor_on_thumbnail = False
					End Try
				End If
				clear()
			End If
		End Sub

		''' <summary>
		''' Guarded by is_busy, so Finalize and stopped_changing can both call it without disposing
		''' twice.
		''' </summary>
		Private Sub clear()
			If is_busy Then
				is_busy = False
				thumbnail.Dispose()
				thumbnail = Nothing
				current_window = Nothing
				bounds = Nothing
			End If
		End Sub

		Public Overrides Sub changing(ByRef window As window_information, ByRef previous_position As Rect, size As Boolean)
			If current_window = window.handle Then
				If is_busy Then
					' A resize rebuilds the thumbnail through update_data to match the new size.
					If size Then
						thumbnail.Dispose()
						update_data(window)
					Else
						' While the window crosses the left or right edge, the thumbnail is drawn
						' at the opposite side, offset by bounds.Width, to show the part that is
						' off screen. It is hidden by setting opacity 0 as soon as the window is
						' fully inside.
						If window.position.Left < bounds.Left Then
							If is_thumbnail_hidden Then
								is_thumbnail_hidden = False
								thumbnail.opacity(default_opacity)
							End If
							thumbnail.set_position(bounds.Width + window.position.Left, window.position.Top)
						Else
							If window.position.Right > bounds.Right Then
								If is_thumbnail_hidden Then
									is_thumbnail_hidden = False
									thumbnail.opacity(default_opacity)
								End If
								thumbnail.set_position(window.position.Left - bounds.Width, window.position.Top)
							Else
								If Not is_thumbnail_hidden Then
									is_thumbnail_hidden = True
									thumbnail.opacity(0)
								End If
							End If
						End If
					End If
				Else
					' First move after start_changing: any opacity fade is cancelled and the
					' window is restored to its default opacity before the thumbnail is created.
					If check AndAlso Not size Then
						check = False
						is_busy = True
						If muxer_opacity.drop(window.handle) Then
							With window
								.opacity = .default_opacity
								If .opacity = &HFF Then
									remove_layered(.handle)
								Else
									set_transparent(.handle, .opacity)
								End If
							End With
						End If
						default_opacity = window.opacity / &HFF
						update_data(window)
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' Arms the effect only when DWM thumbnails are available; the thumbnail is created on the
		''' first move event.
		''' </summary>
		Public Overrides Sub start_changing(ByRef window As window_information)
			If Not is_busy Then
				If lib_system_related.is_dwm_thumbnails Then
					check = True
					current_window = window.handle
				End If
			End If
		End Sub

		''' <summary>
		''' Releases the same thumbnails slot the constructor counts.
		''' </summary>
		Public Overrides Sub Finalize()
			clear()
			effects_locks(effect_type.thumbnails) -= 1
			MyBase.Finalize()
		End Sub

		Public Sub New()
			effects_locks(effect_type.thumbnails) += 1
		End Sub

	End Class
#End Region

#Region "visibility_close_puff effect"

	''' <summary>
	''' Shows a seven-frame puff at the cursor when a window closes, playing it on a short-lived
	''' thread of its own.
	''' </summary>
	Public Class effect_visibility_close_puff : Inherits type_effect
		''' <summary>
		''' Upper bound 6 gives seven frames, filled by resource_puff in the constructor.
		''' </summary>
		Private puff(6) As GDIBitmap
		''' <summary>
		''' The display is shown topmost, held for 200 ms, then steps through every frame at full
		''' alpha, 30 ms apart, and is disposed by Using.
		''' </summary>
		Private Sub puff_thread(information As display_information)
			Using puff_display As New display()
				Dim frame As GDIBitmap
				With puff_display
					.Bounds = information.position
					.Show()
					.ReorderTopMost()
					Thread.Sleep(200)
					For Each frame In puff
						SyncLock frame
							.Cast(frame, 255)
						End SyncLock
						Thread.Sleep(animation_fps_sleep)
					Next
				End With
			End Using
		End Sub
		Public Structure display_information
			Public position As sd.Rectangle
			Public handle As IntPtr
			Public Sub New(position As sd.Rectangle, handle As IntPtr)
				Me.position = position
				Me.handle = handle
			End Sub
		End Structure
		Private Sub closed(ByRef window As window_information)
			Dim data As display_information
			Dim position As sd.Rectangle
			Dim cursorPosition As Point
			Try
				GetCursorPos(cursorPosition)
				' An 80 × 80 rectangle centred on the cursor matches the size of each puff bitmap.
				position = New sd.Rectangle(cursorPosition.X - 40, cursorPosition.Y - 40, 80, 80)
				data = New display_information(position, window.handle)
				Dim worker As New Thread(New ParameterizedThreadStart(AddressOf puff_thread))
				With worker
					.Priority = ThreadPriority.Lowest
					.Start(data)
				End With
			Catch
			Finally
				data = Nothing
				position = Nothing
				cursorPosition = Nothing
			End Try
		End Sub
		''' <summary>
		''' Frames cross-fade four images: even frames draw one image alone, and odd frames draw the
		''' next image with the previous one over it at 25% alpha.
		''' </summary>
		Private Function resource_puff(puff As Integer) As GDIBitmap
			Dim puff_bitmap As New sd.Bitmap(80, 80, sdi.PixelFormat.Format32bppArgb)
			Using grafics As sd.Graphics = sd.Graphics.FromImage(puff_bitmap)
				With grafics
					Select Case puff
						Case 0
							.DrawImage(My.Resources.effect_puff_1, 3, 1, 74, 78)
						Case 1
							.DrawImage(My.Resources.effect_puff_2, 3, 4, 73, 72)
							Using alphalayered As sdi.ImageAttributes = AlphaImageAttribute(0.25)
								.DrawImage(My.Resources.effect_puff_1, New sd.Rectangle(3, 1, 74, 78), 0, 0, 74, 78, sd.GraphicsUnit.Pixel, alphalayered)
							End Using
						Case 2
							.DrawImage(My.Resources.effect_puff_2, 3, 4, 73, 72)
						Case 3
							.DrawImage(My.Resources.effect_puff_3, 13, 12, 54, 57)
							Using alphalayered As sdi.ImageAttributes = AlphaImageAttribute(0.25)
								.DrawImage(My.Resources.effect_puff_2, New sd.Rectangle(3, 4, 73, 72), 0, 0, 73, 72, sd.GraphicsUnit.Pixel, alphalayered)
							End Using
						Case 4
							.DrawImage(My.Resources.effect_puff_3, 13, 12, 54, 57)
						Case 5
							.DrawImage(My.Resources.effect_puff_4, 20, 21, 40, 42)
							Using alphalayered As sdi.ImageAttributes = AlphaImageAttribute(0.25)
								.DrawImage(My.Resources.effect_puff_3, New sd.Rectangle(13, 12, 54, 57), 0, 0, 54, 57, sd.GraphicsUnit.Pixel, alphalayered)
							End Using
						Case 6
							.DrawImage(My.Resources.effect_puff_4, 20, 21, 40, 42)
					End Select
				End With
			End Using
			Return New GDIBitmap(puff_bitmap)
		End Function

		''' <summary>
		''' Builds the frames before subscribing, so closed never sees an empty array.
		''' </summary>
		Public Sub New()
			For i As Integer = 0 To 6
				puff(i) = resource_puff(i)
			Next
			type = effect_type.closed
			AddHandler core.closed, AddressOf Me.closed
			effects_locks(effect_type.closed) += 1
		End Sub
		Public Overrides Sub Finalize()
			effects_locks(effect_type.closed) -= 1
			RemoveHandler core.closed, AddressOf Me.closed
			Try
				SyncLock puff
					For i As Integer = 0 To 6
						If puff(i) IsNot Nothing Then puff(i).Dispose()
					Next
				End SyncLock
			Catch
			Finally
				puff = Nothing
			End Try
			MyBase.Finalize()
		End Sub

	End Class

#End Region


#Region "being_activated_fade effect"

	Public Class effect_being_activated_fade_inactive : Inherits type_effect_being_activated_and_deactivated

		Public Sub New()
		End Sub


		''' <summary>
		''' Restores a window to its default opacity through muxer_opacity when it becomes active,
		''' if it differs.
		''' </summary>
		Public Overrides Sub activated(ByRef window As window_information)
			If window.default_opacity <> window.opacity Then
				With window
					muxer_opacity.add(window, .default_opacity)
				End With
			End If
		End Sub

		''' <summary>
		''' Fades the window that lost focus to half its default opacity, but only if it is
		''' currently brighter: a default of 255 fades to 127.
		''' </summary>
		Public Overrides Sub lost_focus(ByRef previous_window As window_information)
			If previous_window.visible Then
				Dim opacity As Byte
				With previous_window
					opacity = (.default_opacity >> 1)
					If opacity < .opacity Then
						muxer_opacity.add(previous_window, opacity)
					End If
					opacity = 0
				End With
			End If
		End Sub

		''' <summary>
		''' Handlers are removed first; then every pending fade is dropped and visible windows
		''' return to their default opacity, while windows at opacity 0 are left as they are.
		''' </summary>
		Public Overrides Sub Finalize()
			MyBase.Finalize()
			core.window_list.Aquire()
			Dim window As window_information
			Try
				For Each window In core.window_list.Values
					With window
						muxer_opacity.drop(.handle)
						If .visible AndAlso .opacity <> 0 Then
							If .default_opacity = &HFF Then
								.opacity = .default_opacity
								remove_layered(.handle)
							ElseIf .default_opacity <> .opacity Then
								.opacity = .default_opacity
								set_transparent(.handle, .default_opacity)
							End If
						End If
					End With
				Next
			Catch
			Finally
				core.window_list.Release()
			End Try
		End Sub

	End Class

#End Region


#Region "being_activated_bounce effect"

	Public Class effect_being_activated_bounce : Inherits type_effect_being_activated

		Const max_window_height As Integer = 1280
		Const max_window_width As Integer = 1024

		Public Sub New()
		End Sub


		''' <summary>
		''' Only visible windows in normal state, less than 1280 tall and 1024 wide, bounce; the
		''' queued move has offset 0 by -25 along the bounce curve.
		''' </summary>
		Public Overrides Sub activated(ByRef window As window_information)
			If window.visible AndAlso window.state = window_state.normal AndAlso window.position.Height < max_window_height AndAlso window.position.Width < max_window_width Then
				With muxer_position
					If .Aquire() Then
						If .Add(window, 0, -25, lib_animate.curve_shape.reverse_quartic_equivalent_bounce, animation_fps_step) Then
							.Updated()
						End If
						.Release()
					End If
				End With
			End If
		End Sub

	End Class

#End Region


#Region "being_activated_focus effect"

	Public Class effect_being_activated_focus : Inherits type_effect_being_activated_and_blurred

		Private helper As New effectHelper()

		Public Sub New()
			helper.Show()
		End Sub

		''' <summary>
		''' Click-through, non-activating layered overlay sized to the screen's working area and
		''' painted black at alpha 80. Its own window alpha is faded by a WinForms timer.
		''' </summary>
		Private Class effectHelper : Inherits Form
			Private window_handle As IntPtr
			Private animationProgress As Double
			Private opacityOffset As Integer, opacityTo As Byte
			Private opacityFrom, opacityCurrent As Byte
			Private WithEvents Timer As New System.Windows.Forms.Timer()
			Dim brush As New SolidBrush(Color.FromArgb(80, 0, 0, 0))
			Protected Overrides ReadOnly Property CreateParams() As CreateParams
				Get
					On Error Resume Next
					Dim cp As CreateParams = MyBase.CreateParams
					' The extended styles keep the overlay out of focus and let mouse input pass
					' through to the windows beneath.
					cp.ExStyle = style_flag.tool_window Or style_flag.clickthrough Or style_flag.noactivate Or style_flag.layered
					Return cp
				End Get
			End Property

			''' <summary>
			''' Stacks the overlay directly below the given window, so that window stays above the
			''' dimming.
			''' </summary>
			Friend Sub placeBelow(hnd As IntPtr)
				SetWindowPos(window_handle, hnd, 0, 0, 0, 0, &H13)
			End Sub

			Public Sub New()
				Icon = My.Resources.icon
				Timer.Interval = animation_fps_sleep
				window_handle = Me.Handle
				SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
				UpdateStyles()
				FormBorderStyle = Windows.Forms.FormBorderStyle.None
				' The overlay starts fully transparent until the first fadeTo.
				SetLayeredWindowAttributes(window_handle, 0, 0, lib_windows.LWA_ALPHA)
				' Blur casting and the blur_changed handler are used only when v_nt61p is set and
				' v_nt62p is not.
				If lib_system_related.v_nt61p AndAlso Not lib_system_related.v_nt62p Then
					If lib_system_related.is_blur_enabled Then
						DWM.cast(window_handle)
					End If
					AddHandler lib_system_related.blur_changed, AddressOf blur_changed
				End If
			End Sub

			''' <summary>
			''' When blur turns on, a target of 120 (&amp;H78) becomes 255; when it turns off, a
			''' target of 255 becomes 120. A finished fade is switched immediately and a running one
			''' is redirected, while targets of 0 are left alone.
			''' </summary>
			Private Sub blur_changed()
				If lib_system_related.is_blur_enabled Then
					DWM.cast(window_handle)
					Select Case opacityTo
						Case 0
						Case &HFF
						Case &H78 'appear
							If opacityTo = opacityCurrent Then
								opacityTo = &HFF
								updateOpacity(&HFF)
							Else
								fadeTo(&HFF)
							End If
					End Select
				Else
					DWM.uncast(window_handle)
					Select Case opacityTo
						Case 0
						Case &H78
						Case &HFF 'disappear
							If opacityTo = opacityCurrent Then
								opacityTo = &H78
								updateOpacity(&H78)
							Else
								fadeTo(&H78)
							End If
					End Select
				End If
			End Sub

			''' <summary>
			''' Closes reported as UserClosing are cancelled, so the overlay does not go away
			''' through a user close.
			''' </summary>
			Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
				If e.CloseReason = CloseReason.UserClosing Then
					e.Cancel = True
				End If
				MyBase.OnFormClosing(e)
			End Sub

			Protected Overrides Sub WndProc(ByRef m As Message)
				Select Case m.Msg
					Case &H1A ' system settings changed
						MyBase.WndProc(m)
						Application.DoEvents()
						Select Case m.WParam.ToInt32()
							Case 47 ' work area changed
								Try
									' Keeps the overlay covering the working area after it
									' changes.
									Me.Bounds = Screen.FromHandle(window_handle).WorkingArea
								Catch
								End Try
						End Select
					Case Else
						MyBase.WndProc(m)
				End Select
			End Sub

			Protected Overrides Sub OnShown(e As EventArgs)
				MyBase.OnShown(e)
				Try
					Me.Bounds = Screen.FromHandle(window_handle).WorkingArea
				Catch
				End Try
			End Sub

			Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
				With e.Graphics
					' SourceCopy writes the brush's alpha as is instead of blending it with the
					' previous content.
					.CompositingMode = sd2.CompositingMode.SourceCopy
					.FillRectangle(brush, e.ClipRectangle)
				End With
			End Sub

			''' <summary>
			''' Ignores a repeated target; otherwise it stops any running fade and restarts from the
			''' current alpha, with the offset stored as a signed Integer because a fade down is
			''' negative.
			''' </summary>
			Friend Sub fadeTo(value As Byte)
				If value <> opacityTo Then
					Timer.Stop()
					If opacityCurrent <> value Then
						opacityOffset = CInt(value) - opacityCurrent
						animationProgress = 0
						opacityTo = value
						opacityFrom = opacityCurrent

						Timer.Start()
					End If
				End If
			End Sub

			Private Sub updateOpacity(opacity As Byte)
				opacityCurrent = opacity
				SetLayeredWindowAttributes(window_handle, 0, opacityCurrent, lib_windows.LWA_ALPHA)
			End Sub

			''' <summary>
			''' Ten ticks of 0.1 finish a fade: from 0 toward 255 the offset is 255, and from 255
			''' toward 120 it is -135, so the last tick lands on about 120.
			''' </summary>
			Private Sub timer_tick() Handles Timer.Tick
				animationProgress += animation_fps_step
				If animationProgress > 0.99 Then
					Timer.Stop()
				End If
				updateOpacity(CByte(opacityFrom + ((lib_animate.cubic_bezier(animationProgress, lib_animate.curve_shape.easy_in)) * (opacityOffset))))
			End Sub

			''' <summary>
			''' Disposes the timer and brush only on an explicit dispose, not from the finalizer
			''' path.
			''' </summary>
			Protected Overrides Sub Dispose(disposing As Boolean)
				If disposing Then
					Try
						Timer.Dispose()
						brush.Dispose()
					Catch
					Finally
						brush = Nothing
						Timer = Nothing
					End Try
				End If
				MyBase.Dispose(disposing)
			End Sub
		End Class

		''' <summary>
		''' On activation the overlay moves below the new window and fades to 255 when blur is
		''' enabled, or to 120 without it.
		''' </summary>
		Public Overrides Sub activated(ByRef window As window_information)
			helper.placeBelow(window.handle)
			If lib_system_related.is_blur_enabled Then
				helper.fadeTo(&HFF)
			Else
				helper.fadeTo(&H78)
			End If
		End Sub

		''' <summary>
		''' Losing all focus fades the overlay to fully transparent.
		''' </summary>
		Public Overrides Sub lost_all_focus()
			helper.fadeTo(0)
		End Sub

		''' <summary>
		''' The overlay form is closed and disposed before the base Finalize removes the event
		''' handlers.
		''' </summary>
		Public Overrides Sub Finalize()
			Try
				helper.Close()
				helper.Dispose()
			Catch
			Finally
				helper = Nothing
			End Try
			MyBase.Finalize()
		End Sub
	End Class
#End Region

#End Region

End Module
