' Extends the WinForms context menu so that Controls.MenuItem entries get their own bitmaps
' through SetMenuItemBitmaps each time the menu pops up. Show records an owner and calls
' show_menu, which pumps pending messages, raises BeforeShow, passes the owner's handle to
' library.SetForegroundWindow, opens the menu and raises AfterShow. The showing flag wraps that
' sequence so a Show arriving while one is under way does nothing.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Runtime.InteropServices

Namespace Controls
Friend Class ContextMenu
    Inherits System.Windows.Forms.ContextMenu

    ''' <summary>
    ''' Set by Show before show_menu runs and cleared only in show_menu's Finally, so it stays True
    ''' for the whole sequence and is reset even when showing throws.
    ''' </summary>
    Friend showing As Boolean

    <System.Security.SuppressUnmanagedCodeSecurity()>
    <DllImport("user32.dll")>
    Private Shared Function SetMenuItemBitmaps(
    ByVal hMenu As IntPtr,
    ByVal uPosition As UInt32,
    ByVal uFlags As UInt32,
    ByVal hBitmapUnchecked As IntPtr,
    ByVal hBitmapChecked As IntPtr) As Boolean
    End Function

    Private owner As Control

    Public Event BeforeShow()
    Public Event AfterShow()

    Private Sub apply_bitmaps(ByRef MenuItems As Menu.MenuItemCollection)
        Dim MenuHandle As IntPtr
        Try
            For Each item As System.Windows.Forms.MenuItem In MenuItems
                If TypeOf item Is MenuItem Then
                    MenuHandle = item.Parent.Handle
                    Dim menu_item As MenuItem = DirectCast(item, MenuItem)
                    If menu_item.unchecked_bitmap <> IntPtr.Zero Then _
                        SetMenuItemBitmaps(MenuHandle, Convert.ToUInt32(menu_item.Index), &H404, menu_item.unchecked_bitmap, menu_item.checked_bitmap)
                    menu_item = Nothing
                End If
                If item.MenuItems.Count Then apply_bitmaps(item.MenuItems)
            Next
        Finally
            MenuHandle = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Positions are the items' Index within menu_handle, and each item's own Handle is passed down
    ''' as the menu holding its children; an empty collection ends the recursion. An item with only
    ''' checked_bitmap set gets no bitmaps.
    ''' </summary>
    Private Sub set_bitmaps(ByVal menu_handle As IntPtr, ByRef MenuItems As Menu.MenuItemCollection)

        If MenuItems.Count Then

            For Each item As System.Windows.Forms.MenuItem In MenuItems
                If TypeOf item Is MenuItem Then
                    Dim cm_item As MenuItem = DirectCast(item, MenuItem)
                    If cm_item.unchecked_bitmap <> IntPtr.Zero Then _
                        SetMenuItemBitmaps(menu_handle, Convert.ToUInt32(cm_item.Index), &H404, cm_item.unchecked_bitmap, cm_item.checked_bitmap)
                    cm_item = Nothing
                End If
                set_bitmaps(item.Handle, item.MenuItems)
            Next

        End If

    End Sub

    Protected Overrides Sub OnPopup(ByVal e As EventArgs)
        MyBase.OnPopup(e)
        ' Runs after the base raises Popup, so items added by Popup handlers also get their
        ' bitmaps.
        set_bitmaps(Handle, MenuItems)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByRef source As Control)
        owner = source
    End Sub

    Private Sub show_menu(ByRef position As Point)

        Try

            Application.DoEvents()

            RaiseEvent BeforeShow()
            library.SetForegroundWindow(owner.Handle)
            MyBase.Show(owner, position)
            RaiseEvent AfterShow()

        Finally : showing = False : End Try

    End Sub


    Friend Overloads Sub Show(ByRef source As Control, ByRef position As Point)
        ' All three statements after Then belong to the single-line If, so a call while showing is
        ' True changes neither showing nor owner.
        If Not showing Then showing = True : owner = source : show_menu(position)
    End Sub


    ''' <summary>
    ''' owner must already be set, by the Control constructor or an earlier Show with a source.
    ''' </summary>
    Friend Overloads Sub Show(ByRef position As Point)
        If Not showing Then showing = True : show_menu(position)
    End Sub


End Class
End Namespace
