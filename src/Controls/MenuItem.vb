' Adds native bitmap handles that ContextMenu applies to the item on popup.
Namespace Controls
Friend Class MenuItem
    Inherits System.Windows.Forms.MenuItem

    Friend unchecked_bitmap As IntPtr,
           checked_bitmap As IntPtr

End Class
End Namespace
