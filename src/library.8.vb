Partial Module library
    Partial Class lib_thumbnail_DWM_basic

        Partial Friend MustInherit Class thumbnail
            Implements IDisposable

            ''' <summary>
            ''' With hide, the window's position, style, flags, color and alpha are captured before
            ''' it is made layered and fully transparent. The subclasses' Dispose writes these back,
            ''' and was_hid records that it must.
            ''' </summary>
            Public Sub New(value As IntPtr, Optional hide As Boolean = True)
                MyBase.New()
                Me.handle = value
                Me.was_hid = hide
                If hide Then
                    Using w As New library.awh_class_window(Me.handle)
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

#Region "IDisposable Support"
            ''' <summary>
            ''' Defaults hide to False, so the base leaves the window alone; the effect code sets
            ''' and restores the window's transparency itself.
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
            ''' Setting Disposed first makes a repeated or reentrant call a no-op. values is cleared
            ''' and count set to 0 even if unregistering throws.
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
            ''' No-op: for transitions the opacity is applied per piece inside transform.
            ''' </summary>
            Friend Overrides Sub opacity(value As Double)
            End Sub

            ''' <summary>
            ''' The helper sits shadow_size up and to the left of the content, so the thumbnail
            ''' lands at (x, y). With a shadow_size of 8, x = 100 puts the helper at 92.
            ''' </summary>
            Friend Overrides Sub set_position(x As Integer, y As Integer)
                helper.SetDesktopLocation(x - lib_system_related.shadow_size, y - lib_system_related.shadow_size)
            End Sub
        End Class
        Partial Friend Class bendable
            Inherits thumbnail

            ''' <summary>
            ''' Horizontally the margin is max_transform_with_shadow instead of the shadow alone;
            ''' vertically it is only the shadow.
            ''' </summary>
            Friend Overrides Sub set_position(x As Integer, y As Integer)
                helper.SetDesktopLocation(x - max_transform_with_shadow, y - lib_system_related.shadow_size)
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
                ' Pieces from index off onward are shifted. With count 100, max_transform 20 and y
                ' 0.5, off is 90 and the last ten pieces move.
                Dim off As Integer = count - Convert.ToInt32(max_transform * y)

                Dim offset As Int32
                Dim properties As DWM.DWM_PROPERTIES
                Dim v As Double
                Dim counter As Integer

                For index As Integer = 0 To count_loop
                    ' The row offset grows with the cube of v, which starts at 0 and rises by
                    ' step_value per piece. With shift 40 and v 0.5 it is 5 px, and the first
                    ' piece never bends.
                    offset = Convert.ToInt32(shift * v * v * v)
                    If index >= off Then
                        properties = values(index).properties

                        ' Each shifted piece moves down by its rank among the shifted pieces and
                        ' grows one pixel taller, so the gaps add up toward the end.
                        properties.destination.Top += counter
                        counter += 1
                        properties.destination.Bottom += counter

                        If offset Then
                            properties.destination.Left += offset
                            ' Beyond 2 px the right edge moves one pixel less than the left, which
                            ' narrows the piece by one.
                            If Math.Abs(offset) > 2 Then
                                properties.destination.Right += offset - 1
                            Else
                                properties.destination.Right += offset
                            End If
                        End If

                        ' Left and Top only ever move together with Right or Bottom here, so
                        ' comparing those two detects any change. A piece sent to DWM is marked
                        ' changed so it can be reset later.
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
                    ' With was_hid this overwrites alpha, which is the value Dispose later writes
                    ' back to the window.
                    alpha = Convert.ToByte(255.0 * value)
                    properties.opacity = alpha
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
            ''' Does nothing unless was_hid. SuppressFinalize follows the Disposed flag, so a
            ''' finalizer will not repeat the work.
            ''' </summary>
            Protected Friend Overrides Sub Dispose()
                'This will properly dispose of a thumbnail, no matter the state or times called
                If Not Disposed Then
                    Disposed = True
                    GC.SuppressFinalize(Me)
                    If was_hid Then
                        Try
                            ' If the captured style lacks the 524288 bit, that style is written
                            ' back at index -20. If it has the bit, the captured layered color,
                            ' alpha and flags are reapplied with 2UI added.
                            If (style And 524288) <> 524288 Then
                                SetWindowLong(handle, -20, style)
                            Else
                                SetLayeredWindowAttributes(handle, color, alpha, flags Or 2UI)
                            End If
                            If helper IsNot Nothing Then
                                helper.Release()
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
                End If
            End Sub
#End Region
        End Class
        Partial Friend Class [static]
            Inherits thumbnail

            Friend Overrides Sub set_position(x As Integer, y As Integer)
                helper.SetDesktopLocation(x - lib_system_related.shadow_size, y - lib_system_related.shadow_size)
            End Sub

            Friend Overrides Sub opacity(value As Double)
                helper.Opacity = value
            End Sub

#Region "IDisposable Support"
            ''' <summary>
            ''' Each step has its own Try, so a failing style restore or helper close does not stop
            ''' the DWM thumbnail from being unregistered.
            ''' </summary>
            Protected Friend Overrides Sub Dispose()
                'This will properly dispose of a thumbnail, no matter the state or times called
                If Not Disposed Then
                    Disposed = True
                    GC.SuppressFinalize(Me)
                    If was_hid Then
                        Try
                            If (style And 524288) <> 524288 Then
                                SetWindowLong(handle, -20, style)
                            Else
                                SetLayeredWindowAttributes(handle, color, alpha, flags Or 2UI)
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
            ''' Computed once per type, before any instance exists.
            ''' </summary>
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
                ' Opacity scales alpha by p; alpha 200 at p 0.5 gives 100.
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
End Module
