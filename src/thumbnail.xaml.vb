''' <summary>
''' Interaction logic for XAML_thumbnail.xaml
''' </summary>
Partial Public Class XAML_thumbnail
    Friend handle As IntPtr
    Private parent As IntPtr

    Private initialized As Boolean 'indicates if the main window handle is now valid
    Private requireUpdatingPosition, requireUpdatingSize As Boolean 'indicates if UpdatePosition should modify the window`s position
    Friend x, y, Width, Height As Integer 'the window`s location and size
    Friend overTaskbar As Boolean 'show this window over the taskbar?

    'updates the window`s position and size
    Private Sub UpdatePosition()
        'Position changing?
        If requireUpdatingPosition Then
            'Set all parameters
            requireUpdatingPosition = False
            ' The flags are cleared before the call, so a SetWindowPos that fails is not retried
            ' on a later Show.
            If requireUpdatingSize Then
                'Size changing too
                requireUpdatingSize = False
                ' The start menu button is the insert-after window over the taskbar; otherwise the
                ' taskbar is.
                If overTaskbar Then
                    library.SetWindowPos(handle, library.lib_handles.start_menu_button, x, y, Width, Height, 26416)
                Else
                    library.SetWindowPos(handle, library.lib_handles.taskbar, x, y, Width, Height, 26416)
                End If
            Else
                'No size change
                If overTaskbar Then
                    library.SetWindowPos(handle, library.lib_handles.start_menu_button, x, y, 0, 0, 26417)
                Else
                    library.SetWindowPos(handle, library.lib_handles.taskbar, x, y, 0, 0, 26417)
                End If
            End If
        Else
            If requireUpdatingSize Then
                'Only change size
                requireUpdatingSize = False
                If overTaskbar Then
                    library.SetWindowPos(handle, library.lib_handles.start_menu_button, 0, 0, Width, Height, 26418)
                Else
                    library.SetWindowPos(handle, library.lib_handles.taskbar, 0, 0, Width, Height, 26418)
                End If
            Else
                'Nothing has changed, show the window and move it topmost
                If overTaskbar Then
                    library.SetWindowPos(handle, library.lib_handles.start_menu_button, 0, 0, 0, 0, 18011)
                Else
                    library.SetWindowPos(handle, library.lib_handles.taskbar, 0, 0, 0, 0, 18011)
                End If
            End If
        End If
    End Sub

    Friend Overloads Sub Show()
        ' The first UpdatePosition runs in OnSourceInitialized, so this covers only later Show
        ' calls.
        If initialized Then UpdatePosition()
        MyBase.Show()
    End Sub

    Friend Sub SetBounds(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer)
        Me.x = x : Me.y = y : Me.Width = width : Me.Height = height
        If initialized Then
            ' Once the handle exists, the bounds go straight to the window with no insert-after
            ' window.
            library.SetWindowPos(handle, Nothing, x, y, width, height, 26420)
        Else
            ' Before the handle exists, only the values are kept. OnSourceInitialized later
            ' applies them through UpdatePosition.
            requireUpdatingSize = True : requireUpdatingPosition = True
        End If
    End Sub

    Friend Sub SetPosition(ByVal x As Integer, ByVal y As Integer)
        Me.x = x : Me.y = y
        If initialized Then
            library.SetWindowPos(handle, Nothing, x, y, 0, 0, 26421)
        Else
            requireUpdatingPosition = True
        End If
    End Sub

    Friend Sub SetSize(ByVal Width As Integer, ByVal Height As Integer)
        Me.Width = Width : Me.Height = Height
        If initialized Then
            library.SetWindowPos(handle, Nothing, 0, 0, Width, Height, 26422)
        Else
            requireUpdatingSize = True
        End If
    End Sub

    Protected Overrides Sub OnSourceInitialized(e As EventArgs)
        MyBase.OnSourceInitialized(e)

        'Retrieve IntPtr and process information about the window
        Dim source As System.Windows.Interop.HwndSource
        Try
            source = CType(System.Windows.PresentationSource.FromVisual(Me), System.Windows.Interop.HwndSource)
            ' If no HwndSource is found, initialized stays False and the setters keep deferring.
            ' Otherwise the extended styles are ORed into the existing ones, so other bits stay
            ' set. Layered plus transparent lets clicks pass through, and no-activate keeps focus
            ' on other windows. initialized is set only after UpdatePosition has applied the
            ' deferred values.
            If Not source Is Nothing Then
                handle = source.Handle

                'Apply extended window style WS_EX_TOOLWINDOW --- NOT MUCH TO DO THIS-side
                library.SetWindowLong(handle, library.gwl.exstyle, library.GetWindowLong(handle, library.gwl.exstyle) Or library.style_flag.tool_window Or library.style_flag.noactivate Or library.style_flag.layered Or library.style_flag.clickthrough)

                'Update position
                UpdatePosition()

                'Set flag
                initialized = True
            End If
        Finally
            source = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' overTaskbar must be set before the first Show, because UpdatePosition reads it then.
    ''' </summary>
    Sub New(Optional overTaskbar As Boolean = False)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.overTaskbar = overTaskbar
    End Sub
End Class
