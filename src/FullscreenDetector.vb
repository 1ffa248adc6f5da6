' Decides whether the foreground window covers the whole monitor it sits on, by comparing its
' window rectangle from user32 with that screen's bounds.
Imports System.Runtime.InteropServices

Public Class FullscreenDetector
    <StructLayout(LayoutKind.Sequential)>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    Public Declare Function GetForegroundWindow Lib "user32" () As IntPtr

    Public Declare Function GetWindowRect Lib "user32" (hWnd As IntPtr, ByRef lpRect As RECT) As Boolean

    Public Shared Function IsForegroundFullscreen() As Boolean
        Dim hWnd As IntPtr = GetForegroundWindow()
        Dim rect As RECT

        If hWnd = IntPtr.Zero Then Return False
        If Not GetWindowRect(hWnd, rect) Then Return False

        ' The window is compared with its own monitor, so a 1920x1080 window on a 1920x1080
        ' monitor counts, while a window 1040 px high on a 1080 px screen does not.
        Dim screenBounds As Rectangle = Screen.FromHandle(hWnd).Bounds
        Dim width As Integer = rect.Right - rect.Left
        Dim height As Integer = rect.Bottom - rect.Top

        ' Treat as fullscreen if both width and height are within 4px of the screen size
        Dim widthMatch As Boolean = Math.Abs(width - screenBounds.Width) <= 4
        Dim heightMatch As Boolean = Math.Abs(height - screenBounds.Height) <= 4

        Return widthMatch AndAlso heightMatch
    End Function
End Class
