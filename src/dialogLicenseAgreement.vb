''' <summary>
''' Shows the license text from resources in a fixed-size dialog and reports the choice through
''' DialogResult: Yes only when the checkbox is ticked when the button is clicked, and No otherwise
''' or on Escape.
''' </summary>
Public Class dialogLicenseAgreement
	Private Sub windowLicense_PreviewKeyDown(sender As Object, e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown
		If e.KeyCode = Keys.Escape
			DialogResult = Windows.Forms.DialogResult.No
			Close
		End If
    End Sub
	Private Sub lcs_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles lcs.KeyDown
		If e.KeyCode = Keys.Escape Then
			' Suppressing the key press keeps Escape from also reaching the text box.
			e.SuppressKeyPress = True
			DialogResult = Windows.Forms.DialogResult.No
            Close()
        End If
	End Sub
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' WM_SETCURSOR is answered by setting the system arrow cursor (IDC_ARROW) directly.
        If m.Msg = &H20
            Dim arrowCursor As IntPtr
			Try
				arrowCursor = LoadCursor(IntPtr.Zero, 32512)
				SetCursor(arrowCursor)
				m.Result = IntPtr.Zero
			Catch
			Finally
				arrowCursor = Nothing
			End Try
		Else
			MyBase.WndProc(m)
		End If
	End Sub
    Protected Overrides Sub OnLoad(e As System.EventArgs)
		MyBase.OnLoad(e)
		With lcs
			.Text = My.Resources.license
			.Select(0, 0)
		End With
		' Setting both the minimum and maximum size to the loaded size stops the dialog from being
		' resized.
		Me.MinimumSize = Me.Size
        Me.MaximumSize = Me.Size
	End Sub
	Private Sub dsgrbtn_Click() Handles dsgrbtn.Click
		If ch1.Checked = True Then
			DialogResult = Windows.Forms.DialogResult.Yes
		Else
			DialogResult = Windows.Forms.DialogResult.No
		End If
		Close
	End Sub
	Private Sub ch1_CheckedChanged() Handles ch1.CheckedChanged
		If ch1.Checked = True Then
			dsgrbtn.Text = get_translation("I agree")
		Else
			dsgrbtn.Text = get_translation("I disagree")
		End If
	End Sub
End Class
