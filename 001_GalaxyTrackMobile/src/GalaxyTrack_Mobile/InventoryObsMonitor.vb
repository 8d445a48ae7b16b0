Imports RenleTro.Logger
Imports RenleTro.Threading
Imports RenleTro.GalaxyTrack.IxreLia.Core

Namespace GalaxyTrack_Mobile
''' <summary>
''' Stores each inventory observation in the local database, and on its own thread posts the
''' unposted ones to the host, marks them sent and purges old rows.
''' </summary>
Public Class InventoryObsMonitor
    Inherits ThreadManager

    ''' <summary>
    ''' Time between posting passes; the wait ends early when ShutdownEvent is signalled.
    ''' </summary>
    Private Const kPostIntervalMs As Integer = 5000
    ''' <summary>
    ''' The purge cutoff is now minus 7 days, so a pass run at 10:00 on the 8th uses 10:00 on the
    ''' 1st.
    ''' </summary>
    Private Const kKeepDays As Integer = 7

    Private ReadOnly mHostControl As CoreControl
    Private ReadOnly mDb As New DBManager()
    ''' <summary>
    ''' Serialises every use of mDb between callers of LogInventoryObservation and the monitor
    ''' thread.
    ''' </summary>
    Private ReadOnly mDbLock As New Object()

    Public Sub New(ByVal HostCtrl As CoreControl)
        mHostControl = HostCtrl
    End Sub

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "InventoryObsMonitor"
        End Get
    End Property

    Public Function LogInventoryObservation(ByVal InvObs As InventoryObservation) As Boolean
        SyncLock mDbLock
            Return mDb.InsertInventoryObservation(InvObs)
        End SyncLock
    End Function

    Protected Overrides Sub ThreadMain()
        ' Posts once at once, then every 5 seconds; WaitOne returns True on shutdown, which ends
        ' the loop, and the database is closed only after the last pass.
        Do
            PostObservations()
        Loop Until ShutdownEvent.WaitOne(kPostIntervalMs, False)
        SyncLock mDbLock
            mDb.Close()
        End SyncLock
    End Sub

    Private Sub PostObservations()
        Dim unposted As Queue(Of InventoryObservation) = Nothing
        ' The lock covers only the read, so host sends run without holding it and do not block
        ' LogInventoryObservation; a failed read ends the pass and skips the purge.
        SyncLock mDbLock
            If Not mDb.GetUnpostedObservations(unposted) Then
                Return
            End If
        End SyncLock
        For Each obs As InventoryObservation In unposted
            Dim reply As CoreResponse = Nothing
            If Not mHostControl.SendInventoryObservation(obs, reply) Then
                AppLogger.LogMsg(LogLevel.Info, "Inventory observation not posted: {0}", reply.ErrMsg)
                ' The first failed send ends the loop, so that row and later ones stay unposted
                ' for the next pass, while rows sent before it are already marked.
                Exit For
            End If
            SyncLock mDbLock
                ' Each row is marked sent right after its own send succeeds.
                mDb.UpdateSentTime(obs.Identkey)
            End SyncLock
        Next
        Dim purged As Integer = 0
        SyncLock mDbLock
            mDb.PurgeObservations(DateTime.Now.AddDays(-kKeepDays), purged)
        End SyncLock
    End Sub
End Class
End Namespace
