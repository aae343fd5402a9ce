Imports System.Runtime.InteropServices
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Windows.Forms.VisualStyles
Imports System.Threading
Imports GalroLix.Shaders


Partial Module library
    ''' <summary>
    ''' Sequential layout keeps these four bytes in their declared order, four bytes in all, so the
    ''' structure matches what native code reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure BLENDFUNCTION
        Dim BlendOp, BlendFlags, SourceConstantAlpha, AlphaFormat As Byte
    End Structure

    ''' <summary>
    ''' Negative offsets select the style (-16) and extended style (-20) values of a window, as the
    ''' Win32 GetWindowLong family expects.
    ''' </summary>
    Public Enum gwl As Integer
        style = -16
        exstyle = -20
    End Enum

    ''' <summary>
    ''' Each member is a single bit of a window style value, so members combine with Or and are
    ''' tested with And.
    ''' </summary>
    Public Enum style_flag As Long
        layered = &H80000
        minimized = &H20000000
        tool_window = &H80
        clickthrough = &H20
        noactivate = &H8000000
        app = &H40000
    End Enum

    ''' <summary>
    ''' Flags combine with Or. Because none is zero, it sets no bit, and testing any value with And
    ''' against it always gives zero.
    ''' </summary>
    <Flags()> Friend Enum thumbnail_flag As Integer
        none = 0
        close = &H2
        minimize = &H4
        show = &H8
    End Enum

    <Flags()> Private Enum WTA_flags As Integer
        NODRAWCAPTION = &H1
        NODRAWICON = &H2
        NOSYSMENU = &H4
        NOMIRRORHELP = &H8
    End Enum

    Public Enum window_state As Integer
        minimized = 0
        maximized = 1
        normal = 2
    End Enum
    Public Enum ShowWindowFlags As Integer
        Hide = &H0
        Force_minimize = &HB 'SW_FORCEMINIMIZE
    End Enum

    ''' <summary>
    ''' Field order follows the native MINMAXINFO layout. notUsed holds the first slot so the later
    ''' fields land at the right offsets.
    ''' </summary>
    Public Structure MinMaxInfo
' ReSharper disable FieldCanBeMadeReadOnly.Global
        Friend notUsed As Point
        Friend MaxSize As Point
        Friend MaxPosition As Point
        Friend MinTrackSize As Point
        Friend MaxTrackSize As Point
' ReSharper restore FieldCanBeMadeReadOnly.Global
    End Structure

    ''' <summary>
    ''' Allows the implementing object to be locked (asynchronously)
    ''' </summary>
    Public Interface ILockable
        ''' <summary>
        ''' release a lock. If the lock is owned by another thread, this call will fail.
        ''' </summary>
        Sub Release()
        ''' <summary>
        ''' aquire a lock. WARNING: this call is synchronous (as opposed to most of the interface) and can cause this thread to block if the lock cannot be aquired!
        ''' </summary>
        Function Aquire() As Boolean
        ''' <summary>
        ''' try to aquire a lock until the amount of wait time has elapsed. if fails, returns false. if successful, returns true and locks the object. WARNING: will throw an error if the amount of milliseconds will exceed <see cref="Integer.MaxValue"/>  
        ''' </summary>
        Function TryAquire(Optional ByVal millisecondsTimeout As Integer = 0) As Boolean
        ''' <summary>
        ''' wait for an update. WARNING: will throw an error if the amount of milliseconds will exceed <see cref="Integer.MaxValue"/>  
        ''' </summary>
        Function WaitForUpdate(Optional ByVal millisecondsTimeout As Integer = -1) As Boolean
        ''' <summary>
        ''' wait for an update. releases the lock. WARNING: will throw an error if the amount of milliseconds will exceed <see cref="Integer.MaxValue"/>  
        ''' </summary>
        Function WaitForUpdateDontReaquire(Optional ByVal millisecondsTimeout As Integer = -1) As Boolean
        ''' <summary>
        ''' a stub method. Call this when the object is updated. Pulses the lock.
        ''' </summary>
        Sub Updated()
    End Interface

End Module
