' Manages one owner form's monitor placement, z-order, visibility, activation and tab repainting.
' ApplyInitialPlacement centers the form on the primary screen before its handle exists.
' MoveToPreferredScreenAfterStartup later re-centers it on the monitor named in the settings'
' LastMonitorDeviceName and falls back to the primary screen. BeginShutdown sets a flag that makes
' activation and tab-repair calls return early. The topmost and visibility methods read
' _owner.Handle without checks, so they need a live, undisposed owner.
Imports System.ComponentModel

Public Class WindowController
    Private ReadOnly _owner As Form
    Private _settings As AppSettings
    Private _initialScreen As Screen
    Private _preferredScreen As Screen
    ''' <summary>
    ''' Makes ApplyInitialPlacement run at most once.
    ''' </summary>
    Private _initialPlacementApplied As Boolean
    Private _isShuttingDown As Boolean

    Public Sub New(owner As Form, settings As AppSettings)
        _owner = owner
        _settings = settings
    End Sub

    ' ==============================
    '  Multi-monitor helpers
    ' ==============================
    Public Sub ApplyInitialPlacement(f As Form)

        ' Skipped once the form's handle exists, because by then the window has been placed.
        If _initialPlacementApplied OrElse f.IsHandleCreated Then Return

        _initialPlacementApplied = True

        ' Keep AppSettings monitor fields untouched here.

        _initialScreen = Screen.PrimaryScreen
        _preferredScreen = GetPreferredScreen()

        ' Manual start position makes Windows honor Location instead of choosing its own default
        ' position.
        f.StartPosition = FormStartPosition.Manual

        ' Temporary pre-creation placement only.
        Dim wa = _initialScreen.WorkingArea
        ' Centers using integer division; a 1920x1040 working area at (0,0) and an 800x600 form
        ' give (560, 220).
        f.Location = New Point(
            wa.Left + (wa.Width - f.Width) \ 2,
            wa.Top + (wa.Height - f.Height) \ 2
        )
    End Sub

    Public Sub MoveToPreferredScreenAfterStartup(f As Form)
        If f Is Nothing OrElse f.IsDisposed Then Return

        Dim preferredScreen = GetPreferredScreen()
        ' When the saved monitor is missing or is the primary screen, the form stays where
        ' ApplyInitialPlacement put it.
        If preferredScreen Is Screen.PrimaryScreen Then Return

        Dim wa = preferredScreen.WorkingArea
        f.Location = New Point(
            wa.Left + (wa.Width - f.Width) \ 2,
            wa.Top + (wa.Height - f.Height) \ 2
        )
    End Sub

    Public Function GetCurrentMonitorDeviceName() As String
        If _owner IsNot Nothing AndAlso _owner.IsHandleCreated Then
            ' Screen.FromHandle reports the monitor that holds the largest part of the window;
            ' before the handle exists, the primary screen is reported instead.
            Return Screen.FromHandle(_owner.Handle).DeviceName
        End If

        Return Screen.PrimaryScreen?.DeviceName
    End Function

    ''' <summary>
    ''' Blank or whitespace names skip the search, and a name with no matching monitor (for example
    ''' an unplugged one) falls back to the primary screen.
    ''' </summary>
    Public Function GetScreenFromDeviceName(deviceName As String) As Screen
        If Not String.IsNullOrWhiteSpace(deviceName) Then
            For Each screen As Screen In Screen.AllScreens
                If screen.DeviceName = deviceName Then
                    Return screen
                End If
            Next
        End If

        Return Screen.PrimaryScreen
    End Function

    Public Function GetPreferredScreen() As Screen

        ' Needs _settings to be set; a Nothing settings object makes this throw.
        Dim deviceName = _settings.LastMonitorDeviceName

        If Not String.IsNullOrEmpty(deviceName) Then
            Dim match = Screen.AllScreens.FirstOrDefault(Function(s) s.DeviceName = deviceName)

            If match IsNot Nothing Then
                Return match
            End If
        End If

        Return Screen.PrimaryScreen
    End Function

    ' ==============================
    '  Topmost control
    ' ==============================
    Public Sub MakeTopmost()
        ' NOACTIVATE and NOREDRAW change only the z-order, without taking focus or repainting.
        NativeMethods.SetWindowPos(
            _owner.Handle,
            NativeMethods.HWND_TOPMOST,
            0, 0, 0, 0,
            NativeMethods.SWP_NOMOVE Or NativeMethods.SWP_NOSIZE Or NativeMethods.SWP_NOACTIVATE Or NativeMethods.SWP_NOREDRAW
        )
    End Sub

    Public Sub RemoveTopmost()
        NativeMethods.SetWindowPos(
            _owner.Handle,
            NativeMethods.HWND_NOTOPMOST,
            0, 0, 0, 0,
            NativeMethods.SWP_NOMOVE Or NativeMethods.SWP_NOSIZE Or NativeMethods.SWP_NOACTIVATE Or NativeMethods.SWP_NOREDRAW
        )
    End Sub

    ' ==============================
    '  Visibility control
    ' ==============================
    Public Sub ShowNormal()
        NativeMethods.ShowWindow(_owner.Handle, NativeMethods.SW_SHOWNORMAL)
    End Sub

    Public Sub ShowNoActivate()
        NativeMethods.ShowWindow(_owner.Handle, NativeMethods.SW_SHOWNOACTIVATE)
    End Sub

    Public Sub Hide()
        NativeMethods.ShowWindow(_owner.Handle, NativeMethods.SW_HIDE)
    End Sub

    ' ==============================
    '  Activation logic (WinForms Activate + native foreground assist)
    ' ==============================
    Public Sub ActivateSafely(Optional target As Form = Nothing)

        ' Once shutdown has begun, focus is never taken.
        If _isShuttingDown Then Return

        Dim f = If(target, _owner)
        If f Is Nothing OrElse f.IsDisposed OrElse Not f.IsHandleCreated Then Return

        Dim foreground = NativeMethods.GetForegroundWindow()
        Dim pid As Integer
        ' The thread that owns the current foreground window; pid is filled in but not needed
        ' here.
        Dim foregroundThread As Integer = NativeMethods.GetWindowThreadProcessId(foreground, pid)
        Dim ourThread As Integer = NativeMethods.GetCurrentThreadId()

        ' Joining our input queue to the foreground thread lets Activate take focus where Windows
        ' would otherwise refuse a foreground change.
        NativeMethods.AttachThreadInput(foregroundThread, ourThread, True)

        Try
            f.BringToFront()
            f.Activate()
        Finally
            ' Detaching in Finally keeps the two threads from staying joined if BringToFront or
            ' Activate throws.
            NativeMethods.AttachThreadInput(foregroundThread, ourThread, False)
        End Try
    End Sub

    Public Sub InterruptForeground()

        If _isShuttingDown Then Return
        If _owner Is Nothing OrElse _owner.IsDisposed OrElse Not _owner.IsHandleCreated Then Return

        ' A brief topmost lift raises the window above all others for ActivateSafely; unlike
        ' MakeTopmost, these calls omit NOACTIVATE and NOREDRAW.
        NativeMethods.SetWindowPos(
            _owner.Handle,
            NativeMethods.HWND_TOPMOST,
            0, 0, 0, 0,
            NativeMethods.SWP_NOMOVE Or NativeMethods.SWP_NOSIZE
        )

        ActivateSafely()

        ' Leaving the always-on-top band again keeps the window from staying above other apps
        ' after it has been activated.
        NativeMethods.SetWindowPos(
            _owner.Handle,
            NativeMethods.HWND_NOTOPMOST,
            0, 0, 0, 0,
            NativeMethods.SWP_NOMOVE Or NativeMethods.SWP_NOSIZE
        )
    End Sub

    Public Sub BeginShutdown()
        ' One-way switch: nothing in this class clears it.
        _isShuttingDown = True
    End Sub

    ''' <summary>
    ''' Repairs a known WinForms issue where tab headers/pages can become blank
    ''' after a topmost/minimized overlay is shown, even though the content pages
    ''' still exist at runtime.
    ''' </summary>
    Public Sub FixTabControlsAfterOverlay()

        If _isShuttingDown Then Return
        If _owner Is Nothing OrElse _owner.IsDisposed OrElse Not _owner.IsHandleCreated Then Return

        FixTabControlsRecursive(_owner)
    End Sub

    ''' <summary>
    ''' Depth-first walk over every nested control, so tab controls inside panels or other tabs are
    ''' reached too.
    ''' </summary>
    Private Sub FixTabControlsRecursive(ctrl As Control)

        If _isShuttingDown Then Return
        If ctrl Is Nothing OrElse ctrl.IsDisposed Then Return

        If TypeOf ctrl Is TabControl Then
            ForceTabControlRepaint(DirectCast(ctrl, TabControl))
        End If

        For Each child As Control In ctrl.Controls
            FixTabControlsRecursive(child)
        Next
    End Sub

    Private Sub ForceTabControlRepaint(tc As TabControl)

        If tc Is Nothing OrElse tc.IsDisposed OrElse tc.TabPages.Count = 0 Then Return

        ' Kept so the user's selected tab can be restored after every page has been cycled
        ' through.
        Dim originalIndex = tc.SelectedIndex

        tc.SuspendLayout()

        Try
            ' Selecting each page in turn makes it lay out and paint, and Update paints it
            ' synchronously; any SelectedIndexChanged handlers run once per page.
            For i = 0 To tc.TabPages.Count - 1
                tc.SelectedIndex = i
                tc.TabPages(i).Invalidate(True)
                tc.TabPages(i).Update()
            Next

            tc.SelectedIndex = originalIndex
        Finally
            ' In Finally so that layout is resumed and the control repainted even if a selection
            ' handler throws.
            tc.ResumeLayout(True)
            tc.Invalidate(True)
            tc.Update()
        End Try
    End Sub

    Public Sub UpdateSettings(settings As AppSettings)
        _settings = settings
        ' Only refreshes the cached screen from the new settings; the window is not moved.
        _preferredScreen = GetPreferredScreen()
    End Sub

End Class
