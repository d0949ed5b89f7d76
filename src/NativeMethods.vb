' Exposes the Win32 calls that bring a window to the foreground and get the console window.
Imports System.Runtime.InteropServices
Public Module NativeMethods
    <DllImport("user32.dll")>
    Public Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Public Function GetConsoleWindow() As IntPtr
    End Function
End Module
