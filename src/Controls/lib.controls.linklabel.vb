' Makes a Label look like a hyperlink: it uses the HotTrack system colour, swaps to an underlined
' copy of its font while the pointer is over it, and sets a system cursor in reply to one window
' message. Both fonts are built from the font the label has at construction, so a later Font
' assignment is replaced on the next mouse enter or leave.
Namespace Controls
Friend Class LinkLabel
    Inherits Windows.Forms.Label
    Private disposedValue As Boolean
    Private normalFont As Drawing.Font
    Private hoverFont As Drawing.Font

    ''' <summary>
    ''' Message &amp;H20 is answered here without the base handler: the system cursor with id 32649
    ''' is loaded and set, and the result is zero. Every other message goes to the base class.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = &H20 Then
            Dim hCursor As IntPtr
            Try
                hCursor = library.LoadCursor(IntPtr.Zero, 32649)
                library.SetCursor(hCursor)
                m.Result = IntPtr.Zero
            Catch
            Finally
                hCursor = Nothing
            End Try
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)
        MyBase.OnMouseEnter(e)
        Me.Font = hoverFont
    End Sub
    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        MyBase.OnMouseLeave(e)
        Me.Font = normalFont
    End Sub

    ''' <summary>
    ''' Reapplies HotTrack so the link colour follows a system colour change.
    ''' </summary>
    Protected Overrides Sub OnSystemColorsChanged(ByVal e As System.EventArgs)
        MyBase.OnSystemColorsChanged(e)
        Me.ForeColor = System.Drawing.SystemColors.HotTrack
    End Sub
    Public Sub New()
        MyBase.New()
        Me.ForeColor = System.Drawing.SystemColors.HotTrack
        ' Cloned so this control owns, and later disposes, its own font objects.
        normalFont = CType(MyBase.Font.Clone(), Drawing.Font)
        hoverFont = New Drawing.Font(normalFont, Drawing.FontStyle.Underline)
    End Sub
    Private Sub ReleaseResources()
        If Not disposedValue Then
            disposedValue = True
            If Not (normalFont Is Nothing) Then
                normalFont.Dispose()
                normalFont = Nothing
            End If
            If Not hoverFont Is Nothing Then
                hoverFont.Dispose()
                hoverFont = Nothing
            End If
        End If
    End Sub
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ReleaseResources()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
End Namespace
