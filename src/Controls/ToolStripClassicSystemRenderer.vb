' Renderer for toolstrips drawn without visual styles. It replaces the border with a band of
' control colour along the bottom and adjusts where item text is placed. The item whose text is
' the » glyph gets DPI_variables.font_more and centred layout, and other items shift down while
' pressed. The overrides only change the border or the event arguments; the base renderer still
' draws the text.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Controls
    Friend Class ToolStripClassicSystemRenderer
        Inherits Windows.Forms.ToolStripSystemRenderer

        Public Sub New()
            MyBase.New()
        End Sub

        Protected Overrides Sub OnRenderToolStripBorder(ByVal e As System.Windows.Forms.ToolStripRenderEventArgs)
            Try
                With e.AffectedBounds
                    ' The base border is not drawn; instead, a band DPI_variables.s2 high along
                    ' the bottom of the affected bounds is painted in the control colour.
                    e.Graphics.FillRectangle(SystemBrushes.Control, .Left, .Bottom - DPI_variables.s2, .Width, DPI_variables.s2)
                End With
            Catch
            End Try
        End Sub


        Protected Overrides Sub OnRenderItemText(ByVal e As System.Windows.Forms.ToolStripItemTextRenderEventArgs)
            Dim pressed As Boolean

            Try
                pressed = e.Item.Pressed
                If e.Text = "»" Then
                    ' Pressing lowers the glyph by DPI_variables.s1, moving the offset from -s1 to
                    ' 0 before the s4 offset is added below.
                    Dim y As Integer = -DPI_variables.s1
                    If pressed Then y += DPI_variables.s1
                    'Get the size needed for the string
                    Dim text_size As SizeF

                    text_size = e.Graphics.MeasureString("»", DPI_variables.font_more, e.TextFormat)

                    Dim text_rectangle As Rectangle = e.TextRectangle
                    ' The height comes from measuring the glyph in DPI_variables.font_more; the
                    ' left edge and width stay those of the original rectangle.
                    e.TextRectangle = New Rectangle(text_rectangle.Left, y + DPI_variables.s4, text_rectangle.Width, CInt(text_size.Height))
                    e.TextFont = DPI_variables.font_more
                    e.TextFormat = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter
                Else
                    If pressed Then
                        With e.TextRectangle
                            e.TextRectangle = New Rectangle(.Left, .Top + DPI_variables.s1, .Width, .Height)
                        End With
                    End If
                End If
            Finally
            End Try

            ' This runs after the arguments are changed, so the base draws with the new rectangle,
            ' font and format.
            MyBase.OnRenderItemText(e)
        End Sub
    End Class
End Namespace
