''' <summary>
''' Forces two garbage collections around a finalizer wait, so objects freed by finalizers are
''' reclaimed, then asks Windows to trim the process working set.
''' </summary>
Public Class MemoryOptimizer
    Public Declare Function SetProcessWorkingSetSize Lib "kernel32.dll" (hProcess As IntPtr, dwMinimumWorkingSetSize As IntPtr, dwMaximumWorkingSetSize As IntPtr) As Boolean

    Public Shared Sub FlushMemory()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        SetProcessWorkingSetSize(Process.GetCurrentProcess().Handle, CType(-1, IntPtr), CType(-1, IntPtr))
    End Sub
End Class
