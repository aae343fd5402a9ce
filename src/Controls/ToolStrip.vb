' Tool strip that swaps its renderer to match the visual-styles state, read in the first
' InitLayout and again on each system colour change.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Controls
Friend Class ToolStrip
    Inherits System.Windows.Forms.ToolStrip

    Private is_themed, checked_look As Boolean

    Public Sub New()

        MyBase.New()

        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw, True)
        Me.UpdateStyles()

    End Sub

    Private Sub UpdateLook()

        ' Themed strips on v_nt62 get ToolStripGeometricSystemRenderer, other themed ones the
        ' standard system renderer and unthemed ones the classic renderer; a new renderer is
        ' created each time.
        If is_themed Then
            If library.lib_system_related.v_nt62 Then
                MyBase.Renderer = New ToolStripGeometricSystemRenderer
            Else
                MyBase.Renderer = New ToolStripSystemRenderer
            End If
        Else
            MyBase.Renderer = New ToolStripClassicSystemRenderer
        End If

        Me.UpdateStyles()

        Me.Invalidate(True)
        Me.Update()

    End Sub

    Protected Overrides Sub InitLayout()

        If checked_look = False Then

            checked_look = True
            is_themed = Application.RenderWithVisualStyles
            UpdateLook()

        End If

        MyBase.InitLayout()

    End Sub

    Protected Overrides Sub OnSystemColorsChanged(ByVal e As EventArgs)

        MyBase.OnSystemColorsChanged(e)

        Dim themed As Boolean

        Try

            themed = Application.RenderWithVisualStyles

            ' Unthemed strips rebuild on every colour change; themed ones only when the state
            ' flips.
            If Not themed.Equals(is_themed) OrElse is_themed = False Then
                is_themed = themed
                UpdateLook()
            End If

        Catch : Finally
            themed = Nothing
        End Try

    End Sub

End Class
End Namespace
