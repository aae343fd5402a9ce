' Adds cue-banner text and balloon tips to native edit controls by sending messages to the edit's
' handle. The module helpers marshal a string or an EditBalloonTip into unmanaged memory, send one
' message and free that memory in nested Finally blocks, swallowing any exception. ComboBox and
' TextBox record the edit handle in their constructors and again in OnHandleCreated. Whenever the
' native control is recreated, they reapply the stored cue.
Imports System.Runtime.InteropServices

Namespace Controls
Friend Module TextBoxes
    Friend Enum BalloonIcon ' iIconType As Integer
        None = 0
        Info = 1
        Warning = 2
        [Error] = 3
    End Enum

    ''' <summary>
    ''' Sequential Unicode layout yields an integer size, two UTF-16 string pointers and an integer
    ''' icon, in declaration order.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Friend Structure EditBalloonTip
        ''' <summary>
        ''' Holds the marshalled size of the structure; ShowBalloon fills it in.
        ''' </summary>
        Friend Size As Integer
        Friend Title As String
        Friend Text As String
        Friend icon As BalloonIcon
    End Structure

    ''' <summary>
    ''' Copies the string to unmanaged UTF-16 memory for the message and frees it once the send
    ''' returns; any failure is ignored, so setting a cue never throws.
    ''' </summary>
    Private Sub SetCueBanner(ByVal handle As IntPtr, ByVal s As String)
        Dim lParam As IntPtr = IntPtr.Zero

        Try
            lParam = Marshal.StringToHGlobalUni(s)
            Try
                library.SendMessage(handle, &H1501, IntPtr.Zero, lParam)
            Finally
                Marshal.FreeHGlobal(lParam)
            End Try
        Catch
        End Try
    End Sub

    Private Sub HideBalloon(ByVal handle As IntPtr)
        Try
            library.SendMessage(handle, &H1504, IntPtr.Zero, IntPtr.Zero)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Marshals the tip into unmanaged memory, sends it to the given handle, then frees the string
    ''' copies and then the block itself, in that order; every exception is dropped.
    ''' </summary>
    Public Sub ShowBalloon(ByVal handle As IntPtr, ByVal title As String, ByVal text As String, Optional ByVal icon As BalloonIcon = BalloonIcon.None)
        Dim lParam As IntPtr = Nothing

        Dim tip As New EditBalloonTip
        Try
            ' Set before marshalling so the copied block carries the structure's size.
            tip.Size = Marshal.SizeOf(GetType(EditBalloonTip))
            tip.Text = text
            tip.Title = title
            tip.icon = icon

            Try
                lParam = Marshal.AllocHGlobal(Marshal.SizeOf(tip))
                Marshal.StructureToPtr(tip, lParam, False)
                Try
                    library.SendMessage(handle, &H1503, IntPtr.Zero, lParam)
                Finally
                    ' Frees the title and text strings that StructureToPtr copied out.
                    Marshal.DestroyStructure(lParam, GetType(EditBalloonTip))
                End Try
            Finally
                Marshal.FreeHGlobal(lParam)
            End Try
        Catch
        Finally
            tip = Nothing
            lParam = Nothing
        End Try
    End Sub

    Public Class ComboBox
        Inherits System.Windows.Forms.ComboBox
        ''' <summary>
        ''' Mirrors the native combo box information structure; its size field has to be set to the
        ''' marshalled size before GetComboBoxInfo fills it.
        ''' </summary>
        Private Structure ComboBoxInfo
            Friend size As Integer
            Friend itemRect As library.Rect
            Friend buttonRect As library.Rect
            Friend buttonState As UInteger
            Friend comboHandle As IntPtr
            ''' <summary>
            ''' Handle of the combo's edit part; zero when the combo style has no edit.
            ''' </summary>
            Friend itemHandle As IntPtr
            Friend listHandle As IntPtr
        End Structure

        Private editHandle As IntPtr
        ''' <summary>
        ''' Every cue and balloon call checks this first, so they do nothing on a combo without an
        ''' edit.
        ''' </summary>
        Private hasEdit As Boolean
        Private cueText As String

        <DllImport("user32.dll", EntryPoint:="GetComboBoxInfo")>
        <System.Security.SuppressUnmanagedCodeSecurity>
        Private Shared Function GetComboBoxInfo(ByVal h As IntPtr, ByRef p As ComboBoxInfo) As Boolean
        End Function

        Public Sub New()
            MyBase.New()

            Dim cbbi As New ComboBoxInfo
            Try
                cbbi.size = Marshal.SizeOf(cbbi)
                ' Reading Handle here forces the native combo to exist now, so its edit handle can
                ' be looked up.
                If GetComboBoxInfo(Me.Handle, cbbi) Then
                    If Not cbbi.itemHandle = IntPtr.Zero Then
                        hasEdit = True
                        editHandle = cbbi.itemHandle
                    End If
                End If
            Catch
            Finally
                cbbi = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' A new drop-down style recreates the native combo and its edit part, so the edit is
        ''' looked up again and given the cue once more.
        ''' </summary>
        Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
            MyBase.OnHandleCreated(e)
            Dim cbbi As New ComboBoxInfo
            Try
                cbbi.size = Marshal.SizeOf(cbbi)
                ' Both fields are reset each time, so a change to a style without an edit clears
                ' hasEdit and makes later cue and balloon calls do nothing.
                hasEdit = GetComboBoxInfo(Handle, cbbi) AndAlso Not cbbi.itemHandle = IntPtr.Zero
                editHandle = cbbi.itemHandle
                If hasEdit AndAlso cueText IsNot Nothing Then SetCueBanner(editHandle, cueText)
            Catch
            End Try
        End Sub

        Public Property Cue As String
            Get
                Return cueText
            End Get
            Set(value As String)
                ' Setting the same value again sends nothing. A change is stored even without an
                ' edit, and OnHandleCreated applies it once an edit exists.
                If Not String.Equals(value, cueText) Then
                    cueText = value
                    If hasEdit Then
                        SetCueBanner(editHandle, value)
                    End If
                End If
            End Set
        End Property
        Public Sub ShowBalloonTip(ByVal Title As String, ByVal Text As String, Optional ByVal Icon As BalloonIcon = BalloonIcon.None)
            If hasEdit Then
                ShowBalloon(editHandle, Title, Text, Icon)
            End If
        End Sub
        Public Sub HideBalloonTip()
            If hasEdit Then
                HideBalloon(editHandle)
            End If
        End Sub
    End Class
    Public Class TextBox
        Inherits System.Windows.Forms.TextBox
        Private editHandle As IntPtr
        Private cueText As String

        Public Sub New()
            MyBase.New()
            ' Reading Handle forces the native edit to exist, so a cue set right after
            ' construction has a target.
            editHandle = Me.Handle
        End Sub

        ''' <summary>
        ''' Multiline or a border style change recreates the native edit, so the new handle is kept
        ''' and given the cue once more.
        ''' </summary>
        Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
            MyBase.OnHandleCreated(e)
            editHandle = Handle
            If cueText IsNot Nothing Then SetCueBanner(editHandle, cueText)
        End Sub

        Public Property Cue As String
            Get
                Return cueText
            End Get
            Set(value As String)
                If Not String.Equals(value, cueText) Then
                    cueText = value
                    ' No edit check is needed here, since the control's own handle is the edit.
                    SetCueBanner(editHandle, value)
                End If
            End Set
        End Property
        Public Sub ShowBalloonTip(ByVal Title As String, ByVal Text As String, Optional ByVal Icon As BalloonIcon = BalloonIcon.None)
            ShowBalloon(editHandle, Title, Text, Icon)
        End Sub
        Public Sub HideBalloonTip()
            HideBalloon(editHandle)
        End Sub
    End Class
End Module
End Namespace
