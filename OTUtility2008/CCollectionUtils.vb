Option Strict Off
Option Explicit On

Public Class CCollectionUtils

    ''' <summary>Runs a full garbage collection and waits for pending finalizers (Debug > Force GC).</summary>
    Public Shared Sub ForceGC()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

End Class
