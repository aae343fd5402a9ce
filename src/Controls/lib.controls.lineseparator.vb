' Draws a horizontal etched line from a cached bitmap that is s2 pixels tall and as wide as the
' control. CreateBrushes chooses the colours. With v_nt62p set, only a ScrollBar-coloured lower
' row is drawn; otherwise a ControlDark row sits above a ControlLightLight row. The bitmap is
' discarded on resize and on system colour changes, and OnPaint rebuilds it on demand before
' copying the clip region.
Namespace Controls
Friend Class LineSeparator
    Inherits Control
    Private buffer As System.Drawing.Image
    Private disposedValue As Boolean

    Private rc As Drawing.Rectangle

    ''' <summary>
    ''' darkBrush stays Nothing when v_nt62p is set, and RenderBuffer then never uses it.
    ''' </summary>
    Private darkBrush As System.Drawing.Brush
    Private lightBrush As System.Drawing.Brush

    Public Sub New()
        MyBase.New()
        SetStyle(ControlStyles.ResizeRedraw Or _
                 ControlStyles.AllPaintingInWmPaint Or _
                 ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.ContainerControl Or _
                 ControlStyles.Selectable, False)
        UpdateStyles()
        CreateBrushes()
    End Sub
    ''' <summary>
    ''' Disposes any earlier brushes before cloning new ones, so it serves both construction and
    ''' colour changes. Clones are taken because the SystemBrushes instances belong to the framework
    ''' and are not to be disposed here.
    ''' </summary>
    Private Sub CreateBrushes()
        Try
            If Not darkBrush Is Nothing Then
                darkBrush.Dispose()
            End If

            If Not lightBrush Is Nothing Then
                lightBrush.Dispose()
            End If
        Finally
            darkBrush = Nothing
            lightBrush = Nothing
        End Try
        If library.lib_system_related.v_nt62p Then ' windows 8
            lightBrush = CType(SystemBrushes.ScrollBar.Clone, Brush)
        Else
            darkBrush = CType(SystemBrushes.ControlDark.Clone(), Brush)
            lightBrush = CType(SystemBrushes.ControlLightLight.Clone(), Brush)
        End If
    End Sub
    Protected Overrides Sub OnSystemColorsChanged(ByVal e As System.EventArgs)
        ' The cloned brushes keep the old colours, so they are made again. Dropping the buffer
        ' makes the next paint redraw it with them, and Refresh repaints at once.
        CreateBrushes()
        If Not buffer Is Nothing Then
            buffer.Dispose()
            buffer = Nothing
        End If
        MyBase.OnSystemColorsChanged(e)
        Refresh()
    End Sub
    ''' <summary>
    ''' Copies only the invalidated region from the bitmap at 1:1.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If buffer Is Nothing Then RenderBuffer()
        rc = e.ClipRectangle
        e.Graphics.DrawImage(buffer, rc, rc, GraphicsUnit.Pixel)
        rc = Nothing
    End Sub
    Private Sub RenderBuffer()
        Dim w As Integer
        Try
            w = Width
            ' Row 0 up to s1 holds the dark stroke and row s1 up to s2 holds the light one, so
            ' with s1 of 1 and s2 of 2 a 100-pixel-wide control gets a 100 by 2 bitmap with one
            ' row of each.
            buffer = New Drawing.Bitmap(w, library.DPI_variables.s2, Imaging.PixelFormat.Format32bppPArgb)
            Using g As Graphics = Graphics.FromImage(buffer)
                With g
                    .InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
                    .PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                    ' SourceCopy writes the brush colours as they are; on the v_nt62p path the top
                    ' row is left transparent.
                    .CompositingMode = Drawing2D.CompositingMode.SourceCopy
                    If Not library.lib_system_related.v_nt62p Then .FillRectangle(darkBrush, 0, 0, w, library.DPI_variables.s1)
                    .FillRectangle(lightBrush, 0, library.DPI_variables.s1, w, library.DPI_variables.s1)
                End With
            End Using
        Finally
            w = 0
        End Try
    End Sub
    ''' <summary>
    ''' The bitmap width follows the control, so it is dropped here and rebuilt on the next paint.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        If Not buffer Is Nothing Then
            buffer.Dispose()
            buffer = Nothing
        End If
        MyBase.OnSizeChanged(e)
    End Sub
    Private Sub ReleaseResources()
        ' The guard makes repeated disposal a no-op.
        If Not (disposedValue) Then
            disposedValue = True
            Try
                If Not buffer Is Nothing Then buffer.Dispose()
                If Not darkBrush Is Nothing Then darkBrush.Dispose()
                If Not lightBrush Is Nothing Then lightBrush.Dispose()
            Finally
                buffer = Nothing
                lightBrush = Nothing
                darkBrush = Nothing
            End Try
        End If
    End Sub
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then ReleaseResources()
        MyBase.Dispose(disposing)
    End Sub
End Class
End Namespace
