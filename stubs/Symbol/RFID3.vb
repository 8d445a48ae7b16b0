' Stands in for the handheld's own reader, Symbol.RFID3 (a device), for tag locationing. While
' locating, every 200 ms it reads the tag field (the file named by GALAXYTRACK_TAGFIELD, default
' tagfield.txt in the working folder; per line: PC+EPC hex, TID hex, antenna, peak RSSI, relative
' distance) and reports the tag with the sought EPC hex and its relative distance.
Imports System.IO
Imports System.Threading

Namespace Symbol.RFID3

    Public Enum OPERATION_QUALIFER
        C1G2_OPERATION
    End Enum

    Public Class AntennaInfo
        Public ReadOnly AntennaID() As UShort
        Public ReadOnly OperationQualifier() As OPERATION_QUALIFER
        Public Sub New(ByVal antennaID() As UShort, ByVal operationQualifier() As OPERATION_QUALIFER)
            Me.AntennaID = antennaID
            Me.OperationQualifier = operationQualifier
        End Sub
    End Class

    Public Class OperationFailureException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class LocationInfo
        Public ReadOnly RelativeDistance As Short
        Public Sub New(ByVal relativeDistance As Short)
            Me.RelativeDistance = relativeDistance
        End Sub
    End Class

    Public Class TagData
        Public ReadOnly LocationInfo As LocationInfo
        Public Sub New(ByVal location As LocationInfo)
            Me.LocationInfo = location
        End Sub
        Public ReadOnly Property ContainsLocationInfo() As Boolean
            Get
                Return LocationInfo IsNot Nothing
            End Get
        End Property
    End Class

    Public Class Events
        Public Enum STATUS_EVENT_TYPE
            ACCESS_START_EVENT
            ACCESS_STOP_EVENT
            ANTENNA_EVENT
            BUFFER_FULL_EVENT
            BUFFER_FULL_WARNING_EVENT
            DISCONNECTION_EVENT
            GPI_EVENT
            HANDHELD_TRIGGER_EVENT
            INVENTORY_START_EVENT
            INVENTORY_STOP_EVENT
        End Enum

        ''' <summary>
        ''' Carries no data, where the Symbol.RFID3 read event hands over the tag read; here tags
        ''' can only be taken through Actions.GetReadTags.
        ''' </summary>
        Public Class ReadEventArgs
            Inherits EventArgs
        End Class

        Public Class StatusEventData
            Public ReadOnly StatusEventType As STATUS_EVENT_TYPE
            Public Sub New(ByVal type As STATUS_EVENT_TYPE)
                StatusEventType = type
            End Sub
        End Class

        Public Class StatusEventArgs
            Inherits EventArgs
            Public ReadOnly StatusEventData As StatusEventData
            Public Sub New(ByVal data As StatusEventData)
                StatusEventData = data
            End Sub
        End Class

        Public Delegate Sub ReadNotifyHandler(ByVal sender As Object, ByVal e As ReadEventArgs)
        Public Delegate Sub StatusNotifyHandler(ByVal sender As Object, ByVal e As StatusEventArgs)
        Public Event ReadNotify As ReadNotifyHandler
        Public Event StatusNotify As StatusNotifyHandler

        ''' <summary>
        ''' Only the disconnect, inventory start and inventory stop flags are ever checked, and
        ''' ReadNotify is raised whatever AttachTagDataWithReadEvent says; the buffer, access and
        ''' reader-exception events are never raised here.
        ''' </summary>
        Public AttachTagDataWithReadEvent, NotifyBufferFullWarningEvent, NotifyBufferFullEvent,
            NotifyReaderDisconnectEvent, NotifyAccessStartEvent, NotifyAccessStopEvent,
            NotifyInventoryStartEvent, NotifyInventoryStopEvent, NotifyReaderExceptionEvent As Boolean

        Friend Sub RaiseRead(ByVal sender As Object)
            RaiseEvent ReadNotify(sender, New ReadEventArgs())
        End Sub

        Friend Sub RaiseStatus(ByVal sender As Object, ByVal type As STATUS_EVENT_TYPE, ByVal wanted As Boolean)
            If wanted Then RaiseEvent StatusNotify(sender, New StatusEventArgs(New StatusEventData(type)))
        End Sub
    End Class

    Public Class RFIDReader
        Implements IDisposable
        Private ReadOnly mEvents As New Events()
        Private ReadOnly mActions As Actions
        Private mConnected As Boolean

        ' The handheld's reader is the device itself; host, port and timeout are not used.
        Public Sub New(ByVal host As String, ByVal port As UInteger, ByVal timeoutMilliseconds As UInteger)
            mActions = New Actions(Me)
        End Sub

        Public ReadOnly Property Events() As Events
            Get
                Return mEvents
            End Get
        End Property

        Public ReadOnly Property Actions() As Actions
            Get
                Return mActions
            End Get
        End Property

        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return mConnected
            End Get
        End Property

        ''' <summary>
        ''' Only sets the flag and cannot fail, while the Symbol.RFID3 Connect opens a link to the
        ''' reader and throws when that fails.
        ''' </summary>
        Public Sub Connect()
            mConnected = True
        End Sub

        Public Sub Disconnect()
            mActions.TagLocationing.Stop()
            mConnected = False
            mEvents.RaiseStatus(Me, Events.STATUS_EVENT_TYPE.DISCONNECTION_EVENT, mEvents.NotifyReaderDisconnectEvent)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If mConnected Then Disconnect()
        End Sub
    End Class

    Public Class Actions
        Public ReadOnly TagLocationing As TagLocationing
        Friend ReadOnly ReadTags As New Queue(Of TagData)

        Friend Sub New(ByVal reader As RFIDReader)
            TagLocationing = New TagLocationing(reader, Me)
        End Sub

        Public Function GetReadTags(ByVal maxTags As Integer) As TagData()
            Dim tags As New List(Of TagData)
            SyncLock ReadTags
                While ReadTags.Count > 0 AndAlso tags.Count < maxTags
                    tags.Add(ReadTags.Dequeue())
                End While
            End SyncLock
            Return tags.ToArray()
        End Function
    End Class

    Public Class TagLocationing
        Private ReadOnly mReader As RFIDReader
        Private ReadOnly mActions As Actions
        Private mTimer As Timer
        Private mEpcHex As String

        Friend Sub New(ByVal reader As RFIDReader, ByVal actions As Actions)
            mReader = reader
            mActions = actions
        End Sub

        ''' <summary>
        ''' antennas is ignored: a matching line is reported whatever antenna it names, where the
        ''' Symbol.RFID3 reader locates only through the antennas given.
        ''' </summary>
        Public Sub Perform(ByVal tagID As String, ByVal antennas As AntennaInfo)
            If Not mReader.IsConnected Then Throw New OperationFailureException("Reader is not connected")
            [Stop]()
            SyncLock Me
                mEpcHex = tagID
                mTimer = New Timer(AddressOf Report, Nothing, 0, 200)
            End SyncLock
            mReader.Events.RaiseStatus(mReader, Events.STATUS_EVENT_TYPE.INVENTORY_START_EVENT, mReader.Events.NotifyInventoryStartEvent)
        End Sub

        Public Sub [Stop]()
            SyncLock Me
                If mTimer Is Nothing Then Return
                mTimer.Dispose()
                mTimer = Nothing
                mEpcHex = Nothing
            End SyncLock
            SyncLock mActions.ReadTags
                mActions.ReadTags.Clear()
            End SyncLock
            mReader.Events.RaiseStatus(mReader, Events.STATUS_EVENT_TYPE.INVENTORY_STOP_EVENT, mReader.Events.NotifyInventoryStopEvent)
        End Sub

        Private Sub Report(ByVal state As Object)
            Dim path = Environment.GetEnvironmentVariable("GALAXYTRACK_TAGFIELD")
            If String.IsNullOrEmpty(path) Then path = "tagfield.txt"
            Dim lines() As String
            Try
                If Not File.Exists(path) Then Return
                ' Read with write sharing, so a tag placed in the field while a read runs does not fail.
                Using reader As New StreamReader(New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    lines = reader.ReadToEnd().Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                End Using
            Catch ex As IOException
                Return
            End Try
            For Each line In lines
                Dim f = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                Dim distance As Short
                If f.Length < 5 OrElse f(0).StartsWith("#") OrElse f(0).Length < 4 OrElse Not Short.TryParse(f(4), distance) Then Continue For
                SyncLock Me
                    If mEpcHex Is Nothing OrElse Not String.Equals(f(0).Substring(4), mEpcHex, StringComparison.OrdinalIgnoreCase) Then Continue For
                    SyncLock mActions.ReadTags
                        ' Only the distance is kept, unlike Symbol.RFID3 TagData, which also
                        ' carries the tag ID, antenna and peak RSSI.
                        mActions.ReadTags.Enqueue(New TagData(New LocationInfo(distance)))
                    End SyncLock
                End SyncLock
                mReader.Events.RaiseRead(mReader)
            Next
        End Sub
    End Class

End Namespace
