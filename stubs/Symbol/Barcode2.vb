' Stands in for the handheld's scanner SDK, Symbol.Barcode2 (a device). Scans come from the shared
' queue Barcode2.Scans, which a test fills or the file named by GALAXYTRACK_SCANS feeds (one scan a
' line; lines added later are taken too). An armed scanner takes the next one and raises OnScan on
' the thread that created it.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Threading

Namespace Symbol.Barcode2

    Public Enum Results
        SUCCESS
        E_CANCEL
        WAIT
        E_TIMEOUT
        E_ACCESSDENIED
    End Enum

    Public Enum State
        Stopped
        Stopping
        Ready
    End Enum

    Public Class ScanData
        Public ReadOnly Result As Results
        Public ReadOnly Text As String
        Public Sub New(ByVal result As Results, ByVal text As String)
            Me.Result = result
            Me.Text = text
        End Sub
    End Class

    Public Class ScanDataCollection
        Private ReadOnly mItems As New List(Of ScanData)
        Public Sub New(ByVal ParamArray items() As ScanData)
            mItems.AddRange(items)
        End Sub
        Public ReadOnly Property GetFirst() As ScanData
            Get
                Return mItems(0)
            End Get
        End Property
    End Class

    Public Class StatusData
        Public ReadOnly State As State
        Public Sub New(ByVal state As State)
            Me.State = state
        End Sub
    End Class

    Public Class Barcode2
        Implements IDisposable

        Public Shared ReadOnly Scans As New ConcurrentQueue(Of String)
        Private Shared sFileLinesTaken As Integer

        Public Delegate Sub OnScanEventHandler(ByVal scanDataCollection As ScanDataCollection)
        Public Delegate Sub OnStatusEventHandler(ByVal statusData As StatusData)
        Public Event OnScan As OnScanEventHandler
        Public Event OnStatus As OnStatusEventHandler

        Private ReadOnly mContext As SynchronizationContext = SynchronizationContext.Current
        Private mTimer As Timer
        Private mArmed As Boolean

        Public Sub Enable()
            mTimer = New Timer(AddressOf Poll, Nothing, 100, 100)
        End Sub

        Public Sub Scan()
            mArmed = True
            Post(Sub() RaiseEvent OnStatus(New StatusData(State.Ready)))
        End Sub

        Public Sub ScanCancel()
            If Not mArmed Then Return
            mArmed = False
            Post(Sub() RaiseEvent OnStatus(New StatusData(State.Stopped)))
        End Sub

        Public Sub Disable()
            mArmed = False
            If mTimer IsNot Nothing Then mTimer.Dispose()
            mTimer = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Disable()
        End Sub

        Private Sub Poll(ByVal state As Object)
            If Not mArmed Then Return
            Dim text As String = Nothing
            SyncLock Scans
                Dim path = Environment.GetEnvironmentVariable("GALAXYTRACK_SCANS")
                If Scans.IsEmpty AndAlso File.Exists(path) Then
                    Try
                        Dim lines = File.ReadAllLines(path)
                        For i = sFileLinesTaken To lines.Length - 1
                            If lines(i).Trim() <> "" Then Scans.Enqueue(lines(i).Trim())
                        Next
                        sFileLinesTaken = lines.Length
                    Catch ex As IOException
                    End Try
                End If
                If Not Scans.TryDequeue(text) Then Return
            End SyncLock
            mArmed = False
            Post(Sub() RaiseEvent OnScan(New ScanDataCollection(New ScanData(Results.SUCCESS, text))))
        End Sub

        Private Sub Post(ByVal raise As Action)
            If mContext Is Nothing Then raise() Else mContext.Post(Sub(o) raise(), Nothing)
        End Sub
    End Class

End Namespace
