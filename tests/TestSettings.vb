Imports System.Net
Imports System.Net.Sockets

' The tag field, the client's endpoint and CoreControl's spool folder are shared by the whole
' process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestSupport

    ''' <summary>A port of 127.0.0.1 that nothing listens on.</summary>
    Public Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ''' <summary>True once the condition holds, polled every 50 ms for at most ms milliseconds.</summary>
    Public Function WaitFor(ByVal condition As Func(Of Boolean), ByVal ms As Integer) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Do
            If condition() Then Return True
            Threading.Thread.Sleep(50)
        Loop While sw.ElapsedMilliseconds < ms
        Return False
    End Function

End Module
