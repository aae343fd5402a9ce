' Draws a section header: the header text, optionally followed by a counter in parentheses, and a
' thin horizontal line filling the rest of the width. Regen renders everything once into a cached
' bitmap, and OnPaint only copies the invalidated part of that bitmap to the screen. Every
' property setter, a size or enabled change, and a switch of visual styles discard the cache
' through Clean, so the next paint rebuilds it. Colours come from the shared themed brushes when
' visual styles are on, and from system colours otherwise.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Controls
    Friend Class GroupHeader
        Inherits Control
        ''' <summary>
        ''' These brushes are shared by every instance; Regen only borrows them and does not dispose
        ''' them.
        ''' </summary>
        Private Shared ReadOnly themed_text As New SolidBrush(Color.FromArgb(7, 47, 129))
        Private Shared ReadOnly themed_text_subgroup As New SolidBrush(Color.FromArgb(0, 0, 0))
        Private Shared ReadOnly themed_text_disabled As New SolidBrush(Color.FromArgb(68, 68, 68))
        Private Shared ReadOnly themed_text_subgroup_disabled As New SolidBrush(Color.FromArgb(0, 0, 0))
        Private Shared ReadOnly themed_line As New SolidBrush(Color.FromArgb(230, 230, 230))
        Private Shared ReadOnly themed_background As Color = Color.White

        ''' <summary>
        ''' Cached rendering of the whole client area; Nothing means the next paint must rebuild it.
        ''' </summary>
        Private rendered_image As Image
        ''' <summary>
        ''' Captured from Application.RenderWithVisualStyles at construction and updated in
        ''' OnSystemColorsChanged; it selects both the colours and the text size.
        ''' </summary>
        Private is_themed As Boolean
        Private is_subgroup As Boolean
        Private is_showing_counter As Boolean
        Private finalized As Boolean
        Private show_line As Boolean = True
        Private clip As Rectangle
        Private value_counter As Integer

        ''' <summary>
        ''' Each setter below stores only a changed value, then drops the cache and repaints at
        ''' once, so assigning the same value again costs no redraw.
        ''' </summary>
        Public Overrides Property Text As String
            Get
                Return MyBase.Text
            End Get
            Set(ByVal value As String)
                If MyBase.Text <> value Then
                    MyBase.Text = value
                    Me.CleanAndRefresh()
                End If
            End Set
        End Property

        Public Property Counter As Integer
            Get
                Return Me.value_counter
            End Get
            Set(ByVal value As Integer)
                If value <> Me.value_counter Then
                    Me.value_counter = value
                    Me.CleanAndRefresh()
                End If
            End Set
        End Property

        Public Property ShowCounter As Boolean
            Get
                Return Me.is_showing_counter
            End Get
            Set(ByVal value As Boolean)
                If value <> Me.is_showing_counter Then
                    Me.is_showing_counter = value
                    Me.CleanAndRefresh()
                End If
            End Set
        End Property

        Public Property Subgroup As Boolean
            Get
                Return Me.is_subgroup
            End Get
            Set(ByVal value As Boolean)
                If value <> Me.is_subgroup Then
                    Me.is_subgroup = value
                    Me.CleanAndRefresh()
                End If
            End Set
        End Property

        Public Property Line As Boolean
            Get
                Return Me.show_line
            End Get
            Set(ByVal value As Boolean)
                If value <> Me.show_line Then
                    Me.show_line = value
                    Me.CleanAndRefresh()
                End If
            End Set
        End Property

        Public Sub New()
            MyBase.New()

            ' ResizeRedraw repaints after every resize. With AllPaintingInWmPaint and double
            ' buffering, the cached bitmap covers the whole client area and is the only thing
            ' drawn, so background erasing is skipped.
            Me.SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
            Me.UpdateStyles()

            Me.is_themed = Application.RenderWithVisualStyles
            ' A header takes no focus, so tab navigation skips it.
            Me.TabStop = False
        End Sub

        Protected Overrides Sub OnSizeChanged(ByVal e As EventArgs)
            ' The cache is dropped before the base raises the event, so a repaint caused by the
            ' resize renders at the new size.
            Me.Clean()
            MyBase.OnSizeChanged(e)
        End Sub

        Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
            MyBase.OnEnabledChanged(e)
            Me.CleanAndRefresh()
        End Sub

        Private Sub Clean()
            If Me.rendered_image IsNot Nothing Then
                Me.rendered_image.Dispose()
                Me.rendered_image = Nothing
            End If
        End Sub

        Private Sub CleanAndRefresh()
            Me.Clean()
            ' Refresh paints synchronously, so the new look shows before the calling setter
            ' returns.
            Me.Refresh()
        End Sub

        ''' <summary>
        ''' Renders text, counter and line into a new bitmap of the current size; OnPaint calls it
        ''' only when the cache is empty. The enabled and disabled branches share the same layout
        ''' and differ only in their brushes. Exceptions are swallowed here rather than passed to
        ''' the paint caller.
        ''' </summary>
        Private Sub Regen()
            Try
                With Me
                    Dim used_width As Integer = .Width
                    Dim used_height As Integer = .Height
                    Dim text_size As Integer
                    Dim text_area_size As SizeF
                    Dim drawing_area As New Rectangle(0, 0, used_width, used_height)

                    Me.rendered_image = New Bitmap(used_width, used_height, Imaging.PixelFormat.Format32bppPArgb)

                    ' The line is drawn at the vertical middle; for example, a height of 21 gives
                    ' row 10.
                    Dim half_height As Integer = used_height >> 1

                    'Calculate the text size
                    If Me.is_themed Then
                        ' Themed main headers use DPI_variables.f15, while subgroups and unthemed
                        ' headers use f12.
                        If is_subgroup Then
                            text_size = DPI_variables.f12
                        Else
                            text_size = DPI_variables.f15
                        End If
                    Else
                        text_size = DPI_variables.f12
                    End If

                    ' The font size is given in pixels, so text_size is used directly as a pixel
                    ' height.
                    Using header_font As New Font(usedFont, text_size, FontStyle.Regular, GraphicsUnit.Pixel), string_format As New StringFormat
                        Dim width_used_by_text As Integer

                        With string_format
                            .Alignment = StringAlignment.Near
                            .LineAlignment = StringAlignment.Center
                            ' Text too long for the control has its middle replaced by an ellipsis
                            ' instead of running past the edge.
                            .Trimming = StringTrimming.EllipsisPath
                        End With

                        Using g As Graphics = Graphics.FromImage(Me.rendered_image)
                            With g
                                .CompositingMode = CompositingMode.SourceOver
                                .CompositingQuality = CompositingQuality.HighQuality
                                .PixelOffsetMode = PixelOffsetMode.HighSpeed
                                .SmoothingMode = SmoothingMode.None
                                .InterpolationMode = InterpolationMode.NearestNeighbor
                                .TextRenderingHint = Drawing.Text.TextRenderingHint.ClearTypeGridFit

                                If Me.is_themed Then
                                    ' The whole bitmap is filled first, so no pixel is left
                                    ' transparent when it is copied to the screen.
                                    .Clear(themed_background)
                                Else
                                    .Clear(SystemColors.Window)
                                End If

                                Dim display_text As String = Me.Text

                                'If the group is enabled
                                If Me.Enabled Then
                                    If Not String.IsNullOrEmpty(display_text) Then
                                        If Me.is_showing_counter Then
                                            ' For example, Text "Files" with Counter 3 shows
                                            ' "Files (3)". Empty text shows no counter either.
                                            display_text &= " (" & Me.value_counter & ")"
                                        End If

                                        ' Measured with the same font, bounds and format as
                                        ' DrawString, so the line starts where the drawn text
                                        ' ends.
                                        text_area_size = .MeasureString(display_text, header_font, drawing_area.Size, string_format)

                                        Dim text_brush As Brush

                                        If Me.is_themed Then
                                            If Me.is_subgroup Then
                                                text_brush = themed_text_subgroup
                                            Else
                                                text_brush = themed_text
                                            End If
                                        Else
                                            text_brush = SystemBrushes.WindowText
                                        End If

                                        .DrawString(display_text, header_font, text_brush, drawing_area, string_format)

                                        ' Text 40.3 pixels wide gives CInt(45.3) = 45, which
                                        ' leaves a gap of about 5 pixels before the line.
                                        width_used_by_text = CInt(text_area_size.Width + 5.0F)
                                    End If

                                    ' With no text, width_used_by_text stays 0 and the line spans
                                    ' the full width. Text at least as wide as the control leaves
                                    ' no room for a line.
                                    used_width -= width_used_by_text

                                    If Me.show_line AndAlso used_width > 0 Then
                                        If Me.is_themed Then
                                            ' The line is DPI_variables.s1 tall and runs from x =
                                            ' width_used_by_text to the right edge.
                                            .FillRectangle(themed_line, width_used_by_text, half_height, used_width, DPI_variables.s1)
                                        Else
                                            .FillRectangle(SystemBrushes.WindowText, width_used_by_text, half_height, used_width, DPI_variables.s1)
                                        End If
                                    End If
                                Else
                                    ' Disabled headers use the disabled themed brushes, or
                                    ' GrayText when unthemed, for both text and line.
                                    If Not String.IsNullOrEmpty(display_text) Then
                                        If Me.is_showing_counter Then
                                            display_text &= " (" & Me.value_counter & ")"
                                        End If

                                        text_area_size = .MeasureString(display_text, header_font, drawing_area.Size, string_format)

                                        Dim text_brush As Brush

                                        If Me.is_themed Then
                                            If Me.is_subgroup Then
                                                text_brush = themed_text_subgroup_disabled
                                            Else
                                                text_brush = themed_text_disabled
                                            End If
                                        Else
                                            text_brush = SystemBrushes.GrayText
                                        End If

                                        .DrawString(display_text, header_font, text_brush, drawing_area, string_format)

                                        width_used_by_text = CInt(text_area_size.Width + 5.0F)
                                    End If

                                    used_width -= width_used_by_text

                                    If Me.show_line AndAlso used_width > 0 Then
                                        If Me.is_themed Then
                                            .FillRectangle(themed_line, width_used_by_text, half_height, used_width, DPI_variables.s1)
                                        Else
                                            .FillRectangle(SystemBrushes.GrayText, width_used_by_text, half_height, used_width, DPI_variables.s1)
                                        End If
                                    End If
                                End If
                            End With
                        End Using
                    End Using
                End With
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Rebuilds the cache only when it was dropped, then copies just the clip rectangle from
        ''' the bitmap to the same place on screen.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            If Me.rendered_image Is Nothing Then
                Me.Regen()
            End If

            Me.clip = e.ClipRectangle

            e.Graphics.DrawImage(rendered_image, clip, clip, GraphicsUnit.Pixel)

            Me.clip = Nothing
        End Sub

        Protected Overrides Sub OnSystemColorsChanged(ByVal e As EventArgs)
            MyBase.OnSystemColorsChanged(e)
            Try
                Dim render_with_visual_styles As Boolean = Application.RenderWithVisualStyles

                ' The repaint is skipped only when visual styles stay on. Turning them on or off,
                ' or any colour change while unthemed, rebuilds the cache so the new system
                ' colours take effect.
                If Not (render_with_visual_styles.Equals(Me.is_themed) AndAlso Me.is_themed) Then
                    Me.is_themed = render_with_visual_styles

                    Me.CleanAndRefresh()
                End If
            Catch
            End Try
        End Sub

        Private Sub Uninitialize()
            If Me.rendered_image IsNot Nothing Then
                Me.rendered_image.Dispose()
                Me.rendered_image = Nothing
            End If
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Base disposal runs first; the cached bitmap is then released once, with finalized
            ' guarding against repeated Dispose calls.
            MyBase.Dispose(disposing)

            If disposing AndAlso Not Me.finalized Then
                Me.finalized = True

                Me.Uninitialize()
            End If
        End Sub
    End Class
End Namespace
