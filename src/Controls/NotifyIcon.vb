' Places one notification-area icon per instance through Shell_NotifyIconW and reports clicks and
' balloon events as .NET events. Where v_nt6p holds it uses notify_icon_dataV4, otherwise
' notify_icon_data, and each operation fills only the fields that call needs before setting size
' from Marshal.SizeOf. The constructor adds the icon and subscribes CreateIcon to taskbar_created;
' Dispose unsubscribes and sends message 2 for the same icon. The shell posts the message value to
' the parent form, which must hand that message's wParam and lParam to WndProc, since nothing here
' hooks the window.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Threading

Namespace Controls
Friend Class NotifyIcon
    Implements IDisposable

    ''' <summary>
    ''' parent is the form handle the shell sends callbacks to; together with uid it identifies the
    ''' icon in every call.
    ''' </summary>
    Private parent As IntPtr,
        icon As Icon,
        ToolTipText As String,
        message As Integer,
        disposed As Boolean,
        balloon_id As Integer

    ''' <summary>
    ''' Every instance uses the same id, so icons from different instances differ only by parent.
    ''' </summary>
    Private Const uid As UInt32 = &H132C

    ''' <summary>
    ''' Created once per process and shared by all instances; on v_nt61p it is sent along with
    ''' parent and uid.
    ''' </summary>
    Private Shared guid As Guid = Guid.NewGuid

    Public Event BalloonClosed()
    Public Event BalloonClicked(ByVal id As Integer)
    Public Event RightClicked()
    Public Event LeftClicked()

    <DllImport("shell32.dll", EntryPoint:="Shell_NotifyIconW", CharSet:=CharSet.Unicode)>
    Private Shared Function ShellNotifyIcon(ByVal m As Int32, ByRef d As notify_icon_data) As Int32
    End Function

    <DllImport("shell32.dll", EntryPoint:="Shell_NotifyIconW", CharSet:=CharSet.Unicode)>
    Private Shared Function ShellNotifyIconV4(ByVal m As Int32, ByRef d As notify_icon_dataV4) As Int32
    End Function


    ''' <summary>
    ''' Fields follow the native structure in order; size, filled from Marshal.SizeOf, is how the
    ''' shell tells this shorter layout from the V4 one.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure notify_icon_data

        Friend size As Int32
        Friend hnd As IntPtr
        Friend id As UInt32
        Friend flg As UInt32
        Friend clbck As UInt32
        Friend icon As IntPtr
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Friend tooltip As String
        Friend st As Int32
        Friend stM As Int32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Friend description As String
        Friend timeout As Int32 'deprecated
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Friend title As String
        Friend dflg As Int32

    End Structure


    ''' <summary>
    ''' Matches notify_icon_data up to dflg, with version in the slot timeout occupies there, then
    ''' appends the guid and a balloon icon handle.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure notify_icon_dataV4

        Friend size As Int32
        Friend hnd As IntPtr
        Friend id As UInt32
        Friend flg As UInt32
        Friend clbck As UInt32
        Friend icon As IntPtr
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Friend tooltip As String
        Friend st As Int32
        Friend stM As Int32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)> Friend description As String
        Friend version As UInt32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)> Friend title As String
        Friend dflg As Int32
        Friend guid As System.Guid
        Friend iconBalloon As IntPtr

    End Structure

    ''' <summary>
    ''' Holds its own copies of the message and structure, since a Structure is copied on
    ''' assignment, so later changes to the caller's variable never reach the worker thread.
    ''' </summary>
    Private Structure ShellNotifyIconAsync_data
        Friend m As Int32
        Friend d As notify_icon_data
        Public Sub New(ByRef m As Int32, ByRef d As notify_icon_data)
            Me.m = m
            Me.d = d
        End Sub
    End Structure

    ''' <summary>
    ''' Returns at once; the call runs on a lowest-priority background STA thread, so its result is
    ''' never seen and the thread does not keep the process alive at exit.
    ''' </summary>
    Private Shared Sub ShellNotifyIconAsync(ByRef m As Int32, ByRef d As notify_icon_data)
        With New Thread(New ParameterizedThreadStart(AddressOf ShellNotifyIconAsyncThread))
            .IsBackground = True
            .Priority = ThreadPriority.Lowest
            .SetApartmentState(ApartmentState.STA)
            .Start(New ShellNotifyIconAsync_data(m, d))
        End With
    End Sub

    Private Structure ShellNotifyIconAsyncV4_data
        Friend m As Int32
        Friend d As notify_icon_dataV4
        Public Sub New(ByRef m As Int32, ByRef d As notify_icon_dataV4)
            Me.m = m
            Me.d = d
        End Sub
    End Structure

    ''' <summary>
    ''' V4 twin of ShellNotifyIconAsync with the same copy-then-thread behaviour.
    ''' </summary>
    Private Shared Sub ShellNotifyIconV4Async(ByRef m As Int32, ByRef d As notify_icon_dataV4)
        With New Thread(New ParameterizedThreadStart(AddressOf ShellNotifyIconAsyncV4Thread))
            .IsBackground = True
            .Priority = ThreadPriority.Lowest
            .SetApartmentState(ApartmentState.STA)
            .Start(New ShellNotifyIconAsyncV4_data(m, d))
        End With
    End Sub

    ''' <summary>
    ''' Relaxed delegate conversion lets this typed Sub serve as ParameterizedThreadStart; the boxed
    ''' holder passed to Start is unboxed here.
    ''' </summary>
    Private Shared Sub ShellNotifyIconAsyncThread(ByVal d As ShellNotifyIconAsync_data)
        ShellNotifyIcon(d.m, d.d)
    End Sub

    Private Shared Sub ShellNotifyIconAsyncV4Thread(ByVal d As ShellNotifyIconAsyncV4_data)
        ShellNotifyIconV4(d.m, d.d)
    End Sub

    ''' <summary>
    ''' Once version 4 is set, the shell packs the event into the low word of lParam and the icon id
    ''' into the high word; on the older layout lParam holds just the event. The mask keeps the
    ''' event in both cases, and codes other than these four raise nothing.
    ''' </summary>
    Friend Sub WndProc(ByRef wParam As IntPtr, ByRef lParam As IntPtr)
        Select Case (lParam.ToInt32 And &HFFFF)
            Case &H404 : RaiseEvent BalloonClosed()
            ' balloon_id holds the id from the latest Show, so a click on an older balloon reports the
            ' newer id.
            Case &H405 : RaiseEvent BalloonClicked(balloon_id)
            Case &H205 : RaiseEvent RightClicked()
            Case &H201 : RaiseEvent LeftClicked()
        End Select
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' disposed is set first, so a second Dispose does nothing more, even if the first one
        ' threw.
        If Not disposed Then
            Try

                disposed = True
                ' Unsubscribing first keeps a later taskbar_created from calling CreateIcon on a
                ' disposed instance.
                RemoveHandler library.lib_system_related.taskbar_created, AddressOf CreateIcon

                ' This call carries only the identifying fields: parent, uid and, on v_nt61p, the
                ' shared guid. Any exception from it is swallowed.
                If library.lib_system_related.v_nt6p = True Then
                    Dim nid_v4 As New notify_icon_dataV4
                    With nid_v4
                        .id = uid
                        .hnd = parent
                        If library.lib_system_related.v_nt61p = True Then
                            .guid = guid
                            .dflg = &H20
                        End If
                        .size = Marshal.SizeOf(nid_v4)
                        ShellNotifyIconV4(2, nid_v4)
                    End With
                Else
                    Dim nid As New notify_icon_data
                    With nid
                        .id = uid
                        .hnd = parent
                        .size = Marshal.SizeOf(nid)
                        ShellNotifyIcon(2, nid)
                    End With
                End If

            Catch
            End Try
        End If
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Adds the icon with NIM_ADD (0) and the message, icon and tip flags (1, 2, 4), plus
    ''' NIF_SHOWTIP (128), without which version 4 hides the tip, then sends a second call carrying
    ''' version 4. This also runs on taskbar_created, putting the icon back after the taskbar is
    ''' recreated.
    ''' </summary>
    Friend Sub CreateIcon()
        If library.lib_system_related.v_nt6p = True Then
            Dim nid_v4 As New notify_icon_dataV4
            With nid_v4
                .icon = icon.Handle
                .flg = 1 Or 2 Or 4 Or 128
                .hnd = parent
                ' clbck carries message, the window message the shell posts to parent for mouse
                ' and balloon events.
                .clbck = Convert.ToUInt32(message)
                .tooltip = ToolTipText
                .id = uid
                If library.lib_system_related.v_nt61p = True Then
                    .guid = guid
                    .dflg = &H20
                End If
                .version = 4
                .size = System.Runtime.InteropServices.Marshal.SizeOf(nid_v4)
                ShellNotifyIconV4(0, nid_v4)
            End With
            ' A fresh structure makes the second call carry only the identity fields and version.
            nid_v4 = New notify_icon_dataV4
            With nid_v4
                .id = uid
                .hnd = parent
                .version = 4
                If library.lib_system_related.v_nt61p = True Then
                    .guid = guid
                    .dflg = &H20
                End If
                .size = System.Runtime.InteropServices.Marshal.SizeOf(nid_v4)
                ShellNotifyIconV4(5, nid_v4)
            End With
        Else
            Dim nid As New notify_icon_data
            With nid
                .icon = icon.Handle
                .flg = 1 Or 2 Or 4
                .hnd = parent
                .clbck = Convert.ToUInt32(message)
                .tooltip = ToolTipText
                .id = uid
                .size = System.Runtime.InteropServices.Marshal.SizeOf(nid)
                ShellNotifyIcon(0, nid)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Reading parent.Handle creates the form's window if it has none yet. The icon is added before
    ''' CreateIcon is subscribed, so the constructor adds it exactly once.
    ''' </summary>
    Public Sub New(ByRef parent As Form, ByRef icon As Icon, ByRef ToolTipText As String, ByVal message As Integer)
        With Me
            .parent = parent.Handle
            .icon = icon
            .ToolTipText = ToolTipText
            .message = message
            CreateIcon()
        End With
        AddHandler library.lib_system_related.taskbar_created, AddressOf CreateIcon
    End Sub

    ''' <summary>
    ''' Replaces the tooltip using NIM_MODIFY (1) with the message and tip flags (1, 4), plus
    ''' NIF_SHOWTIP (128) on the V4 path. On the older layout the call is asynchronous, so it returns
    ''' before the shell applies the change.
    ''' </summary>
    Public Sub Description(ByVal value As String)
        ' Stored first so a later CreateIcon, such as after the taskbar is recreated, shows the
        ' new text too.
        ToolTipText = value

        If library.lib_system_related.v_nt6p = True Then
            Dim nid_v4 As New notify_icon_dataV4
            With nid_v4
                .flg = 1 Or 4 Or 128
                .hnd = parent
                .tooltip = ToolTipText
                .clbck = Convert.ToUInt32(message)
                .id = uid
                If library.lib_system_related.v_nt61p = True Then .guid = guid
                .version = 4
                .size = System.Runtime.InteropServices.Marshal.SizeOf(nid_v4)
                ShellNotifyIconV4(1, nid_v4)
            End With
            ' As in CreateIcon, the tip update is followed by a separate version 4 call holding
            ' only the identity fields.
            nid_v4 = New notify_icon_dataV4
            With nid_v4
                .id = uid
                .hnd = parent
                .version = 4
                If library.lib_system_related.v_nt61p = True Then .guid = guid
                .size = System.Runtime.InteropServices.Marshal.SizeOf(nid_v4)
                ShellNotifyIconV4(5, nid_v4)
            End With
        Else
            Dim nid As New notify_icon_data
            With nid
                .flg = 1 Or 4
                .clbck = Convert.ToUInt32(message)
                .hnd = parent
                .tooltip = ToolTipText
                .id = uid
                .size = System.Runtime.InteropServices.Marshal.SizeOf(nid)
                ShellNotifyIconAsync(1, nid)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Shows a balloon using NIM_MODIFY with NIF_INFO (16), and the V4 path also sets NIF_SHOWTIP
    ''' (128). dwInfoFlags 4 is NIIF_USER and 16 is NIIF_NOSOUND, while 32 requests a large icon
    ''' when v_nt61p holds. The call is asynchronous. A Nothing icon throws inside the Try, so no
    ''' balloon appears, though balloon_id has already changed.
    ''' </summary>
    Friend Sub Show(ByVal title As String, ByVal description As String, ByRef icon As Icon, ByVal id As Int32)
        If library.lib_system_related.v_nt6p = True Then
            Dim nid_v4 As New notify_icon_dataV4
            With nid_v4
                Try
                    balloon_id = id
                    .title = title
                    .hnd = parent
                    .clbck = Convert.ToUInt32(message)
                    .id = uid
                    If library.lib_system_related.v_nt61p = True Then
                        .guid = guid
                        ' The large-icon bit is added only where v_nt61p holds, alongside the
                        ' guid.
                        .dflg = 4 Or 16 Or 32
                    Else
                        .dflg = 4 Or 16
                    End If
                    .description = description
                    .flg = 1 Or 16 Or 128
                    ' Unlike the older path, V4 sends the balloon's icon in iconBalloon and leaves
                    ' the tray icon field empty.
                    .iconBalloon = icon.Handle
                    .size = System.Runtime.InteropServices.Marshal.SizeOf(nid_v4)
                    ' The worker thread receives its own copy of the structure, so the Finally
                    ' that resets nid_v4 does not affect the call.
                    ShellNotifyIconV4Async(1, nid_v4)
                Catch : Finally : nid_v4 = Nothing : End Try
            End With
        Else
            Dim nid As New notify_icon_data
            With nid
                Try
                    balloon_id = id
                    .icon = icon.Handle
                    .title = title
                    .hnd = parent
                    .clbck = Convert.ToUInt32(message)
                    .id = uid
                    ' The older layout never adds 32, so only the user icon and no-sound bits are
                    ' sent.
                    .dflg = 4 Or 16
                    .description = description
                    .flg = 1 Or 16
                    .size = System.Runtime.InteropServices.Marshal.SizeOf(nid)
                    ' The worker gets its own copy of nid before Finally clears it.
                    ShellNotifyIconAsync(1, nid)
                Catch : Finally : nid = Nothing : End Try
            End With
        End If
    End Sub

    ''' <summary>
    ''' Sends no icon handle and leaves out NIIF_USER; dflg carries only the no-sound bit, plus 32
    ''' on v_nt61p.
    ''' </summary>
    Friend Sub Show(ByVal title As String, ByVal description As String, ByVal id As Int32)
        If library.lib_system_related.v_nt6p = True Then
            Dim nid_v4 As New notify_icon_dataV4
            With nid_v4
                Try
                    balloon_id = id
                    .title = title
                    .hnd = parent
                    .clbck = Convert.ToUInt32(message)
                    .id = uid
                    If library.lib_system_related.v_nt61p = True Then
                        .guid = guid
                        .dflg = 16 Or 32
                    Else
                        .dflg = 16
                    End If
                    .description = description
                    .flg = 1 Or 16 Or 128
                    .size = System.Runtime.InteropServices.Marshal.SizeOf(nid_v4)
                    ShellNotifyIconV4Async(1, nid_v4)
                Catch : Finally : nid_v4 = Nothing : End Try
            End With
        Else
            Dim nid As New notify_icon_data
            With nid
                Try
                    balloon_id = id
                    .title = title
                    .hnd = parent
                    .clbck = Convert.ToUInt32(message)
                    .id = uid
                    .dflg = 16
                    .description = description
                    .flg = 1 Or 16
                    .size = System.Runtime.InteropServices.Marshal.SizeOf(nid)
                    ShellNotifyIconAsync(1, nid)
                Catch : Finally : nid = Nothing : End Try
            End With
        End If
    End Sub

End Class
End Namespace
