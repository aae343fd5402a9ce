' Helpers for Win32 window enumeration, window state snapshots, layered-window drawing, image and
' Base64 conversion, binary stream reading and writing, and a keyed value store. The enumeration
' functions pass a managed list or processWindowsPack through a GCHandle as the lParam, and the
' callbacks cast it back to add matching window handles. GDIBitmap turns a managed Bitmap into a
' memory DC that display.Cast hands to UpdateLayeredWindow. The stream helpers share cached
' encoders and an optional byte-order reversal. The lib_database members route every access
' through data's concurrent methods or an Aquire/Release pair.
Imports Microsoft.Win32
Imports System.IO

Partial Module library

    Partial Public Class lib_window_watcher

        ''' <summary>
        ''' Signature for a window-enumeration callback: the window handle and the lParam given to
        ''' the enumerator; returning False ends the enumeration.
        ''' </summary>
        Friend Delegate Function EnumProcCallback(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean

        ''' <summary>
        ''' Carries the process-id filter and the output list in one value so a single lParam can
        ''' reach the callback. GCHandle.Alloc boxes the structure, but both fields are list
        ''' references, so windows added through the boxed copy land in the caller's list.
        ''' </summary>
        Public Structure processWindowsPack
            Friend processes As Collections.Generic.List(Of UInt32)
            Friend windows As Collections.Generic.List(Of IntPtr)
        End Structure

        ''' <summary>
        ''' Fills windows with the top-level windows whose style holds every bit of window_style and
        ''' whose owning process id is in processes, and returns True when at least one matched.
        ''' windows is cleared first, so it must already be a list.
        ''' </summary>
        Friend Function try_get_processes_handles(<Runtime.InteropServices.In()> ByRef processes As Generic.List(Of UInteger), <Runtime.InteropServices.Out()> ByRef windows As Generic.List(Of IntPtr)) As Boolean
            windows.Clear()
            Dim windows_pack As New processWindowsPack With {.processes = processes, .windows = windows}
            Dim obj_handle As Runtime.InteropServices.GCHandle
            Try
                ' The handle keeps the boxed pack reachable and gives a stable IntPtr; each
                ' callback must cast its target back to processWindowsPack, as
                ' EnumProcProcessFilter does.
                obj_handle = Runtime.InteropServices.GCHandle.Alloc(windows_pack)
                ' EnumWindows runs its callbacks before returning, so the handle is still
                ' allocated for every call.
                EnumWindows(deg_EnumProcCallbackProcessFilter, Runtime.InteropServices.GCHandle.ToIntPtr(obj_handle))
            Catch
            Finally
                ' IsAllocated covers the case where Alloc itself threw; freeing is needed or the
                ' pack stays rooted.
                If obj_handle.IsAllocated Then obj_handle.Free()
                obj_handle = Nothing
            End Try
            ' This assigns back the same list reference the pack was built with, holding whatever
            ' the callback added.
            windows = windows_pack.windows
            Return windows.Count <> 0
        End Function
        ''' <summary>
        ''' Returns the child windows of parent, possibly empty; errors are swallowed and whatever
        ''' was collected so far is returned. filter picks deg_EnumProcCallbackFilter over
        ''' deg_EnumProcCallback; both get a GCHandle to a List(Of IntPtr), the target type
        ''' EnumProcFilter and EnumProc cast to.
        ''' </summary>
        Friend Function get_child_windows(ByVal parent As IntPtr, Optional ByVal filter As Boolean = False) As Generic.List(Of IntPtr)
            Dim tmp_list As New Generic.List(Of IntPtr)
            Dim obj_handle = Runtime.InteropServices.GCHandle.Alloc(tmp_list)
            Try
                If filter Then EnumChildWindows(parent, deg_EnumProcCallbackFilter, Runtime.InteropServices.GCHandle.ToIntPtr(obj_handle)) Else EnumChildWindows(parent, deg_EnumProcCallback, Runtime.InteropServices.GCHandle.ToIntPtr(obj_handle))
            Catch

            Finally
                If obj_handle.IsAllocated Then obj_handle.Free()
                obj_handle = Nothing
            End Try
            Return tmp_list
        End Function

        ''' <summary>
        ''' Adds hnd only when all bits of window_style are set in the window's style; a window
        ''' holding just some of those bits is skipped. True keeps the enumeration going; any
        ''' exception returns False, which stops it and leaves partial results.
        ''' </summary>
        Private Shared Function EnumProcFilter(ByVal hnd As IntPtr, ByVal prm As IntPtr) As Boolean
            Try
                If (GetWindowLong(hnd, gwl.style) And window_style) = window_style Then
                    Dim obj_handle = Runtime.InteropServices.GCHandle.FromIntPtr(prm)
                    With DirectCast(obj_handle.Target, Generic.List(Of IntPtr))
                        .Add(hnd)
                    End With
                End If
                Return True
            Catch
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Style test first, then the owning process id is looked up; Contains scans processes
        ''' linearly for each window that passes the style test.
        ''' </summary>
        Private Shared Function EnumProcProcessFilter(ByVal hnd As IntPtr, ByVal prm As IntPtr) As Boolean
            Try
                If (GetWindowLong(hnd, gwl.style) And window_style) = window_style Then
                    Dim obj_handle = Runtime.InteropServices.GCHandle.FromIntPtr(prm)
                    With DirectCast(obj_handle.Target, processWindowsPack)
                        Dim app_id As UInt32
                        Try
                            ' GetWindowThreadProcessId writes the owning process id into app_id
                            ' through its ByRef parameter.
                            GetWindowThreadProcessId(hnd, app_id)
                            If .processes.Contains(app_id) Then
                                .windows.Add(hnd)
                            End If
                        Finally
                            app_id = Nothing
                        End Try
                    End With
                End If
                Return True
            Catch
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Unfiltered variant: every enumerated handle is added to the target list.
        ''' </summary>
        Private Shared Function EnumProc(ByVal hnd As IntPtr, ByVal prm As IntPtr) As Boolean
            Try
                Dim obj_handle = Runtime.InteropServices.GCHandle.FromIntPtr(prm)
                With DirectCast(obj_handle.Target, Generic.List(Of IntPtr))
                    .Add(hnd)
                End With
                Return True
            Catch
                Return False
            End Try
        End Function

    End Class


    ''' <summary>
    ''' Snapshot of one window's placement, show state, opacity and DWM animation setting, refreshed
    ''' from the live window by update_position.
    ''' </summary>
    Friend Class window_information
        Friend position As Rect
        Friend default_animations As Boolean
        Private use_animations As Boolean
        Friend visible As Boolean
        Friend initialized As Boolean
        Friend state As window_state
        Friend opacity As Byte
        Friend default_opacity As Byte
        Friend handle As IntPtr
        Friend lock_on_screen As Int32
        Friend requested_close As Boolean
        Friend requested_restore As Boolean
        Friend can_close As Boolean
        Friend requested_minimize As Boolean

        ''' <summary>
        ''' A minimized window only updates state, so position keeps the bounds last read before it
        ''' was minimized.
        ''' </summary>
        Friend Sub update_position()
            If IsIconic(handle) Then
                state = window_state.minimized
            ElseIf IsZoomed(handle) Then
                state = window_state.maximized
                update_bounds()
            Else
                state = window_state.normal
                update_bounds()
            End If
        End Sub
        Friend Sub update_bounds()
            ' GetWindowRect fills position with the outer window rectangle in screen coordinates.
            GetWindowRect(handle, position)
        End Sub

        ''' <summary>
        ''' use_animations is updated even without DWM, so the animations getter then reports the
        ''' default while nothing is sent to DWM.
        ''' </summary>
        Friend Sub restore_default_animation_settings()
            If default_animations <> use_animations Then
                use_animations = default_animations
                If lib_system_related.is_dwm Then DWM.Animations(handle, use_animations)
            End If
        End Sub
        ''' <summary>
        ''' The setter does nothing when the value is unchanged, which avoids a redundant
        ''' DWM.Animations call.
        ''' </summary>
        Friend Property animations As Boolean
            Get
                Return use_animations
            End Get
            Set(ByVal value As Boolean)
                If value <> use_animations Then
                    use_animations = value
                    DWM.Animations(handle, value)
                End If
            End Set
        End Property

        Public Sub New(ByVal handle As IntPtr, Optional ByVal initialized As Boolean = True)
            Me.handle = handle
            Me.initialized = initialized
            ' State and bounds are read before opacity, so position is filled unless the window is
            ' minimized.
            update_position()
            Me.opacity = get_opacity(handle)
            ' Opacity 0 counts as not visible whatever IsWindowVisible says, and default_opacity
            ' becomes 255 so it never records 0.
            If Me.opacity <> 0 Then
                Me.visible = IsWindowVisible(handle)
                Me.default_opacity = opacity
            Else
                Me.visible = False
                Me.default_opacity = 255
            End If
            ' Without DWM both animation flags are taken as on.
            If lib_system_related.is_dwm Then
                default_animations = DWM.Animations(handle)
                use_animations = default_animations
            Else
                default_animations = True
                use_animations = True
            End If

        End Sub
    End Class

    ''' <summary>
    ''' Holds a managed Bitmap as a GDI bitmap selected into a memory DC, the form display.Cast
    ''' reads through mdc and Size. It takes the Bitmap over: Dispose also disposes it.
    ''' </summary>
    Public Class GDIBitmap : Implements IDisposable

        Private Disposed As Boolean
        Friend ddc, mdc, hmg, omg As IntPtr
        Friend Size As Size
        Friend Bitmap As Bitmap

        ''' <summary>
        ''' Background color handed to GetHbitmap for the GDI copy.
        ''' </summary>
        Private Shared ReadOnly color_mask As Color = Color.Black

        Public Sub New(<Runtime.InteropServices.In()> ByRef bitmap As Bitmap)
            Me.Bitmap = bitmap
            Me.Size = Me.Bitmap.Size
            ' GetHbitmap makes a separate GDI bitmap from the pixels, so later changes to Bitmap
            ' do not reach hmg.
            Me.hmg = Me.Bitmap.GetHbitmap(color_mask)
            ' Passing Nothing yields a memory DC compatible with the screen.
            Me.mdc = CreateCompatibleDC(Nothing)
            ' SelectObject returns the DC's previous object, kept in omg so Dispose can select it
            ' back.
            Me.omg = SelectObject(Me.mdc, Me.hmg)
        End Sub
        ''' <summary>
        ''' The Disposed flag makes repeat calls do nothing; GDI cleanup runs only while Bitmap is
        ''' set.
        ''' </summary>
        Protected Friend Overridable Sub Dispose()
            If Not Me.Disposed Then
                Me.Disposed = True
                GC.SuppressFinalize(Me)
                If Not Me.Bitmap Is Nothing Then
                    Try
                        ' The bitmap is selected out of the DC first, so it can be deleted.
                        SelectObject(Me.mdc, Me.omg)
                        DeleteObject(Me.hmg)
                        DeleteDC(Me.mdc)
                        Me.Bitmap.Dispose()
                    Finally
                        ' Fields are cleared even when a GDI call throws, so a disposed instance
                        ' keeps no old handles.
                        Me.Bitmap = Nothing
                        Me.Size = Nothing
                        Me.ddc = Nothing
                        Me.mdc = Nothing
                        Me.hmg = Nothing
                        Me.omg = Nothing
                    End Try
                End If
            End If
        End Sub
        Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
            Me.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Form that shows GDIBitmap content through UpdateLayeredWindow and can be restacked around
    ''' other windows without being activated.
    ''' </summary>
    Public Class display : Inherits Form

        Private Shared ReadOnly intptr_minusone As New IntPtr(-1)
        Private Shared ReadOnly point_zero As Point

        Private blend As BLENDFUNCTION
        Private form_handle As IntPtr

        ''' <summary>
        ''' Only the z-order changes: no move, no resize, no activation, so the zero position and
        ''' size arguments are ignored.
        ''' </summary>
        Private Const flags As UInt32 = SWP_NOSIZE Or SWP_NOMOVE Or SWP_NOACTIVATE
        Protected Overrides ReadOnly Property CreateParams() As CreateParams
            Get
                ' ExStyle is replaced outright, dropping whatever the base class set there; Style
                ' only loses one bit.
                Dim cp As CreateParams = MyBase.CreateParams
                cp.ExStyle = &H80800A4
                cp.Style = cp.Style And Not &H800000
                Return cp
            End Get
        End Property

        Public Sub New()
            MyBase.New()
            Me.StartPosition = FormStartPosition.Manual
            ' Reading Handle creates the window now, which queries CreateParams, and caches the
            ' handle for the Win32 calls.
            form_handle = MyBase.Handle
            blend.BlendOp = 0
            blend.BlendFlags = 0
            blend.AlphaFormat = 1
            ' SourceConstantAlpha 255 applies no extra fading; the two-argument Cast overwrites
            ' it.
            blend.SourceConstantAlpha = 255
        End Sub

        Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
            ' Only user-started closes are cancelled; closes from code or system shutdown still go
            ' through.
            If e.CloseReason = CloseReason.UserClosing Then e.Cancel = True
            MyBase.OnFormClosing(e)
        End Sub

        ''' <summary>
        ''' This overload also stores the opacity in blend, so later calls to the one-argument Cast
        ''' keep drawing at that opacity.
        ''' </summary>
        Friend Sub Cast(<Runtime.InteropServices.In()> ByRef img As GDIBitmap, ByVal opacity As Byte)
            Me.blend.SourceConstantAlpha = opacity
            ' The form's current Location is the destination, so the window stays put while its
            ' size becomes img.Size and its pixels come from img.mdc.
            UpdateLayeredWindow(form_handle, Nothing, MyBase.Location, img.Size, img.mdc, Nothing, Nothing, blend, lib_constants.ULW_ALPHA)
        End Sub
        Friend Sub Cast(<Runtime.InteropServices.In()> ByRef img As GDIBitmap)
            ' Draws with whatever SourceConstantAlpha the last two-argument Cast stored, 255
            ' before any such call.
            UpdateLayeredWindow(form_handle, Nothing, MyBase.Location, img.Size, img.mdc, Nothing, Nothing, blend, lib_constants.ULW_ALPHA)
        End Sub

        Friend Sub ReorderTopMost()
            ' An insert-after value of -1 is HWND_TOPMOST for SetWindowPos, placing the form in
            ' the topmost band.
            SetWindowPos(form_handle, intptr_minusone, Nothing, Nothing, Nothing, Nothing, flags)
        End Sub
        Friend Sub ReorderAbove(ByVal handle As IntPtr)
            ' SetWindowPos puts its first window just below its second: the first call drops the
            ' form under handle, the second puts handle under the form, leaving the form directly
            ' above handle.
            SetWindowPos(form_handle, handle, Nothing, Nothing, Nothing, Nothing, flags)
            SetWindowPos(handle, form_handle, Nothing, Nothing, Nothing, Nothing, flags)
        End Sub
        Friend Sub ReorderBelow(ByVal handle As IntPtr)
            ' A single call suffices here: the form ends up directly below handle.
            SetWindowPos(form_handle, handle, Nothing, Nothing, Nothing, Nothing, flags)
        End Sub
    End Class

    ''' <summary>
    ''' Converts between Bitmap and Base64 text; any failure yields Nothing instead of an exception.
    ''' </summary>
    Public Class base64
        Public Shared Function to_image(ByVal content As String) As Bitmap
            Dim bytes() As Byte
            Try
                ' Invalid Base64 or a Nothing string throws here and ends in the Catch.
                bytes = Convert.FromBase64String(content)
                Using s As New IO.MemoryStream(bytes, 0, bytes.Length)
                    s.Write(bytes, 0, bytes.Length)
                    ' Write moved the position to the end, so it is reset for FromStream to read
                    ' from the first byte.
                    s.Position = 0
                    ' The two True arguments turn on embedded color management and image data
                    ' validation.
                    Return Bitmap.FromStream(s, True, True)
                End Using
            Catch
                Return Nothing
            Finally
                bytes = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Always encodes as PNG whatever format content was loaded from; a Nothing bitmap or a
        ''' save error returns Nothing.
        ''' </summary>
        Public Shared Function from_image(ByVal content As Bitmap) As String
            Dim bytes() As Byte
            Try
                Using m As New IO.MemoryStream
                    content.Save(m, System.Drawing.Imaging.ImageFormat.Png)
                    bytes = m.ToArray
                    Return Convert.ToBase64String(bytes)
                End Using
            Catch
                Return Nothing
            Finally
                bytes = Nothing
            End Try
        End Function
    End Class

    Public Class stream_functions
        ''' <summary>
        ''' system and unicode share value 0, so they are the same member and both pick UTF-16; Byte
        ''' values other than 0, 1 and 2 are rejected by the readers and writers.
        ''' </summary>
        Public Enum encodingType As Byte
            system = 0
            ascii = 1
            unicode = 0
            utf8 = 2
        End Enum

        ''' <summary>
        ''' Shared encoders reused by every call; UnicodeEncoding here is little-endian, and
        ''' GetBytes and GetString add or expect no byte order mark.
        ''' </summary>
        Friend Shared encoding_ascii As New System.Text.ASCIIEncoding
        Friend Shared encoding_unicode As New System.Text.UnicodeEncoding
        Friend Shared encoding_UTF8 As New System.Text.UTF8Encoding
        Friend Shared encoding_default As System.Text.Encoding = Text.Encoding.Default.Clone

        ''' <summary>
        ''' BitConverter uses the machine's byte order; reverse flips it. On a little-endian
        ''' machine, bytes 00 00 01 00 read as 65536, or 256 with reverse set.
        ''' </summary>
        Friend Shared Function readInt32(<Runtime.InteropServices.In()> ByRef stream As IO.Stream, Optional ByVal reverse As Boolean = False) As Int32
            Dim bytes(3) As Byte
            Try
                If stream.Read(bytes, 0, 4) = 4 Then
                    If reverse Then Array.Reverse(bytes)
                    Return BitConverter.ToInt32(bytes, 0)
                Else
                    ' -1 can't be told apart from a stored -1; tryReadInt32 avoids that. Bytes
                    ' taken by a short read are not put back.
                    Return -1
                End If
            Finally
                bytes = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Same scheme as readInt32 with two bytes and the same -1 result on a short read.
        ''' </summary>
        Friend Shared Function readInt16(<Runtime.InteropServices.In()> ByRef stream As IO.Stream, Optional ByVal reverse As Boolean = False) As Int16
            Dim bytes(1) As Byte
            Try
                If stream.Read(bytes, 0, 2) = 2 Then
                    If reverse Then Array.Reverse(bytes)
                    Return BitConverter.ToInt16(bytes, 0)
                Else
                    Return -1
                End If
            Finally
                bytes = Nothing
            End Try
        End Function
        ''' <summary>
        ''' length counts bytes, not characters: 6 bytes in the system type give 3 UTF-16
        ''' characters. A length of 0 reads nothing and returns an empty string.
        ''' </summary>
        Friend Shared Function readString(<Runtime.InteropServices.In()> ByRef stream As IO.Stream, ByVal length As Int32, Optional ByVal type As encodingType = encodingType.system, Optional ByVal reverse As Boolean = False) As String
            Dim bytes(length - 1) As Byte
            Try
                If stream.Read(bytes, 0, length) = length Then
                    ' The whole buffer is reversed, so character order flips too: ASCII bytes for
                    ' "AB" come back as "BA".
                    If reverse Then Array.Reverse(bytes)
                    Select Case type
                        Case encodingType.system
                            Return encoding_unicode.GetString(bytes, 0, length)
                        Case encodingType.ascii
                            Return encoding_ascii.GetString(bytes, 0, length)
                        Case encodingType.utf8
                            Return encoding_UTF8.GetString(bytes, 0, length)
                    End Select
                    ' An unknown type returns Nothing, as a short read does, after the bytes were
                    ' already consumed.
                    Return Nothing
                Else
                    Return Nothing
                End If
            Finally
                bytes = Nothing
            End Try
        End Function
        ''' <summary>
        ''' On False, result keeps the caller's earlier value; an unknown type still consumes length
        ''' bytes.
        ''' </summary>
        Friend Shared Function tryReadString(<Runtime.InteropServices.In()> ByRef stream As IO.Stream, ByVal length As Int32, <Runtime.InteropServices.Out()> ByRef result As String, Optional ByVal type As encodingType = encodingType.system, Optional ByVal reverse As Boolean = False) As Boolean
            Dim bytes(length - 1) As Byte
            Try
                If stream.Read(bytes, 0, length) = length Then
                    If reverse Then Array.Reverse(bytes)
                    Select Case type
                        Case encodingType.system
                            result = encoding_unicode.GetString(bytes, 0, length)
                        Case encodingType.ascii
                            result = encoding_ascii.GetString(bytes, 0, length)
                        Case encodingType.utf8
                            result = encoding_UTF8.GetString(bytes, 0, length)
                        Case Else
                            Return False
                    End Select
                    Return True
                Else
                    Return False
                End If
            Finally
                bytes = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Unlike readInt32, every Int32 value including -1 is returned through result, and the
        ''' Boolean alone reports a short read.
        ''' </summary>
        Friend Shared Function tryReadInt32(<Runtime.InteropServices.In()> ByRef stream As IO.Stream, <Runtime.InteropServices.Out()> ByRef result As Int32, Optional ByVal reverse As Boolean = False) As Boolean
            Dim bytes(3) As Byte
            Try
                If stream.Read(bytes, 0, 4) = 4 Then
                    If reverse Then Array.Reverse(bytes)
                    result = BitConverter.ToInt32(bytes, 0)
                    Return True
                Else
                    Return False
                End If
            Finally
                bytes = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Same as tryReadInt32 but unsigned, so the full 32-bit range comes back without a sign.
        ''' </summary>
        Friend Shared Function tryReadUInt32(<Runtime.InteropServices.In()> ByRef stream As IO.Stream, <Runtime.InteropServices.Out()> ByRef result As UInt32, Optional ByVal reverse As Boolean = False) As Boolean
            Dim bytes(3) As Byte
            Try
                If stream.Read(bytes, 0, 4) = 4 Then
                    If reverse Then Array.Reverse(bytes)
                    result = BitConverter.ToUInt32(bytes, 0)
                    Return True
                Else
                    Return False
                End If
            Finally
                bytes = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Two-byte variant; reverse swaps the two bytes, so on a little-endian machine 01 00 gives
        ''' 1 without reverse and 256 with it.
        ''' </summary>
        Friend Shared Function tryReadInt16(<Runtime.InteropServices.In()> ByRef stream As IO.Stream, <Runtime.InteropServices.Out()> ByRef result As Int16, Optional ByVal reverse As Boolean = False) As Boolean
            Dim bytes(1) As Byte
            Try
                If stream.Read(bytes, 0, 2) = 2 Then
                    If reverse Then Array.Reverse(bytes)
                    result = BitConverter.ToInt16(bytes, 0)
                    Return True
                Else
                    Return False
                End If
            Finally
                bytes = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Unsigned two-byte variant with the same short-read rule.
        ''' </summary>
        Friend Shared Function tryReadUInt16(<Runtime.InteropServices.In()> ByRef stream As IO.Stream, <Runtime.InteropServices.Out()> ByRef result As UInt16, Optional ByVal reverse As Boolean = False) As Boolean
            Dim bytes(1) As Byte
            Try
                If stream.Read(bytes, 0, 2) = 2 Then
                    If reverse Then Array.Reverse(bytes)
                    result = BitConverter.ToUInt16(bytes, 0)
                    Return True
                Else
                    Return False
                End If
            Finally
                bytes = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Eight-byte variant; reverse mirrors all eight bytes.
        ''' </summary>
        Friend Shared Function tryReadInt64(<Runtime.InteropServices.In()> ByRef stream As IO.Stream, <Runtime.InteropServices.Out()> ByRef result As Int64, Optional ByVal reverse As Boolean = False) As Boolean
            Dim bytes(7) As Byte
            Try
                If stream.Read(bytes, 0, 8) = 8 Then
                    If reverse Then Array.Reverse(bytes)
                    result = BitConverter.ToInt64(bytes, 0)
                    Return True
                Else
                    Return False
                End If
            Finally
                bytes = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Reads the eight bytes of a Double; reverse mirrors them before conversion.
        ''' </summary>
        Friend Shared Function tryReadDouble(<Runtime.InteropServices.In()> ByRef stream As IO.Stream, <Runtime.InteropServices.Out()> ByRef result As Double, Optional ByVal reverse As Boolean = False) As Boolean
            Dim bytes(7) As Byte
            Try
                If stream.Read(bytes, 0, 8) = 8 Then
                    If reverse Then Array.Reverse(bytes)
                    result = BitConverter.ToDouble(bytes, 0)
                    Return True
                Else
                    Return False
                End If
            Finally
                bytes = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Writes four bytes in machine order with no reverse option; it returns True or lets the
        ''' stream's exception escape.
        ''' </summary>
        Friend Shared Function write(<Runtime.InteropServices.In()> ByRef stream As IO.Stream, ByVal value As Int32) As Boolean
            Dim bytes() As Byte
            Try
                bytes = BitConverter.GetBytes(value)
                stream.Write(bytes, 0, 4)
            Finally
                bytes = Nothing
            End Try
            Return True
        End Function
        ''' <summary>
        ''' Encodes into bufor sized by GetMaxByteCount, then writes only the count GetBytes
        ''' reports: "ab" in the system type writes 4 bytes, preceded by a 4-byte count of 4 when
        ''' pascal is set. bufor is ByRef, so the caller gets the oversized buffer back.
        ''' </summary>
        Public Shared Function writeStringHelper(<Runtime.InteropServices.In()> ByRef bufor() As Byte, <Runtime.InteropServices.In()> ByRef stream As IO.Stream, ByRef text As String, Optional ByVal type As encodingType = encodingType.system, Optional ByVal reverse As Boolean = False, Optional ByVal pascal As Boolean = False) As Boolean
            Dim length, pcount As Int32
            Try
                length = text.Length
                Select Case type
                    Case encodingType.system
                        pcount = encoding_unicode.GetMaxByteCount(length)
                        ReDim bufor(pcount - 1)
                        pcount = encoding_unicode.GetBytes(text, 0, length, bufor, 0)
                    Case encodingType.ascii
                        pcount = encoding_ascii.GetMaxByteCount(length)
                        ReDim bufor(pcount - 1)
                        pcount = encoding_ascii.GetBytes(text, 0, length, bufor, 0)
                    Case encodingType.utf8
                        pcount = encoding_UTF8.GetMaxByteCount(length)
                        ReDim bufor(pcount - 1)
                        pcount = encoding_UTF8.GetBytes(text, 0, length, bufor, 0)
                    Case Else
                        Return False
                End Select
                ' Only the used bytes are reversed, leaving the unused tail of bufor alone.
                If reverse Then Array.Reverse(bufor, 0, pcount)
                ' The length prefix goes through write, so it stays in machine order even when
                ' reverse is set.
                If pascal Then write(stream, pcount)
                stream.Write(bufor, 0, pcount)
                Return True
            Catch
            Finally
                pcount = Nothing
            End Try
            ' Reached only after an exception, such as a Nothing text; a length prefix may already
            ' be in the stream.
            Return False
        End Function
        ''' <summary>
        ''' Wraps writeStringHelper with a throwaway buffer for callers that don't need the encoded
        ''' bytes.
        ''' </summary>
        Public Shared Function writeString(<Runtime.InteropServices.In()> ByRef stream As IO.Stream, <Runtime.InteropServices.In()> ByRef text As String, Optional ByVal type As encodingType = encodingType.system, Optional ByVal reverse As Boolean = False, Optional ByVal pascal As Boolean = False) As Boolean
            Dim buffer() As Byte
            Try
                Return writeStringHelper(buffer, stream, text, type, reverse, pascal)
            Finally
                buffer = Nothing
            End Try
        End Function
    End Class

    Partial Public Class lib_database : Implements IDisposable

        Private [file] As String
        Private Disposed As Boolean
        Private Const database_version2 As Byte = 124
        Private Const database_version3 As Byte = 125

        Public Function rename(ByVal key As String, ByVal new_key As String) As Boolean
            ' Rename, lookup and removal go through data's concurrent methods; the scans below
            ' take data's lock themselves.
            Return data.RenameConcurrent(key, new_key)
        End Function

        Public Function contains(ByVal key As String) As Boolean
            Return data.ContainsKeyConcurrent(key)
        End Function
        Public Sub [set](Of type)(ByVal key As String, <Runtime.InteropServices.In()> ByRef value As type)
            ' A later set on the same key replaces the stored value, whatever its type.
            data(key) = value
        End Sub
        Public Sub [set](Of type)(ByVal key As String, ByVal ParamArray value() As type)
            ' The ParamArray itself is stored, so reading it back needs an array type such as
            ' get(Of Int32()).
            data(key) = value
        End Sub

        ''' <summary>
        ''' Returns entries whose key starts with by_key and whose value is a Type, with the prefix
        ''' cut off: keys "win.x" and "win.y" with "win." give "x" and "y". An empty by_key matches
        ''' every key.
        ''' </summary>
        Public Function getPrefixed(Of Type)(ByVal by_key As String) As DualCorral(Of String, Type)
            Dim result As New DualCorral(Of String, Type)(8)
            Dim length As Int32 = by_key.Length
            ' The lock is held across the index loop so Count stays fixed and Keys(i) still pairs
            ' with Values(i).
            data.Aquire()
            Try
                Dim maksi As Int32 = data.Count - 1
                For i = 0 To maksi
                    Dim key As String = data.Keys(i)
                    If key.StartsWith(by_key) Then
                        Dim val As Object = data.Values(i)
                        If TypeOf val Is Type Then
                            result.Put(key.Substring(length), DirectCast(val, Type))
                        End If
                    End If
                Next
            Finally
                data.Release()
            End Try
            Return result
        End Function
        ''' <summary>
        ''' Suffix counterpart: "a.color" with by_key ".color" is returned as "a"; values of other
        ''' types are skipped.
        ''' </summary>
        Public Function getSufixed(Of Type)(ByVal by_key As String) As DualCorral(Of String, Type)
            Dim result As New DualCorral(Of String, Type)(8)
            Dim length As Int32 = by_key.Length
            data.Aquire()
            Try
                Dim maksi As Int32 = data.Count - 1
                For i = 0 To maksi
                    Dim key As String = data.Keys(i)
                    If key.EndsWith(by_key) Then
                        Dim val As Object = data.Values(i)
                        If TypeOf val Is Type Then
                            result.Put(key.Substring(0, key.Length - length), DirectCast(val, Type))
                        End If
                    End If
                Next
            Finally
                data.Release()
            End Try
            Return result
        End Function

        ''' <summary>
        ''' A missing key, a value of another type or a stored Nothing all return default, since
        ''' TypeOf is False for Nothing.
        ''' </summary>
        Public Function [get](Of Type)(ByVal key As String, ByVal [default] As Type) As Type
            Dim value As Object
            Try
                If data.TryGetConcurrent(key, value) AndAlso TypeOf value Is Type Then
                    Return DirectCast(value, Type)
                End If
                Return [default]
            Finally
                value = Nothing
            End Try
        End Function
        ''' <summary>
        ''' Returns False, leaving value unchanged, when the key is missing or holds another type.
        ''' </summary>
        Public Function tryGet(Of Type)(ByVal key As String, <Runtime.InteropServices.Out()> ByRef value As Type) As Boolean
            Try
                Dim o As Object
                If data.TryGetConcurrent(key, o) AndAlso TypeOf o Is Type Then
                    value = DirectCast(o, Type)
                    Return True
                End If
                Return Nothing
            Finally
            End Try
        End Function

        Public Function drop(ByVal key As String) As Boolean
            Return data.RemoveConcurrent(key)
        End Function
        ''' <summary>
        ''' Removes every entry whose key starts with by_key; an empty by_key clears the store.
        ''' </summary>
        Public Sub dropPrefixed(ByVal by_key As String)
            With data
                .Aquire()
                Try
                    Dim i As Int32 = .Keys.Count - 1
                    ' Walking from the end means RemoveAt only shifts indexes already visited;
                    ' Keys and Values lose the same index to stay paired.
                    Do Until i = -1
                        If .Keys(i).StartsWith(by_key) Then
                            .Keys.RemoveAt(i)
                            .Values.RemoveAt(i)
                        End If
                        i -= 1
                    Loop
                Finally
                    .Release()
                End Try
            End With
        End Sub
        ''' <summary>
        ''' Suffix counterpart of dropPrefixed, under the same lock and backward walk.
        ''' </summary>
        Public Sub dropSufixed(ByVal by_key As String)
            With data
                .Aquire()
                Try
                    Dim i As Int32 = .Keys.Count - 1
                    Do Until i = -1
                        If .Keys(i).EndsWith(by_key) Then
                            .Keys.RemoveAt(i)
                            .Values.RemoveAt(i)
                        End If
                        i -= 1
                    Loop
                Finally
                    .Release()
                End Try
            End With
        End Sub
    End Class

End Module
