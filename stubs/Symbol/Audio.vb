' Stands in for the handheld's sound SDK, Symbol.Audio (a device). It plays nothing: a Controller
' remembers the last wave file it was asked to play and how many plays it was asked for, until it
' is disposed.
Namespace Symbol.Audio

    Public Enum AudioType
        Wave
    End Enum

    Public Class Device
        Public ReadOnly Name As String
        Public ReadOnly DeviceClass As String
        Public ReadOnly AudioType As AudioType
        Public Sub New(ByVal name As String, ByVal deviceClass As String, ByVal audioType As AudioType)
            Me.Name = name
            Me.DeviceClass = deviceClass
            Me.AudioType = audioType
        End Sub
    End Class

    Public Class Controller
        Implements IDisposable
        Private mPlayCount As Integer
        Private mDisposed As Boolean

        Public Sub New(ByVal device As Device)
        End Sub

        Public ReadOnly Property PlayCount() As Integer
            Get
                Return mPlayCount
            End Get
        End Property

        Public Sub PlayWaveFile(ByVal fileName As String)
            SyncLock Me
                If mDisposed Then Return
                mPlayCount += 1
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mDisposed = True
        End Sub
    End Class

End Namespace
