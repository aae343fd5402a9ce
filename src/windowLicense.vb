Public Class windowLicense

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

        ' Override WndProc to force the mouse cursor to the specified shape
        ' in case .NET wants to force it back to something different.

        Const WM_SETCURSOR As Integer = &H20

        If m.Msg = WM_SETCURSOR Then
            Const IDC_ARROW As Integer = 32512
            Try
            library.SetCursor(library.LoadCursor(IntPtr.Zero, IDC_ARROW))
            Catch
            End Try
            m.Result = IntPtr.Zero
            ' Skipping MyBase.WndProc stops the default handler from resetting the cursor.
            Return
        End If
        MyBase.WndProc(m)

    End Sub

    Private Sub windows_license_Load() Handles MyBase.Load
        lcs.Text = My.Resources.license
        ' Clear the selection so the text doesn't open highlighted.
        lcs.Select(0, 0)
        ' Lock the dialog at its loaded size.
        MinimumSize = Size
        MaximumSize = Size
    End Sub

End Class
