' Captures an image of a window off-screen for shader effects: DWM thumbnails of the window are
' drawn on two backdrop forms, one white and one black, placed right of the virtual screen, and
' two magnifier controls read those backdrops and pass each frame to a callback that copies it
' into a shared buffer. captureThumbnail resizes the magnifiers to start a frame, the two
' callbacks fill buforWhite and buforBlack, and capture_loop derives alpha from the pair, copies
' the result into the thumbnail's WriteableBitmap and shows it through a WPF host on its own
' dispatcher thread. Two events keep one capture in flight at a time, and initialize must finish
' before any thumbnail is built. lib_animate supplies easing curves, which lib_muxer_handle's
' background thread steps for each handle at a fixed interval.
Partial Module library
    Partial Public Class lib_thumbnail
        ''' <summary>
        ''' Set only by capture_loop once both magnifiers answered A6 and the backdrops were shown;
        ''' captureThumbnail and checkIfCapturable refuse work while it is False, and uninitialize
        ''' clears it first.
        ''' </summary>
        Friend Shared isInitialized As Boolean
        ''' <summary>
        ''' Primary screen size, captured once in initialize; it sizes both backdrop areas and both
        ''' byte buffers, and checkIfCapturable uses it as the upper bound for a window's size.
        ''' </summary>
        Private Shared screenWidth, screenHeight As Integer
        ''' <summary>
        ''' Used only before NT 6.2, where each magnifier form runs on its own thread; from NT 6.2
        ''' on, magnifierBlack and magnifierWhite share one thread instead.
        ''' </summary>
        Private Shared asynchronousMagnifierBlack, asynchronousMagnifierWhite As asynchronousMagnifierWindow
        Private Shared magnifierBlack, magnifierWhite As magnifierWindow
        Private Shared backgroundBlack As asynchronousScreenBlack
        Private Shared backgroundWhite As asynchronousScreenWhite
        ''' <summary>
        ''' Loop index of the alpha pass in capture_loop; no other shown code uses it.
        ''' </summary>
        Private Shared p As Integer
        ''' <summary>
        ''' Set together by captureThumbnail; each callback copies a frame only while its own flag
        ''' is set and then clears it, so repaints outside a capture are ignored.
        ''' </summary>
        Private Shared capturingWhite, capturingBlack As Boolean
        Private Shared currentThumbnail As thumbnail
        Private Shared initializationStage As initializationStages
        ''' <summary>
        ''' Scratch bytes for the alpha pass in capture_loop.
        ''' </summary>
        Private Shared byteWhite, byteBlack As Byte
        ''' <summary>
        ''' Child magnifier controls found by TryInitialize; captureThumbnail resizes these, not the
        ''' parent forms, to the thumbnail size.
        ''' </summary>
        Private Shared handleMagnifierBlack, handleMagnifierWhite As IntPtr
        ''' <summary>
        ''' Raw frames from the white and black magnifiers, sized for the full primary screen at
        ''' four bytes per pixel; buforBlack also receives the computed alpha and is what
        ''' UpdateAndShow copies into the bitmap.
        ''' </summary>
        Private Shared buforWhite, buforBlack As Byte()
        ''' <summary>
        ''' captured is set by whichever callback finishes second and wakes capture_loop;
        ''' capturingSynchronization is taken by captureThumbnail and given back by capture_loop, so
        ''' only one capture is in flight.
        ''' </summary>
        Private Shared captured, capturingSynchronization As Threading.AutoResetEvent
        ''' <summary>
        ''' Released once both magnifier forms have been shown; capture_loop waits on it before
        ''' looking for the magnifier controls.
        ''' </summary>
        Private Shared magnifiersSynchronization As Threading.ManualResetEvent
        Private Shared initializedMagnifiers As Integer
        ''' <summary>
        ''' Off-screen rectangles of the white and black backdrops, also used as the magnifier
        ''' source rectangles, so each magnifier sees only its own backdrop.
        ''' </summary>
        Private Shared areaWhite, areaBlack As Rect
        Private Shared magnifierPositionX, magnifierPositionY As Integer
        ''' <summary>
        ''' The delegates passed to MagSetImageScalingCallback are held in shared fields so the
        ''' garbage collector does not reclaim them while native code still calls through them.
        ''' </summary>
        Private Shared degCaptureWhite, degCaptureBlack As MagSetImageScalingCallbackSub
        ''' <summary>
        ''' Guards initialize against running twice; uninitialize clears it, so initialize can run
        ''' again after a teardown.
        ''' </summary>
        Private Shared started As Boolean
        ''' <summary>
        ''' Dispatcher of the STA thread made by initialize_context; every WPF object below is
        ''' created and touched through it.
        ''' </summary>
        Private Shared thumbnailContext As Windows.Threading.Dispatcher
        ''' <summary>
        ''' Pool of XAML_thumbnail hosts: subClose returns hosts here and subCreateSurface reuses
        ''' them, so a thumbnail does not always build a new host.
        ''' </summary>
        Private Shared cacheThumbnails As ConcurrentFourStack(Of XAML_thumbnail)
        ''' <summary>
        ''' Kept as a ready delegate so capture_loop can run uninitialize on another thread through
        ''' sharedContext.Invoke.
        ''' </summary>
        Friend Shared safe_uninitialize As New MethodInvoker(AddressOf uninitialize)
        ''' <summary>
        ''' Cached so the WM_WINDOWPOSCHANGING handlers do not call GetType on every message.
        ''' </summary>
        Private Shared ReadOnly window_position_type As Type = GetType(WindowPosition)
        Private Const position_flags_static As Integer = &H214 'SWP_NOZORDER Or SWP_NOACTIVATE Or SWP_NOOWNERZORDER
        ''' <summary>
        ''' Reply value the magnifier WndProc returns for the messages it handles itself.
        ''' </summary>
        Private Shared ReadOnly intptr_minus_one As New IntPtr(-1)
        Private Const WM_GETTEXTLENGTH As Integer = 14

        <Runtime.InteropServices.DllImport("Magnification.dll")> Private Shared Function MagInitialize() As Boolean
        End Function
        <Runtime.InteropServices.DllImport("Magnification.dll")> Private Shared Function MagUninitialize() As Boolean
        End Function
        <Runtime.InteropServices.DllImport("Magnification.dll")> Private Shared Function MagSetWindowSource(ByVal hwnd As IntPtr, ByVal rect As Rect) As Boolean
        End Function
        <Runtime.InteropServices.DllImport("Magnification.dll")> Private Shared Function MagSetImageScalingCallback(ByVal hwnd As IntPtr, ByVal callback As MagSetImageScalingCallbackSub) As Boolean
        End Function
        <Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory")> Private Shared Sub CopyMemory(ByVal destination As Byte(), ByVal source As IntPtr, ByVal length As Integer)
        End Sub
        <Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory")> Private Shared Sub CopyMemory(ByVal destination As IntPtr, ByVal source As Byte(), ByVal length As Integer)
        End Sub

        ''' <summary>
        ''' Starts the capture once: the WPF context, MagInitialize, the two magnifiers and
        ''' capture_loop, which sets isInitialized when they and the backdrops are up. Backdrops
        ''' and magnifiers lie to the right of the virtual screen, out of sight.
        ''' </summary>
        Friend Shared Sub initialize()
            ' started is set before MagInitialize, so a failed MagInitialize leaves it set and
            ' later calls return at once until uninitialize clears it.
            If started Then Exit Sub
            started = True
            If Not MagInitialize() Then
                InitializationError()
                Exit Sub
            End If
            ' Example: with a primary screen of 1920 by 1080 both backdrops are 1920 by 1080, and
            ' each buffer below holds 1920 * 1080 * 4 = 8,294,400 bytes.
            screenWidth = Screen.PrimaryScreen.Bounds.Width
            screenHeight = Screen.PrimaryScreen.Bounds.Height
            ' The white area starts 8 pixels past the right edge of the virtual screen, the black
            ' area 8 pixels past the white one, and the magnifiers 8 pixels past the black one, so
            ' none overlap and none lie on any monitor.
            areaWhite = Rect.FromRectangle(SystemInformation.VirtualScreen.Right + 8, SystemInformation.VirtualScreen.Top, screenWidth, screenHeight)
            areaBlack = Rect.FromRectangle(areaWhite.Right + 8, areaWhite.Top, screenWidth, screenHeight)
            magnifierPositionX = areaBlack.Right + 8
            magnifierPositionY = areaBlack.Top
            ' VB array bounds are upper indexes, hence the minus one.
            buforWhite = New Byte(screenWidth * screenHeight * 4 - 1) {}
            buforBlack = New Byte(screenWidth * screenHeight * 4 - 1) {}
            ' captured starts unsignalled so capture_loop sleeps until a frame arrives;
            ' capturingSynchronization starts signalled so the first captureThumbnail passes at
            ' once.
            captured = New Threading.AutoResetEvent(False)
            capturingSynchronization = New Threading.AutoResetEvent(True)
            magnifiersSynchronization = New Threading.ManualResetEvent(False)
            initializedMagnifiers = 0
            ' Made before any magnifier exists, because TryInitialize registers these delegates.
            degCaptureWhite = New MagSetImageScalingCallbackSub(AddressOf captureWhite)
            degCaptureBlack = New MagSetImageScalingCallbackSub(AddressOf captureBlack)
            ' Runs first and blocks until the dispatcher exists, so thumbnailContext and
            ' cacheThumbnails are set before any thumbnail can be built.
            initialize_context()
            ' From NT 6.2 one STA thread hosts both magnifiers; otherwise each
            ' asynchronousMagnifierWindow.Show starts its own STA thread.
            If lib_system_related.v_nt62p Then
                Dim magnifiers As New Threading.Thread(AddressOf magnifiers_loop)
                magnifiers.IsBackground = True
                magnifiers.SetApartmentState(Threading.ApartmentState.STA)
                magnifiers.Start()
            Else
                asynchronousMagnifierWhite = New asynchronousMagnifierWindow(True)
                asynchronousMagnifierBlack = New asynchronousMagnifierWindow(False)
                asynchronousMagnifierWhite.Show()
                asynchronousMagnifierBlack.Show()
            End If
            ' capture_loop waits on magnifiersSynchronization, so it may start before the
            ' magnifier forms are up.
            Dim capture As New Threading.Thread(AddressOf capture_loop)
            capture.IsBackground = True
            capture.Start()
        End Sub
        ''' <summary>
        ''' From NT 6.2 both magnifiers share one thread and its message loop.
        ''' </summary>
        Private Shared Sub magnifiers_loop()
            ' The black form is shown first without its own loop; Application.Run then pumps
            ' messages for both forms on this thread and returns when the white form closes. Each
            ' OnShown counts toward releasing magnifiersSynchronization.
            magnifierBlack = New magnifierWindow(False)
            magnifierBlack.Show()
            magnifierWhite = New magnifierWindow(True)
            Application.Run(magnifierWhite)
        End Sub
        ''' <summary>
        ''' The WPF side: one dispatcher thread owns every XAML_thumbnail, bitmap and shader.
        ''' </summary>
        Private Shared Sub initialize_context()
            ' ready makes the caller wait until thumbnailContext has been assigned on the new
            ' thread; without it a later Invoke could hit a Nothing dispatcher.
            Dim ready As New Threading.ManualResetEvent(False)
            Dim context As New Threading.Thread(
                Sub()
                    thumbnailContext = Windows.Threading.Dispatcher.CurrentDispatcher
                    ready.Set()
                    ' Blocks this thread in the dispatcher loop until uninitialize_context calls
                    ' InvokeShutdown.
                    Windows.Threading.Dispatcher.Run()
                End Sub)
            context.IsBackground = True
            context.SetApartmentState(Threading.ApartmentState.STA)
            context.Start()
            ready.WaitOne()
            cacheThumbnails = New ConcurrentFourStack(Of XAML_thumbnail)
        End Sub
        Private Shared Sub uninitialize_context()
            ' Ends the dispatcher loop, which lets the background thread from initialize_context
            ' exit.
            thumbnailContext.InvokeShutdown()
        End Sub
        ''' <summary>
        ''' Runs on the core thread through safe_uninitialize. A form that fails to close does not
        ''' keep the rest from being torn down.
        ''' </summary>
        Private Shared Sub uninitialize()
            ' Cleared first so captureThumbnail and checkIfCapturable refuse new work while the
            ' forms are being closed.
            isInitialized = False
            started = False
            Try
                ' Each Close goes through formStatic.RequestClose, which invokes on the form's own
                ' thread; an exception stops the remaining closes, but the Finally block still
                ' drops every reference.
                If backgroundWhite IsNot Nothing Then backgroundWhite.Close()
                If backgroundBlack IsNot Nothing Then backgroundBlack.Close()
                If magnifierBlack IsNot Nothing Then magnifierBlack.RequestClose()
                If magnifierWhite IsNot Nothing Then magnifierWhite.RequestClose()
                If asynchronousMagnifierBlack IsNot Nothing Then asynchronousMagnifierBlack.Close()
                If asynchronousMagnifierWhite IsNot Nothing Then asynchronousMagnifierWhite.Close()
            Catch
            Finally
                backgroundWhite = Nothing : backgroundBlack = Nothing
                magnifierWhite = Nothing : magnifierBlack = Nothing
                asynchronousMagnifierWhite = Nothing : asynchronousMagnifierBlack = Nothing
                ' Runs even when a close threw, so the dispatcher and the magnification runtime
                ' are always released here.
                uninitialize_context()
                MagUninitialize()
            End Try
        End Sub
        ''' <summary>
        ''' Without the capture the shader effects show and hide windows unanimated
        ''' (checkIfCapturable refuses them); the failure is only traced.
        ''' </summary>
        Private Shared Sub InitializationError()
            Trace.TraceWarning("GalroLix: window capture for shader effects failed to initialize (" & initializationStage.ToString() & ").")
        End Sub
        ''' <summary>
        ''' Scaling callback for the white magnifier, called by the magnification runtime with the
        ''' source pixels of areaWhite.
        ''' </summary>
        <Security.SuppressUnmanagedCodeSecurity> _
        <Security.SecurityTreatAsSafe> _
        Private Shared Sub captureWhite( _
          ByVal hnd As IntPtr, _
          ByVal srcdata As IntPtr, _
          ByVal srcheader As MAGIMAGEHEADER, _
          ByRef dstdata As IntPtr, _
          ByVal dstheader As MAGIMAGEHEADER, _
          ByVal clipped As Rect, _
          ByVal unclipped As Rect, _
          ByVal region As IntPtr _
            )
            ' Outside a capture the flag is False and the frame is dropped.
            If capturingWhite Then
                With currentThumbnail
                    ' The copy length is worked out once per thumbnail from the row stride
                    ' reported by the runtime; for example height 600 and stride 3200 give
                    ' 1,920,000 bytes, and the last index 1,919,999 bounds the alpha pass.
                    If Not .buforInitializedWhite Then
                        .buforInitializedWhite = True
                        .buforLengthWhite = .height * srcheader.stride
                        .buforLengthWhiteArray = .buforLengthWhite - 1
                    End If
                    ' Copies the rows of the white frame from native memory into the shared
                    ' managed buffer.
                    CopyMemory(buforWhite, srcdata, .buforLengthWhite)
                End With
                capturingWhite = False
                ' If the black frame is still pending, its callback signals captured instead.
                If Not capturingBlack Then
                    captured.Set()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Scaling callback for the black magnifier; it mirrors captureWhite but fills buforBlack
        ''' and the black length fields.
        ''' </summary>
        <Security.SuppressUnmanagedCodeSecurity> _
        <Security.SecurityTreatAsSafe> _
        Private Shared Sub captureBlack( _
          ByVal hnd As IntPtr, _
          ByVal srcdata As IntPtr, _
          ByVal srcheader As MAGIMAGEHEADER, _
          ByRef dstdata As IntPtr, _
          ByVal dstheader As MAGIMAGEHEADER, _
          ByVal clipped As Rect, _
          ByVal unclipped As Rect, _
          ByVal region As IntPtr _
            )
            If capturingBlack Then
                With currentThumbnail
                    ' Same one-time length setup as in captureWhite, from this frame's stride.
                    If Not .buforInitializedBlack Then
                        .buforInitializedBlack = True
                        .buforLengthBlack = .height * srcheader.stride
                        .buforLengthBlackArray = .buforLengthBlack - 1
                    End If
                    CopyMemory(buforBlack, srcdata, .buforLengthBlack)
                End With
                capturingBlack = False
                ' Whichever of the two callbacks finishes second signals captured, so capture_loop
                ' only runs once both buffers hold the same thumbnail.
                If Not capturingWhite Then
                    captured.Set()
                End If
            End If
        End Sub
        ''' <summary>
        ''' Background thread: finishes magnifier setup, shows the backdrops, then handles one
        ''' captured frame for each signal of captured.
        ''' </summary>
        <Security.SecurityTreatAsSafe> _
        <Security.SuppressUnmanagedCodeSecurity> _
        Private Shared Sub capture_loop()
            ' Blocks until both magnifier forms are shown, so their handles exist for
            ' FindWindowEx.
            magnifiersSynchronization.WaitOne()
            If lib_system_related.v_nt62p Then
                ' Math.Min evaluates both TryInitialize calls and keeps the lower stage; A6 is the
                ' highest success value, so any failure wins. Example: white A6 (7) and black A4
                ' (5) give A4, and setup is torn down.
                initializationStage = Math.Min(magnifierWhite.TryInitialize(), magnifierBlack.TryInitialize())
            Else
                initializationStage = Math.Min(asynchronousMagnifierWhite.TryInitialize(), asynchronousMagnifierBlack.TryInitialize())
            End If
            If initializationStage = initializationStages.A6 Then
                ' The backdrops are shown only after both magnifiers succeed; thumbnail
                ' constructors register DWM thumbnails on their handles.
                backgroundBlack = New asynchronousScreenBlack()
                backgroundWhite = New asynchronousScreenWhite()
                backgroundBlack.Show()
                backgroundWhite.Show()
                isInitialized = True
                ' With a timeout of -1 the wait never times out, so this loop runs until the
                ' process ends.
                Do While captured.WaitOne(-1, False)
                    ' The With block holds this instance, so Captured below still calls back the
                    ' right thumbnail even if captureThumbnail has already swapped
                    ' currentThumbnail after the event was set.
                    With currentThumbnail.Reference()
                        'calculate complementing color
                        For p = 2 To .buforLengthBlackArray Step 4
                            byteBlack = buforBlack(p)
                            Select Case byteBlack
                                ' Over black the byte is 0: a nonzero white byte gives alpha 255
                                ' Xor white, which equals 255 minus white; both 0 leaves the
                                ' captured byte unchanged.
                                Case 0
                                    byteWhite = buforWhite(p)
                                    If byteWhite Then
                                        ' Example: white 55 gives 255 Xor 55 = 200.
                                        buforBlack(p + 1) = 255 Xor byteWhite
                                    End If
                                ' 255 over black is left as captured.
                                Case 255
                                Case Else
                                    byteWhite = buforWhite(p)
                                    ' The subtraction binds tighter than Xor. Example: white 200,
                                    ' black 50 gives 255 Xor 150 = 105; when white is not greater
                                    ' than black the byte stays as captured.
                                    If byteWhite > byteBlack Then
                                        buforBlack(p + 1) = 255 Xor byteWhite - byteBlack
                                    End If
                            End Select
                        Next

                        ' Copies buforBlack into the thumbnail's bitmap and shows the host, then
                        ' hides the DWM thumbnails again until the next capture.
                        .UpdateAndShow()
                        .ShowThumbnails = False
                        ' Lets the next captureThumbnail proceed; it has been blocked since the
                        ' previous call took this event. Only now is buforBlack free again.
                        capturingSynchronization.Set()
                        ' Runs after the event is set, so the callback may start the next capture
                        ' without deadlock.
                        .Captured()
                    End With
                Loop
            Else
                ' Teardown runs through sharedContext, then the failing stage is traced.
                sharedContext.Invoke(safe_uninitialize)
                InitializationError()
            End If
        End Sub
        ''' <summary>
        ''' Starts one capture for the given thumbnail; returns False when capture is not
        ''' initialized.
        ''' </summary>
        <Security.SecurityTreatAsSafe> _
        <Security.SuppressUnmanagedCodeSecurity> _
        Friend Shared Function captureThumbnail(ByRef thumbnail As thumbnail) As Boolean
            ' Only one capture is in flight at a time. capture_loop sets this event again after
            ' the frame is processed; before initialization no frame would ever come.
            If isInitialized AndAlso capturingSynchronization.WaitOne(-1, False) Then
                ' Safe to overwrite: the previous capture has finished with currentThumbnail,
                ' since capturingSynchronization was set only after its frame was handled.
                currentThumbnail = thumbnail
                ' Makes the DWM thumbnails visible on both backdrops, so the magnifiers have the
                ' window to read.
                currentThumbnail.ShowThumbnails = True
                ' Both flags are set before the resize so neither callback can miss its frame.
                capturingWhite = True
                capturingBlack = True
                With currentThumbnail
                    ' Resizing each magnifier control to the thumbnail size is the step that
                    ' starts the frame; the callbacks then copy height times stride bytes from it.
                    SetWindowPos(handleMagnifierBlack, Nothing, 0, 0, .width, .height, 26422UI)
                    SetWindowPos(handleMagnifierWhite, Nothing, 0, 0, .width, .height, 26422UI)
                End With
                ' True only means the capture started; the result arrives later through the
                ' thumbnail's callback.
                Return True
            End If
            Return False
        End Function
        Friend Shared Function checkIfCapturable(ByRef window As window_information) As Boolean
            With window
                ' A window can be captured only when capture is initialized, DWM thumbnails are
                ' available and the window is not maximized.
                If Not isInitialized OrElse Not lib_system_related.is_dwm_thumbnails OrElse .state = window_state.maximized Then
                    Return False
                Else
                    With .position
                        ' Larger windows would exceed the backdrop area and the screen-sized
                        ' buffers.
                        If .Width > screenWidth OrElse .Height > screenHeight Then
                            Return False
                        End If
                    End With
                End If
            End With
            Return True
        End Function
        ''' <summary>
        ''' Shows a formStatic built by GetForm on a new STA thread of its own, or on the calling
        ''' thread through ShowSynchronous, and forwards bounds and close requests to it.
        ''' </summary>
        Private Class asynchronousFormStatic
            Friend handle As IntPtr
            Private isShowing As Boolean
            Private thread As Threading.Thread
            Private form As formStatic
            Protected Friend Overridable Function GetForm() As formStatic
            End Function
            ''' <summary>
            ''' Runs on the form's own thread; ShowDialog supplies the message loop and returns when
            ''' the form closes.
            ''' </summary>
            Private Sub subShow()
                Try
                    form = GetForm()
                    Try
                        With form
                            ' The handle is stored before ShowDialog, so other threads can read it
                            ' while the dialog loop runs.
                            handle = .Handle
                            .ShowDialog()
                        End With
                    Finally
                        form.Dispose()
                    End Try
                Finally
                    ' Cleared however the dialog ends, so Show can open a new form afterwards.
                    isShowing = False
                End Try
            End Sub
            ''' <summary>
            ''' Shows the form on the calling thread without a dedicated loop; that thread must pump
            ''' messages itself.
            ''' </summary>
            Friend Sub ShowSynchronous()
                If Not isShowing Then
                    isShowing = True
                    form = GetForm()
                    form.Show()
                End If
            End Sub
            ''' <summary>
            ''' isShowing keeps a second Show from starting another thread while a form is up.
            ''' </summary>
            Friend Sub Show(Optional ByVal Priority As Threading.ThreadPriority = Threading.ThreadPriority.Highest)
                If Not isShowing Then
                    isShowing = True
                    thread = New Threading.Thread(AddressOf subShow)
                    With thread
                        .IsBackground = True
                        .SetApartmentState(Threading.ApartmentState.STA)
                        .Priority = Priority
                        .Start()
                    End With
                End If
            End Sub
            ''' <summary>
            ''' Both overloads assume the form exists, that is, Show or ShowSynchronous ran first.
            ''' </summary>
            Friend Sub SetBounds(ByRef bounds As Drawing.Rectangle)
                form.SetBounds(bounds)
            End Sub
            Friend Sub SetBounds(ByRef bounds As Rect)
                form.SetDesktopBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
            End Sub
            ''' <summary>
            ''' isShowing is cleared even if RequestClose throws.
            ''' </summary>
            Friend Sub [Close]()
                Try
                    form.RequestClose()
                Finally
                    isShowing = False
                End Try
            End Sub
        End Class
        ''' <summary>
        ''' Base form whose close and bounds calls marshal to the form's own thread and whose moves
        ''' never change z-order or activation.
        ''' </summary>
        Private MustInherit Class formStatic
            Inherits Form
            ''' <summary>
            ''' Delegates are built once per form so each cross-thread call does not allocate one.
            ''' </summary>
            Private degClose As New MethodInvoker(AddressOf [Close])
            Private degBounds As New subBounds(AddressOf SetBoundsHelper)
            Private Sub SetBoundsHelper(ByVal bounds As Drawing.Rectangle)
                Me.Bounds = bounds
            End Sub
            ''' <summary>
            ''' Invoke blocks the caller until Close has run on the form's thread.
            ''' </summary>
            Friend Sub RequestClose()
                Me.Invoke(degClose)
            End Sub
            Private Delegate Sub subBounds(ByVal bounds As Drawing.Rectangle)
            Friend Sub SetBounds(ByVal bounds As Drawing.Rectangle)
                Me.Invoke(degBounds, bounds)
            End Sub
            ''' <summary>
            ''' Marshals the WINDOWPOS that lParam points to, adds position_flags_static and writes
            ''' it back before the base class handles the message; a failure is swallowed and the
            ''' message still passes on.
            ''' </summary>
            Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
                Dim obj As IntPtr
                Dim WP As WindowPosition
                Select Case m.Msg
                    Case &H46 'WM_WINDOWPOSCHANGING
                        Try
                            obj = m.LParam
                            WP = DirectCast(Runtime.InteropServices.Marshal.PtrToStructure(obj, window_position_type), WindowPosition)
                            With WP
                                .Flags = .Flags Or position_flags_static
                            End With
                            Runtime.InteropServices.Marshal.StructureToPtr(WP, obj, True)
                        Catch
                        Finally
                            WP = Nothing
                            obj = Nothing
                        End Try
                End Select
                MyBase.WndProc(m)
            End Sub
        End Class
        ''' <summary>
        ''' White backdrop: a borderless, click-through, fully opaque tool window covering
        ''' areaWhite, on which thumbnails draw each captured window.
        ''' </summary>
        Private Class backgroundScreenWhite : Inherits formStatic
            Friend handle As IntPtr
            Protected Overrides ReadOnly Property CreateParams As CreateParams
                Get
                    Dim createParameters = MyBase.CreateParams
                    With createParameters
                        ' The window is created directly at areaWhite's position and size, off
                        ' every monitor.
                        .ExStyle = .ExStyle Or style_flag.clickthrough Or style_flag.tool_window Or style_flag.layered
                        'WS_EX_TRANSPARENT Or WS_EX_TOOLWINDOW Or WS_EX_LAYERED
                        .X = areaWhite.Left
                        .Y = areaWhite.Top
                        .Width = areaWhite.Width
                        .Height = areaWhite.Height
                    End With
                    Return createParameters
                End Get
            End Property
            ''' <summary>
            ''' Showing without activation keeps focus on the user's window.
            ''' </summary>
            Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
                Get
                    Return True
                End Get
            End Property
            Public Sub New()
                MyBase.New()
                SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True) 'Avoid WmErasebk
                SetStyle(ControlStyles.ResizeRedraw, False) 'Ignore manual request for redrawing during resizeing
                UpdateStyles()
                With Me
                    .FormBorderStyle = Windows.Forms.FormBorderStyle.None
                    .ShowInTaskbar = False
                    .ControlBox = False
                    .Icon = My.Resources.icon
                End With
            End Sub
            Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
                MyBase.OnHandleCreated(e)
                handle = MyBase.Handle
                ' Alpha 255 keeps the layered window fully opaque.
                SetLayeredWindowAttributes(handle, 0UI, 255, lib_windows.LWA_ALPHA) 'Apply LWA_ALPHA to ensure the WS_EX_LAYERED window style would not cause trouble
            End Sub
            Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
                MyBase.OnShown(e)
                Me.Refresh() 'prompt redrawing
            End Sub
            ''' <summary>
            ''' Left empty so nothing is drawn over the plain background.
            ''' </summary>
            Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

            End Sub
            ''' <summary>
            ''' A solid white fill is what the white frame is measured against in capture_loop.
            ''' </summary>
            Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
                e.Graphics.Clear(Color.White)
            End Sub
        End Class
        ''' <summary>
        ''' Black backdrop: same as backgroundScreenWhite but at areaBlack and filled black.
        ''' </summary>
        Private Class backgroundScreenBlack : Inherits formStatic
            Friend handle As IntPtr
            Protected Overrides ReadOnly Property CreateParams As CreateParams
                Get
                    Dim createParameters = MyBase.CreateParams
                    With createParameters
                        .ExStyle = .ExStyle Or style_flag.clickthrough Or style_flag.tool_window Or style_flag.layered
                        'WS_EX_TRANSPARENT Or WS_EX_TOOLWINDOW Or WS_EX_LAYERED
                        .X = areaBlack.Left
                        .Y = areaBlack.Top
                        .Width = areaBlack.Width
                        .Height = areaBlack.Height
                    End With
                    Return createParameters
                End Get
            End Property
            Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
                Get
                    Return True
                End Get
            End Property
            Public Sub New()
                MyBase.New()
                SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True) 'Avoid WmErasebk
                SetStyle(ControlStyles.ResizeRedraw, False) 'Ignore manual request for redrawing during resizeing
                UpdateStyles()
                With Me
                    .FormBorderStyle = Windows.Forms.FormBorderStyle.None
                    .ShowInTaskbar = False
                    .ControlBox = False
                    .Icon = My.Resources.icon
                End With
            End Sub
            Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
                MyBase.OnHandleCreated(e)
                handle = MyBase.Handle
                SetLayeredWindowAttributes(handle, 0UI, 255, lib_windows.LWA_ALPHA) 'Apply LWA_ALPHA to ensure the WS_EX_LAYERED window style would not cause trouble
            End Sub
            Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
                MyBase.OnShown(e)
                Me.Refresh() 'prompt redrawing
            End Sub
            Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

            End Sub
            Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
                e.Graphics.Clear(Color.Black)
            End Sub
        End Class
        ''' <summary>
        ''' Hosts one magnifier control whose source is a backdrop and whose scaling callback copies
        ''' frames; white selects which backdrop and callback it uses.
        ''' </summary>
        Private Class magnifierWindow : Inherits formStatic
            Friend handle As IntPtr
            Friend handleMagnifier As IntPtr
            Private white As Boolean
            Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
                Dim obj As IntPtr
                Dim WP As WindowPosition
                Select Case m.Msg
                    ' Background erasing is answered here and never reaches the base class.
                    Case &H14 'WM_ERASEBKGND
                        m.Result = intptr_minus_one
                        Exit Sub
                    ' These text queries are answered here without the base class.
                    Case 13, WM_GETTEXTLENGTH
                        m.Result = intptr_minus_one
                        Exit Sub
                    Case &H46 'WM_WINDOWPOSCHANGING
                        Try
                            obj = m.LParam
                            WP = DirectCast(Runtime.InteropServices.Marshal.PtrToStructure(obj, window_position_type), WindowPosition)
                            With WP
                                .Flags = .Flags Or position_flags_static
                            End With
                            Runtime.InteropServices.Marshal.StructureToPtr(WP, obj, True)
                        Catch
                        Finally
                            WP = Nothing
                            obj = Nothing
                        End Try
                End Select
                MyBase.WndProc(m)
            End Sub
            Protected Overrides ReadOnly Property CreateParams As CreateParams
                Get
                    Dim createParameters = MyBase.CreateParams
                    With createParameters
                        .ExStyle = .ExStyle Or style_flag.layered Or &H200 Or style_flag.tool_window Or style_flag.clickthrough
                        ' The window is created with the magnifier window class, which the
                        ' magnification runtime registers once MagInitialize succeeds.
                        .ClassName = "Magnifier"
                        .Caption = ""
                        .X = magnifierPositionX
                        .Y = magnifierPositionY
                        ' Starts at 8 by 8; captureThumbnail resizes the control to each
                        ' thumbnail's size.
                        .Width = 8
                        .Height = 8
                    End With
                    Return createParameters
                End Get
            End Property
            Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
                Get
                    Return True
                End Get
            End Property
            Public Sub New(ByVal white As Boolean)
                MyBase.New()
                SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, False)
                SetStyle(ControlStyles.Opaque, True)
                UpdateStyles()
                With Me
                    .FormBorderStyle = Windows.Forms.FormBorderStyle.None
                    .ShowInTaskbar = False
                    .ControlBox = False
                    .Icon = My.Resources.icon
                    .white = white
                End With
            End Sub
            Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
                MyBase.OnHandleCreated(e)
                handle = MyBase.Handle
                ' Alpha 0 makes the layered window invisible even if it were on screen.
                SetLayeredWindowAttributes(handle, 0UI, 0, lib_windows.LWA_ALPHA) 'Apply LWA_ALPHA to ensure the WS_EX_LAYERED window style would not cause trouble
            End Sub
            Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
                MyBase.OnShown(e)
                ' Interlocked because on older systems the two forms are shown on separate
                ' threads; the second one shown releases capture_loop.
                If Threading.Interlocked.Increment(initializedMagnifiers) = 2 Then 'release magnifiersSynchronization semaphore
                    magnifiersSynchronization.Set()
                End If
            End Sub
            Friend Function TryInitialize() As initializationStages
                ' Looks for the child control of the MilMagnifierHwnd class inside this form;
                ' without it setup stops at A3.
                handleMagnifier = FindWindowEx(handle, Nothing, "MilMagnifierHwnd", Nothing)
                If handleMagnifier = IntPtr.Zero Then
                    Return initializationStages.A3
                Else
                    If white Then
                        ' The source is set on the form's own handle, with the backdrop area
                        ' matching this form's colour.
                        If Not MagSetWindowSource(handle, areaWhite) Then
                            Return initializationStages.A4
                        End If
                    Else
                        If Not MagSetWindowSource(handle, areaBlack) Then
                            Return initializationStages.A4
                        End If
                    End If
                    If white Then
                        ' Registers the callback matching this form's colour, so each buffer holds
                        ' frames from one backdrop only.
                        If Not MagSetImageScalingCallback(handle, degCaptureWhite) Then
                            Return initializationStages.A5
                        End If
                    Else
                        If Not MagSetImageScalingCallback(handle, degCaptureBlack) Then
                            Return initializationStages.A5
                        End If
                    End If
                    ' The child handle is published only after every step succeeded;
                    ' captureThumbnail resizes it.
                    If white Then
                        handleMagnifierWhite = handleMagnifier
                    Else
                        handleMagnifierBlack = handleMagnifier
                    End If
                    Return initializationStages.A6
                End If
            End Function
        End Class
        Private Class asynchronousScreenWhite : Inherits asynchronousFormStatic
            Protected Friend Overrides Function GetForm() As formStatic
                Return New backgroundScreenWhite()
            End Function
        End Class
        Private Class asynchronousScreenBlack : Inherits asynchronousFormStatic
            Protected Friend Overrides Function GetForm() As formStatic
                Return New backgroundScreenBlack()
            End Function
        End Class
        ''' <summary>
        ''' Wraps one magnifierWindow in its own thread for systems before NT 6.2.
        ''' </summary>
        Private Class asynchronousMagnifierWindow : Inherits asynchronousFormStatic
            Private white As Boolean
            Private magnifier As magnifierWindow
            Friend Function TryInitialize() As initializationStages
                ' Only valid after GetForm ran on the form thread; capture_loop calls it after
                ' magnifiersSynchronization, by which time both forms exist.
                Return magnifier.TryInitialize()
            End Function
            Protected Friend Overrides Function GetForm() As formStatic
                Try
                    magnifier = New magnifierWindow(white)
                    Return magnifier
                Finally
                    ' white is reset after the first form is built, so any later GetForm on this
                    ' instance builds a black magnifier.
                    white = False
                End Try
            End Function
            Public Sub New(ByVal white As Boolean)
                MyBase.New()
                Me.white = white
            End Sub
        End Class
        ''' <summary>
        ''' One captured window: its DWM thumbnails on both backdrops, its WriteableBitmap, and the
        ''' WPF host and shader that show the result.
        ''' </summary>
        Public Class thumbnail : Implements IDisposable
            Friend flag As thumbnail_flag
            Friend visible As Boolean
            Friend disposed As Boolean
            Friend initialized As Boolean
            Friend buforInitializedBlack As Boolean
            Friend buforInitializedWhite As Boolean
            Private buforAttached As Boolean
            ''' <summary>
            ''' Whole-bitmap rectangle passed to AddDirtyRect on each update.
            ''' </summary>
            Friend boundsInt32Rect As Windows.Int32Rect
            Friend windowHandle As IntPtr 'window source handle
            Friend width As Integer
            Friend height As Integer
            ''' <summary>
            ''' Filled on the first frame by the callbacks; the Array fields are the last byte index
            ''' used by the alpha pass.
            ''' </summary>
            Friend buforLengthWhite As Integer
            Friend buforLengthBlack As Integer
            Friend buforLengthWhiteArray As Integer
            Friend buforLengthBlackArray As Integer
            Friend value As Double
            Friend callback As callback
            ''' <summary>
            ''' BackBuffer pointer of bufor, set on the dispatcher; UpdateAndShow copies into it
            ''' from the capture thread.
            ''' </summary>
            Private buforHandle As IntPtr
            Private thumbnailHandleWhite, thumbnailHandleBlack As IntPtr
            Private shader As Shaders.WindowShader
            Private dwmp As DWM.DWM_PROPERTIES
            Private XAML As XAML_thumbnail
            Private bufor As Windows.Media.Imaging.WriteableBitmap
            Private degCreateSurface As modCreateSurface
            Private degUpdateAndShowInitialized As MethodInvoker
            Private degUpdateAndShowUninitialized As MethodInvoker
            Private degHide As MethodInvoker
            Private degUpdateValue As modUpdateValue
            Private degClose As MethodInvoker
            Private Delegate Sub modCreateSurface(ByVal overTaskbar As Boolean)
            Private Delegate Sub modUpdateValue(ByVal value As Double)
            ''' <summary>
            ''' Builds the host and shader on thumbnailContext and registers the window's two DWM
            ''' thumbnails on the white and black backdrops, hidden until a capture shows them.
            ''' </summary>
            Friend Sub New(ByVal windowHandle As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal callback As callback, ByVal shader As String, ByVal extended As Boolean, ByVal overTaskbar As Boolean)
                ' Invoke is synchronous, so bufor, buforHandle and XAML exist before the shader is
                ' made and before the DWM thumbnails are registered below.
                Me.windowHandle = windowHandle
                Me.width = width
                Me.height = height
                Me.callback = callback
                boundsInt32Rect = New Windows.Int32Rect(0, 0, width, height)
                degCreateSurface = New modCreateSurface(AddressOf subCreateSurface)
                degUpdateAndShowInitialized = New MethodInvoker(AddressOf subUpdateAndShowInitialized)
                degUpdateAndShowUninitialized = New MethodInvoker(AddressOf subUpdateAndShowUninitialized)
                degHide = New MethodInvoker(AddressOf subHide)
                degUpdateValue = New modUpdateValue(AddressOf subUpdateValue)
                degClose = New MethodInvoker(AddressOf subClose)
                thumbnailContext.Invoke(degCreateSurface, overTaskbar)
                thumbnailContext.Invoke(New Action(
                    Sub()
                        If extended Then Me.shader = New Shaders.WindowShaderExtended(shader, width, height) Else Me.shader = New Shaders.WindowShader(shader)
                        XAML.SetBounds(x, y, width, height)
                    End Sub))
                ' The backdrop handles are those stored by asynchronousFormStatic, so the
                ' backdrops must have been shown, which capture_loop does before isInitialized is
                ' set.
                DWM.DwmRegisterThumbnail(backgroundWhite.handle, windowHandle, thumbnailHandleWhite)
                DWM.DwmRegisterThumbnail(backgroundBlack.handle, windowHandle, thumbnailHandleBlack)
                With dwmp
                    ' The visible flag is included but dwmp.visible is still False here, so both
                    ' thumbnails stay hidden until ShowThumbnails turns them on.
                    .flags = DWM.DWM_TNP_RECTDESTINATION Or DWM.DWM_TNP_OPACITY Or DWM.DWM_TNP_VISIBLE
                    ' Each thumbnail draws at the top-left of its backdrop at the window's size,
                    ' the same region the magnifiers read.
                    .destination = Rect.FromRectangle(0, 0, width, height)
                    .opacity = 255
                End With
                DWM.DwmUpdateThumbnailProperties(thumbnailHandleWhite, dwmp)
                DWM.DwmUpdateThumbnailProperties(thumbnailHandleBlack, dwmp)
                ' Marks the DWM handles as registered, so Dispose unregisters them only then.
                initialized = True
            End Sub
            Friend Sub UpdateValue(ByVal value As Double)
                ' Runs the shader update on the dispatcher and blocks until it is done.
                thumbnailContext.Invoke(degUpdateValue, value)
            End Sub
            ''' <summary>
            ''' Called by capture_loop after the frame is shown; a thumbnail without a callback is
            ''' simply updated.
            ''' </summary>
            Friend Sub Captured()
                If Me.callback IsNot Nothing Then
                    Me.callback(Me)
                End If
            End Sub
            ''' <summary>
            ''' visible is tracked on the caller's side so a hidden thumbnail makes no dispatcher
            ''' call.
            ''' </summary>
            Public Sub Hide()
                If visible Then
                    visible = False
                    thumbnailContext.Invoke(degHide)
                End If
            End Sub
            ''' <summary>
            ''' Runs on the capture thread while capturingSynchronization is still held, so
            ''' buforBlack cannot change during the copy.
            ''' </summary>
            Friend Sub UpdateAndShow()
                CopyMemory(buforHandle, buforBlack, buforLengthBlack)
                ' The first frame also attaches the shader and bitmap to the host; later frames
                ' only republish the bitmap.
                If buforAttached Then
                    thumbnailContext.Invoke(degUpdateAndShowInitialized)
                Else
                    buforAttached = True
                    thumbnailContext.Invoke(degUpdateAndShowUninitialized)
                End If
            End Sub
            ''' <summary>
            ''' Lock, AddDirtyRect and Unlock make WPF pick up the bytes already written to the back
            ''' buffer.
            ''' </summary>
            Friend Sub subUpdateAndShowInitialized()
                bufor.Lock()
                bufor.AddDirtyRect(boundsInt32Rect)
                bufor.Unlock()
                If Not visible Then
                    visible = True
                    XAML.SetValue(Windows.UIElement.VisibilityProperty, Windows.Visibility.Visible)
                End If
            End Sub
            ''' <summary>
            ''' First frame: sets the shader as the host's effect and the bitmap as the image source
            ''' before showing it.
            ''' </summary>
            Friend Sub subUpdateAndShowUninitialized()
                bufor.Lock()
                bufor.AddDirtyRect(boundsInt32Rect)
                bufor.Unlock()
                With XAML
                    .SetValue(Windows.UIElement.EffectProperty, shader)
                    With .thumbnail
                        .SetValue(Windows.Controls.Image.SourceProperty, bufor)
                    End With
                    visible = True
                    XAML.SetValue(Windows.UIElement.VisibilityProperty, Windows.Visibility.Visible)
                End With
            End Sub
            ''' <summary>
            ''' Reads and writes the visible flag of dwmp; the setter calls DWM only when the value
            ''' changes, and updates both thumbnails together.
            ''' </summary>
            Friend Property ShowThumbnails As Boolean
                Get
                    Return dwmp.visible
                End Get
                Set(ByVal value As Boolean)
                    If value <> dwmp.visible Then
                        dwmp.visible = value
                        DWM.DwmUpdateThumbnailProperties(thumbnailHandleWhite, dwmp)
                        DWM.DwmUpdateThumbnailProperties(thumbnailHandleBlack, dwmp)
                    End If
                End Set
            End Property
            Friend ReadOnly Property HostHandle As IntPtr
                Get
                    Return XAML.handle
                End Get
            End Property
            Private Sub subHide()
                XAML.SetValue(Windows.UIElement.VisibilityProperty, Windows.Visibility.Collapsed)
            End Sub
            Private Sub subUpdateValue(ByVal value As Double)
                shader.SetValue(Shaders.WindowShader.ValueProperty, value)
            End Sub
            Private Sub subCreateSurface(ByVal overTaskbar As Boolean)
                ' Pbgra32 at the system DPI, matching the four-byte pixels copied from buforBlack.
                bufor = New Windows.Media.Imaging.WriteableBitmap(width, height, lib_system_related.dpi_x, lib_system_related.dpi_y, Windows.Media.PixelFormats.Pbgra32, Nothing)
                buforHandle = bufor.BackBuffer
                ' Tries to reuse a pooled host first; a reused host only gets its overTaskbar set,
                ' a new one takes it in its constructor.
                If cacheThumbnails.TryPopConcurrent(XAML, 40) Then
                    XAML.overTaskbar = overTaskbar
                Else
                    XAML = New XAML_thumbnail(overTaskbar)
                End If
            End Sub
            Private Sub subClose()
                With cacheThumbnails
                    .Aquire()
                    Try
                        ' When the pool accepts the host it is hidden and stripped of effect and
                        ' image source so it carries nothing into the next thumbnail; a rejected
                        ' host is closed instead.
                        If .Push(XAML) Then
                            With XAML
                                .SetValue(Windows.UIElement.VisibilityProperty, Windows.Visibility.Collapsed)
                                .ClearValue(Windows.UIElement.EffectProperty)
                                With .thumbnail
                                    .ClearValue(Windows.Controls.Image.SourceProperty)
                                    .InvalidateVisual()
                                End With
                            End With
                            Exit Sub
                        End If
                    Finally
                        .Release()
                    End Try
                End With
                XAML.Close()
            End Sub
            ''' <summary>
            ''' Returns this same instance.
            ''' </summary>
            Friend Function Reference() As thumbnail
                Return Me
            End Function
            ''' <summary>
            ''' disposed makes repeated calls do nothing; the host is handed back through subClose
            ''' on the dispatcher before the DWM handles are released.
            ''' </summary>
            Friend Sub Dispose() Implements IDisposable.Dispose
                If Not disposed Then
                    disposed = True
                    System.GC.SuppressFinalize(Me)
                    thumbnailContext.Invoke(degClose)
                    If initialized Then
                        initialized = False
                        DWM.DwmUnregisterThumbnail(thumbnailHandleWhite)
                        DWM.DwmUnregisterThumbnail(thumbnailHandleBlack)
                    End If
                    shader = Nothing
                    boundsInt32Rect = Nothing
                    windowHandle = Nothing
                    thumbnailHandleWhite = Nothing
                    thumbnailHandleBlack = Nothing
                    width = Nothing
                    height = Nothing
                    XAML = Nothing
                    dwmp = Nothing
                    value = Nothing
                    Me.callback = Nothing
                    flag = Nothing
                    buforLengthWhite = Nothing
                    buforLengthBlack = Nothing
                    buforLengthWhiteArray = Nothing
                    buforLengthBlackArray = Nothing
                    buforInitializedWhite = Nothing
                    buforInitializedBlack = Nothing
                    buforAttached = Nothing
                    bufor = Nothing
                    buforHandle = Nothing
                    System.GC.Collect()
                End If
            End Sub
        End Class
        ''' <summary>
        ''' Native image header passed to the scaling callbacks; only stride is read, to size the
        ''' frame copies.
        ''' </summary>
        Private Structure MAGIMAGEHEADER
            Public width, height As UInt32
            Public format As Guid
            Public stride, offset As UInt32
            Public cbSize As IntPtr
        End Structure
        <Security.SecurityTreatAsSafe> _
        <Security.SuppressUnmanagedCodeSecurity> _
        Private Delegate Sub MagSetImageScalingCallbackSub( _
          ByVal hnd As IntPtr, _
          ByVal srcdata As IntPtr, _
          ByVal srcheader As MAGIMAGEHEADER, _
          <Runtime.InteropServices.Out()> ByRef dstdata As IntPtr, _
          ByVal dstheader As MAGIMAGEHEADER, _
          ByVal clipped As Rect, _
          ByVal unclipped As Rect, _
          ByVal region As IntPtr)
        ''' <summary>
        ''' Called with the thumbnail whose frame has just been shown.
        ''' </summary>
        Friend Delegate Sub callback(ByRef thumbnail As thumbnail)
        ''' <summary>
        ''' Setup stages reported by TryInitialize and traced on failure; capture_loop's Math.Min
        ''' relies on this order, with A6 as the only success.
        ''' </summary>
        Private Enum initializationStages As Byte
            UN = 0
            A1 = 1
            A2 = 2
            L1 = 3
            A3 = 4
            A4 = 5
            A5 = 6
            A6 = 7
            NR = 8
        End Enum
    End Class
    ''' <summary>
    ''' Easing curves mapping animation progress to a shaped value.
    ''' </summary>
    Public Class lib_animate
        Public Enum curve_shape
            linear
            easy
            easy_in
            easy_out
            easy_in_out
            out
            spline
            parabole
            reverse_easy_in
            reverse_parabole
            reverse_negative_double_parabole
            reverse_quartic_equivalent_bounce
        End Enum
        ''' <summary>
        ''' t is progress, usually 0 to 1; each case is a cubic polynomial in t and 1 - t with fixed
        ''' weights, and linear or any value not listed returns t unchanged. Results are not
        ''' clamped.
        ''' </summary>
        Public Shared Function cubic_bezier(ByVal t As Double, ByVal curve As curve_shape) As Double
            Select Case curve
                Case curve_shape.easy
                    Dim opposite_t = 1 - t
                    ' Example: t = 0 gives 0.18 and t = 1 gives 1, so this curve does not start at
                    ' zero.
                    Return (opposite_t ^ 3 * 0.18) + (opposite_t ^ 2 * t * 0.3) + (opposite_t * t ^ 2 * 0.75) + t ^ 3
                Case curve_shape.easy_in
                    Dim opposite_t = 1 - t
                    Return (opposite_t ^ 3 * 0.4) + (0.89 * opposite_t ^ 2 * t) + (3 * opposite_t * t ^ 2) + t ^ 3
                Case curve_shape.easy_out
                    ' Example: t = 0.5 gives 1.79 * 0.5 * 0.25 + 0.125 = 0.34875.
                    Return (1.79 * (1 - t) * t ^ 2) + t ^ 3
                Case curve_shape.easy_in_out
                    Dim opposite_t = 1 - t
                    Return (opposite_t ^ 3 * 0.3) + (0.89 * opposite_t ^ 2 * t) + (1.79 * opposite_t * t ^ 2) + t ^ 3
                Case curve_shape.out
                    Return t ^ 3
                Case curve_shape.spline
                    Dim opposite_t = 1 - t
                    Return (2.25 * opposite_t ^ 2 * t) + (0.75 * opposite_t * t ^ 2) + t ^ 3
                Case curve_shape.parabole
                    Dim opposite_t = 1 - t
                    Return (2.7 * opposite_t ^ 2 * t) + (2.7 * opposite_t * t ^ 2) + t ^ 3
                Case curve_shape.reverse_parabole
                    Dim opposite_t = 1 - t
                    ' Starts and ends at 0 and peaks in the middle: t = 0.5 gives 0.375 + 0.375 =
                    ' 0.75.
                    Return (3 * opposite_t ^ 2 * t) + (3 * opposite_t * t ^ 2)
                Case curve_shape.reverse_easy_in
                    Return 3 * (1 - t) * t ^ 2
                Case curve_shape.reverse_negative_double_parabole
                    Dim opposite_t = 1 - t
                    ' Example: t = 0 gives -0.54 and t = 1 gives 0.
                    Return (10.5 * opposite_t ^ 2 * t) - (opposite_t * t ^ 2 * 9) - (opposite_t ^ 3 * 0.54)
                Case curve_shape.reverse_quartic_equivalent_bounce
                    ' A damped sine: the (1 - t) factor shrinks the swing and makes t = 1 return
                    ' 0.
                    Return Math.Sin((t - 1.396) * 9) * (1 - t)
                Case Else
                    Return t
            End Select
        End Function
    End Class
    Partial Public Class lib_muxer_handle : Implements IDisposable
        Private Finished As delegateFinished
        Private Changed As delegateChanged
        Private interval As Integer
        ''' <summary>
        ''' Created with the instance but started only at the end of the constructor, after interval
        ''' and both delegates are assigned, since animation reads them.
        ''' </summary>
        Private thread As New Threading.Thread(AddressOf animation)
        Private to_change As New ConcurrentDualCorral(Of IntPtr, entry)
        Private Disposed As Boolean
        ''' <summary>
        ''' changed receives the new values for each tick; finished receives the handles that ran to
        ''' the end; interval is the pause in milliseconds between ticks.
        ''' </summary>
        Public Sub New(ByRef changed As delegateChanged, ByRef finished As delegateFinished, Optional ByVal interval As Integer = 30)
            With Me
                .interval = interval
                .Changed = changed
                .Finished = finished
            End With
            With thread
                .IsBackground = True
                .Priority = Threading.ThreadPriority.Normal
                .Start()
            End With
        End Sub
        ''' <summary>
        ''' Worker loop: holds to_change while stepping entries, releases it around the callbacks
        ''' and the sleep, and waits for new updates when nothing is left to animate.
        ''' </summary>
        Private Sub animation()
            Dim handle As IntPtr
            Dim item As entry
            ' Reused across ticks; the Changed and Finished delegates receive these collections.
            Dim [handles] As New DualCorral(Of IntPtr, Double)(8)
            Dim finishedHandles As New Corral(Of IntPtr)(4)
            Try
                With to_change
                    .Aquire()
                    ' A timeout of -1 means wait without limit; the loop holds the lock whenever
                    ' it calls Take.
                    Do While .WaitForUpdate(-1)
                        Do
                            Do While .Take(handle, item)
                                With item
                                    ' Example: with increaseMuxer 0.1 progress reaches about 1.0
                                    ' after ten ticks, passes 0.99, and the handle is dropped and
                                    ' reported as finished; at interval 30 that is about 300 ms
                                    ' plus callback time.
                                    .valueMuxer += .increaseMuxer
                                    ' The reported value is start plus offset scaled by the eased
                                    ' progress, so progress 1 on a curve that ends at 1 gives
                                    ' value + offset.
                                    [handles].Put(handle, .value + .offset * lib_animate.cubic_bezier(.valueMuxer, .curve))
                                    If .valueMuxer > 0.99 Then
                                        to_change.DropLast()
                                        finishedHandles.Put(handle)
                                    End If
                                End With
                            Loop
                            ' Called after each pass over the entries and before checking whether
                            ' any remain.
                            .ReCorral()
                            ' With nothing left the callbacks still run for this last tick, then
                            ' the lock is taken again and the outer loop waits for new entries
                            ' without sleeping.
                            If .IsEmpty Then
                                .Release()
                                Me.Changed([handles])
                                If Not finishedHandles.IsEmpty Then
                                    Me.Finished(finishedHandles)
                                End If
                                .Aquire()
                                Exit Do
                            Else
                                ' The lock is released before the callbacks and the sleep, so
                                ' other threads can add entries meanwhile.
                                .Release()
                                Me.Changed([handles])
                                If Not finishedHandles.IsEmpty Then
                                    Me.Finished(finishedHandles)
                                End If
                                ' Fixes the tick rate; each tick lasts the interval plus the time
                                ' spent in the callbacks.
                                Threading.Thread.Sleep(interval)
                                .Aquire()
                            End If
                        Loop
                    Loop
                End With
            Catch
            Finally
                handle = Nothing
                item = Nothing
                [handles] = Nothing
                finishedHandles = Nothing
            End Try
        End Sub
    End Class
End Module
