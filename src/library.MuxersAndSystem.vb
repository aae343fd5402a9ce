' Animates window opacity and position on background threads and collects system facts such as OS
' version, DPI scale, DWM state and the colorization colour. Each muxer keeps a concurrent dual
' corral keyed by window handle. Callers change it under the corral lock and signal Updated. The
' animation thread waits for that signal, then about every 30 ms advances each entry along a cubic
' bezier curve, applies the result to the window and drops entries that are done.
' lib_system_related's constructor derives the version flags, DPI-based sizes and the first
' colour, then listens for user preference changes, which re-read the colour and raise its events.
Option Strict Off
Option Explicit On
Option Infer On

Imports System.Runtime.InteropServices, System.Threading
Imports Microsoft.Win32

Partial Module library

#Region "Classes"
    Partial Public Class lib_muxer_handle : Implements IDisposable

        Private Class entry
            ''' <summary>
            ''' value is the progress along the curve, offset is the change it scales, and
            ''' increaseMuxer is the amount added to value per step (0.1 by default, about ten
            ''' steps).
            ''' </summary>
            Friend value, valueMuxer, offset, increaseMuxer As Double
            Friend curve As lib_animate.curve_shape

            Public Sub New(ByVal value As Double, ByVal offset As Double, Optional ByVal increaseMuxer As Double = 0.1, Optional ByVal curve As lib_animate.curve_shape = lib_animate.curve_shape.linear)
                With Me
                    .value = value
                    .offset = offset
                    .increaseMuxer = increaseMuxer
                    .curve = curve
                End With
            End Sub
        End Class

        ''' <summary>
        ''' The lock-free members Add and Drop expect the caller to hold the corral lock through
        ''' this Aquire and Release pair; AddConcurrent and DropConcurrent take and release it
        ''' themselves.
        ''' </summary>
        Friend Function Aquire() As Boolean
            If to_change.Aquire Then Return True
            Return False
        End Function

        Friend Sub Release()
            to_change.Release()
        End Sub

        Friend Sub Add(ByVal handle As IntPtr, ByVal value As Double, ByVal offset As Double, Optional ByVal curveShape As lib_animate.curve_shape = lib_animate.curve_shape.linear, Optional ByVal increaseMuxer As Double = 0.1)
            Dim item As New entry(value, offset, increaseMuxer, curveShape)
            With to_change
                Try
                    ' Drop removes any entry already keyed by this handle, so each handle holds at
                    ' most one entry. Updated is signalled only when nothing was replaced, because
                    ' a replaced entry means the handle was already queued.
                    If Not .Drop(handle) Then
                        .Put(handle, item)
                        .Updated()
                    Else
                        .Put(handle, item)
                    End If
                Finally
                    item = Nothing
                End Try
            End With
        End Sub

        Friend Function Drop(ByVal handle As IntPtr) As Boolean
            Return to_change.Drop(handle)
        End Function

        Friend Sub AddConcurrent(ByVal handle As IntPtr, ByVal value As Double, ByVal offset As Double, Optional ByVal curveShape As lib_animate.curve_shape = lib_animate.curve_shape.linear, Optional ByVal increaseMuxer As Double = 0.1)
            Dim item As New entry(value, offset, increaseMuxer, curveShape)
            With to_change
                ' Same replace-or-insert logic as Add, but the lock is held around it and released
                ' in Finally even if Put throws.
                .Aquire()
                Try
                    If Not .Drop(handle) Then
                        .Put(handle, item)
                        .Updated()
                    Else
                        .Put(handle, item)
                    End If
                Finally
                    .Release()
                    item = Nothing
                End Try
            End With
        End Sub

        Friend Function DropConcurrent(ByVal handle As IntPtr) As Boolean
            Dim result As Boolean
            With to_change
                .Aquire()
                Try
                    result = .Drop(handle)
                Finally
                    .Release()
                End Try
            End With
            Return result
        End Function

        Protected Friend Overridable Sub Dispose() Implements IDisposable.Dispose
            ' Disposed is set before the thread is stopped, so a second or re-entrant call returns
            ' at once.
            If Disposed Then Exit Sub
            Try
                Disposed = True
                GC.SuppressFinalize(Me)
                If thread IsNot Nothing Then
                    ' Join after Abort blocks until the thread has really ended before the fields
                    ' are cleared.
                    thread.Abort()
                    thread.Join()
                End If
            Finally
                thread = Nothing
                to_change = Nothing
            End Try
        End Sub

        Friend Delegate Sub delegateChanged(<[In]> ByRef changed As DualCorral(Of IntPtr, Double))
        Friend Delegate Sub delegateFinished(<[In]> ByRef finished As Corral(Of IntPtr))
    End Class

    ''' <summary>
    ''' Fades a window's layered opacity from its current value to a target in steps of 0.1 progress
    ''' per frame; the thread is started by the constructor and runs as a background thread.
    ''' </summary>
    Public Class lib_muxer_opacity
        Private animation_thread As New Thread(AddressOf animation)
        ''' <summary>
        ''' Maps each window handle to the single fade currently running on it; add replaces an
        ''' earlier fade rather than queueing behind it.
        ''' </summary>
        Private to_change As New ConcurrentDualCorral(Of IntPtr, window_information)

        Private Class window_information
            ''' <summary>
            ''' Start opacity of the fade; every step is computed from this fixed start, not from
            ''' the last step.
            ''' </summary>
            Friend from_opacity As Byte
            ''' <summary>
            ''' Signed change in opacity, for example -150 for a fade from 200 down to 50.
            ''' </summary>
            Friend offset_opacity As Integer
            ''' <summary>
            ''' Chooses the curve: fades down use easy_out, fades up use easy_in.
            ''' </summary>
            Friend offset_negative
            ''' <summary>
            ''' Progress, starting at 0. After ten steps of 0.1 the Double sum is
            ''' 0.9999999999999999, just under 1, so the end test uses &gt; 0.99 to finish on the
            ''' tenth frame.
            ''' </summary>
            Friend value As Double

            Public Sub New(ByVal from_opacity As Byte, ByVal offset_opacity As Integer)
                With Me
                    .from_opacity = from_opacity
                    .offset_opacity = offset_opacity
                    .offset_negative = offset_opacity < 0
                End With
            End Sub
        End Class

        Public Sub New()
            With animation_thread
                .IsBackground = True
                .Priority = ThreadPriority.Normal
                .Start()
            End With
        End Sub

        ''' <summary>
        ''' Runs for the life of the process. It holds the corral lock while stepping every queued
        ''' window and lets go only for the 30 ms sleep between frames. It waits for Updated when
        ''' nothing is queued. An exception in one window's step is caught there, so the thread
        ''' and its lock go on as usual.
        ''' </summary>
        Private Sub animation()
            Dim window As library.window_information = Nothing
            Dim got_handle As IntPtr
            Dim got_information As window_information
            Dim result_opacity As Byte
            Try
                With to_change
                    ' The lock is held for the whole pass; the only point where other threads can
                    ' get in is the Release around the sleep.
                    .Aquire()

                    While .WaitForUpdate(-1)
                        While Not .IsEmpty
                            While .Take(got_handle, got_information)
                                Try
                                    With got_information
                                        ' Worked step for 200 to 50: after three frames value is
                                        ' about 0.3, and the result is 200 plus the easy_out curve
                                        ' value at 0.3 times -150; Convert.ToByte rounds that
                                        ' Double to the nearest byte.
                                        .value += 0.1
                                        If .offset_negative Then
                                            result_opacity = Convert.ToByte(.from_opacity + lib_animate.cubic_bezier(.value, lib_animate.curve_shape.easy_out) * .offset_opacity)
                                        Else
                                            result_opacity = Convert.ToByte(.from_opacity + lib_animate.cubic_bezier(.value, lib_animate.curve_shape.easy_in) * .offset_opacity)
                                        End If
                                        ' window_get fills window with the cached information for
                                        ' the handle; the cached opacity is kept up to date so
                                        ' that a later add starts from the opacity shown on
                                        ' screen.
                                        If core.window_get(got_handle, window) Then
                                            window.opacity = result_opacity
                                            If .value > 0.99 Then
                                                ' DropLast removes the entry just taken, ending the
                                                ' fade on this frame.
                                                to_change.DropLast()
                                                ' A window whose final and default opacity are both
                                                ' 255 loses its layered style, which reverses the
                                                ' set_layered done by add; any other final value
                                                ' stays layered at the target.
                                                If result_opacity = 255 AndAlso window.default_opacity = 255 Then
                                                    remove_layered(got_handle)
                                                Else
                                                    set_transparent(got_handle, result_opacity)
                                                End If
                                            Else
                                                set_transparent(got_handle, result_opacity)
                                            End If
                                        Else
                                            ' A window that is no longer known still advances each
                                            ' frame and is dropped when it would have finished, so
                                            ' a closed window's entry does not stay queued for
                                            ' ever.
                                            If .value > 0.99 Then to_change.DropLast()
                                        End If
                                    End With
                                Catch
                                    ' A failing window call ends only this window's step; the thread goes
                                    ' on, holding the lock for the rest of the frame.
                                End Try
                            End While
                            ' ReCorral runs while the lock is still held, so the corral is ready
                            ' for the next frame before add or drop can get in during the sleep.
                            .ReCorral()
                            .Release()
                            Thread.Sleep(30)
                            .Aquire()
                        End While
                    End While
                End With
            Catch
            Finally
                got_handle = Nothing
                result_opacity = 0
                window = Nothing
                got_information = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Starts a fade from the window's current opacity to to_opacity, replacing any fade
        ''' already running on it. If the target equals the current opacity, the old fade is only
        ''' dropped and the window stays where it is.
        ''' </summary>
        Friend Sub add(<[In]> ByRef window As library.window_information, ByVal to_opacity As Byte)
            With to_change
                .Aquire()
                Try
                    ' Updated is signalled only when no fade was replaced, which wakes a thread
                    ' waiting in WaitForUpdate; a replaced fade means the thread is already
                    ' stepping.
                    If Not .Drop(window.handle) Then .Updated()
                    If Not to_opacity = window.opacity Then
                        ' A window at full default and current opacity is not layered yet, so the
                        ' layered style is set before the thread's first set_transparent call.
                        If window.default_opacity = 255 AndAlso window.opacity = 255 Then set_layered(window.handle)
                        ' The offset is computed in Int32: for 200 down to 50 it is 50 - 200 =
                        ' -150, which Byte arithmetic could not hold.
                        .Put(window.handle, New window_information(window.opacity, Convert.ToInt32(to_opacity) - window.opacity))
                    End If
                Finally
                    .Release()
                End Try
            End With
        End Sub

        ''' <summary>
        ''' Returns True only when a fade for the handle was queued and has now been removed; the
        ''' window keeps whatever opacity the last step set.
        ''' </summary>
        Friend Function drop(ByVal handle As IntPtr) As Boolean
            With to_change
                .Aquire()
                Try
                    If .Drop(handle) Then
                        Return True
                    Else
                        Return False
                    End If
                Finally
                    .Release()
                End Try
            End With
        End Function
    End Class

    ''' <summary>
    ''' Moves windows by a pixel offset along a chosen curve. Each handle has its own queue of
    ''' moves, which run one after another.
    ''' </summary>
    Public Class lib_muxer_position
        Private animation_thread As New Thread(AddressOf animation)
        ''' <summary>
        ''' Each handle maps to a corral of moves created with room for 8; the handle is removed
        ''' once its corral is empty.
        ''' </summary>
        Private to_change As New ConcurrentDualCorral(Of IntPtr, Corral(Of window_information))

        Private Class window_information
            ''' <summary>
            ''' x and y are the start position, and offset_x and offset_y the total displacement
            ''' added by the end of the move.
            ''' </summary>
            Friend x, y, offset_x, offset_y As Integer
            ''' <summary>
            ''' value is the progress along the curve and increase is what each frame adds to it
            ''' (0.1 by default, about ten frames).
            ''' </summary>
            Friend value, increase As Double
            Friend curve_shape As lib_animate.curve_shape

            Friend Sub New(ByVal x As Integer, ByVal y As Integer, ByVal offset_x As Integer, ByVal offset_y As Integer, _
                           Optional ByVal curve_shape As lib_animate.curve_shape = lib_animate.curve_shape.easy, Optional ByVal increase As Double = 0.1)
                With Me
                    .increase = increase
                    .x = x
                    .y = y
                    .offset_x = offset_x : .offset_y = offset_y
                    .curve_shape = curve_shape
                End With
            End Sub
        End Class

        Public Sub New()
            With animation_thread
                .IsBackground = True
                .Priority = ThreadPriority.Normal
                .Start()
            End With
        End Sub

        ''' <summary>
        ''' Each handle owns a corral of moves. Per frame only the move taken first is stepped and
        ''' then put back, so queued moves run one after another. A finished move is dropped, and
        ''' the handle itself is dropped once its corral is empty. An exception in one handle's step
        ''' is caught there, so the thread and its lock go on as usual.
        ''' </summary>
        Private Sub animation()
            Dim info As library.window_information = Nothing
            Dim window As window_information, handle As IntPtr, pending As Corral(Of window_information), value As Double, x, y As Integer
            Try
                With to_change
                    .Aquire()
                    While .WaitForUpdate(-1)
                        While Not .IsEmpty
                            While .Take(handle, pending)
                                Try
                                    With pending
                                        If .Take(window) Then
                                            With window
                                                ' Worked step: start x 100, offset_x 200, and a
                                                ' curve value of 0.5 give x = 100 +
                                                ' Convert.ToInt32(100) = 200. The position is always
                                                ' computed from the fixed start, so rounding does
                                                ' not add up over frames.
                                                .value += window.increase
                                                value = lib_animate.cubic_bezier(.value, .curve_shape)
                                                x = .x + Convert.ToInt32(value * .offset_x) : y = .y + Convert.ToInt32(value * .offset_y)
                                                If core.window_get(handle, info) Then
                                                    With info
                                                        ' The cached rectangle is shifted by the difference
                                                        ' to the new point, so its width and height are kept
                                                        ' and later reads see the target position.
                                                        .position.Offset(x - .position.Left, y - .position.Top)
                                                    End With
                                                End If
                                            End With

                                            ' The queue is updated before move is called, so a
                                            ' move that throws still leaves the queue advanced for
                                            ' the next frame.
                                            If window.value > 0.99 Then
                                                .DropLast()
                                                If .IsEmpty Then
                                                    to_change.DropLast()
                                                End If
                                            Else
                                                .PutBack()
                                            End If
                                            ' Called on the finishing frame too, so the window
                                            ' ends exactly at start plus offset once the curve
                                            ' reaches its end.
                                            move(handle, x, y)
                                        End If
                                    End With
                                Catch
                                    ' A failing step, such as move, ends only this handle's frame; the thread
                                    ' goes on, holding the lock for the rest of the frame.
                                End Try
                            End While
                            .ReCorral()
                            .Release()
                            Thread.Sleep(30)
                            .Aquire()
                        End While
                    End While
                End With
            Catch
            Finally
                value = 0
                info = Nothing
                handle = Nothing
                x = 0
                y = 0
                window = Nothing
                pending = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Add, Queue and Drop neither lock nor signal, so callers wrap them in Aquire and Release
        ''' and call Updated to wake a waiting thread.
        ''' </summary>
        Friend Sub Updated()
            to_change.Updated()
        End Sub
        Friend Function Aquire() As Boolean
            Return to_change.Aquire()
        End Function
        Friend Sub Release()
            to_change.Release()
        End Sub

        ''' <summary>
        ''' Replaces every pending move of the window with one move starting from its cached
        ''' position. Returns True only when the handle had no corral and a new one was added.
        ''' </summary>
        Friend Function Add(<[In]> ByRef window As library.window_information, ByVal offset_x As Integer, ByVal offset_y As Integer, _
                            Optional ByVal curve_shape As lib_animate.curve_shape = lib_animate.curve_shape.parabole, Optional ByVal increase As Double = 0.1) As Boolean
            Dim pending As Corral(Of window_information)
            Try
                With to_change
                    If to_change.TryGet(window.handle, pending) Then
                        ' Flush drops moves still queued, so the new move starts at once instead
                        ' of after them.
                        pending.Flush()
                        pending.Put(New window_information(window.position.Left, window.position.Top, offset_x, offset_y, curve_shape, increase))
                        Return False
                    End If
                    pending = New Corral(Of window_information)(8)
                    .Put(window.handle, pending)
                    pending.Put(New window_information(window.position.Left, window.position.Top, offset_x, offset_y, curve_shape, increase))
                    Return True
                End With
            Finally
                pending = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Same as the first Add, but the start point is given by the caller instead of read from
        ''' the window's cached position.
        ''' </summary>
        Friend Function Add(ByRef handle As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal offset_x As Integer, ByVal offset_y As Integer, _
                            Optional ByVal curve_shape As lib_animate.curve_shape = lib_animate.curve_shape.parabole, Optional ByVal increase As Double = 0.1) As Boolean
            Dim pending As Corral(Of window_information)
            Try
                With to_change
                    If to_change.TryGet(handle, pending) Then
                        pending.Flush()
                        pending.Put(New window_information(x, y, offset_x, offset_y, curve_shape, increase))
                        Return False
                    End If
                    pending = New Corral(Of window_information)(8)
                    pending.Put(New window_information(x, y, offset_x, offset_y, curve_shape, increase))
                    .Put(handle, pending)
                    Return True
                End With
            Finally
                pending = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Appends a move after those already pending, without flushing, so it starts only once the
        ''' earlier moves finish; the caller supplies its start point, which is normally where the
        ''' previous move ends.
        ''' </summary>
        Friend Function Queue(ByVal handle As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal offset_x As Integer, ByVal offset_y As Integer, _
                            Optional ByVal curve_shape As lib_animate.curve_shape = lib_animate.curve_shape.parabole, Optional ByVal increase As Double = 0.1) As Boolean
            Dim pending As Corral(Of window_information)
            Try
                With to_change
                    If to_change.TryGet(handle, pending) Then
                        pending.Put(New window_information(x, y, offset_x, offset_y, curve_shape, increase))
                        Return False
                    End If
                    pending = New Corral(Of window_information)(8)
                    pending.Put(New window_information(x, y, offset_x, offset_y, curve_shape, increase))
                    .Put(handle, pending)
                    Return True
                End With
            Finally
                pending = Nothing
            End Try
        End Function

        Friend Function Drop(ByVal handle As IntPtr) As Boolean
            Return to_change.Drop(handle)
        End Function
    End Class

    Public Class lib_system_related
#Region "Structures"
        ''' <summary>
        ''' Screen rectangle of one display, with right and bottom worked out once in the
        ''' constructor from left plus width and top plus height.
        ''' </summary>
        Friend Structure display
            Friend width, height As Integer
            Private top, left, right, bottom As Integer
            Friend name, id As String

            Public Sub New(ByVal name As String, ByVal id As String, ByVal left As Integer, ByVal top As Integer, ByVal width As Integer, ByVal height As Integer)
                Me.name = name : Me.id = id
                Me.width = width : Me.height = height
                Me.left = left : Me.top = top
                Me.right = Me.left + Me.width : Me.bottom = Me.top + Me.height
            End Sub

            ''' <summary>
            ''' The test includes every edge: with left 0 and width 1920, right is 1920, and a point
            ''' at x 1920 counts as inside.
            ''' </summary>
            Friend Function is_inside(ByRef point As Point) As Boolean
                If point.X < left _
                OrElse point.Y < top _
                OrElse point.Y > bottom _
                   OrElse point.X > right Then Return False Else Return True
            End Function

            Friend Function is_inside(ByVal x As Integer, ByVal y As Integer) As Boolean
                If x < left _
                OrElse y < top _
                OrElse y > bottom _
                   OrElse x > right Then Return False Else Return True
            End Function
        End Structure

        ''' <summary>
        ''' Action codes passed to SystemParametersInfo for reading and writing the animation
        ''' setting.
        ''' </summary>
        Public Enum SystemParametersInfoMessage As Integer
            GetWindowsAnimation = &H48
            SetWindowsAnimation = &H49
        End Enum

        ''' <summary>
        ''' Flags for SystemParametersInfo: 1 saves the change to the user profile, 2 broadcasts it,
        ''' and 3 does both.
        ''' </summary>
        Public Enum SystemParametersInfoFlag As Integer
            None = &H0
            Update = &H1
            Broadcast = &H2
            UpdateAndBroadcast = &H3
        End Enum

        ''' <summary>
        ''' Sequential layout matches the two-integer structure the native call expects. size must
        ''' hold the structure's own size, 8 bytes, before the call.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Private Structure SystemParametersInfoAnimationInfo
            Public size, status As Integer

            Public Sub New(ByVal enabled As Boolean)
                Me.size = Marshal.SizeOf(GetType(SystemParametersInfoAnimationInfo))
                If enabled Then Me.status = 1 Else Me.status = 0
            End Sub

            Public Property enabled As Boolean
                Get
                    Return status = 1
                End Get
                Set(ByVal b As Boolean)
                    If b Then status = 1 Else status = 0
                End Set
            End Property
        End Structure

        <DllImport("user32.dll")> Private Shared Function SystemParametersInfo(ByVal msg As SystemParametersInfoMessage, ByVal size As Integer, ByRef param As SystemParametersInfoAnimationInfo, ByVal flag As SystemParametersInfoFlag) As Integer
        End Function
#End Region

        ''' <summary>
        ''' When set, update_color takes the blur state from the colorization blend flag; the
        ''' constructor reads it from the database key "chb", which defaults to on only below NT
        ''' 6.2.
        ''' </summary>
        Private Shared check_blur As Boolean

        Friend Shared displays As New ConcurrentDictionary(Of String, display)(4)

        Friend Shared color As Color
        Private Shared raw_color As Color
        Friend Shared color_contrast_brush As SolidBrush

        ''' <summary>
        ''' All sizes here are derived from the DPI scale in the constructor; shadow_size_double is
        ''' twice shadow_size.
        ''' </summary>
        Friend Shared primary_display_width, primary_display_height, dpi_scale, window_corner_radius, shadow_size, shadow_size_double As Integer
        Friend Shared primary_display_id, primary_display_name As String

        Friend Shared is_dpi_scaled, is_run_from_portable, is_dwm, is_dwm_thumbnails, is_blur_enabled, rights_administrator, is_x64 As Boolean
        Friend Shared v_nt61, v_nt61p, v_nt62, v_nt62p, v_nt6p As Boolean

        Friend Shared dpi_x, dpi_y As Double
        Friend Shared dpi_scaleF As Single

        ''' <summary>
        ''' blurChanged is True when the blur state flipped in the same update that changed the
        ''' colour.
        ''' </summary>
        Public Shared Event colorization_changed(ByVal blurChanged As Boolean)
        Public Shared Event blur_changed()
        Public Shared Event desktop_focused()
        Public Shared Event desktop_blur()
        Public Shared Event taskbar_created()
        Public Shared Event resolution_changed()
        Public Shared Event resumed_system()
        Public Shared Sub raiseevent_resumed_system()
            RaiseEvent resumed_system()
        End Sub
        Public Shared Sub raiseevent_taskbar_created()
            RaiseEvent taskbar_created()
        End Sub

        ''' <summary>
        ''' Turns raw_color into the opaque color and picks the contrast brush. Each channel becomes
        ''' alpha plus channel times (255 - alpha) \ 255. For example, alpha 128 and green 100 give
        ''' 128 + 12700 \ 255 = 177, and a channel can never exceed 255.
        ''' </summary>
        Private Sub process_color()
            'define the contrast brush
            Dim c_a, c_r, c_g, c_b, a As Integer
            Dim color_hsv As lib_color.color
            Dim color_contrast As Color
            Try
                With raw_color
                    c_a = .A
                    a = 255 - c_a
                    c_r = c_a + .R * a \ 255 : c_g = c_a + .G * a \ 255 : c_b = c_a + .B * a \ 255
                    color = Color.FromArgb(255, c_r, c_g, c_b)
                    color_hsv = New lib_color.color(color)
                    If color_contrast_brush IsNot Nothing Then Try : color_contrast_brush.Dispose() : Catch : End Try

                    ' Hues strictly between 35 and 135 get dark contrast from a brightness above
                    ' 100; other hues need a brightness above 200. Dark contrast keeps the hue
                    ' with brightness set to 40, and anything else gets white.
                    If color_hsv.h > 35 AndAlso color_hsv.h < 135 Then
                        If color_hsv.v > 100 Then
                            color_hsv.v = 40
                            color_contrast = color_hsv.toColor()
                        Else
                            color_contrast = Color.White
                        End If
                    ElseIf color_hsv.v > 200 Then
                        color_hsv.v = 40
                        color_contrast = color_hsv.toColor()
                    Else
                        color_contrast = Color.White
                    End If
                    color_contrast_brush = New SolidBrush(color_contrast)
                End With
            Finally
                color_hsv = Nothing
                color_contrast = Nothing
                c_a = 0 : c_r = 0 : c_g = 0 : c_b = 0 : a = 0
            End Try
        End Sub
        ''' <summary>
        ''' Any colour, general or visual style preference change re-reads the colour with
        ''' notification on, so the colour events may fire.
        ''' </summary>
        Private Sub UserPreferenceChanged(ByVal sender As Object, ByVal e As UserPreferenceChangedEventArgs)
            Select Case e.Category
                Case UserPreferenceCategory.Color, UserPreferenceCategory.General, UserPreferenceCategory.VisualStyle
                    update_color()
            End Select
        End Sub


        Friend Sub update_dwm()
            Try
                ' With blur enabled DWM is assumed on without asking; otherwise DWM.check fills
                ' is_dwm. Thumbnail support is queried only when DWM is on, and any failure turns
                ' both off.
                If is_blur_enabled Then is_dwm = True Else DWM.check(is_dwm)
                If is_dwm Then
                    is_dwm_thumbnails = DWM.is_thumbnails()
                Else
                    is_dwm_thumbnails = False
                End If
            Catch
                is_dwm = False : is_dwm_thumbnails = False
            End Try
        End Sub

        ''' <summary>
        ''' Reads the current colorization colour. Without notify it only stores raw_color, and the
        ''' caller must run process_color. With notify, events fire only for a changed colour or
        ''' blur state.
        ''' </summary>
        Public Sub update_color(Optional ByVal notify As Boolean = True)
            Dim color_blend, is_blur_change As Boolean, color_raw As UInteger
            Dim color_grabbed As Color
            Try
                If is_dwm Then
                    Try
                        DWM.DwmGetColorizationColor(color_raw, color_blend)
                        If check_blur Then
                            ' The blend flag is the opposite of blur, so an old blur value equal
                            ' to the new blend flag means blur has flipped. For example, blur on
                            ' before and blend now True gives blur off and a change.
                            is_blur_change = notify AndAlso is_blur_enabled = color_blend
                            is_blur_enabled = Not color_blend
                        End If
                        ' From NT 6.2 on the colour is decoded from the raw ARGB value; earlier
                        ' systems use DWM.DwmGetColorization, and any failure falls back to the
                        ' desktop system colour.
                        If v_nt62p Then
                            color_grabbed = lib_color.fromUARGB(color_raw)
                        Else
                            color_grabbed = DWM.DwmGetColorization
                        End If
                    Catch
                        color_grabbed = SystemColors.Desktop
                    Finally
                        color_blend = False : color_raw = 0UI
                    End Try
                Else
                    color_grabbed = SystemColors.Desktop
                End If
                If notify Then
                    If Not color_grabbed = raw_color Then
                        raw_color = color_grabbed
                        process_color()
                        If is_blur_change Then
                            ' update_dwm runs again because is_dwm depends on is_blur_enabled,
                            ' which has just changed.
                            update_dwm()
                            RaiseEvent colorization_changed(True)
                        Else
                            RaiseEvent colorization_changed(False)
                        End If
                    Else
                        If is_blur_change Then
                            update_dwm()
                            RaiseEvent blur_changed()
                        End If
                    End If
                Else
                    raw_color = color_grabbed
                End If
            Finally
                is_blur_change = False : color_grabbed = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Sets x86 or x64 only when the matching subkey exists, to True exactly when its Installed
        ''' value is the Int32 1. Otherwise the caller's values are left as they were, and all
        ''' errors are swallowed.
        ''' </summary>
        Friend Shared Sub check_C_runtime_availability(ByRef x86 As Boolean, ByRef x64 As Boolean)
            Dim registry_vistudio As RegistryKey, value As Object, registry_x86 As RegistryKey, registry_x64 As RegistryKey
            Try
                registry_vistudio = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\VisualStudio\10.0\VC\VCRedist\", False)
                ' The WOW6432Node path is tried only when the native path is missing.
                If registry_vistudio Is Nothing Then registry_vistudio = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\WOW6432Node\Microsoft\VisualStudio\10.0\VC\VCRedist\", False)
                If registry_vistudio IsNot Nothing Then
                    Try
                        registry_x86 = registry_vistudio.OpenSubKey("x86", False)
                        If registry_x86 IsNot Nothing Then
                            Try : value = registry_x86.GetValue("Installed")
                            Finally : registry_x86.Close()
                            End Try
                            x86 = value IsNot Nothing AndAlso TypeOf value Is Int32 AndAlso DirectCast(value, Int32).Equals(1)
                        End If

                        registry_x64 = registry_vistudio.OpenSubKey("x64", False)
                        ' The ia64 subkey is read only when no x64 subkey exists, and its result
                        ' also goes to x64.
                        If registry_x64 Is Nothing Then registry_x64 = registry_vistudio.OpenSubKey("ia64", False)
                        If registry_x64 IsNot Nothing Then
                            Try : value = registry_x64.GetValue("Installed")
                            Finally : registry_x64.Close()
                            End Try
                            x64 = value IsNot Nothing AndAlso TypeOf value Is Int32 AndAlso DirectCast(value, Int32).Equals(1)
                        End If

                    Finally : registry_vistudio.Close()
                    End Try
                End If
            Catch
            Finally : registry_vistudio = Nothing : registry_x86 = Nothing : registry_x64 = Nothing : value = Nothing
            End Try
        End Sub

        Friend Shared Sub get_processor_architecture()
            is_x64 = True
        End Sub

        Sub New()
            Dim version_minor As Integer
            ' Only major version 6 sets any flag. Minor 2 sets v_nt62 as well as the plus flags,
            ' minor above 2 sets only v_nt62p and v_nt61p, and minor 0 leaves only v_nt6p.
            If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major = 6 Then
                v_nt6p = True
                version_minor = Environment.OSVersion.Version.Minor
                If version_minor > 2 Then
                    v_nt62p = True : v_nt61p = True
                ElseIf version_minor = 2 Then
                    v_nt62 = True : v_nt61p = True : v_nt62p = True
                ElseIf version_minor = 1 Then
                    v_nt61 = True : v_nt61p = True
                End If
            End If

            If v_nt6p Then
                check_blur = database.get(Of Boolean)("chb", Not v_nt62p)

                'change window message filter to allow messages
                Try
                    ' Adds four message IDs to this process's message filter through
                    ' ChangeWindowMessageFilter so they are delivered even from processes with
                    ' lower privilege; a failure is ignored.
                    ChangeWindowMessageFilter(&H400UI, library.ChangeWindowMessageFilters.add)
                    ChangeWindowMessageFilter(&H233UI, library.ChangeWindowMessageFilters.add)
                    ChangeWindowMessageFilter(&H4AUI, library.ChangeWindowMessageFilters.add)
                    ChangeWindowMessageFilter(&H49UI, library.ChangeWindowMessageFilters.add)
                Catch
                End Try

                update_dwm()
            End If

            'other core calls
            Try
                ' Reads the DPI from the core window. If this fails both DPI values stay 0, and
                ' the scale below is clamped to 100.
                Using g As Graphics = Graphics.FromHwndInternal(handle_core)
                    With g
                        dpi_x = .DpiX
                        dpi_y = .DpiY
                    End With
                End Using
            Catch
            End Try

            ' Averages the two DPI values and expresses them against 96 as a percentage: 120 and
            ' 120 give 100 * 240 \ 192 = 125, which sets dpi_scaleF to 1.25.
            dpi_scale = 100 * CInt(dpi_y + dpi_x) \ 192
            Select Case dpi_scale
                Case Is < 100
                    dpi_scale = 100 : dpi_scaleF = 1.0F
                Case 100
                    dpi_scaleF = 1.0F
                Case Else
                    dpi_scaleF = dpi_scale / 100.0F : is_dpi_scaled = True
            End Select
            ' At scale 125, shadow_size is 1875 \ 100 = 18, shadow_size_double is 36, and the
            ' corner radius is 750 \ 100 = 7.
            shadow_size = 15 * dpi_scale \ 100 : shadow_size_double = shadow_size << 1
            window_corner_radius = 6 * dpi_scale \ 100

            ' update_color runs without notify so no events fire during construction.
            ' process_color then derives color and the brush, and only after that is the
            ' preference handler attached.
            update_color(False)
            process_color()
            AddHandler SystemEvents.UserPreferenceChanged, AddressOf UserPreferenceChanged
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' The operations the animation threads use on a corral: IsEmpty ends a frame's pass, DropLast
    ''' removes the item just taken, PutBack returns it, Flush clears pending items and ReCorral
    ''' readies the corral for the next frame.
    ''' </summary>
    Friend Interface ICorral(Of type)
        Function IsEmpty() As Boolean
        Sub ReCorral()
        Sub DropLast()
        Sub Flush()
        Sub PutBack()
        Function Contains(<[In]> ByRef value As type) As Boolean
    End Interface

    ''' <summary>
    ''' Action values for ChangeWindowMessageFilter: 1 allows a message and 2 blocks it.
    ''' </summary>
    Public Enum ChangeWindowMessageFilters As Integer
        add = 1
        remove = 2
    End Enum

End Module
