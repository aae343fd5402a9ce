Imports System.Runtime.InteropServices

Partial Module library

#Region "core state"
    Friend sharedContext As core
    Friend handle_core As IntPtr
    Friend paths_application_directory As String
    Friend usedFont As String
    Friend DPI_variables As lib_DPI_variables
    Friend colormatrix_gray As Drawing.Imaging.ImageAttributes
    ''' <summary>
    ''' One generator is created with the module and shared by every caller, rather than each caller
    ''' seeding a new one.
    ''' </summary>
    Friend random As New Random()
    Friend muxer_opacity As New lib_muxer_opacity()
    Friend muxer_position As New lib_muxer_position()

    ''' <summary>
    ''' Shell windows, found on start-up and again whenever the taskbar is created.
    ''' </summary>
    Friend Class lib_handles
        ''' <summary>
        ''' Each handle stays IntPtr.Zero until find runs, and again whenever its lookup finds no
        ''' window.
        ''' </summary>
        Friend Shared taskbar, start_menu, start_menu_button As IntPtr

        ''' <summary>
        ''' Each lookup passes only a class name, so FindWindow returns the first top-level window
        ''' of that class, or zero. Every call overwrites all three handles, including with zero.
        ''' </summary>
        Friend Shared Sub find()
            taskbar = FindWindow("Shell_TrayWnd", Nothing)
            start_menu = FindWindow("DV2ControlHost", Nothing)
            start_menu_button = FindWindow("Button", Nothing)
        End Sub
    End Class
#End Region

#Region "constants"
    ''' <summary>
    ''' Every bit must be set in a window's style for the window watcher to keep it: visible and
    ''' with a caption.
    ''' </summary>
    Friend Const window_style As Integer = &H10C00000

    ''' <summary>
    ''' These flags are combined in move so that SetWindowPos changes only the position and keeps
    ''' the size, the z-order and the activation state.
    ''' </summary>
    Friend Const SWP_NOSIZE As UInt32 = &H1UI
    Friend Const SWP_NOMOVE As UInt32 = &H2UI
    Friend Const SWP_NOZORDER As UInt32 = &H4UI
    Friend Const SWP_NOACTIVATE As UInt32 = &H10UI

    Friend Class lib_constants
        ''' <summary>
        ''' Passed as the dwFlags of UpdateLayeredWindow so that the alpha in the BLENDFUNCTION is
        ''' applied.
        ''' </summary>
        Friend Const ULW_ALPHA As Int32 = 2
    End Class

    Friend Class lib_windows
        ''' <summary>
        ''' Tells SetLayeredWindowAttributes to use bAlpha. get_opacity also tests this bit in the
        ''' flags it reads back.
        ''' </summary>
        Friend Const LWA_ALPHA As UInt32 = 2UI
    End Class

#End Region

#Region "user32, gdi32, uxtheme"
    ''' <summary>
    ''' Both calls carry the value as a 32-bit Integer. Here they are used to read and write the
    ''' extended style.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetWindowLongW")> Friend Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer
    End Function
    <DllImport("user32.dll", EntryPoint:="SetWindowLongW")> Friend Function SetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer
    End Function
    <DllImport("user32.dll")> Friend Function GetWindowRect(ByVal hWnd As IntPtr, ByRef lpRect As Rect) As Boolean
    End Function
    <DllImport("user32.dll")> Friend Function SetWindowPos(ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As UInt32) As Boolean
    End Function
    <DllImport("user32.dll")> Friend Function SetLayeredWindowAttributes(ByVal hwnd As IntPtr, ByVal crKey As UInt32, ByVal bAlpha As Byte, ByVal dwFlags As UInt32) As Boolean
    End Function
    <DllImport("user32.dll")> Friend Function GetLayeredWindowAttributes(ByVal hwnd As IntPtr, ByRef crKey As UInt32, ByRef bAlpha As Byte, ByRef dwFlags As UInt32) As Boolean
    End Function
    <DllImport("user32.dll")> Friend Function UpdateLayeredWindow(ByVal hwnd As IntPtr, ByVal hdcDst As IntPtr, ByRef pptDst As Point, ByRef psize As Size, ByVal hdcSrc As IntPtr, ByRef pptSrc As Point, ByVal crKey As Int32, ByRef pblend As BLENDFUNCTION, ByVal dwFlags As Int32) As Boolean
    End Function
    ''' <summary>
    ''' With CharSet.Unicode the wide-character entry points are used. A Nothing argument is
    ''' marshalled as a null pointer, which matches any value for that field.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)> Friend Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)> Friend Function FindWindowEx(ByVal hwndParent As IntPtr, ByVal hwndChildAfter As IntPtr, ByVal lpszClass As String, ByVal lpszWindow As String) As IntPtr
    End Function
    <DllImport("user32.dll")> Friend Function ChangeWindowMessageFilter(ByVal message As UInt32, ByVal dwFlag As ChangeWindowMessageFilters) As Boolean
    End Function
    ''' <summary>
    ''' The same string returns the same message number in every process, so separate programs can
    ''' agree on a message.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)> Friend Function RegisterWindowMessage(ByVal lpString As String) As Integer
    End Function
    ''' <summary>
    ''' SendMessageW returns only after the target window has handled the message.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessageW")> Friend Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll")> Friend Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")> Friend Function GetForegroundWindow() As IntPtr
    End Function
    <DllImport("user32.dll", EntryPoint:="LoadCursorW")> Friend Function LoadCursor(ByVal hInstance As IntPtr, ByVal lpCursorName As Integer) As IntPtr
    End Function
    <DllImport("user32.dll")> Friend Function SetCursor(ByVal hCursor As IntPtr) As IntPtr
    End Function
    <DllImport("user32.dll")> Friend Function GetCursorPos(ByRef lpPoint As Point) As Boolean
    End Function
    <DllImport("user32.dll")> Friend Function SetCursorPos(ByVal X As Integer, ByVal Y As Integer) As Boolean
    End Function
    <DllImport("user32.dll")> Friend Function IsIconic(ByVal hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")> Friend Function IsZoomed(ByVal hWnd As IntPtr) As Boolean
    End Function
    <DllImport("user32.dll")> Friend Function IsWindowVisible(ByVal hWnd As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' The return value is the thread id. The process id comes back through lpdwProcessId.
    ''' </summary>
    <DllImport("user32.dll")> Friend Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef lpdwProcessId As UInt32) As UInt32
    End Function
    <DllImport("gdi32.dll")> Friend Function CreateCompatibleDC(ByVal hdc As IntPtr) As IntPtr
    End Function
    <DllImport("gdi32.dll")> Friend Function SelectObject(ByVal hdc As IntPtr, ByVal hgdiobj As IntPtr) As IntPtr
    End Function
    <DllImport("gdi32.dll")> Friend Function DeleteObject(ByVal hObject As IntPtr) As Boolean
    End Function
    <DllImport("gdi32.dll")> Friend Function DeleteDC(ByVal hdc As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Private, so it is reached only through HideWindowFormIconTitlebar.
    ''' </summary>
    <DllImport("uxtheme.dll")> Private Function SetWindowThemeAttribute(ByVal hWnd As IntPtr, ByVal eAttribute As Integer, ByRef pvAttribute As WTA_OPTIONS, ByVal cbAttribute As UInt32) As Integer
    End Function

    ''' <summary>
    ''' While a hook is active, the caller must keep a reference to the delegate it passed to
    ''' SetWinEventHook. Otherwise the garbage collector can reclaim it while native code still
    ''' calls it.
    ''' </summary>
    Friend Delegate Sub WinEventDelegate(ByVal hWinEventHook As IntPtr, ByVal eventType As UInt32, ByVal hwnd As IntPtr, ByVal idObject As Integer, ByVal idChild As Integer, ByVal dwEventThread As UInt32, ByVal dwmsEventTime As UInt32)
    <DllImport("user32.dll")> Friend Function SetWinEventHook(ByVal eventMin As UInt32, ByVal eventMax As UInt32, ByVal hmodWinEventProc As IntPtr, ByVal lpfnWinEventProc As WinEventDelegate, ByVal idProcess As UInt32, ByVal idThread As UInt32, ByVal dwFlags As UInt32) As IntPtr
    End Function
    <DllImport("user32.dll")> Friend Function UnhookWinEvent(ByVal hWinEventHook As IntPtr) As Boolean
    End Function
#End Region

#Region "helpers"
    Friend Sub HideWindowFormIconTitlebar(ByVal hWnd As IntPtr)
        Try
            ' Attribute 1 is the non-client theme attribute. With these flags the caption icon and
            ' the system menu are not drawn. An exception, such as uxtheme.dll failing to load,
            ' leaves the window unchanged. The HRESULT is ignored.
            Dim options As New WTA_OPTIONS(WTA_flags.NODRAWICON Or WTA_flags.NOSYSMENU)
            SetWindowThemeAttribute(hWnd, 1, options, CUInt(Marshal.SizeOf(GetType(WTA_OPTIONS))))
        Catch
        End Try
    End Sub

    Friend Sub set_layered(ByVal handle As IntPtr)
        ' This is a read-modify-write of the extended style. OR adds the layered bit and keeps
        ' every other bit. It must run before set_transparent, whose alpha only has an effect on
        ' layered windows.
        SetWindowLong(handle, gwl.exstyle, GetWindowLong(handle, gwl.exstyle) Or style_flag.layered)
    End Sub

    Friend Sub remove_layered(ByVal handle As IntPtr)
        ' And Not clears only the layered bit and leaves the rest of the extended style as it was.
        SetWindowLong(handle, gwl.exstyle, GetWindowLong(handle, gwl.exstyle) And Not style_flag.layered)
    End Sub

    Friend Sub set_transparent(ByVal handle As IntPtr, ByVal opacity As Byte)
        ' The colour key of 0 is ignored because only LWA_ALPHA is passed. An opacity of 0 is
        ' fully transparent and 255 is opaque.
        SetLayeredWindowAttributes(handle, 0UI, opacity, lib_windows.LWA_ALPHA)
    End Sub

    ''' <summary>
    ''' The window's alpha: 255 unless it is layered with an alpha of its own.
    ''' </summary>
    Friend Function get_opacity(ByVal handle As IntPtr) As Byte
        Dim key, flags As UInt32, alpha As Byte
        ' A window without the layered bit cannot carry its own alpha, so it counts as opaque
        ' without asking the system.
        If (GetWindowLong(handle, gwl.exstyle) And style_flag.layered) = 0 Then Return 255
        ' After set_layered and set_transparent(128), the call succeeds with LWA_ALPHA set and 128
        ' is returned. If the call fails, or the flags lack LWA_ALPHA, the code falls through to
        ' 255.
        If GetLayeredWindowAttributes(handle, key, alpha, flags) AndAlso (flags And lib_windows.LWA_ALPHA) <> 0 Then Return alpha
        Return 255
    End Function

    Friend Sub move(ByVal handle As IntPtr, ByVal x As Integer, ByVal y As Integer)
        ' The 0 width and 0 height and the zero insert-after handle are ignored because of NOSIZE
        ' and NOZORDER.
        SetWindowPos(handle, IntPtr.Zero, x, y, 0, 0, SWP_NOSIZE Or SWP_NOZORDER Or SWP_NOACTIVATE)
    End Sub

    Friend Function AlphaImageAttribute(ByVal alpha As Single) As Drawing.Imaging.ImageAttributes
        AlphaImageAttribute = New Drawing.Imaging.ImageAttributes()
        ' A new ColorMatrix starts as the identity, so setting only Matrix33 scales the alpha
        ' channel and leaves colour unchanged. With alpha 0.5, a pixel alpha of 200 is drawn as
        ' 100.
        AlphaImageAttribute.SetColorMatrix(New Drawing.Imaging.ColorMatrix() With {.Matrix33 = alpha})
    End Function

    Friend Function rounded_rectangle(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal radius As Integer) As Drawing.Drawing2D.GraphicsPath
        rounded_rectangle = New Drawing.Drawing2D.GraphicsPath()
        ' A radius of 0 or less would give arcs with no size, so a plain rectangle is added
        ' instead.
        If radius <= 0 Then
            rounded_rectangle.AddRectangle(New Rectangle(x, y, width, height))
            Return rounded_rectangle
        End If
        ' d is the diameter. For x 0, y 0, width 100, height 50 and radius 10, d is 20, and the
        ' corner boxes sit at (0,0), (80,0), (80,30) and (0,30).
        Dim d As Integer = radius << 1
        With rounded_rectangle
            ' The arcs run clockwise from the top-left corner, and each AddArc joins the previous
            ' arc with a straight edge. CloseFigure then draws the left edge back to the start.
            .AddArc(x, y, d, d, 180, 90)
            .AddArc(x + width - d, y, d, d, 270, 90)
            .AddArc(x + width - d, y + height - d, d, d, 0, 90)
            .AddArc(x, y + height - d, d, d, 90, 90)
            .CloseFigure()
        End With
    End Function

    Friend Function run_process(ByVal path As String, ByVal arguments As String) As Boolean
        Try
            ' With shell execute, path may be a document or another item the shell can open, not
            ' only an executable. Any exception from the start is reported as False, and the
            ' Process object is not kept.
            Process.Start(New ProcessStartInfo(path, arguments) With {.UseShellExecute = True})
            Return True
        Catch
            Return False
        End Try
    End Function

    Friend Function try_delete_file_or_create_directory(ByVal path As String) As Boolean
        Try
            ' An existing file is deleted. Otherwise the file's parent directory is created, which
            ' does nothing if that directory already exists. Any exception returns False.
            If IO.File.Exists(path) Then IO.File.Delete(path) Else IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The first occupied slot from start up to, not including, [end] whose item equals value, or -1.
    ''' </summary>
    Friend Function ArrayIndexOf(Of T)(ByVal array As T(), ByVal occupied As Boolean(), ByVal value As T, ByVal start As Int32, ByVal [end] As Int32) As Int32
        ' start is inclusive and [end] is exclusive, so start 2 and end 5 check slots 2, 3 and 4.
        ' When start is at or above [end], no slot is checked and -1 is returned.
        Dim comparer = EqualityComparer(Of T).Default
        For i As Int32 = start To [end] - 1
            ' The occupied flag is tested first, so a stale value left in a cleared slot never
            ' matches.
            If occupied(i) AndAlso comparer.Equals(array(i), value) Then Return i
        Next
        Return -1
    End Function

    Friend Function ArrayIndexOf(Of T1, T2)(ByVal array1 As T1(), ByVal array2 As T2(), ByVal occupied As Boolean(), ByVal value1 As T1, ByVal value2 As T2, ByVal start As Int32, ByVal [end] As Int32) As Int32
        For i As Int32 = start To [end] - 1
            ' A match needs both values in the same slot. Equal values in different slots do not
            ' count.
            If occupied(i) AndAlso EqualityComparer(Of T1).Default.Equals(array1(i), value1) AndAlso EqualityComparer(Of T2).Default.Equals(array2(i), value2) Then Return i
        Next
        Return -1
    End Function

    Friend Function ArrayIndexOfBoolean(Of T)(ByVal array As T(), ByVal occupied As Boolean(), ByVal value As T, ByVal start As Int32, ByVal [end] As Int32) As Boolean
        ' This only reports whether ArrayIndexOf found a slot, using the same range and occupied
        ' rules.
        Return ArrayIndexOf(Of T)(array, occupied, value, start, [end]) <> -1
    End Function
#End Region

End Module
