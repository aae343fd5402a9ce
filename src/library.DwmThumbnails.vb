' Wraps DWM thumbnails, live copies of one window's image drawn inside another window, for the
' effects. Each thumbnail object owns a click-through, topmost helper_window sized to the source
' window plus margins, and registers DWM thumbnails of the source on it, one per piece. bendable
' cuts the window into horizontal strips, shuffable into square tiles, and static uses a single
' thumbnail. Pieces keep resting properties while animations send modified copies, marking those
' pieces so a later pass can send the resting ones back. With hide, the base class saves the
' window's extended style and layered attributes through window_attributes and sets it to alpha 0;
' Dispose in bendable and static writes them back, and DWM holds the dwmapi imports.
Imports System.Runtime.InteropServices

Partial Module library
    Partial Class lib_thumbnail_DWM_basic

        ''' <summary>
        ''' One DWM thumbnail of a part of the window: its handle, its resting properties, and
        ''' whether DWM currently shows it with other properties.
        ''' </summary>
        Friend Structure piece
            ''' <summary>
            ''' Thumbnail id from DwmRegisterThumbnail, used to update and unregister this piece.
            ''' </summary>
            Friend handle As IntPtr
            ''' <summary>
            ''' Resting properties; transforms send modified copies and leave these unchanged.
            ''' </summary>
            Friend properties As DWM.DWM_PROPERTIES
            ''' <summary>
            ''' True while DWM shows a modified copy, so the next pass knows to send the resting
            ''' properties back.
            ''' </summary>
            Friend changed As Boolean
        End Structure

        ''' <summary>
        ''' Borderless, click-through, topmost window whose transparent surface only carries the DWM
        ''' thumbnails registered on it. It lives on the thread that creates it.
        ''' </summary>
        Friend Class helper_window : Inherits Form
            ''' <summary>
            ''' Adds the tool window, no-activate and click-through extended styles to whatever Form
            ''' already sets.
            ''' </summary>
            Protected Overrides ReadOnly Property CreateParams As CreateParams
                Get
                    Dim cp As CreateParams = MyBase.CreateParams
                    cp.ExStyle = cp.ExStyle Or style_flag.tool_window Or style_flag.noactivate Or style_flag.clickthrough
                    Return cp
                End Get
            End Property
            Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
                Get
                    Return True
                End Get
            End Property
            ''' <summary>
            ''' The magenta background is also the TransparencyKey, so every pixel not covered by a
            ''' thumbnail is see-through. The window is shown at once, on the calling thread.
            ''' </summary>
            Friend Sub New(x As Integer, y As Integer, width As Integer, height As Integer)
                FormBorderStyle = Windows.Forms.FormBorderStyle.None
                ShowInTaskbar = False
                StartPosition = FormStartPosition.Manual
                TopMost = True
                BackColor = Drawing.Color.Magenta
                TransparencyKey = BackColor
                Bounds = New Rectangle(x, y, width, height)
                Show()
            End Sub
            ''' <summary>
            ''' Closes the window on its own thread, whichever thread asks.
            ''' </summary>
            Friend Sub Release()
                ' BeginInvoke queues Close on the thread that owns the handle and returns without
                ' waiting.
                BeginInvoke(New MethodInvoker(AddressOf Close))
            End Sub
        End Class

        Partial Friend MustInherit Class thumbnail
            Implements IDisposable

            ''' <summary>
            ''' The source window whose image the pieces copy.
            ''' </summary>
            Friend handle As IntPtr
            ''' <summary>
            ''' Set from the constructor's hide argument. It decides whether Dispose restores the
            ''' window, and whether bendable's opacity also updates alpha.
            ''' </summary>
            Friend was_hid As Boolean
            ''' <summary>
            ''' This and the next three fields hold the window state saved only when hiding: bounds,
            ''' extended style, and layered flags, color and alpha. Dispose uses them to restore the
            ''' window.
            ''' </summary>
            Friend position As Rect
            Friend style As Integer
            Friend flags, color As UInteger
            Friend alpha As Byte
            ''' <summary>
            ''' Makes each Dispose do its work only once.
            ''' </summary>
            Protected Disposed As Boolean
            ''' <summary>
            ''' Holds count pieces; count_loop is count - 1, the last index every loop runs to.
            ''' </summary>
            Friend values() As piece
            Friend count, count_loop As Integer
            Friend helper As helper_window

            Protected Friend MustOverride Sub Dispose() Implements IDisposable.Dispose
            Friend MustOverride Sub opacity(value As Double)
            Friend MustOverride Sub set_position(x As Integer, y As Integer)

            ''' <summary>
            ''' With hide, the window's attributes are saved before it is made layered at alpha 0,
            ''' so the saved style is the one from before this change.
            ''' </summary>
            Public Sub New(value As IntPtr, Optional hide As Boolean = True)
                MyBase.New()
                Me.handle = value
                Me.was_hid = hide
                If hide Then
                    Using w As New library.window_attributes(Me.handle)
                        Me.position = w.position
                        Me.style = w.style
                        Me.flags = w.flags
                        Me.color = w.color
                        Me.alpha = w.alpha

                        library.set_layered(w.handle)

                        library.set_transparent(w.handle, 0)

                    End Using
                End If
            End Sub
        End Class
        Partial Friend MustInherit Class thumbnail_transition
            Inherits thumbnail

            ''' <summary>
            ''' Current progress; shuffable stores the last value given to transform, and the
            ''' effects restart animations from it.
            ''' </summary>
            Friend value As Double
            Friend flag As thumbnail_flag

            Friend MustOverride Sub transform(value As Double)

#Region "IDisposable Support"
            ''' <summary>
            ''' Defaults to not hiding, unlike the base class.
            ''' </summary>
            Public Sub New(value As IntPtr, Optional hide As Boolean = False)
                MyBase.New(value, hide)
            End Sub

            <Security.SecurityTreatAsSafe(), Security.SuppressUnmanagedCodeSecurity()>
            Friend Sub transformClear()
                For i As Integer = 0 To count_loop
                    If values(i).changed Then
                        values(i).changed = False
                        DWM.DwmUpdateThumbnailProperties(values(i).handle, values(i).properties)
                    End If
                Next
            End Sub

            ''' <summary>
            ''' Closes and disposes the helper on the calling thread, then unregisters each piece.
            ''' Exceptions in either step are ignored and count drops to 0. The window's style is
            ''' not touched here.
            ''' </summary>
            Protected Friend Overrides Sub Dispose()
                'This will properly dispose of a thumbnail, no matter the state or times called
                If Not Disposed Then
                    Disposed = True

                    Try
                        If helper IsNot Nothing Then
                            helper.Close()
                            helper.Dispose()
                            helper = Nothing
                        End If
                    Catch
                    End Try

                    Try
                        For i As Integer = 0 To count_loop
                            DWM.DwmUnregisterThumbnail(values(i).handle)
                            values(i).properties = Nothing
                        Next
                    Catch
                    Finally
                        values = Nothing
                    End Try

                    count = 0

                End If
            End Sub
#End Region

            ''' <summary>
            ''' Does nothing at this level; shuffable sets piece opacity inside transform.
            ''' </summary>
            Friend Overrides Sub opacity(value As Double)
            End Sub

            ''' <summary>
            ''' The helper's top-left sits one shadow_size above and to the left of the window
            ''' position.
            ''' </summary>
            Friend Overrides Sub set_position(x As Integer, y As Integer)
                helper.Location = New Point(x - lib_system_related.shadow_size, y - lib_system_related.shadow_size)
            End Sub
        End Class
        Partial Friend Class bendable
            Inherits thumbnail

            ''' <summary>
            ''' Strip height in pixels; the last strip may reach past the window's bottom.
            ''' </summary>
            Private Const piece_height As Integer = 8
            ''' <summary>
            ''' Largest bend and stretch in pixels, scaled by dpi_scale: 125 gives 40*125\100 = 50.
            ''' </summary>
            Friend max_transform As Integer = 40 * lib_system_related.dpi_scale \ 100
            Private max_transform_with_shadow As Integer
            ''' <summary>
            ''' 1/count, the amount v grows from one strip to the next.
            ''' </summary>
            Private step_value As Double

            ''' <summary>
            ''' The window is cut into horizontal strips of piece_height, each its own thumbnail.
            ''' The helper leaves max_transform_with_shadow on both sides for the bend and
            ''' max_transform below for the stretch.
            ''' </summary>
            Friend Sub New(handle As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer, hide As Boolean)
                MyBase.New(handle, hide)
                Dim shadow As Integer = lib_system_related.shadow_size
                max_transform_with_shadow = max_transform + shadow
                ' Strips round up: height 100 gives (100+7)\8 = 13 strips and a step_value of
                ' 1/13.
                count = (height + piece_height - 1) \ piece_height
                count_loop = count - 1
                step_value = 1.0 / count
                values = New piece(count_loop) {}
                ' The shift by 1 doubles max_transform_with_shadow, one margin for each side. The
                ' height adds both shadows plus max_transform.
                helper = New helper_window(x - max_transform_with_shadow, y - shadow, width + (max_transform_with_shadow << 1), height + lib_system_related.shadow_size_double + max_transform)
                For i As Integer = 0 To count_loop
                    With values(i).properties
                        .flags = DWM.DWM_TNP_RECTDESTINATION Or DWM.DWM_TNP_RECTSOURCE Or DWM.DWM_TNP_OPACITY Or DWM.DWM_TNP_VISIBLE
                        ' Strip i copies rows i*8 to i*8+8 and is drawn at the same height,
                        ' shifted right by max_transform_with_shadow and down by the shadow.
                        .source = Rect.FromRectangle(0, i * piece_height, width, piece_height)
                        .destination = Rect.FromRectangle(max_transform_with_shadow, shadow + i * piece_height, width, piece_height)
                        ' A hidden window's saved alpha keeps the copy as translucent as the
                        ' window was; otherwise the strips are opaque.
                        .opacity = If(hide, alpha, CByte(255))
                        .visible = True
                    End With
                    ' Each strip gets its resting properties as soon as it is registered, so the
                    ' copy is drawn before any transform.
                    DWM.DwmRegisterThumbnail(helper.Handle, handle, values(i).handle)
                    DWM.DwmUpdateThumbnailProperties(values(i).handle, values(i).properties)
                Next
            End Sub

            Friend Overrides Sub set_position(x As Integer, y As Integer)
                ' Keeps the strips lined up with a window at (x, y) despite the wider left margin.
                helper.Location = New Point(x - max_transform_with_shadow, y - lib_system_related.shadow_size)
            End Sub

            <Security.SecurityTreatAsSafe(), Security.SuppressUnmanagedCodeSecurity()>
            Public Sub transformClear()
                For i As Integer = 0 To count_loop
                    If values(i).changed Then
                        values(i).changed = False
                        DWM.DwmUpdateThumbnailProperties(values(i).handle, values(i).properties)
                    End If
                Next
            End Sub

            <Security.SuppressUnmanagedCodeSecurity(), Security.SecurityTreatAsSafe()>
            Public Sub transform(i As Double, y As Double)
                Dim shift As Double = i * max_transform
                ' Strips from index off onward stretch: count 13, max_transform 40 and y 0.1 give
                ' off = 13 - 4 = 9.
                Dim off As Integer = count - Convert.ToInt32(max_transform * y)

                Dim offset As Int32
                Dim properties As DWM.DWM_PROPERTIES
                Dim v As Double
                Dim counter As Integer

                For index As Integer = 0 To count_loop
                    offset = Convert.ToInt32(shift * v * v * v)
                    If index >= off Then
                        properties = values(index).properties

                        ' Each stretched strip moves down by the growth of those above and grows
                        ' one pixel. Strips 9 to 12 move their tops 0, 1, 2, 3 and bottoms 1, 2,
                        ' 3, 4, which is 4 px in all.
                        properties.destination.Top += counter
                        counter += 1
                        properties.destination.Bottom += counter

                        ' A nonzero offset counts as True. Past 2 px the right edge moves one
                        ' pixel less, so the strip narrows by one: offset 31 moves left by 31 and
                        ' right by 30.
                        If offset Then
                            properties.destination.Left += offset
                            If Math.Abs(offset) > 2 Then
                                properties.destination.Right += offset - 1
                            Else
                                properties.destination.Right += offset
                            End If
                        End If

                        ' A nonzero offset always moves the right edge and a stretch always moves
                        ' the bottom, so this compare catches every strip that differs from rest.
                        If values(index).properties.destination.Right <> properties.destination.Right OrElse values(index).properties.destination.Bottom <> properties.destination.Bottom Then
                            values(index).changed = True
                            DWM.DwmUpdateThumbnailProperties(values(index).handle, properties)
                        End If
                    ElseIf offset Then
                        properties = values(index).properties

                        properties.destination.Left += offset
                        If Math.Abs(offset) > 2 Then
                            properties.destination.Right += offset - 1
                        Else
                            properties.destination.Right += offset
                        End If

                        If values(index).properties.destination.Right <> properties.destination.Right OrElse values(index).properties.destination.Bottom <> properties.destination.Bottom Then
                            values(index).changed = True
                            DWM.DwmUpdateThumbnailProperties(values(index).handle, properties)
                        End If
                    ElseIf values(index).changed Then
                        values(index).changed = False
                        DWM.DwmUpdateThumbnailProperties(values(index).handle, values(index).properties)
                    End If
                    ' v advances for untouched strips too, so the curve depends only on a strip's
                    ' index.
                    v += step_value
                Next

                properties = Nothing
                shift = Nothing
                offset = Nothing
                v = Nothing
                off = Nothing
                counter = Nothing
            End Sub
            <Security.SuppressUnmanagedCodeSecurity(), Security.SecurityTreatAsSafe()>
            Public Sub transformX(i As Double)
                Dim shift As Double = i * max_transform

                Dim offset As Int32
                Dim properties As DWM.DWM_PROPERTIES
                Dim v As Double

                For index As Integer = 0 To count_loop
                    offset = Convert.ToInt32(shift * v * v * v)
                    If offset Then
                        properties = values(index).properties

                        properties.destination.Left += offset
                        If Math.Abs(offset) > 2 Then
                            properties.destination.Right += offset - 1
                        Else
                            properties.destination.Right += offset
                        End If

                        If values(index).properties.destination.Right <> properties.destination.Right OrElse values(index).properties.destination.Bottom <> properties.destination.Bottom Then
                            values(index).changed = True
                            DWM.DwmUpdateThumbnailProperties(values(index).handle, properties)
                        End If
                    ElseIf values(index).changed Then
                        values(index).changed = False
                        DWM.DwmUpdateThumbnailProperties(values(index).handle, values(index).properties)
                    End If
                    v += step_value
                Next

                properties = Nothing
                shift = Nothing
                offset = Nothing
                v = Nothing
            End Sub
            <Security.SuppressUnmanagedCodeSecurity(), Security.SecurityTreatAsSafe()>
            Public Sub transformY(y As Double)
                Dim counter As Integer
                Dim properties As DWM.DWM_PROPERTIES
                Dim off As Integer = count - Convert.ToInt32(max_transform * y)

                Dim v As Double

                For index As Integer = 0 To count_loop
                    If index >= off Then
                        properties = values(index).properties

                        properties.destination.Top += counter
                        counter += 1
                        properties.destination.Bottom += counter

                        If values(index).properties.destination.Right <> properties.destination.Right OrElse values(index).properties.destination.Bottom <> properties.destination.Bottom Then
                            values(index).changed = True
                            DWM.DwmUpdateThumbnailProperties(values(index).handle, properties)
                        End If
                    ElseIf values(index).changed Then
                        values(index).changed = False
                        DWM.DwmUpdateThumbnailProperties(values(index).handle, values(index).properties)
                    End If
                    v += step_value
                Next

                properties = Nothing
                off = Nothing
                counter = Nothing
                v = Nothing
            End Sub

            <Security.SecurityTreatAsSafe(), Security.SuppressUnmanagedCodeSecurity()>
            Friend Overrides Sub opacity(value As Double)
                Dim properties As DWM.DWM_PROPERTIES
                Dim val As Byte

                If was_hid Then
                    alpha = Convert.ToByte(255.0 * value)
                    val = alpha
                Else
                    val = Convert.ToByte(255.0 * value)
                End If

                For index As Integer = 0 To count_loop
                    values(index).changed = False

                    properties = values(index).properties
                    properties.opacity = val

                    DWM.DwmUpdateThumbnailProperties(values(index).handle, properties)
                Next

                properties = Nothing
                val = Nothing
            End Sub

#Region "IDisposable Support"
            ''' <summary>
            ''' The window's style is written back only if was_hid; the helper and the pieces are
            ''' released either way. SuppressFinalize follows the Disposed flag, so a finalizer
            ''' will not repeat the work.
            ''' </summary>
            Protected Friend Overrides Sub Dispose()
                'This will properly dispose of a thumbnail, no matter the state or times called
                If Not Disposed Then
                    Disposed = True
                    GC.SuppressFinalize(Me)
                    Try
                        If was_hid Then
                            ' If the captured style lacks the layered bit, that style is written
                            ' back as the extended style. If it has the bit, the captured layered color,
                            ' alpha and flags are reapplied with LWA_ALPHA added.
                            If (style And style_flag.layered) <> style_flag.layered Then
                                SetWindowLong(handle, gwl.exstyle, style)
                            Else
                                SetLayeredWindowAttributes(handle, color, alpha, flags Or lib_windows.LWA_ALPHA)
                            End If
                        End If
                        If helper IsNot Nothing Then
                            ' Release closes the helper on its own thread instead of calling Close
                            ' here.
                            helper.Release()
                            ' Pieces are unregistered only while a helper exists; a second Dispose
                            ' finds Disposed set and skips all of this.
                            For i As Integer = 0 To count_loop
                                DWM.DwmUnregisterThumbnail(values(i).handle)
                                values(i).properties = Nothing
                            Next
                        End If
                    Finally
                        values = Nothing
                        helper = Nothing
                    End Try

                    count = 0

                End If
            End Sub
#End Region
        End Class
        Partial Friend Class [static]
            Inherits thumbnail

            ''' <summary>
            ''' Only the destination and visibility flags are set, so source and opacity are left to
            ''' DWM.
            ''' </summary>
            Friend dwmp As DWM.DWM_PROPERTIES
            Friend thumbnail_handle As IntPtr

            ''' <summary>
            ''' One thumbnail of the whole window; the window itself is left as it is.
            ''' </summary>
            Friend Sub New(handle As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer)
                ' Passes False, so the window's style and alpha are neither saved nor changed.
                MyBase.New(handle, False)
                Dim shadow As Integer = lib_system_related.shadow_size
                ' The helper is the window size plus shadow margins; the thumbnail is drawn shadow
                ' pixels in from its corner.
                helper = New helper_window(x - shadow, y - shadow, width + lib_system_related.shadow_size_double, height + lib_system_related.shadow_size_double)
                DWM.DwmRegisterThumbnail(helper.Handle, handle, thumbnail_handle)
                dwmp.flags = DWM.DWM_TNP_RECTDESTINATION Or DWM.DWM_TNP_VISIBLE
                dwmp.destination = Rect.FromRectangle(shadow, shadow, width, height)
                dwmp.visible = True
                DWM.DwmUpdateThumbnailProperties(thumbnail_handle, dwmp)
            End Sub

            Friend Overrides Sub set_position(x As Integer, y As Integer)
                helper.Location = New Point(x - lib_system_related.shadow_size, y - lib_system_related.shadow_size)
            End Sub

            Friend Overrides Sub opacity(value As Double)
                ' Fades the whole copy through Form.Opacity, from 0 invisible to 1 opaque, rather
                ' than per-piece DWM opacity.
                helper.Opacity = value
            End Sub

#Region "IDisposable Support"
            ''' <summary>
            ''' Unlike bendable, closes and disposes the helper directly on the calling thread. Each
            ''' step's exceptions are ignored so the next step still runs.
            ''' </summary>
            Protected Friend Overrides Sub Dispose()
                'This will properly dispose of a thumbnail, no matter the state or times called
                If Not Disposed Then
                    Disposed = True
                    GC.SuppressFinalize(Me)
                    If was_hid Then
                        Try
                            If (style And style_flag.layered) <> style_flag.layered Then
                                SetWindowLong(handle, gwl.exstyle, style)
                            Else
                                SetLayeredWindowAttributes(handle, color, alpha, flags Or lib_windows.LWA_ALPHA)
                            End If
                        Catch
                        End Try
                    End If
                    Try
                        If helper IsNot Nothing Then
                            helper.Close()
                            helper.Dispose()
                            helper = Nothing
                        End If
                    Catch
                    End Try
                    Try
                        DWM.DwmUnregisterThumbnail(thumbnail_handle)
                    Catch
                    Finally
                        dwmp = Nothing
                        thumbnail_handle = Nothing
                    End Try
                End If
            End Sub
#End Region
        End Class
        Partial Friend Class shuffable
            Inherits thumbnail_transition

            ''' <summary>
            ''' Tile edge in pixels; tiles at the right and bottom may reach past the window.
            ''' </summary>
            Private Const particle_size As Integer = 64
            Private Shared particle_size_without_shadow As Integer
            ''' <summary>
            ''' Point in helper coordinates where all tiles gather at progress 0.
            ''' </summary>
            Private x, y As Integer

            ''' <summary>
            ''' The window is cut into squares of particle_size; (x, y) is where they gather, the
            ''' middle of the window in helper coordinates.
            ''' </summary>
            Friend Sub New(handle As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer, value As Double, opacity As Byte)
                ' The base call hides nothing; alpha comes from the given opacity instead of being
                ' read from the window.
                MyBase.New(handle)
                alpha = opacity
                Dim shadow As Integer = lib_system_related.shadow_size
                ' Columns and rows round up: 300 by 200 gives 5 columns, 4 rows and 20 tiles.
                Dim columns As Integer = (width + particle_size - 1) \ particle_size
                count = columns * ((height + particle_size - 1) \ particle_size)
                count_loop = count - 1
                values = New piece(count_loop) {}
                ' Top-left of a tile centred in the window: for width 300, shadow + (300 - 64)\2 =
                ' shadow + 118.
                Me.x = shadow + (width - particle_size) \ 2
                Me.y = shadow + (height - particle_size) \ 2
                ' count \ columns gives back the row count, so the helper covers the whole tile
                ' grid plus shadow margins.
                helper = New helper_window(x - shadow, y - shadow, columns * particle_size + lib_system_related.shadow_size_double, (count \ columns) * particle_size + lib_system_related.shadow_size_double)
                For i As Integer = 0 To count_loop
                    With values(i).properties
                        .flags = DWM.DWM_TNP_RECTDESTINATION Or DWM.DWM_TNP_RECTSOURCE Or DWM.DWM_TNP_OPACITY Or DWM.DWM_TNP_VISIBLE
                        ' Tile i sits at column i Mod columns and row i \ columns; its resting
                        ' destination is that square moved in by the shadow.
                        .source = Rect.FromRectangle((i Mod columns) * particle_size, (i \ columns) * particle_size, particle_size, particle_size)
                        .destination = .source
                        .destination.Offset(shadow, shadow)
                        .visible = True
                    End With
                    ' Tiles are only registered here; transform(value) at the end sends every
                    ' tile's first properties.
                    DWM.DwmRegisterThumbnail(helper.Handle, handle, values(i).handle)
                Next
                transform(value)
            End Sub

            Shared Sub New()
                particle_size_without_shadow = particle_size - lib_system_related.shadow_size
            End Sub

            <Security.SuppressUnmanagedCodeSecurity(), Security.SecurityTreatAsSafe()>
            Friend Overrides Sub transform(i As Double)
                value = i
                i = 1.0F - i
                Dim offset_x As Integer = Convert.ToInt32(x * i)
                Dim offset_y As Integer = Convert.ToInt32(y * i)

                Dim dwmp As DWM.DWM_PROPERTIES
                ' alpha times value fits a byte only while value lies between 0 and 1; outside
                ' that range Convert.ToByte throws.
                Dim val As Byte = Convert.ToByte(alpha * value)

                For index As Integer = 0 To count_loop
                    dwmp = values(index).properties
                    dwmp.opacity = val
                    dwmp.destination.Left = offset_x + Convert.ToInt32(dwmp.destination.Left * value)
                    dwmp.destination.Top = offset_y + Convert.ToInt32(dwmp.destination.Top * value)

                    dwmp.destination.Right = dwmp.destination.Left + particle_size
                    dwmp.destination.Bottom = dwmp.destination.Top + particle_size

                    DWM.DwmUpdateThumbnailProperties(values(index).handle, dwmp)
                Next

                dwmp = Nothing
                offset_x = Nothing
                offset_y = Nothing
                i = Nothing
                val = Nothing
            End Sub
        End Class
    End Class

    ''' <summary>
    ''' A window's bounds, extended style and layered attributes as they are now. A window that is
    ''' not layered, or has no alpha of its own, reports alpha 255.
    ''' </summary>
    Friend Class window_attributes : Implements IDisposable
        Friend handle As IntPtr
        Friend position As Rect
        Friend style As Integer
        Friend flags, color As UInteger
        Friend alpha As Byte
        Friend Sub New(handle As IntPtr)
            Me.handle = handle
            GetWindowRect(handle, position)
            style = GetWindowLong(handle, gwl.exstyle)
            If Not GetLayeredWindowAttributes(handle, color, alpha, flags) OrElse (flags And lib_windows.LWA_ALPHA) = 0 Then alpha = 255
        End Sub
        ''' <summary>
        ''' Empty; it lets callers wrap the object in Using.
        ''' </summary>
        Friend Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Desktop Window Manager (dwmapi). Outside Windows every call throws DllNotFoundException.
    ''' </summary>
    Friend Class DWM
        ''' <summary>
        ''' Flags telling DWM which members of DWM_PROPERTIES to apply.
        ''' </summary>
        Friend Const DWM_TNP_RECTDESTINATION As Integer = &H1
        Friend Const DWM_TNP_RECTSOURCE As Integer = &H2
        Friend Const DWM_TNP_OPACITY As Integer = &H4
        Friend Const DWM_TNP_VISIBLE As Integer = &H8
        Private Const DWMWA_TRANSITIONS_FORCEDISABLED As Integer = 3

        ''' <summary>
        ''' DWM_THUMBNAIL_PROPERTIES; Boolean marshals as the 4-byte BOOL.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> Friend Structure DWM_PROPERTIES
            Friend flags As Integer
            Friend destination As Rect
            Friend source As Rect
            Friend opacity As Byte
            Friend visible As Boolean
            Friend client_area_only As Boolean
        End Structure

        ''' <summary>
        ''' Blur-behind settings; its Boolean members marshal as 4-byte BOOLs as well.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> Private Structure DWM_BLURBEHIND
            Friend flags As Integer
            Friend enable As Boolean
            Friend region As IntPtr
            Friend transition_on_maximized As Boolean
        End Structure

        <DllImport("dwmapi.dll")> Friend Shared Function DwmRegisterThumbnail(ByVal destination As IntPtr, ByVal source As IntPtr, ByRef thumbnail As IntPtr) As Integer
        End Function
        <DllImport("dwmapi.dll")> Friend Shared Function DwmUnregisterThumbnail(ByVal thumbnail As IntPtr) As Integer
        End Function
        <DllImport("dwmapi.dll")> Friend Shared Function DwmUpdateThumbnailProperties(ByVal thumbnail As IntPtr, ByRef properties As DWM_PROPERTIES) As Integer
        End Function
        <DllImport("dwmapi.dll")> Friend Shared Function DwmGetColorizationColor(ByRef color As UInteger, ByRef opaque_blend As Boolean) As Integer
        End Function
        <DllImport("dwmapi.dll")> Private Shared Function DwmIsCompositionEnabled(ByRef enabled As Boolean) As Integer
        End Function
        <DllImport("dwmapi.dll")> Private Shared Function DwmGetWindowAttribute(ByVal hWnd As IntPtr, ByVal attribute As Integer, ByRef value As Integer, ByVal size As Integer) As Integer
        End Function
        <DllImport("dwmapi.dll")> Private Shared Function DwmSetWindowAttribute(ByVal hWnd As IntPtr, ByVal attribute As Integer, ByRef value As Integer, ByVal size As Integer) As Integer
        End Function
        <DllImport("dwmapi.dll")> Private Shared Function DwmEnableBlurBehindWindow(ByVal hWnd As IntPtr, ByRef blur As DWM_BLURBEHIND) As Integer
        End Function

        ''' <summary>
        ''' The HRESULT is ignored; only the value written into is_dwm is used.
        ''' </summary>
        Friend Shared Sub check(ByRef is_dwm As Boolean)
            DwmIsCompositionEnabled(is_dwm)
        End Sub
        ''' <summary>
        ''' Thumbnails need desktop composition, which the caller may only have assumed.
        ''' </summary>
        Friend Shared Function is_thumbnails() As Boolean
            Dim enabled As Boolean
            check(enabled)
            Return enabled
        End Function
        Friend Shared Function DwmGetColorization() As Color
            Dim color As UInteger, opaque_blend As Boolean
            ' The HRESULT is ignored; the ARGB value is converted through lib_color.fromUARGB.
            DwmGetColorizationColor(color, opaque_blend)
            Return lib_color.fromUARGB(color)
        End Function
        ''' <summary>
        ''' True unless DWM transitions are forced off for the window; a failed query counts as on.
        ''' </summary>
        Friend Shared Function Animations(ByVal hWnd As IntPtr) As Boolean
            Dim disabled As Integer
            ' A nonzero HRESULT short-circuits to True before disabled is read.
            Return DwmGetWindowAttribute(hWnd, DWMWA_TRANSITIONS_FORCEDISABLED, disabled, 4) <> 0 OrElse disabled = 0
        End Function
        Friend Shared Sub Animations(ByVal hWnd As IntPtr, ByVal value As Boolean)
            ' A nonzero value forces transitions off, so False writes 1.
            Dim disabled As Integer = If(value, 0, 1)
            DwmSetWindowAttribute(hWnd, DWMWA_TRANSITIONS_FORCEDISABLED, disabled, 4)
        End Sub
        ''' <summary>
        ''' Turns glass blur behind the whole window on (cast) or off (uncast).
        ''' </summary>
        Friend Shared Sub cast(ByVal hWnd As IntPtr)
            ' Flags 1 with enable True; uncast sends the same flags with enable left False.
            Dim blur As New DWM_BLURBEHIND With {.flags = 1, .enable = True}
            DwmEnableBlurBehindWindow(hWnd, blur)
        End Sub
        Friend Shared Sub uncast(ByVal hWnd As IntPtr)
            Dim blur As New DWM_BLURBEHIND With {.flags = 1}
            DwmEnableBlurBehindWindow(hWnd, blur)
        End Sub
    End Class
End Module
