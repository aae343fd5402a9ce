Imports System.Text.RegularExpressions
Imports GalroLix.library
Public Class dialogUpdates
    Private sha1Provider As New Security.Cryptography.SHA1CryptoServiceProvider '// Used to generate the account tokens

    ''' <summary>
    ''' Both patterns are anchored, so the whole text must be alphanumeric and within the length
    ''' range; the length checks in ValidateAndSaveCredentials only pick a more specific message
    ''' before these run.
    ''' </summary>
    Private ReadOnly usernameRegex As New Regex("^[A-Za-z0-9]{7,16}$", RegexOptions.Compiled), _
                     passwordRegex As New Regex("^[A-Za-z0-9]{8,20}$", RegexOptions.Compiled)

    ''' <summary>
    ''' True when the store holds "nid" or "nidc"; while true, lb10 is shown in place of the
    ''' credentials group gb1.
    ''' </summary>
    Private hasAccount As Boolean

    <Security.SecurityCritical>
    Private Function HashString(ByVal str As String) As String
        Dim bytes As Byte()

        Try
            bytes = stream_functions.encoding_UTF8.GetBytes(str)
            bytes = sha1Provider.ComputeHash(bytes)

            ' SHA-1 yields 20 bytes, and each byte formatted "x2" adds two lowercase hex digits,
            ' so the result is always 40 characters.
            Dim i = bytes.Length - 1
            HashString = ""

            For c = 0 To i
                HashString += bytes(c).ToString("x2")
            Next
        Catch
        Finally
            bytes = Nothing
            str = Nothing
        End Try
    End Function

    <Security.SecurityCritical>
    Private Function GenerateToken(ByVal s As String) As String
        Dim a As Char(), _
            i As Integer, _
            b As Integer()

        Try
            ' The 40-character hash plus the fixed 62-character suffix gives 102 characters, whose
            ' code points are sorted and hashed again below.
            s = HashString(s) & "qwertyuiopasdfghjklzxcvbnmQWERTYUIOPASDFGHJKLZXCVBNM01234567890"

            a = s.ToCharArray
            i = a.Length - 1
            ReDim b(i)

            For c = 0 To i
                b(c) = AscW(a(c))
            Next

            ' After sorting, the digit codes (48 to 57) come before the letter codes, so the
            ' string begins with values such as "4848"; for the same input the result is always
            ' the same.
            Array.Sort(b)
            s = ""

            For Each c In b
                s += CStr(c)
            Next

            Return HashString(s)
        Finally
            s = Nothing
            a = Nothing
            b = Nothing
            i = 0
        End Try
    End Function

#Region "Window handling overrides"
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' The cursor for this dialog is set here, and the message is answered with zero without
        ' calling the base handler, so default processing does not replace the cursor.
        If m.Msg = &H20 Then 'WM_SETCURSOR
            Dim cursor As IntPtr

            Try
                ' Passing a zero module handle loads a cursor by its system ID rather than from
                ' this program's resources.
                cursor = LoadCursor(IntPtr.Zero, 32512)
                SetCursor(cursor)

                m.Result = IntPtr.Zero
            Catch
            Finally
                cursor = Nothing
            End Try
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
        ' The size is pinned in both OnLoad and OnShown, so the dialog cannot be resized.
        MaximumSize = Size
        MinimumSize = Size

        MyBase.OnShown(e)
        Try
        library.SetForegroundWindow(Handle)
        Catch
        End Try

        b1.Focus()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        MaximumSize = Size
        MinimumSize = Size

        With database
            ' A stored "nid" counts as an account at once, while "nidc" only counts in the
            ' branches below.
            hasAccount = .contains("nid")

            ' A value above 365 selects rb3; ApplySettings stores 368 for rb3, so that choice is
            ' restored here on the next load.
            If .get("nu", 0) > 365 Then
                rb3.Checked = True

                If hasAccount OrElse (.contains("nidc")) Then
                    hasAccount = True

                    lb10.Visible = True
                    gb1.Visible = False
                End If
            Else
                If .contains("nidc") Then
                    hasAccount = True

                    lb10.Visible = True
                    gb1.Visible = False

                    rb2.Checked = True
                ElseIf hasAccount Then
                    lb10.Visible = True
                    gb1.Visible = False

                    rb1.Checked = True
                Else
                    rb2.Checked = True
                End If
            End If

            ' "ndi" is written only the first time the dialog loads, and saved at once.
            If Not .contains("ndi") Then
                .set("ndi", True)
                .save()
            End If
        End With
        ' b1 is enabled only after the stored state has been read and the options set.
        b1.Enabled = True
    End Sub
#End Region

#Region "Visual functions"
    Private Sub ChangeAccount() Handles lb10.Click
        If hasAccount Then
            hasAccount = False

            lb10.Visible = False
            gb1.Visible = True
            ' gb1 is enabled here because rb1 may already be checked, in which case
            ' UpdateCredentialsState would not fire to enable it.
            gb1.Enabled = True

            rb1.Checked = True
        End If
    End Sub
#End Region

    Private Sub OpenAccountPage() Handles lb9.Click
        library.run_process("http://accounts.example/Auth/", Nothing)
    End Sub

    Private Sub CancelDialog() Handles bt2.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Close()
    End Sub

    <Security.SecurityCritical>
    Private Sub ValidateAndSaveCredentials()
        Dim str As String, p As String

        Try
            Dim strLength As Integer = u1.TextLength

            ' The username is checked before the password and each failure returns early with a
            ' balloon. For example, "abc_defg" passes the length checks but fails the pattern
            ' because of the underscore.
            If strLength = 0 Then
                u1.ShowBalloonTip(get_translation("Empty username field"), get_translation("Username field can not be empty") & ".", GalroLix.Controls.TextBoxes.BalloonIcon.Error)
                Return
            ElseIf strLength < 7 Then
                u1.ShowBalloonTip(get_translation("Username is too short"), get_translation("Should be at least 7 characters long") & ".", GalroLix.Controls.TextBoxes.BalloonIcon.Error)
                Return
            Else
                str = u1.Text

                If usernameRegex.IsMatch(str) Then
                    u1.HideBalloonTip()
                Else
                    u1.ShowBalloonTip(get_translation("Incorrect username format"), get_translation("Must be between 7 and 16 alphanumeric characters") & ".", GalroLix.Controls.TextBoxes.BalloonIcon.Error)
                    Return
                End If
            End If

            Dim pLength As Integer = u2.TextLength

            If pLength = 0 Then
                u2.ShowBalloonTip(get_translation("Empty password field"), get_translation("Password field can not be empty") & ".", GalroLix.Controls.TextBoxes.BalloonIcon.Error)
                Return
            ElseIf pLength < 8 Then
                u2.ShowBalloonTip(get_translation("Password is too short"), get_translation("Should be at least 8 characters long") & ".", GalroLix.Controls.TextBoxes.BalloonIcon.Error)
                Return
            Else
                p = u2.Text

                If passwordRegex.IsMatch(p) Then
                    u2.HideBalloonTip()
                Else
                    u2.ShowBalloonTip(get_translation("Incorrect password format"), get_translation("Must be between 8 and 20 alphanumeric characters") & ".", GalroLix.Controls.TextBoxes.BalloonIcon.Error)
                    Return
                End If
            End If

            ' "nid" is the hash of two concatenated 40-character tokens, so an 80-character input
            ' becomes a 40-character value. Any "nidc" is dropped and "nu" is reset to 0.
            With database
                .drop("nidc")
                .set("nu", 0)
                .set("nid", HashString(GenerateToken(str) & GenerateToken(p)))
                .save()
            End With

            DialogResult = Windows.Forms.DialogResult.OK
            Close()
        Catch
            ' Any failure while checking or saving lands here, and the dialog stays open.
            MsgBox(get_translation("Could not generate token") & ".", MsgBoxStyle.Critical, get_translation("Token generation failure"))
        Finally
            str = Nothing
            p = Nothing
        End Try
    End Sub

    Private Sub ApplySettings() Handles b1.Click
        With database
            If rb1.Checked Then
                If hasAccount Then
                    ' An existing account is kept by renaming "nidc" back to "nid", with no new
                    ' validation.
                    .rename("nidc", "nid")
                    .save()

                    DialogResult = Windows.Forms.DialogResult.OK
                    Close()
                Else
                    ValidateAndSaveCredentials()
                End If
            ElseIf rb2.Checked Then
                If .get("nu", 0) > 365 Then
                    .set("nu", 0)
                    .rename("nid", "nidc")
                    .save()
                ' Here the store is saved only when rename reports success, so nothing is written
                ' when "nid" is absent.
                ElseIf .rename("nid", "nidc") Then
                    .save()
                End If

                DialogResult = Windows.Forms.DialogResult.OK
                Close()
            Else
                ' 368 is above the 365 threshold tested in OnLoad and in the rb2 branch.
                .set("nu", 368)
                .save()

                DialogResult = Windows.Forms.DialogResult.OK
                Close()
            End If
        End With
    End Sub

    Private Sub UpdateCredentialsState() Handles rb1.CheckedChanged
        If Not hasAccount Then
            ' Only when no account is stored does rb1 enable the credentials group; otherwise gb1
            ' is hidden anyway.
            gb1.Enabled = rb1.Checked
        End If
    End Sub

    ''' <summary>
    ''' Escape cancels and Enter applies from the option buttons and both text boxes, so Enter in a
    ''' text box runs the same validation as clicking b1.
    ''' </summary>
    Private Sub Options_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles rb3.PreviewKeyDown, rb2.PreviewKeyDown, rb1.PreviewKeyDown, u1.PreviewKeyDown, u2.PreviewKeyDown
        Select Case e.KeyCode
            Case Windows.Forms.Keys.Escape
                CancelDialog()
            Case Windows.Forms.Keys.Enter
                ApplySettings()
        End Select
    End Sub

    ''' <summary>
    ''' Only Escape is handled for the buttons; this handler does not act on Enter.
    ''' </summary>
    Private Sub Buttons_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles bt2.PreviewKeyDown, b1.PreviewKeyDown
        If e.KeyCode = Windows.Forms.Keys.Escape Then CancelDialog()
    End Sub
End Class
