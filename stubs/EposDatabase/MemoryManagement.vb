' Stand-in for the maker's EposDatabase library, which cannot be had: memory flushing, written
' from its callers.
Public Class MemoryManagement
    Public Shared Sub FlushAllMemory()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub
End Class
