' Declares the user32 and kernel32 functions and constants the app uses to show, hide, reorder and
' activate windows, flash the taskbar button and show timed message boxes. The declarations are
' thin pass-throughs: callers such as WindowController supply the window handles and combine the
' flag constants themselves. The FLASHWINFO structure is only filled by the two flash helpers at
' the end, which build it from scratch on every call and pass it to FlashWindowEx.
Imports System.Runtime.InteropServices

Module NativeMethods

    ' =============================================================
    '  API constants
    ' =============================================================

    '--- ShowWindow ---
    Friend Const SW_HIDE As Integer = 0
    Friend Const SW_SHOWNORMAL As Integer = 1
    ''' <summary>
    ''' SW_SHOWNOACTIVATE shows the window in its last size and position without taking focus,
    ''' unlike SW_SHOWNORMAL.
    ''' </summary>
    Friend Const SW_SHOWNOACTIVATE As Integer = 4
    Friend Const SW_MINIMIZE As Integer = 6
    Friend Const SW_RESTORE As Integer = 9

    '--- SetWindowPos ---
    Friend Const SWP_NOSIZE As UInteger = &H1UI
    ''' <summary>
    ''' These are bit flags meant to be combined with Or; with SWP_NOMOVE and SWP_NOSIZE set,
    ''' SetWindowPos ignores its X, Y, cx and cy arguments and only changes the z-order.
    ''' </summary>
    Friend Const SWP_NOMOVE As UInteger = &H2UI
    Friend Const SWP_NOREDRAW As UInteger = &H8UI
    Friend Const SWP_NOACTIVATE As UInteger = &H10UI

    ' Z-order anchors
    Friend ReadOnly HWND_TOPMOST As IntPtr = New IntPtr(-1)
    ''' <summary>
    ''' These are not real windows: -1 and -2 are special hWndInsertAfter values that place the
    ''' window in, or take it out of, the always-on-top band.
    ''' </summary>
    Friend ReadOnly HWND_NOTOPMOST As IntPtr = New IntPtr(-2)

    ' Flash window settings
    Friend Const FLASHW_STOP As UInteger = 0
    Friend Const FLASHW_CAPTION As UInteger = 1
    Friend Const FLASHW_TRAY As UInteger = 2
    Friend Const FLASHW_TIMER As UInteger = 4
    ''' <summary>
    ''' The flags are combined with Or; FLASHW_TIMERNOFG keeps flashing until the window comes to
    ''' the foreground, and its value already includes the FLASHW_TIMER bit (4 Or 8 = 12).
    ''' </summary>
    Friend Const FLASHW_TIMERNOFG As UInteger = 12


    ' =============================================================
    '  FLASHWINFO structure for taskbar flashing
    ' =============================================================
    Friend Structure FLASHWINFO
        ''' <summary>
        ''' Fields follow the native FLASHWINFO order, because a VB structure is laid out
        ''' sequentially by default; cbSize must hold the structure's byte size or the call is
        ''' rejected.
        ''' </summary>
        Public cbSize As UInteger
        Public hwnd As IntPtr
        Public dwFlags As UInteger
        Public uCount As UInteger
        Public dwTimeout As UInteger
    End Structure

    ' =============================================================
    '  SetWindowPos()
    ' =============================================================
    Friend Declare Function SetWindowPos Lib "user32.dll" _
                                (ByVal hWnd As IntPtr,
                                 ByVal hWndInsertAfter As IntPtr,
                                 ByVal X As Integer,
                                 ByVal Y As Integer,
                                 ByVal cx As Integer,
                                 ByVal cy As Integer,
                                 ByVal uFlags As UInteger) As Boolean

    ' =============================================================
    '  ShowWindow()
    ' =============================================================
    Friend Declare Function ShowWindow Lib "user32.dll" _
                                (ByVal hWnd As IntPtr,
                                 ByVal nCmdShow As Integer) As Boolean

    ' =========================================
    ' Direct foreground activation
    ' =========================================
    Friend Declare Function GetForegroundWindow Lib "user32.dll" _
                                Alias "GetForegroundWindow" _
                                () As IntPtr

    ''' <summary>
    ''' Returns the id of the thread that created the window; the process id comes back through the
    ''' ByRef argument.
    ''' </summary>
    Friend Declare Function GetWindowThreadProcessId Lib "user32.dll" _
                               (ByVal hWnd As IntPtr,
                                ByRef processId As Integer) As Integer

    ''' <summary>
    ''' The empty body is never run: with DllImport the runtime binds the call to the named kernel32
    ''' export.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetCurrentThreadId")>
    Friend Function GetCurrentThreadId() As Integer
    End Function

    ''' <summary>
    ''' Joins or separates the input state of two threads, so every call with fAttach True has to be
    ''' paired with a later call passing False.
    ''' </summary>
    Friend Declare Function AttachThreadInput Lib "user32.dll" _
                               (ByVal idAttach As Integer,
                                ByVal idAttachTo As Integer,
                                ByVal fAttach As Boolean) As Boolean
    ' =========================================

    ' =============================================================
    '  FlashWindowEx()   (taskbar flash support)
    ' =============================================================
    Friend Declare Function FlashWindowEx Lib "user32.dll" _
                                (ByRef pwfi As FLASHWINFO) As Boolean

    ' =============================================================
    '  MessageBoxTimeout()  (timed modal messages)
    ' =============================================================
    Friend Declare Auto Function MessageBoxTimeout Lib "user32.dll" _
                                (ByVal hWnd As IntPtr,
                                  ByVal lpText As String,
                                  ByVal lpCaption As String,
                                  ByVal uType As UInteger,
                                  ByVal wLanguageId As UShort,
                                  ByVal dwMilliseconds As UInteger) As Integer

    ' =============================================================
    '  Helper: Flash taskbar attention animation (silent, safe)
    ' =============================================================
    Friend Sub FlashTaskbar(ByVal hwnd As IntPtr)
        ' Assigning Nothing zeroes every field before the needed ones are set.
        Dim fw As FLASHWINFO = Nothing
        fw.cbSize = CUInt(Runtime.InteropServices.Marshal.SizeOf(GetType(FLASHWINFO)))
        fw.hwnd = hwnd
        ' Flashes only the taskbar button, not the caption, and keeps doing so until the window
        ' reaches the foreground; a count and timeout of 0 leave the timing to the default cursor
        ' blink rate.
        fw.dwFlags = FLASHW_TRAY Or FLASHW_TIMERNOFG
        fw.uCount = 0
        fw.dwTimeout = 0
        ' The Boolean result tells whether the window was active before the call, not whether the
        ' call worked, and it is not used here.
        FlashWindowEx(fw)
    End Sub

    ' =============================================================
    '  Helper: Stop taskbar flashing
    ' =============================================================
    Friend Sub StopTaskbarFlash(ByVal hwnd As IntPtr)
        Dim fw As FLASHWINFO = Nothing
        fw.cbSize = CUInt(Runtime.InteropServices.Marshal.SizeOf(GetType(FLASHWINFO)))
        fw.hwnd = hwnd
        ' FLASHW_STOP ends any flashing started by FlashTaskbar and returns the window to its
        ' normal state.
        fw.dwFlags = FLASHW_STOP
        fw.uCount = 0
        fw.dwTimeout = 0

        FlashWindowEx(fw)
    End Sub


End Module
