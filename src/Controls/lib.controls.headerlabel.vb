' Draws a header strip that is never selected, painting from a cached bitmap that holds either a
' solid system colour or a stretched header resource image, with the control's text drawn over it.
' The bitmap is dropped on resize and on a colorization change and rebuilt by the next paint. It
' is rebuilt at once when Text is set. OnPaint then copies only the clip rectangle from it. When
' library.lib_system_related.v_nt62p is set, the constructor subscribes to the shared
' colorization_changed event and ReleaseResources unsubscribes, so the event keeps a reference to
' the control until it is disposed.
Namespace Controls
Friend Class HeaderLabel
    Inherits Control
    ''' <summary>
    ''' Font, brush and format are created once in the constructor and disposed only in
    ''' ReleaseResources.
    ''' </summary>
    Private textFont As System.Drawing.Font
    Private textBrush As System.Drawing.SolidBrush
    Private textFormat As Drawing.StringFormat

    ''' <summary>
    ''' Cached rendering of the whole client area; Nothing means it has to be rebuilt before the
    ''' next draw.
    ''' </summary>
    Private buffer As System.Drawing.Image

    ''' <summary>
    ''' Set by the Text setter so RenderBuffer skips DrawString for a null or empty text.
    ''' </summary>
    Private hasText As Boolean

    Private disposedValue As Boolean
    Private rc As Drawing.Rectangle
    ''' <summary>
    ''' Created once in the constructor and reused by OnColorizationChanged to run Refresh through
    ''' Invoke, which executes it on the thread that owns the control's handle.
    ''' </summary>
    Private refreshInvoker As System.Windows.Forms.MethodInvoker

    ''' <summary>
    ''' Drops the bitmap so the paint caused by Refresh rebuilds it with the new colour.
    ''' </summary>
    Private Sub OnColorizationChanged(ByVal changed As Boolean)
        If Not buffer Is Nothing Then
            buffer.Dispose()
            buffer = Nothing
        End If
        Invoke(refreshInvoker)
    End Sub

    ''' <summary>
    ''' Only discards the bitmap; ResizeRedraw, set in the constructor, invalidates the control, and
    ''' OnPaint then renders at the new size.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        If Not buffer Is Nothing Then
            buffer.Dispose()
            buffer = Nothing
        End If
        MyBase.OnSizeChanged(e)
    End Sub

    ''' <summary>
    ''' Copies just the invalidated region at 1:1 by using the same rectangle as source and
    ''' destination, so a clip of (10,0,50,20) copies those 50 by 20 pixels unchanged.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If buffer Is Nothing Then RenderBuffer()
        rc = e.ClipRectangle
        With e.Graphics
            .DrawImage(buffer, rc, rc, GraphicsUnit.Pixel)
        End With
        rc = Nothing
    End Sub

    ''' <summary>
    ''' Builds the bitmap at the current size. The text box t starts s10 pixels in and is s20
    ''' narrower than the control, so with s10 of 10 and s20 of 20 a 300-pixel-wide control lays
    ''' text out from x=10 to x=290.
    ''' </summary>
    Private Sub RenderBuffer()
        Dim w As Integer
        Dim h As Integer
        Dim t As Rectangle
        Try
            With Me.Size
                w = .Width
                h = .Height

                t = New Rectangle(library.DPI_variables.s10, 0, w - library.DPI_variables.s20, h)

                ' The Bitmap constructor throws for a zero width or height, so the control must be
                ' non-empty before rendering. A text change renders over an existing buffer, which
                ' is disposed first.
                If Not buffer Is Nothing Then
                    buffer.Dispose()
                    buffer = Nothing
                End If
                buffer = New Drawing.Bitmap(w, h, Imaging.PixelFormat.Format32bppPArgb)
                Using g As Graphics = Graphics.FromImage(buffer)
                    With g
                        ' SourceCopy lets Clear or the background image replace pixels outright,
                        ' alpha included; it is switched to SourceOver before the text so glyphs
                        ' blend onto that background.
                        .CompositingMode = Drawing2D.CompositingMode.SourceCopy
                        .CompositingQuality = Drawing2D.CompositingQuality.HighQuality
                        .SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                        .PixelOffsetMode = Drawing2D.PixelOffsetMode.None
                        .InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                        .TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit
                        If library.lib_system_related.v_nt62p Then ' windows 8
                            .Clear(library.lib_system_related.color)
                            .CompositingMode = Drawing2D.CompositingMode.SourceOver
                            If hasText Then
                                ' The brush is shared through the library, so the draw holds its
                                ' lock, and other code locking the same brush waits until the
                                ' string is drawn.
                                SyncLock library.lib_system_related.color_contrast_brush
                                    .DrawString(Text, textFont, library.lib_system_related.color_contrast_brush, t, textFormat)
                                End SyncLock
                            End If
                        Else
                            ' Each read of the resource decodes a new bitmap, disposed once drawn.
                            Using header As Image = My.Resources.header
                                ' The image is stretched to the full control size, whatever its
                                ' own dimensions.
                                .DrawImage(header, 0, 0, w, h)
                            End Using
                            .CompositingMode = Drawing2D.CompositingMode.SourceOver
                            If hasText Then .DrawString(Text, textFont, textBrush, t, textFormat)
                        End If
                    End With
                End Using
            End With
        Finally
            t = Nothing
            w = 0
            h = 0
        End Try
    End Sub

    Public Overrides Property Text As String
        Get
            Return MyBase.Text
        End Get
        Set(value As String)
            MyBase.Text = value
            ' Recorded before rendering so the rebuilt bitmap reflects whether there is text to
            ' draw.
            hasText = Not String.IsNullOrEmpty(value)
            ' Renders immediately instead of waiting for a paint, and Refresh then shows the
            ' result synchronously.
            RenderBuffer()
            Refresh()
        End Set
    End Property
    Public Sub New()
        MyBase.New()
        ' GraphicsUnit.Pixel makes the DPI-scaled f15 value a size in pixels rather than points.
        textFont = New System.Drawing.Font(library.usedFont, library.DPI_variables.f15, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Pixel)
        textBrush = New System.Drawing.SolidBrush(Color.FromArgb(255, 255, 255))
        textFormat = New Drawing.StringFormat

        refreshInvoker = New MethodInvoker(AddressOf Refresh)

        ' With AllPaintingInWmPaint and OptimizedDoubleBuffer, the background is not erased
        ' separately before the buffer copy; ResizeRedraw repaints the whole control after a
        ' resize.
        SetStyle(ControlStyles.ResizeRedraw Or _
                 ControlStyles.AllPaintingInWmPaint Or _
                 ControlStyles.OptimizedDoubleBuffer, True)
        ' The control holds no children and never takes focus.
        SetStyle(ControlStyles.ContainerControl Or _
                 ControlStyles.Selectable, False)
        UpdateStyles()

        ' Text is centred vertically and left aligned inside t; LineLimit shows only whole lines,
        ' and no ellipsis is added.
        With textFormat
            .LineAlignment = StringAlignment.Center
            .Alignment = StringAlignment.Near
            .FormatFlags = StringFormatFlags.LineLimit
            .Trimming = StringTrimming.None
        End With
        If library.lib_system_related.v_nt62p Then AddHandler library.lib_system_related.colorization_changed, AddressOf OnColorizationChanged
    End Sub
    Private Sub ReleaseResources()
        ' disposedValue makes any later call a no-op.
        If Not disposedValue Then
            disposedValue = True
            ' Unhooked first so the shared event no longer holds this control or calls into it
            ' once its resources are gone.
            If library.lib_system_related.v_nt62p Then RemoveHandler library.lib_system_related.colorization_changed, AddressOf OnColorizationChanged
            Try
                If Not buffer Is Nothing Then
                    buffer.Dispose()
                End If
                If Not textBrush Is Nothing Then
                    textBrush.Dispose()
                End If
                If Not textFormat Is Nothing Then
                    textFormat.Dispose()
                End If
                If Not textFont Is Nothing Then
                    textFont.Dispose()
                End If
            Finally
                ' Fields are cleared even if one of the Dispose calls above throws.
                textFont = Nothing
                textFormat = Nothing
                textBrush = Nothing
                buffer = Nothing
            End Try
        End If
    End Sub
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed resources are released only on explicit disposal, not from a finalizer.
        If disposing Then ReleaseResources()
        MyBase.Dispose(disposing)
    End Sub
End Class
End Namespace
