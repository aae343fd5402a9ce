' Toolstrip item that draws a rounded progress bar. Its fill length follows Value over Maximum,
' and its colour follows the state set by SetProgressState. The picture is cached in
' rendered_image: Value and Maximum rebuild it at once through UpdateRender, while a state or
' bounds change only discards it. OnPaint rebuilds a missing picture before copying the
' invalidated part.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Controls
    Friend Class ToolStripProgressBar
        Inherits ToolStripItem

#Region "Declarations"
        ''' <summary>
        ''' Members start at 1, so a new item's progressState is 0. That matches no member and is
        ''' drawn with the normal colours.
        ''' </summary>
        Enum state
            normal_green = 1
            error_red = 2
            paused_yellow = 3
        End Enum

        Private rendered_image As Image
        Private clip As Rectangle
        Private progressState As state
        ''' <summary>
        ''' A new bar starts half full, at 50 of 100.
        ''' </summary>
        Private current_value As Integer = 50
        Private current_maximum As Integer = 100

#Region "Brushes and Colors"
        Private Shared ReadOnly themed_background As New SolidBrush(Color.FromArgb(244, 247, 252))

        Private Shared ReadOnly themed_state_normal As New SolidBrush(Color.FromArgb(2, 150, 193))
        Private Shared ReadOnly themed_state_normal_highlight As New SolidBrush(Color.FromArgb(134, 210, 231))

        Private Shared ReadOnly themed_state_paused As New SolidBrush(Color.FromArgb(241, 233, 21))
        Private Shared ReadOnly themed_state_paused_highlight As New SolidBrush(Color.FromArgb(255, 241, 141))

        Private Shared ReadOnly themed_state_error As New SolidBrush(Color.FromArgb(237, 81, 109))
        Private Shared ReadOnly themed_state_error_highlight As New SolidBrush(Color.FromArgb(244, 149, 167))

        ''' <summary>
        ''' Built once for all instances from the progressbar_highlight resource, then laid over the
        ''' coloured fill.
        ''' </summary>
        Private Shared ReadOnly themed_state_highlight As Image = lib_DPI_variables.Resize(My.Resources.progressbar_highlight, DPI_variables.s10, lib_system_related.dpi_scale)

#End Region
#End Region

#Region "Methods and functions"
        Public Sub SetProgressState(ByVal new_state As state)
            If new_state <> Me.progressState Then
                Me.progressState = new_state
                ' The cached bitmap holds the old colour, so it is dropped for the next paint.
                Clean()
                Me.Invalidate()
            End If
        End Sub
        Public Property Value As Integer
            Get
                Return Me.current_value
            End Get
            Set(ByVal value As Integer)
                ' Clamps to the range 0 through Maximum; with Maximum 100, assigning 150 stores
                ' 100 and assigning -5 stores 0.
                Select Case value
                    Case Is < 0
                        current_value = 0
                    Case Is > current_maximum
                        current_value = current_maximum
                    Case Else
                        current_value = value
                End Select

                ' The bitmap is rebuilt here and Invalidate then repaints it; assigning an
                ' unchanged value still triggers a rebuild.
                UpdateRender()
                Me.Invalidate()
            End Set
        End Property
        Public Property Maximum As Integer
            Get
                Return Me.current_maximum
            End Get
            Set(ByVal value As Integer)
                ' A negative maximum resets to 100. Any other value is stored unchanged, and a
                ' Value above it is lowered to it.
                Select Case value
                    Case Is < 0
                        current_maximum = 100
                    Case Is > current_value
                        current_maximum = value
                    Case Else
                        current_maximum = value
                        current_value = value
                End Select

                ' As with Value, the cache is rebuilt before the repaint.
                UpdateRender()
                Me.Invalidate()

            End Set
        End Property
#End Region

        Protected Overrides Sub OnBoundsChanged()
            ' The cache is dropped so the next paint renders at the new size.
            Clean()
            MyBase.OnBoundsChanged()
        End Sub
        Private Sub Clean()
            If Me.rendered_image IsNot Nothing Then
                Me.rendered_image.Dispose()
                Me.rendered_image = Nothing
            End If
        End Sub
        ''' <summary>
        ''' Replaces the cached bitmap with a rendering at the item's current size, in this order:
        ''' background and outer border, coloured fill, highlight image, then inner border.
        ''' Exceptions are swallowed, so a failed rendering raises nothing to the setter or to the
        ''' paint.
        ''' </summary>
        Private Sub UpdateRender()
            Try
                With Me
                    Dim used_width As Integer = .Width
                    Dim used_height As Integer = .Height
                    Dim background_rectangle As Rectangle

                    Clean()
                    Me.rendered_image = New Bitmap(used_width, used_height, Imaging.PixelFormat.Format32bppPArgb)

                    Using g As Graphics = Graphics.FromImage(rendered_image)
                        ' The rounded outline is inset by DPI_variables.s3 in width and s2 in
                        ' height, and the same path serves both borders.
                        Using background As GraphicsPath = rounded_rectangle(0, DPI_variables.s1, used_width - DPI_variables.s3, used_height - DPI_variables.s2, DPI_variables.s3)
                            'Draw the background and the border
                            With g
                                .InterpolationMode = InterpolationMode.NearestNeighbor
                                .SmoothingMode = SmoothingMode.None
                                .PixelOffsetMode = PixelOffsetMode.None
                                .CompositingQuality = CompositingQuality.HighSpeed
                                .FillPath(themed_background, background)

                                ' The outer border is drawn before the fill, which then covers its
                                ' inside edge; the inner border is drawn after the fill.
                                .DrawPath(DPI_variables.themed_line_outter, background)

                                ' The fill length is proportional to Value over Maximum, with
                                ' integer division truncating. For example, 100 pixels of inner
                                ' width at Value 25 of 100 fills 25. A Maximum of 0 fills nothing.
                                used_width = If(Me.Maximum = 0, 0, (used_width - DPI_variables.s4) * Me.Value \ Me.Maximum)
                                Dim state_rectangle As Rectangle
                                If used_width <> 0 Then
                                    ' For example, an inner height of 16 after this step gives a
                                    ' full fill 16 tall and a lighter top band (16 >> 1) + s1,
                                    ' that is 8 + s1, tall.
                                    used_height -= DPI_variables.s3
                                    background_rectangle = New Rectangle(DPI_variables.s1, DPI_variables.s1, used_width, used_height)

                                    state_rectangle = New Rectangle(DPI_variables.s1, DPI_variables.s1, used_width, (used_height >> 1) + DPI_variables.s1)

                                    ' Only error and paused have their own colours; every other
                                    ' state, including 0, uses the normal ones.
                                    Select Case progressState
                                        Case state.error_red
                                            .FillRectangle(themed_state_error, background_rectangle)
                                            .FillRectangle(themed_state_error_highlight, state_rectangle)
                                        Case state.paused_yellow
                                            .FillRectangle(themed_state_paused, background_rectangle)
                                            .FillRectangle(themed_state_paused_highlight, state_rectangle)
                                        Case Else
                                            .FillRectangle(themed_state_normal, background_rectangle)
                                            .FillRectangle(themed_state_normal_highlight, state_rectangle)
                                    End Select

                                    ' Bilinear filtering is used only while stretching the
                                    ' highlight image over the fill, and nearest neighbour is
                                    ' restored afterwards.
                                    .InterpolationMode = InterpolationMode.Bilinear
                                    .DrawImage(themed_state_highlight, background_rectangle)
                                    .InterpolationMode = InterpolationMode.NearestNeighbor
                                End If

                                ' Shifting up by DPI_variables.s1 makes the inner border sit one
                                ' step above the outer border drawn earlier from the same path.
                                .TranslateTransform(0, -DPI_variables.s1)

                                .DrawPath(DPI_variables.themed_line_inner, background)

                                .ResetTransform()
                            End With
                        End Using
                    End Using
                End With
            Catch
            End Try
        End Sub
        ''' <summary>
        ''' Copies only the clip rectangle from the cached bitmap, first rebuilding the bitmap if a
        ''' state or bounds change dropped it.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            If Me.rendered_image Is Nothing Then
                Me.UpdateRender()
            End If

            Me.clip = e.ClipRectangle

            e.Graphics.DrawImage(Me.rendered_image, Me.clip, Me.clip, GraphicsUnit.Pixel)

            Me.clip = Nothing
        End Sub

    End Class
End Namespace
