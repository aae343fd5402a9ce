Imports System.Runtime.InteropServices

Partial Module effects

#Region "Types"
    Partial Public MustInherit Class type_effect_visibility_changed_thumbnail(Of thumbnail_type As library.lib_thumbnail_DWM_basic.thumbnail_transition)
        Inherits type_effect_visibility_changed

        Private thumbnails As library.ConcurrentDictionary(Of IntPtr, thumbnail_type)
        Private muxer As library.lib_muxer_handle

        ''' <summary>
        ''' Builds the thumbnail that stands in for the window, at progress value.
        ''' </summary>
        Friend MustOverride Function Cast(handle As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer, value As Double, opacity As Byte) As thumbnail_type

        ''' <summary>
        ''' Raises both shared counters for the life of the effect; Finalize lowers each again by
        ''' one.
        ''' </summary>
        Public Sub New()
            effects_locks(effect_type.postpone_window_visibility_events) += 1
            effects_locks(effect_type.thumbnails) += 1
            thumbnails = New library.ConcurrentDictionary(Of IntPtr, thumbnail_type)
            muxer = New library.lib_muxer_handle(AddressOf muxer_changed, AddressOf muxer_finished)
        End Sub

        Private Sub muxer_finished(<[In]()> ByRef finished As library.Corral(Of IntPtr))
            Dim thumbnail As thumbnail_type = Nothing
            Dim window As library.window_information = Nothing
            Dim handle As IntPtr = Nothing
            Try
                Do While finished.Take(handle)

                    If thumbnails.TryPopConcurrent(handle, thumbnail) Then

                        If core.window_get(handle, window) Then
                            If (thumbnail.flag And library.thumbnail_flag.show) = library.thumbnail_flag.show Then
                                With window
                                    .opacity = .default_opacity
                                    If .default_opacity = 255 Then
                                        library.remove_layered(handle)
                                    Else
                                        library.set_transparent(handle, .opacity)
                                    End If
                                    .animations = True
                                    .lock_on_screen -= 1
                                End With
                            ElseIf (thumbnail.flag And library.thumbnail_flag.minimize) = library.thumbnail_flag.minimize Then
                                window.lock_on_screen -= 1
                            ElseIf (thumbnail.flag And library.thumbnail_flag.close) = library.thumbnail_flag.close Then
                                window.lock_on_screen -= 1
                            End If
                        End If

                        thumbnail.Dispose()

                    End If

                Loop
            Finally
                thumbnail = Nothing
                window = Nothing
                handle = Nothing
            End Try
        End Sub
        Private Sub muxer_changed(<[In]()> ByRef changed As library.DualCorral(Of IntPtr, Double))
            Dim thumbnail As thumbnail_type = Nothing
            Dim value As Double = Nothing
            Dim handle As IntPtr = Nothing
            Try
                Do While changed.Take(handle, value)
                    If thumbnails.TryGetConcurrent(handle, thumbnail) Then thumbnail.transform(value)
                Loop
            Catch
            Finally
                thumbnail = Nothing
                value = Nothing
                handle = Nothing
            End Try
        End Sub

        Public Overrides Sub hid(<[In]()> ByRef window As library.window_information, minimize As Boolean)
            Dim thumbnail As thumbnail_type = Nothing
            With window
                If .visible Then
                    Try
                        muxer.Aquire()

                        .visible = False

                        If thumbnails.TryGetConcurrent(.handle, thumbnail) Then
                            If minimize Then
                                ' A close turning into a minimize keeps the running animation,
                                ' which already heads to 0; only the flag changes.
                                If thumbnail.flag = library.thumbnail_flag.close Then
                                    'close to minimize
                                    thumbnail.flag = library.thumbnail_flag.minimize
                                ElseIf thumbnail.flag <> library.thumbnail_flag.minimize Then
                                    ' Reversing a show: the real window is hidden again and the
                                    ' animation runs from the current value by its negation, so
                                    ' start plus delta is 0.
                                    With window
                                        If .opacity <> 0 Then
                                            .opacity = 0
                                            library.set_layered(.handle)
                                            library.set_transparent(.handle, 0)
                                        End If
                                    End With

                                    thumbnail.flag = library.thumbnail_flag.minimize

                                    muxer.Add(window.handle, thumbnail.value, -thumbnail.value, library.lib_animate.curve_shape.easy_out, animation_fps_step)

                                End If
                            ElseIf thumbnail.flag <> library.thumbnail_flag.close Then
                                ' A minimize turning into a close likewise keeps the animation
                                ' that heads to 0.
                                If thumbnail.flag = library.thumbnail_flag.minimize Then
                                    'minimize to close
                                    thumbnail.flag = library.thumbnail_flag.close
                                Else
                                    With window
                                        If .opacity <> 0 Then
                                            .opacity = 0
                                            library.set_layered(.handle)
                                            library.set_transparent(.handle, 0)
                                        End If
                                    End With

                                    thumbnail.flag = library.thumbnail_flag.close

                                    muxer.Add(window.handle, thumbnail.value, -thumbnail.value, library.lib_animate.curve_shape.easy_out, animation_fps_step)
                                End If
                            End If

                            ' Exit Try still runs the Finally, which does not release the muxer,
                            ' so it is released here.
                            muxer.Release()
                            Exit Try
                        End If

                        .animations = False
                        muxer.Release()

                        ' Progress 1.0 is the window's full look, drawn with its default opacity.
                        thumbnail = Cast(window.handle, .position.Left, .position.Top, .position.Width, .position.Height, 1.0, window.default_opacity)

                        With window
                            If .opacity <> 0 Then
                                .opacity = 0
                                library.set_layered(.handle)
                                library.set_transparent(.handle, 0)
                            End If
                            .lock_on_screen += 1
                        End With

                        If minimize Then
                            thumbnail.flag = library.thumbnail_flag.minimize
                        Else
                            thumbnail.flag = library.thumbnail_flag.close
                        End If

                        thumbnails.AddUniqueConcurrent(thumbnail.handle, thumbnail)

                        ' Added after Release, so the concurrent variant is used; it runs from 1.0
                        ' by -1.0 to 0.
                        muxer.AddConcurrent(window.handle, 1.0, -1.0, library.lib_animate.curve_shape.easy_out, animation_fps_step)
                    Finally
                        thumbnail = Nothing
                    End Try
                End If
            End With
        End Sub
        Public Overrides Sub close_canceled(<[In]()> ByRef window As library.window_information)
            With window
                If muxer.DropConcurrent(.handle) Then
                    Dim thumbnail As thumbnail_type = Nothing
                    Try
                        If thumbnails.TryPopConcurrent(.handle, thumbnail) Then
                            thumbnail.Dispose()
                            ' hid left the window at alpha 0 and locked on screen.
                            .visible = True
                            .opacity = .default_opacity
                            If .default_opacity = 255 Then
                                library.remove_layered(.handle)
                            Else
                                library.set_transparent(.handle, .opacity)
                            End If
                            .animations = True
                            .lock_on_screen -= 1
                        End If
                    Finally
                        thumbnail = Nothing
                    End Try
                End If
            End With
        End Sub
        Public Overrides Sub closed(<[In]()> ByRef window As library.window_information)
            muxer.Aquire()
            Dim thumbnail As thumbnail_type = Nothing
            Try
                With window
                    If thumbnails.TryGetConcurrent(.handle, thumbnail) Then
                        If thumbnail.flag <> library.thumbnail_flag.close Then
                            thumbnail.flag = library.thumbnail_flag.close
                            muxer.Add(thumbnail.handle, thumbnail.value, -thumbnail.value, library.lib_animate.curve_shape.easy_out, animation_fps_step)
                        End If
                    End If
                End With
            Finally
                muxer.Release()
                thumbnail = Nothing
            End Try
        End Sub
        Public Overrides Sub show(<[In]()> ByRef window As library.window_information, restore As Boolean)
            Dim thumbnail As thumbnail_type = Nothing
            With window
                If Not .visible Then
                    Try

                        muxer.Aquire()

                        .visible = True

                        If thumbnails.TryGetConcurrent(.handle, thumbnail) Then
                            If thumbnail.flag <> library.thumbnail_flag.show Then
                                thumbnail.flag = library.thumbnail_flag.show
                                ' Start plus delta is 1: from 0.3 the delta is 0.7.
                                muxer.Add(window.handle, thumbnail.value, 1.0 - thumbnail.value, library.lib_animate.curve_shape.easy_in, animation_fps_step)
                            End If
                            muxer.Release()

                            Exit Try
                        End If

                        ' The lock is taken before Release here, while hid takes it after Cast.
                        .lock_on_screen += 1
                        muxer.Release()

                        .animations = False

                        thumbnail = Cast(window.handle, .position.Left, .position.Top, .position.Width, .position.Height, 0.0, window.default_opacity)

                        thumbnail.flag = library.thumbnail_flag.show

                        thumbnails.AddUniqueConcurrent(thumbnail.handle, thumbnail)

                        muxer.AddConcurrent(window.handle, 0.0, 1.0, library.lib_animate.curve_shape.easy_in, animation_fps_step)

                    Finally
                        thumbnail = Nothing
                    End Try
                End If
            End With
        End Sub

        Public Overrides Sub Finalize()
            MyBase.Finalize()

            effects_locks(effect_type.postpone_window_visibility_events) -= 1
            effects_locks(effect_type.thumbnails) -= 1

            Try
                muxer.Dispose()
            Finally
                muxer = Nothing
            End Try

            Dim thumbnail As thumbnail_type

            Try
                For Each thumbnail In thumbnails.Values
                    thumbnail.Dispose()
                Next
            Catch
            Finally
                thumbnails = Nothing
            End Try
        End Sub
    End Class
#End Region

    Partial Public Class effect_move_and_resize_jelly_windows
        ''' <summary>
        ''' Strip-cut copy of the window used by the jelly move effect.
        ''' </summary>
        Private thumbnail As lib_thumbnail_DWM_basic.bendable
    End Class

    Partial Public Class effect_move_and_resize_warp
        Private thumbnail As lib_thumbnail_DWM_basic.[static]

        ''' <summary>
        ''' A hidden copy of the window for the other side, the desktop it wraps around (the
        ''' virtual screen) and its working area. With less than half of the window left inside,
        ''' a release warps it across instead of sliding it back.
        ''' </summary>
        Private Sub update_data(ByRef window As library.window_information)
            With window.position
                ' limit is half the width by integer division: 801 pixels wide gives 400.
                thumbnail = New lib_thumbnail_DWM_basic.[static](window.handle, .Left, .Top, .Width, .Height)
                limit = .Width \ 2
            End With
            ' The copy starts invisible through its helper window's opacity.
            thumbnail.opacity(0)
            is_thumbnail_hidden = True
            ' SystemInformation.VirtualScreen spans all monitors; the working-area copy then
            ' narrows only its left and right.
            bounds = New library.Rect(SystemInformation.VirtualScreen)
            boundsWorkarea = bounds
            ' Each edge comes from the working area of the screen found at the virtual screen's
            ' left edge, or one pixel inside its right edge, at the window's top.
            boundsWorkarea.Left = Screen.GetWorkingArea(New Point(bounds.Left, window.position.Top)).Left
            boundsWorkarea.Right = Screen.GetWorkingArea(New Point(bounds.Right - 1, window.position.Top)).Right
        End Sub
    End Class

    Public Class effect_visibility_changed_shuffle
        Inherits type_effect_visibility_changed_thumbnail(Of library.lib_thumbnail_DWM_basic.shuffable)

        ''' <summary>
        ''' Passes every argument through; the shuffable constructor places its tiles for the given
        ''' progress right away.
        ''' </summary>
        Friend Overrides Function Cast(handle As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer, value As Double, opacity As Byte) As lib_thumbnail_DWM_basic.shuffable
            Return New library.lib_thumbnail_DWM_basic.shuffable(handle, x, y, width, height, value, opacity)
        End Function
    End Class

End Module
