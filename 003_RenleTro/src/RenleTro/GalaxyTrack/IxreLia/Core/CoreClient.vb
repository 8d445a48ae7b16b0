' Wraps the remote tracking service so the rest of the station code can make one call at a time
' without handling exceptions itself. Each method builds a new GalaxyTrackDataClient from the
' default binding and the shared endpoint address, makes a single remote call, and drops the
' client. It then records the outcome in the error flag and, for most calls, the connected flag.
' Most calls that receive a reply also pass the server's time to SyncClock, so the device clock
' follows the server.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports OpenNETCF.WindowsCE

Namespace RenleTro.GalaxyTrack.IxreLia.Core

''' <summary>
''' Every field but _isConnected is Shared, so all instances share one error flag, endpoint and name.
''' Whichever constructor or call ran last on any instance sets them.
''' </summary>
Friend NotInheritable Class CoreClient
    ' Methods
    Shared Sub New()
        _hasError = False
        ' Set once per process; the two-argument constructor overwrites it for every instance.
        EndpointConfigurationName = "base"
    End Sub

    Public Sub New(ByVal serviceUri As Uri)
        _endpointAddress = New EndpointAddress(serviceUri)
        _hasError = False
    End Sub

    Public Sub New(ByVal configName As String, ByVal serviceUri As Uri)
        Me.New(serviceUri)
        EndpointConfigurationName = configName
    End Sub

    ' Properties
    Public ReadOnly Property HasError As Boolean
        Get
            Return _hasError
        End Get
    End Property

    ''' <summary>True from an accepted sign-in until a sign-in is refused or a call does not reach the server.</summary>
    Public ReadOnly Property IsConnected As Boolean
        Get
            Return _isConnected
        End Get
    End Property

    ' Methods
    Public Function CoreReconnectByBase64SerialNumber(ByVal stationId As String) As CoreAuthResponse
        Dim client As New GalaxyTrackDataClient(GalaxyTrackDataClient.CreateDefaultBinding, _endpointAddress)
        ' If AuthenticateStation throws, this placeholder reply is returned unchanged, because the
        ' Catch block only updates the flags.
        Dim response As New CoreAuthResponse(ErrorCode.StationNotReady, "")
        Try
            response = client.AuthenticateStation(stationId)
            _isConnected = Not response.IsError
            ' SyncClock runs before the error flag is set, so an exception from the clock update
            ' lands in the Catch block and marks a received reply as a failure.
            SyncClock(response.CurrentTime, 1)
            _hasError = response.IsError
        Catch ex As Exception
            _isConnected = False
            _hasError = True
        End Try
        client = Nothing
        Return response
    End Function

    Public Function LookupEPCDataBySerialNumber(ByVal authToken As String, ByVal serialNumber As String) As TagLookupReply
        ' The placeholder reply is what SetError marks when the client cannot be built or the call
        ' throws before a reply arrives.
        Dim response As New TagLookupReply(ErrorCode.StationNotReady, "")
        Dim client As GalaxyTrackDataClient = Nothing
        Try
            client = New GalaxyTrackDataClient(GalaxyTrackDataClient.CreateDefaultBinding, _endpointAddress)
            response = client.LookupEPCTagBySerialNumber_v2(authToken, serialNumber)
            SyncClock(response.CurrentTime, 1)
        Catch e As Exception
            _isConnected = False
            ' If the exception came from SyncClock, response already holds the server's reply, and
            ' that reply is the one given the error code and message.
            response.SetError(ErrorCode.StationNotReady, e.Message)
        Finally
            client = Nothing
        End Try
        ' The error flag is read from the response on both paths, after the Try block, so it
        ' reflects whatever SetError left.
        _hasError = response.IsError
        Return response
    End Function

    Public Function SendInventoryObservation(ByVal authToken As String, ByVal observation As InventoryObservation) As CoreResponse
        Dim response As New CoreResponse(ErrorCode.StationNotReady, "")
        Dim client As GalaxyTrackDataClient = Nothing
        Try
            client = New GalaxyTrackDataClient(GalaxyTrackDataClient.CreateDefaultBinding, _endpointAddress)
            response = client.LogInventoryObservation_v2(authToken, observation)
            SyncClock(response.CurrentTime, 1)
        Catch e As Exception
            _isConnected = False
            response.SetError(ErrorCode.StationNotReady, e.Message)
        Finally
            client = Nothing
        End Try
        _hasError = response.IsError
        Return response
    End Function

    Public Function GetVersion(ByRef version As String) As Boolean
        Dim client As GalaxyTrackDataClient = Nothing
        Dim result As Boolean = False
        Try
            client = New GalaxyTrackDataClient(GalaxyTrackDataClient.CreateDefaultBinding, _endpointAddress)
            ' Success means only that GetVersion did not throw; the returned text is passed
            ' through unchecked.
            version = client.GetVersion()
            result = True
        Catch e As Exception
            ' On failure the ByRef argument still gets a readable message, so callers can show
            ' version text either way.
            version = "problem in conecting to sever"
            result = False
        Finally
            client = Nothing
        End Try
        _hasError = Not result
        Return result
    End Function

    Public Function UpdateStationStatus(ByVal authToken As String, ByVal status As StationStatus) As CoreResponse
        Dim response As New CoreResponse(ErrorCode.StationNotReady, "")
        Dim client As GalaxyTrackDataClient = Nothing
        Try
            client = New GalaxyTrackDataClient(GalaxyTrackDataClient.CreateDefaultBinding, _endpointAddress)
            response = client.SetStationStatus_v2(authToken, status)
            SyncClock(response.CurrentTime, 1)
        Catch e As Exception
            _isConnected = False
            response.SetError(ErrorCode.StationNotReady, e.Message)
        Finally
            client = Nothing
        End Try
        _hasError = response.IsError
        Return response
    End Function

    Public Function StoreTagObservation(ByVal authToken As String, ByVal observation As TagObservation) As CoreResponse
        ' Stays Nothing when the call throws, so callers must check HasError before using the
        ' result.
        Dim response As CoreResponse = Nothing
        Dim client As New GalaxyTrackDataClient(GalaxyTrackDataClient.CreateDefaultBinding, _endpointAddress)
        Dim failed As Boolean = False
        Try
            response = client.LogTagObservation_v2(authToken, observation)
            ' A Nothing reply makes this line throw, and the Catch block then counts it as a
            ' failure.
            failed = response.IsError
        Catch ex As Exception
            _isConnected = False
            failed = True
        End Try
        client = Nothing
        _hasError = failed
        Return response
    End Function

    Public Function StationLogOn() As StationReply
        Dim client As New GalaxyTrackDataClient(GalaxyTrackDataClient.CreateDefaultBinding, _endpointAddress)
        Dim failed As Boolean = False
        Dim response As StationReply = Nothing
        Try
            ' Neither path changes the connected flag, unlike the other calls.
            response = client.StationLogOn()
            SyncClock(response.CurrentTime, 1)
            failed = response.IsError
        Catch ex As Exception
            failed = True
        End Try
        client = Nothing
        _hasError = failed
        Return response
    End Function

    Public Function StationLogOff(ByVal authToken As String) As Boolean
        Dim client As New GalaxyTrackDataClient(GalaxyTrackDataClient.CreateDefaultBinding, _endpointAddress)
        Dim failed As Boolean = False
        Try
            ' The call returns no reply, so success simply means no exception.
            client.StationLogOff_v2(authToken)
            failed = False
        Catch ex As Exception
            _isConnected = False
            failed = True
        End Try
        client = Nothing
        _hasError = failed
        ' The result is inverted relative to GetVersion: True means the log-off failed.
        Return failed
    End Function

    Public Shared Sub SyncClock(ByVal serverTime As Date, ByVal toleranceSeconds As Integer)
        ' The clock is reset only when it is more than toleranceSeconds off. With a tolerance of
        ' 1, a server time of 10:00:03 against a local 10:00:01 differs by 2 seconds and resets
        ' the clock. A gap of exactly 1 second is left alone.
        If (Math.Abs(serverTime.Subtract(Date.Now).TotalSeconds) > toleranceSeconds) Then
            ' DateTimeHelper comes from OpenNETCF.WindowsCE and sets the device's local clock.
            DateTimeHelper.LocalTime = serverTime
        End If
    End Sub

    ' Fields
    Private Shared _endpointAddress As EndpointAddress
    Private Shared _hasError As Boolean
    Private _isConnected As Boolean
    Public Shared EndpointConfigurationName As String
End Class

End Namespace
