' Panel whose colours follow the visual-styles state: a white background with black text when
' themed, the system window colours when not. The state is read in the first InitLayout and reread
' on each system colour change.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Controls
Friend Class Panel
    Inherits System.Windows.Forms.Panel

    Private is_themed, checked_look As Boolean

    Public Sub New()

        MyBase.New()

        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
        Me.UpdateStyles()

    End Sub

    Private Sub UpdateLook()

        If is_themed Then
            Me.BackColor = Color.White
            Me.ForeColor = Color.Black
        Else
            Me.BackColor = SystemColors.Window
            Me.ForeColor = SystemColors.WindowText
        End If

        ' Invalidate(True) includes child controls, and Update paints them at once instead of
        ' waiting for the next paint message.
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

    Protected Overrides Sub OnSystemColorsChanged(ByVal e As System.EventArgs)

        MyBase.OnSystemColorsChanged(e)

        Dim themed As Boolean

        Try

            themed = Application.RenderWithVisualStyles

            ' An unthemed panel is refreshed on every change, since its SystemColors values may
            ' differ; a themed one only when the state flips.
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
