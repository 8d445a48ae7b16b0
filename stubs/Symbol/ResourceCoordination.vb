' Stands in for the handheld's trigger SDK, Symbol.ResourceCoordination (a device). The trigger is
' the F5 key, held down in any window of the program's UI thread (a message filter), or a call to
' TriggerDevice.Press/Release. Stage2Notify is raised on the thread that created the Trigger.
Imports System.Threading
Imports System.Windows.Forms

Namespace Symbol.ResourceCoordination

    Public Enum TriggerState
        Released
        Pressed
    End Enum

    Public Class TriggerEventArgs
        Inherits EventArgs
        Public ReadOnly NewState As TriggerState
        Public Sub New(ByVal newState As TriggerState)
            Me.NewState = newState
        End Sub
    End Class

    Public Class TriggerDevice
        Public Const TriggerKey As Keys = Keys.F5
        Private Shared ReadOnly sAvailable() As TriggerDevice = {New TriggerDevice()}
        Friend ReadOnly Users As New List(Of Trigger)
        Private mState As TriggerState = TriggerState.Released

        Public Shared ReadOnly Property AvailableTriggers() As TriggerDevice()
            Get
                Return sAvailable
            End Get
        End Property

        Public Sub Press()
            SetState(TriggerState.Pressed)
        End Sub

        Public Sub Release()
            SetState(TriggerState.Released)
        End Sub

        Private Sub SetState(ByVal newState As TriggerState)
            Dim users() As Trigger
            SyncLock Me.Users
                If mState = newState Then Return
                mState = newState
                users = Me.Users.ToArray()
            End SyncLock
            For Each t In users
                t.Notify(newState)
            Next
        End Sub
    End Class

    Public Class Trigger
        Implements IDisposable, IMessageFilter

        Public Delegate Sub TriggerEventHandler(ByVal sender As Object, ByVal e As TriggerEventArgs)
        Public Event Stage2Notify As TriggerEventHandler

        Private ReadOnly mDevice As TriggerDevice
        Private ReadOnly mContext As SynchronizationContext = SynchronizationContext.Current

        Public Sub New(ByVal device As TriggerDevice)
            mDevice = device
            SyncLock device.Users
                device.Users.Add(Me)
            End SyncLock
            Application.AddMessageFilter(Me)
        End Sub

        ' This stand-in never opens the trigger for one user alone.
        Public ReadOnly Property IsExclusive() As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsStage2Supported() As Boolean
            Get
                Return True
            End Get
        End Property

        ' In use when another open Trigger shares the device.
        Public ReadOnly Property IsStage2InUse() As Boolean
            Get
                SyncLock mDevice.Users
                    Return mDevice.Users.Count > 1
                End SyncLock
            End Get
        End Property

        Friend Sub Notify(ByVal newState As TriggerState)
            Dim e As New TriggerEventArgs(newState)
            If mContext Is Nothing Then
                RaiseEvent Stage2Notify(Me, e)
            Else
                mContext.Send(Sub(o) RaiseEvent Stage2Notify(Me, e), Nothing)
            End If
        End Sub

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            Const WM_KEYDOWN = &H100, WM_KEYUP = &H101
            If (m.Msg <> WM_KEYDOWN AndAlso m.Msg <> WM_KEYUP) OrElse m.WParam.ToInt32() <> TriggerDevice.TriggerKey Then Return False
            If m.Msg = WM_KEYDOWN Then mDevice.Press() Else mDevice.Release()
            Return True
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Application.RemoveMessageFilter(Me)
            SyncLock mDevice.Users
                mDevice.Users.Remove(Me)
            End SyncLock
        End Sub
    End Class

End Namespace
