Imports System.Runtime.InteropServices

Public Class IdleTracker
    <StructLayout(LayoutKind.Sequential)>
    Private Structure LASTINPUTINFO
        Public cbSize As UInteger
        Public dwTime As UInteger
    End Structure

    Private Declare Function GetLastInputInfo Lib "user32.dll" (ByRef plii As LASTINPUTINFO) As Boolean

    ''' <summary>
    ''' Milliseconds since the last user input: the tick count less the tick of the last input,
    ''' both taken as unsigned 32-bit values so the difference survives the tick count's wrap.
    ''' </summary>
    Public Shared ReadOnly Property IdleTimeMs As Long
        Get
            Dim info As LASTINPUTINFO = Nothing
            info.cbSize = CUInt(Marshal.SizeOf(GetType(LASTINPUTINFO)))
            If Not GetLastInputInfo(info) Then Return 0
            Return ((Environment.TickCount And &HFFFFFFFFL) - info.dwTime) And &HFFFFFFFFL
        End Get
    End Property
End Class
