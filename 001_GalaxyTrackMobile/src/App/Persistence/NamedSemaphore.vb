' Wraps a native named semaphore as a WaitHandle, so the usual WaitOne calls block on it. The
' constructor obtains the handle through NativeMethods.CreateSemaphore and gives it to the base
' class, and Release returns counts through ReleaseSemaphore.
Imports System.Threading
Namespace App.Persistence
Friend NotInheritable Class NamedSemaphore

#Region "NamedSemaphore inherits"
    Inherits WaitHandle
#End Region

#Region "NamedSemaphore Declarations"
    Friend Sub New(ByVal initialCount As Int32, ByVal maximumCount As Int32, ByVal name As String)
        Dim semaphoreHandle As IntPtr = NativeMethods.CreateSemaphore(IntPtr.Zero, initialCount, maximumCount, name)
        ' Setting the base Handle is what makes WaitHandle's wait methods act on this semaphore.
        MyBase.Handle = semaphoreHandle
    End Sub
#End Region

#Region "NamedSemaphore Methods"
    Friend Function Release() As Int32
        ' Releases one slot and returns the count from before the release.
        Return Release(1)
    End Function
    Friend Function Release(ByVal releaseCount As Int32) As Int32
        ' Timeout.Infinite (-1) is only an initial value; a successful call overwrites it with the
        ' previous count.
        Dim previousCount As Int32 = Timeout.Infinite
        If (Not NativeMethods.ReleaseSemaphore(MyBase.Handle, releaseCount, previousCount)) Then
            Throw New Exception()
        End If
        Return previousCount
    End Function
#End Region

End Class
End Namespace
