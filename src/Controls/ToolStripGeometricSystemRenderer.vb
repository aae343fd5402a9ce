' System renderer that draws a flat bottom border and repositions item text: the "»" glyph gets
' its own font and placement, and other text moves down by s1 while its item is pressed.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Controls
Friend Class ToolStripGeometricSystemRenderer
    Inherits System.Windows.Forms.ToolStripSystemRenderer

    Protected Overrides Sub OnRenderToolStripBorder(ByVal e As ToolStripRenderEventArgs)

        Dim y As Integer

        Try
            Dim r_ = e.AffectedBounds
            ' The fill covers the last s2 rows above Bottom and the line is drawn s1 above Bottom,
            ' so the line sits inside the filled band; any exception while drawing is swallowed.
            y = r_.Bottom - DPI_variables.s1

            e.Graphics.FillRectangle(SystemBrushes.Menu, r_.Left, r_.Bottom - DPI_variables.s2, r_.Width, DPI_variables.s2)
            e.Graphics.DrawLine(SystemPens.ScrollBar, r_.Left, y, r_.Right, y)

        Catch : Finally : y = Nothing : End Try

    End Sub

    Protected Overrides Sub OnRenderItemText(ByVal e As System.Windows.Forms.ToolStripItemTextRenderEventArgs)

        Dim pressed As Boolean

        Try

            pressed = e.Item.Pressed

            If e.Text = "»" Then

                Dim y As Integer

                ' The glyph gets a fixed top of s2, or s3 when pressed, is shifted right by s2 and
                ' is as tall as its measured height in font_more.
                If pressed = False Then y = DPI_variables.s2 Else y = DPI_variables.s3

                Dim sz As SizeF

                Try

                    sz = e.Graphics.MeasureString("»", DPI_variables.font_more, e.TextFormat)
                    Dim r = e.TextRectangle
                    e.TextRectangle = New Rectangle(r.Left + DPI_variables.s2, y, r.Width, sz.Height)
                    e.TextFont = DPI_variables.font_more
                    e.TextFormat = TextFormatFlags.VerticalCenter Or TextFormatFlags.HorizontalCenter

                Finally : sz = Nothing : y = Nothing : End Try

            ElseIf pressed = True Then

                With e.TextRectangle
                    e.TextRectangle = New Rectangle(.Left, .Top + DPI_variables.s1, .Width, .Height)
                End With

            End If

        Finally : pressed = Nothing : End Try

        ' The base draws with whatever rectangle, font and format the branches above left in e.
        MyBase.OnRenderItemText(e)

    End Sub

End Class
End Namespace
