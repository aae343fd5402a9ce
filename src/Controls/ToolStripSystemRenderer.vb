' Themed toolstrip renderer. It paints the strip background from a stretched image column and
' draws a three-line bottom border. It gives buttons rounded pressed and highlighted looks, and it
' recolours and repositions item text. Button drawing reads state from each item, so a button
' counts as highlighted when it is selected or when its Tag holds True. The brushes, font and
' background image are shared by all instances, and the font is locked while in use.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Controls
    Friend Class ToolStripSystemRenderer
        Inherits Windows.Forms.ToolStripSystemRenderer

        ''' <summary>
        ''' Translucent overlays: white at alpha 140 lights the upper half of a highlighted button,
        ''' black at alpha 5 shades its lower half, and black at alpha 10 darkens a pressed button.
        ''' </summary>
        Private Shared themed_button_highlight_up As New SolidBrush(Color.FromArgb(140, 255, 255, 255))
        Private Shared themed_button_highlight_down As New SolidBrush(Color.FromArgb(5, 0, 0, 0))
        Private Shared themed_button_pressed_overlay As New SolidBrush(Color.FromArgb(10, 0, 0, 0))
        Private Shared themed_facecolor As Color = Color.FromArgb(37, 57, 90)
        ''' <summary>
        ''' A single font serves all instances, so OnRenderItemText locks it while measuring and
        ''' assigning it.
        ''' </summary>
        Private Shared font_more As New Font(usedFont, DPI_variables.f16, FontStyle.Regular, GraphicsUnit.Pixel)
        ' Each read of a resource decodes a new bitmap, so the background is read once.
        Private Shared ReadOnly toolstrip_background As Image = My.Resources.toolstrip_background

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Only the pressed and highlighted states are drawn, and the base is never called, so an
        ''' idle button gets no background of its own and the strip background shows through.
        ''' </summary>
        Protected Overrides Sub OnRenderButtonBackground(ByVal e As System.Windows.Forms.ToolStripItemRenderEventArgs)
            With e
                With .Item
                    Dim used_height, used_width As Integer
                    Dim is_selected As Boolean

                    'Get the used and the background-rectangle
                    With .Bounds
                        used_width = .Width
                        used_height = .Height
                    End With

                    If .Pressed Then
                        Using outter_path As GraphicsPath = rounded_rectangle(DPI_variables.s1, DPI_variables.s1, used_width - DPI_variables.s2, used_height - DPI_variables.s2, DPI_variables.s3),
                            inner_path As GraphicsPath = rounded_rectangle(DPI_variables.s2, DPI_variables.s2, used_width - DPI_variables.s3, used_height - DPI_variables.s3, DPI_variables.s1)
                            Dim upper_shadow As Rectangle
                            With e.Graphics
                                .SmoothingMode = SmoothingMode.None
                                .InterpolationMode = InterpolationMode.NearestNeighbor
                                .PixelOffsetMode = PixelOffsetMode.None
                                .CompositingMode = CompositingMode.SourceOver
                                .CompositingQuality = CompositingQuality.HighSpeed

                                ' A band DPI_variables.s5 tall across the top, inset by s2 on each
                                ' side, marks where the shadow goes.
                                upper_shadow = New Rectangle(DPI_variables.s2, 0, used_width - DPI_variables.s4, DPI_variables.s5)

                                .FillPath(themed_button_pressed_overlay, outter_path)

                                ' Intersecting with the rounded path keeps the shadow inside the
                                ' button's corners.
                                Using shadow_region As New Region(outter_path)
                                    shadow_region.Intersect(upper_shadow)
                                    .FillRegion(DPI_variables.themed_button_pressed_overlay_shadow, shadow_region)
                                End Using

                                .DrawPath(DPI_variables.themed_button_outter, outter_path)
                            End With
                        End Using

                    Else
                        If .Selected Then
                            is_selected = True
                        End If

                        ' A Tag set to the Boolean True keeps a button highlighted without the
                        ' mouse over it; any other Tag value is ignored.
                        If Not is_selected Then
                            Try
                                Dim tag As Object = .Tag

                                If tag IsNot Nothing AndAlso TypeOf tag Is Boolean Then
                                    is_selected = CBool(tag)
                                End If
                            Finally
                            End Try
                        End If

                        If is_selected Then
                            Using outter_path As GraphicsPath = rounded_rectangle(DPI_variables.s1, DPI_variables.s1, used_width - DPI_variables.s2, used_height - DPI_variables.s2, DPI_variables.s3),
                            inner_path As GraphicsPath = rounded_rectangle(DPI_variables.s2, DPI_variables.s2, used_width - DPI_variables.s3, used_height - DPI_variables.s3, DPI_variables.s1)

                                With e.Graphics
                                    .SmoothingMode = SmoothingMode.None
                                    .InterpolationMode = InterpolationMode.NearestNeighbor
                                    .PixelOffsetMode = PixelOffsetMode.None
                                    .CompositingMode = CompositingMode.SourceOver
                                    .CompositingQuality = CompositingQuality.HighSpeed

                                    Dim half_rectangle As Rectangle

                                    ' Splits the button into two halves; for example, a height of
                                    ' 24 gives an upper rectangle covering rows 0 to 11 and a
                                    ' lower one starting at row 12.
                                    used_height >>= 1
                                    half_rectangle = New Rectangle(0, 0, used_width, used_height)

                                    Using upper_region As New Region(outter_path)
                                        upper_region.Intersect(half_rectangle)
                                        .FillRegion(themed_button_highlight_up, upper_region)

                                    End Using

                                    half_rectangle.Y += used_height

                                    Using lower_region As New Region(outter_path)
                                        lower_region.Intersect(half_rectangle)
                                        .FillRegion(themed_button_highlight_down, lower_region)
                                    End Using

                                    ' The inner outline is drawn first, so the outer outline ends
                                    ' up on top.
                                    .DrawPath(DPI_variables.themed_button_inner, inner_path)
                                    .DrawPath(DPI_variables.themed_button_outter, outter_path)
                                End With
                            End Using
                        End If
                    End If
                End With
            End With
        End Sub

        Protected Overrides Sub OnRenderItemText(ByVal e As System.Windows.Forms.ToolStripItemTextRenderEventArgs)
            Dim pressed As Boolean

            Try
                ' Every item's text colour is replaced before the base draws it.
                e.TextColor = themed_facecolor
                pressed = e.Item.Pressed
                ' Only the item whose text is the » glyph gets font_more and centred layout.
                If e.Text = "»" Then
                    Dim y As Integer = -DPI_variables.s1
                    If pressed Then y += DPI_variables.s1
                    'Get the size needed for the string
                    Dim text_size As SizeF

                    SyncLock font_more
                        text_size = e.Graphics.MeasureString("»", font_more, e.TextFormat)

                        Dim text_rectangle As Rectangle = e.TextRectangle
                        ' The glyph moves right by DPI_variables.s1, and pressing lowers its top
                        ' from 0 to s1.
                        e.TextRectangle = New Rectangle(text_rectangle.Left + DPI_variables.s1, y + DPI_variables.s1, text_rectangle.Width, CInt(text_size.Height))
                        e.TextFont = font_more
                        e.TextFormat = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter
                    End SyncLock
                Else
                    If pressed Then
                        With e.TextRectangle
                            e.TextRectangle = New Rectangle(.Left, .Top + DPI_variables.s1, .Width, .Height)
                        End With
                    End If
                End If
            Finally
            End Try

            ' The base draws the text using the arguments changed above.
            MyBase.OnRenderItemText(e)
        End Sub

        Protected Overrides Sub OnRenderToolStripBackground(ByVal e As System.Windows.Forms.ToolStripRenderEventArgs)
            Try
                With e
                    Dim height As Integer = .ToolStrip.Height
                    Dim affected_bounds As Rectangle = .AffectedBounds

                    ' Widened by DPI_variables.s10 so the fill reaches past the right edge of the
                    ' affected bounds.
                    affected_bounds.Width += DPI_variables.s10

                    'Fill it in with the background image
                    With .Graphics
                        .InterpolationMode = InterpolationMode.NearestNeighbor
                        .SmoothingMode = SmoothingMode.None
                        .PixelOffsetMode = PixelOffsetMode.Half
                        .CompositingQuality = CompositingQuality.HighQuality

                        ' SourceCopy writes the image pixels as they are, replacing whatever the
                        ' surface held.
                        .CompositingMode = CompositingMode.SourceCopy

                        ' Stretches a 1-pixel-wide source column over the bounds, with source rows
                        ' scaled by 30 over the strip height. For example, a 60-pixel strip with
                        ' bounds starting at Y 20 and 40 tall reads 20 source rows starting at row
                        ' 10.
                        .DrawImage(toolstrip_background, affected_bounds, 0, affected_bounds.Y * 30 \ height, 1, affected_bounds.Height * 30 \ height, GraphicsUnit.Pixel)
                    End With
                End With
            Finally
            End Try
        End Sub

        ''' <summary>
        ''' Replaces the base border with three lines drawn from the bottom upward, each
        ''' DPI_variables.s1 apart, using the outer, middle and inner pens in that order. Errors
        ''' here are swallowed.
        ''' </summary>
        Protected Overrides Sub OnRenderToolStripBorder(ByVal e As System.Windows.Forms.ToolStripRenderEventArgs)
            Try
                With e
                    Dim left As Integer
                    Dim right As Integer
                    Dim bottom As Integer

                    With .AffectedBounds
                        left = .Left
                        right = .Right
                        bottom = .Bottom - DPI_variables.s1
                    End With

                    With .Graphics
                        .SmoothingMode = SmoothingMode.None
                        .PixelOffsetMode = PixelOffsetMode.None

                        .DrawLine(DPI_variables.themed_border_outter, left, bottom, right, bottom)

                        bottom -= DPI_variables.s1

                        .DrawLine(DPI_variables.themed_border_middle, left, bottom, right, bottom)

                        bottom -= DPI_variables.s1

                        .DrawLine(DPI_variables.themed_border_inner, left, bottom, right, bottom)
                    End With
                End With
            Catch
            Finally
            End Try
        End Sub
    End Class
End Namespace
