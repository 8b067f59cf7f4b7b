' The user32 call of a message loop. Off Windows, the stand-in stubs/user32.c answers it.
Friend Module NativeMethods

    <StructLayout(LayoutKind.Sequential)>
    Friend Structure MSG
        Public hwnd As IntPtr
        Public message As Integer
        Public wParam As IntPtr
        Public lParam As IntPtr
        Public time As Integer
        Public x As Integer
        Public y As Integer
    End Structure

    Friend Declare Auto Function GetMessage Lib "user32.dll" (ByRef msg As MSG, ByVal hwnd As IntPtr,
        ByVal min As Integer, ByVal max As Integer) As Boolean

End Module
