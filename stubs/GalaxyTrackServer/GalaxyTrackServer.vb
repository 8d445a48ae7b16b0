' Stand-in for the GalaxyTrack server: the IGalaxyTrackData SOAP 1.1 service that the handheld signs
' in to and reports to, on http://127.0.0.1:port/. Stations are registered in a plain text data file,
' one station serial a line, Base64 of its UTF-8 bytes (the form CoreControl sends).
'   GalaxyTrackServer.exe <port> [datafile]             serve until killed
'   GalaxyTrackServer.exe register <serial> [datafile]  register a device serial (plain text)
Imports System.IO
Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Xml
Imports System.Xml.Serialization
Imports RenleTro.GalaxyTrack.IxreLia.Core

Public Class GalaxyTrackServer

    Public Const DefaultDataFile As String = "stations.txt"
    Private Const ActionPrefix As String = "http://tempuri.org/IGalaxyTrackData/"
    Private Const SoapEnvelopeNs As String = "http://schemas.xmlsoap.org/soap/envelope/"

    Private ReadOnly m_Listener As New HttpListener()
    Private ReadOnly m_DataFile As String
    Private ReadOnly m_Encoder As MessageEncoder = _
        New TextMessageEncodingBindingElement(MessageVersion.Soap11, Text.Encoding.UTF8).CreateMessageEncoderFactory().Encoder
    Private ReadOnly m_Stations As New Dictionary(Of String, String)   ' token -> station serial
    Public ReadOnly TagObservations As New List(Of TagObservation)
    Public ReadOnly InventoryObservations As New List(Of InventoryObservation)
    Public ReadOnly StationStatuses As New Dictionary(Of String, StationStatus)
    Public SignIns As Integer   ' sign-in calls answered

    Shared Sub New()
        RenleTro.GalaxyTRACK.IxreLia.BRIREZO96Factory.Register()
    End Sub

    Public Shared Function Main(ByVal args() As String) As Integer
        If args.Length >= 2 AndAlso args(0) = "register" Then
            Register(args(1), If(args.Length > 2, args(2), DefaultDataFile))
            Return 0
        End If
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: GalaxyTrackServer <port> [datafile] | register <serial> [datafile]")
            Return 1
        End If
        Dim server As New GalaxyTrackServer(Integer.Parse(args(0)), If(args.Length > 1, args(1), DefaultDataFile))
        server.Start()
        Console.WriteLine("GalaxyTrack server listening on http://127.0.0.1:{0}/", args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
        Return 0
    End Function

    Public Shared Sub Register(ByVal serial As String, ByVal dataFile As String)
        File.AppendAllText(dataFile, Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(serial)) & Environment.NewLine)
    End Sub

    Public Sub New(ByVal port As Integer, ByVal dataFile As String)
        m_DataFile = dataFile
        m_Listener.Prefixes.Add(String.Format("http://127.0.0.1:{0}/", port))
    End Sub

    Public Sub Start()
        m_Listener.Start()
        Dim t As New Threading.Thread(AddressOf Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Public Sub [Stop]()
        m_Listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = m_Listener.GetContext()
            Catch ex As Exception
                Return ' listener stopped
            End Try
            Try
                Dim reply As Message
                Try
                    Dim action As String = ctx.Request.Headers("SOAPAction").Trim(""""c)
                    Dim request As Message = m_Encoder.ReadMessage(ctx.Request.InputStream, Integer.MaxValue, ctx.Request.ContentType)
                    Dim body As Object = Dispatch(action.Substring(ActionPrefix.Length), request)
                    reply = Message.CreateMessage(MessageVersion.Soap11, CStr(Nothing), New XmlBodyWriter(body))
                Catch ex As Exception
                    ctx.Response.StatusCode = 500
                    reply = Message.CreateMessage(MessageVersion.Soap11, MessageFault.CreateFault(New FaultCode("Client", SoapEnvelopeNs), ex.Message), Nothing)
                End Try
                ctx.Response.ContentType = m_Encoder.ContentType
                m_Encoder.WriteMessage(reply, ctx.Response.OutputStream)
                ctx.Response.Close()
            Catch ex As Exception
                ctx.Response.Abort()
            End Try
        Loop
    End Sub

    Private Function Dispatch(ByVal operation As String, ByVal request As Message) As Object
        SyncLock Me
            Select Case operation
                Case "GetVersion"
                    Return New GetVersionResponse(GetType(GalaxyTrackServer).Assembly.GetName().Version.ToString())
                Case "AuthenticateStation"
                    Return New AuthenticateStationResponse(Authenticate(Read(Of AuthenticateStationRequest)(request).ActivationKey))
                Case "StationLogOff_v2"
                    m_Stations.Remove(Read(Of StationLogOff_v2Request)(request).AuthToken)
                    Return New StationLogOff_v2Response()
                Case "SetStationStatus_v2"
                    Dim rq As SetStationStatus_v2Request = Read(Of SetStationStatus_v2Request)(request)
                    Dim reply As New CoreResponse()
                    If CheckToken(rq.AuthToken, reply) Then StationStatuses(m_Stations(rq.AuthToken)) = rq.Status
                    Return New SetStationStatus_v2Response(reply)
                Case "LogTagObservation_v2"
                    Dim rq As LogTagObservation_v2Request = Read(Of LogTagObservation_v2Request)(request)
                    Dim reply As New CoreResponse()
                    If CheckToken(rq.AuthToken, reply) Then
                        ' An observation of no tag can't be stored: it is refused every time.
                        If String.IsNullOrEmpty(rq.TagObs.EPCData) Then
                            reply.SetError(GalaxyTrackData.ErrorCode.ImproperArgument, "Tag observation holds no EPC data")
                        Else
                            TagObservations.Add(rq.TagObs)
                        End If
                    End If
                    Return New LogTagObservation_v2Response(reply)
                Case "LogInventoryObservation_v2"
                    Dim rq As LogInventoryObservation_v2Request = Read(Of LogInventoryObservation_v2Request)(request)
                    Dim reply As New CoreResponse()
                    If CheckToken(rq.AuthToken, reply) Then InventoryObservations.Add(rq.InventoryObs)
                    Return New LogInventoryObservation_v2Response(reply)
                Case "LookupEPCTagBySerialNumber_v2"
                    Dim rq As LookupEPCTagBySerialNumber_v2Request = Read(Of LookupEPCTagBySerialNumber_v2Request)(request)
                    Dim reply As New TagLookupReply()
                    If CheckToken(rq.AuthToken, reply) Then reply = Lookup(rq.SerialNumber)
                    Return New LookupEPCTagBySerialNumber_v2Response(reply)
            End Select
        End SyncLock
        Throw New NotSupportedException("Unknown operation " & operation)
    End Function

    Private Function Authenticate(ByVal stationKey As String) As CoreAuthResponse
        SignIns += 1
        If String.IsNullOrEmpty(stationKey) OrElse Not File.Exists(m_DataFile) OrElse _
           Not File.ReadAllLines(m_DataFile).Any(Function(l) l.Trim() = stationKey) Then
            Return New CoreAuthResponse(GalaxyTrackData.ErrorCode.InvalidActivationKey, "Station is not registered")
        End If
        Dim token As String = Guid.NewGuid().ToString("N")
        m_Stations(token) = stationKey
        Return New CoreAuthResponse(token)
    End Function

    Private Function CheckToken(ByVal token As String, ByVal reply As CoreMessage) As Boolean
        If token IsNot Nothing AndAlso m_Stations.ContainsKey(token) Then Return True
        reply.SetError(GalaxyTrackData.ErrorCode.AuthTokenInvalid, "Unknown auth token")
        Return False
    End Function

    ' The EPC hex of the tag last logged whose BRIREZO96 serial number is the one asked for.
    Private Function Lookup(ByVal serialNumber As String) As TagLookupReply
        For i As Integer = TagObservations.Count - 1 To 0 Step -1
            Dim tag As RenleTro.GalaxyTRACK.IxreLia.BRIREZO96 = _
                RenleTro.GalaxyTRACK.IxreLia.BRIREZO96.TryConvertTagHexToBRIREZO96(TagObservations(i).EPCData)
            If tag IsNot Nothing AndAlso String.Equals(tag.SerialNumber, serialNumber, StringComparison.OrdinalIgnoreCase) Then
                Return New TagLookupReply(TagObservations(i).EPCData)
            End If
        Next
        Return New TagLookupReply(GalaxyTrackData.ErrorCode.NotFound, "No tag logged for serial " & serialNumber)
    End Function

    Private Shared Function Read(Of T)(ByVal request As Message) As T
        Using reader As XmlDictionaryReader = request.GetReaderAtBodyContents()
            Return DirectCast(New XmlSerializer(GetType(T)).Deserialize(reader), T)
        End Using
    End Function

    Private Class XmlBodyWriter
        Inherits BodyWriter

        Private ReadOnly m_Body As Object

        Public Sub New(ByVal body As Object)
            MyBase.New(True)
            m_Body = body
        End Sub

        Protected Overrides Sub OnWriteBodyContents(ByVal writer As XmlDictionaryWriter)
            Call New XmlSerializer(m_Body.GetType()).Serialize(writer, m_Body)
        End Sub
    End Class

End Class
