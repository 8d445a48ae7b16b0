' A SOAP client for the IGalaxyTrackData contract, built on CFClientBase. Each operation is
' handled by two methods. The public one wraps its arguments in a request object. The private one
' fills a CFInvokeInfo with the action and reply-action strings and the wrapping flags, then calls
' the base Invoke. The public method returns the single result field of the response. Construction
' hands a binding and address to the base, then registers per-action signature and encryption
' parts when the base reports a secure message binding. The shared EndpointAddress and
' CreateDefaultBinding supply the defaults for the parameterless constructor.
Option Strict Off
Option Explicit On


Namespace RenleTro.GalaxyTrack.IxreLia.Core
    
    ''' <summary>
    ''' The class implements IGalaxyTrackData once per operation. Each operation pairs a private
    ''' method keyed to a request/response type pair with a public interface method. The plain
    ''' operations take only their payload and return StationReply, or TagLookupReply for the
    ''' lookup. The _v2 operations take an AuthToken first and return CoreResponse, or
    ''' TagLookupReply for the lookup. The debugger attribute makes the debugger step over these
    ''' bodies.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")>  _
    Public Class GalaxyTrackDataClient
        Inherits RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData)
        Implements RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData
        
        ''' <summary>
        ''' This is a public shared field, so assigning it changes the address that later
        ''' parameterless constructions pass to the base. A client built earlier has already
        ''' received the old EndpointAddress object and is not affected by the reassignment.
        ''' </summary>
        Public Shared EndpointAddress As System.ServiceModel.EndpointAddress = New System.ServiceModel.EndpointAddress("https://service.example/GalaxyTrack.svc")
        
        ''' <summary>
        ''' The parameterless constructor chains to the two-argument one. That way the default path
        ''' also runs AddProtectionRequirements. CreateDefaultBinding is called anew here, so each
        ''' client gets its own binding instance.
        ''' </summary>
        Public Sub New()
            Me.New(GalaxyTrackDataClient.CreateDefaultBinding, GalaxyTrackDataClient.EndpointAddress)
        End Sub
        
        ''' <summary>
        ''' The caller's binding is used both for the base channel and for the security check. A
        ''' caller-supplied secure binding therefore gets the protection requirements, and the
        ''' default one gets them only if the base judges it secure.
        ''' </summary>
        Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
            ' VB requires the base constructor call first. It also has to run before
            ' AddProtectionRequirements, because that method reads base members
            ' (IsSecureMessageBinding, ApplyProtection, Parameters).
            MyBase.New(binding, remoteAddress)
            ' The same binding object passed to the base is inspected here. Its MessageVersion
            ' decides which set of reply actions is registered.
            Me.AddProtectionRequirements(binding)
        End Sub
        
        ''' <summary>
        ''' GetVersion sets no ExtraTypes, unlike the _v2 operations and the log-on, log-off and
        ''' lookup calls. Its request and response types are the only ones handed to Invoke.
        ''' </summary>
        Private Function RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_GetVersion(ByVal request As RenleTro.GalaxyTrack.IxreLia.Core.GetVersionRequest) As RenleTro.GalaxyTrack.IxreLia.Core.GetVersionResponse
            Dim info As RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info = New RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            ' The Action and ReplyAction strings here must match, character for character, the
            ' keys given to ApplyProtection in AddProtectionRequirements. Otherwise this
            ' operation's messages would not line up with the registered protection parts. The
            ' reply action is the request action with "Response" appended.
            info.Action = "http://tempuri.org/IGalaxyTrackData/GetVersion"
            ' Both wrapping flags are true for every operation in this class. The request and
            ' response objects are passed to Invoke as wrapper types whose single member holds the
            ' argument or result.
            info.RequestIsWrapped = true
            info.ReplyAction = "http://tempuri.org/IGalaxyTrackData/GetVersionResponse"
            info.ResponseIsWrapped = true
            Dim result As RenleTro.GalaxyTrack.IxreLia.Core.GetVersionResponse
            ' Invoke is called with the request and response wrapper types as type arguments and
            ' this info object. Nothing here catches exceptions, so any fault raised inside Invoke
            ' reaches the public caller.
            result = Me.Invoke(Of RenleTro.GalaxyTrack.IxreLia.Core.GetVersionRequest, RenleTro.GalaxyTrack.IxreLia.Core.GetVersionResponse)(info, request)
            Return result
        End Function
        
        '''<summary>
        '''Returns the Version of the Service
        '''</summary>
        Public Function GetVersion() As String Implements RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData.GetVersion
            ' The GetVersion request is built with no arguments, since the operation takes none.
            ' The only output is the string carried in GetVersionResult.
            Dim inValue As RenleTro.GalaxyTrack.IxreLia.Core.GetVersionRequest
            inValue = New RenleTro.GalaxyTrack.IxreLia.Core.GetVersionRequest
            Dim retVal As RenleTro.GalaxyTrack.IxreLia.Core.GetVersionResponse = Me.RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_GetVersion(inValue)
            ' The caller sees only the unwrapped string, never the GetVersionResponse wrapper.
            Return retVal.GetVersionResult
        End Function
        
        ''' <summary>
        ''' AuthenticateStation is the one _v2-style entry that takes no AuthToken. Its argument is
        ''' the ActivationKey, and it returns a CoreAuthResponse rather than a CoreResponse.
        ''' </summary>
        Private Function RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_AuthenticateStation(ByVal request As RenleTro.GalaxyTrack.IxreLia.Core.AuthenticateStationRequest) As RenleTro.GalaxyTrack.IxreLia.Core.AuthenticateStationResponse
            Dim info As RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info = New RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info.Action = "http://tempuri.org/IGalaxyTrackData/AuthenticateStation"
            ' CoreMessage is listed as an extra type so that Invoke is given it in addition to the
            ' request and response types named in its type arguments. The same single-entry array
            ' is set for every operation that returns a CoreMessage-related reply type.
            info.ExtraTypes = New System.Type() {GetType(CoreMessage)}
            info.RequestIsWrapped = true
            info.ReplyAction = "http://tempuri.org/IGalaxyTrackData/AuthenticateStationResponse"
            info.ResponseIsWrapped = true
            Dim result As RenleTro.GalaxyTrack.IxreLia.Core.AuthenticateStationResponse
            result = Me.Invoke(Of RenleTro.GalaxyTrack.IxreLia.Core.AuthenticateStationRequest, RenleTro.GalaxyTrack.IxreLia.Core.AuthenticateStationResponse)(info, request)
            Return result
        End Function
        
        '''<summary>
        '''Authenticates a new Station at StartUp
        '''</summary>
        Public Function AuthenticateStation(ByVal ActivationKey As String) As RenleTro.GalaxyTrack.IxreLia.Core.CoreAuthResponse Implements RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData.AuthenticateStation
            ' The ActivationKey is passed unchanged into the request constructor. No check for
            ' Nothing or empty is made here.
            Dim inValue As RenleTro.GalaxyTrack.IxreLia.Core.AuthenticateStationRequest
            inValue = New RenleTro.GalaxyTrack.IxreLia.Core.AuthenticateStationRequest(ActivationKey)
            Dim retVal As RenleTro.GalaxyTrack.IxreLia.Core.AuthenticateStationResponse = Me.RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_AuthenticateStation(inValue)
            ' The CoreAuthResponse taken from AuthenticateStationResult is returned as is.
            ' Anything the caller later passes as AuthToken to the _v2 methods comes from outside
            ' this class.
            Return retVal.AuthenticateStationResult
        End Function
        
        ''' <summary>
        ''' This wrapper builds its info the same way as the other _v2 operations: CoreMessage as
        ''' the extra type and both wrapping flags set. Only the action pair and the wrapper types
        ''' differ.
        ''' </summary>
        Private Function RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_StationLogOff_v2(ByVal request As RenleTro.GalaxyTrack.IxreLia.Core.StationLogOff_v2Request) As RenleTro.GalaxyTrack.IxreLia.Core.StationLogOff_v2Response
            Dim info As RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info = New RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info.Action = "http://tempuri.org/IGalaxyTrackData/StationLogOff_v2"
            info.ExtraTypes = New System.Type() {GetType(CoreMessage)}
            info.RequestIsWrapped = true
            info.ReplyAction = "http://tempuri.org/IGalaxyTrackData/StationLogOff_v2Response"
            info.ResponseIsWrapped = true
            Dim result As RenleTro.GalaxyTrack.IxreLia.Core.StationLogOff_v2Response
            result = Me.Invoke(Of RenleTro.GalaxyTrack.IxreLia.Core.StationLogOff_v2Request, RenleTro.GalaxyTrack.IxreLia.Core.StationLogOff_v2Response)(info, request)
            Return result
        End Function
        
        '''<summary>
        '''Logs a Station off
        '''</summary>
        Public Sub StationLogOff_v2(ByVal AuthToken As String) Implements RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData.StationLogOff_v2
            ' The caller's AuthToken is the request's only content.
            Dim inValue As RenleTro.GalaxyTrack.IxreLia.Core.StationLogOff_v2Request
            inValue = New RenleTro.GalaxyTrack.IxreLia.Core.StationLogOff_v2Request(AuthToken)
            ' The response is received and then discarded, because the interface member is a Sub.
            ' The call still returns only after Invoke returns, and a fault from Invoke propagates
            ' out of this Sub.
            Dim retVal As RenleTro.GalaxyTrack.IxreLia.Core.StationLogOff_v2Response = Me.RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_StationLogOff_v2(inValue)
        End Sub
        
        ''' <summary>
        ''' This private wrapper is for the _v2 tag-observation call. It differs from the plain
        ''' LogTagObservation wrapper by its action pair, its request and response types, and the
        ''' CoreMessage extra type.
        ''' </summary>
        Private Function RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_LogTagObservation_v2(ByVal request As RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservation_v2Request) As RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservation_v2Response
            Dim info As RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info = New RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info.Action = "http://tempuri.org/IGalaxyTrackData/LogTagObservation_v2"
            info.ExtraTypes = New System.Type() {GetType(CoreMessage)}
            info.RequestIsWrapped = true
            info.ReplyAction = "http://tempuri.org/IGalaxyTrackData/LogTagObservation_v2Response"
            info.ResponseIsWrapped = true
            Dim result As RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservation_v2Response
            result = Me.Invoke(Of RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservation_v2Request, RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservation_v2Response)(info, request)
            Return result
        End Function
        
        '''<summary>
        '''Logs a TagObservation
        '''</summary>
        Public Function LogTagObservation_v2(ByVal AuthToken As String, ByVal TagObs As RenleTro.GalaxyTrack.IxreLia.Core.TagObservation) As RenleTro.GalaxyTrack.IxreLia.Core.CoreResponse Implements RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData.LogTagObservation_v2
            ' The request is built from the AuthToken first and the TagObservation second,
            ' matching the constructor's parameter order. Swapping them would not compile, since
            ' the types differ.
            Dim inValue As RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservation_v2Request
            inValue = New RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservation_v2Request(AuthToken, TagObs)
            Dim retVal As RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservation_v2Response = Me.RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_LogTagObservation_v2(inValue)
            Return retVal.LogTagObservation_v2Result
        End Function
        
        ''' <summary>
        ''' This private wrapper is for the _v2 status call. Unlike the plain SetStationStatus, it
        ''' sends a single StationStatus object rather than four separate values.
        ''' </summary>
        Private Function RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_SetStationStatus_v2(ByVal request As RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatus_v2Request) As RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatus_v2Response
            Dim info As RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info = New RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info.Action = "http://tempuri.org/IGalaxyTrackData/SetStationStatus_v2"
            info.ExtraTypes = New System.Type() {GetType(CoreMessage)}
            info.RequestIsWrapped = true
            info.ReplyAction = "http://tempuri.org/IGalaxyTrackData/SetStationStatus_v2Response"
            info.ResponseIsWrapped = true
            Dim result As RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatus_v2Response
            result = Me.Invoke(Of RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatus_v2Request, RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatus_v2Response)(info, request)
            Return result
        End Function
        
        '''<summary>
        '''Sets the Station Status
        '''</summary>
        Public Function SetStationStatus_v2(ByVal AuthToken As String, ByVal Status As RenleTro.GalaxyTrack.IxreLia.Core.StationStatus) As RenleTro.GalaxyTrack.IxreLia.Core.CoreResponse Implements RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData.SetStationStatus_v2
            ' The AuthToken and StationStatus go into the request in that order, and the
            ' CoreResponse comes back from SetStationStatus_v2Result.
            Dim inValue As RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatus_v2Request
            inValue = New RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatus_v2Request(AuthToken, Status)
            Dim retVal As RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatus_v2Response = Me.RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_SetStationStatus_v2(inValue)
            Return retVal.SetStationStatus_v2Result
        End Function
        
        ''' <summary>
        ''' This private wrapper is for the _v2 inventory call, configured with the CoreMessage
        ''' extra type like the other _v2 wrappers.
        ''' </summary>
        Private Function RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_LogInventoryObservation_v2(ByVal request As RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservation_v2Request) As RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservation_v2Response
            Dim info As RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info = New RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info.Action = "http://tempuri.org/IGalaxyTrackData/LogInventoryObservation_v2"
            info.ExtraTypes = New System.Type() {GetType(CoreMessage)}
            info.RequestIsWrapped = true
            info.ReplyAction = "http://tempuri.org/IGalaxyTrackData/LogInventoryObservation_v2Response"
            info.ResponseIsWrapped = true
            Dim result As RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservation_v2Response
            result = Me.Invoke(Of RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservation_v2Request, RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservation_v2Response)(info, request)
            Return result
        End Function
        
        '''<summary>
        '''Logs an InventoryObservation
        '''</summary>
        Public Function LogInventoryObservation_v2(ByVal AuthToken As String, ByVal InventoryObs As RenleTro.GalaxyTrack.IxreLia.Core.InventoryObservation) As RenleTro.GalaxyTrack.IxreLia.Core.CoreResponse Implements RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData.LogInventoryObservation_v2
            ' The InventoryObservation is wrapped together with the AuthToken. The CoreResponse is
            ' read from LogInventoryObservation_v2Result.
            Dim inValue As RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservation_v2Request
            inValue = New RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservation_v2Request(AuthToken, InventoryObs)
            Dim retVal As RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservation_v2Response = Me.RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_LogInventoryObservation_v2(inValue)
            Return retVal.LogInventoryObservation_v2Result
        End Function
        
        ''' <summary>
        ''' The lookup wrapper uses its own action pair. Its response type carries a TagLookupReply
        ''' rather than a CoreResponse.
        ''' </summary>
        Private Function RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_LookupEPCTagBySerialNumber_v2(ByVal request As RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumber_v2Request) As RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumber_v2Response
            Dim info As RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info = New RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info.Action = "http://tempuri.org/IGalaxyTrackData/LookupEPCTagBySerialNumber_v2"
            info.ExtraTypes = New System.Type() {GetType(CoreMessage)}
            info.RequestIsWrapped = true
            info.ReplyAction = "http://tempuri.org/IGalaxyTrackData/LookupEPCTagBySerialNumber_v2Response"
            info.ResponseIsWrapped = true
            Dim result As RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumber_v2Response
            result = Me.Invoke(Of RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumber_v2Request, RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumber_v2Response)(info, request)
            Return result
        End Function
        
        '''<summary>
        '''Requests the Lookup from the Galaxy of an EPCTag given a Serial Number
        '''</summary>
        Public Function LookupEPCTagBySerialNumber_v2(ByVal AuthToken As String, ByVal SerialNumber As String) As RenleTro.GalaxyTrack.IxreLia.Core.TagLookupReply Implements RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData.LookupEPCTagBySerialNumber_v2
            ' The SerialNumber is sent as a string with the AuthToken ahead of it. The reply is
            ' the TagLookupReply in LookupEPCTagBySerialNumber_v2Result.
            Dim inValue As RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumber_v2Request
            inValue = New RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumber_v2Request(AuthToken, SerialNumber)
            Dim retVal As RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumber_v2Response = Me.RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_LookupEPCTagBySerialNumber_v2(inValue)
            Return retVal.LookupEPCTagBySerialNumber_v2Result
        End Function
        
        ''' <summary>
        ''' SetStationStatus, LogTagObservation and LogInventoryObservation set no ExtraTypes,
        ''' matching GetVersion. Adding CoreMessage here would change only what these three calls
        ''' hand to Invoke.
        ''' </summary>
        Private Function RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_SetStationStatus(ByVal request As RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatusRequest) As RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatusResponse
            Dim info As RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info = New RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info.Action = "http://tempuri.org/IGalaxyTrackData/SetStationStatus"
            info.RequestIsWrapped = true
            info.ReplyAction = "http://tempuri.org/IGalaxyTrackData/SetStationStatusResponse"
            info.ResponseIsWrapped = true
            Dim result As RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatusResponse
            result = Me.Invoke(Of RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatusRequest, RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatusResponse)(info, request)
            Return result
        End Function
        
        ''' <summary>
        ''' This status call sends four loose values instead of a StationStatus object, and it takes
        ''' no AuthToken. UpTime travels as a string, so any formatting of it is up to the caller.
        ''' </summary>
        Public Function SetStationStatus(ByVal UpTime As String, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean) As RenleTro.GalaxyTrack.IxreLia.Core.StationReply Implements RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData.SetStationStatus
            Dim inValue As RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatusRequest
            ' The four values are handed to the request constructor positionally, in the order
            ' UpTime, IsEnabled, IsRunning, ReaderOnLine. Reordering the two Boolean flags would
            ' still compile but send them swapped, for example IsEnabled=True, IsRunning=False
            ' would arrive reversed.
            inValue = New RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatusRequest(UpTime, IsEnabled, IsRunning, ReaderOnLine)
            Dim retVal As RenleTro.GalaxyTrack.IxreLia.Core.SetStationStatusResponse = Me.RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_SetStationStatus(inValue)
            Return retVal.SetStationStatusResult
        End Function
        
        ''' <summary>
        ''' This is the plain tag-observation wrapper, with no ExtraTypes set. Its action differs
        ''' from the _v2 one only by the missing suffix, so the two must not be confused when
        ''' editing the strings.
        ''' </summary>
        Private Function RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_LogTagObservation(ByVal request As RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservationRequest) As RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservationResponse
            Dim info As RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info = New RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info.Action = "http://tempuri.org/IGalaxyTrackData/LogTagObservation"
            info.RequestIsWrapped = true
            info.ReplyAction = "http://tempuri.org/IGalaxyTrackData/LogTagObservationResponse"
            info.ResponseIsWrapped = true
            Dim result As RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservationResponse
            result = Me.Invoke(Of RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservationRequest, RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservationResponse)(info, request)
            Return result
        End Function
        
        ''' <summary>
        ''' The TagObservation is the only request content, with no AuthToken. The result is a
        ''' StationReply from LogTagObservationResult.
        ''' </summary>
        Public Function LogTagObservation(ByVal TagObs As RenleTro.GalaxyTrack.IxreLia.Core.TagObservation) As RenleTro.GalaxyTrack.IxreLia.Core.StationReply Implements RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData.LogTagObservation
            Dim inValue As RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservationRequest
            inValue = New RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservationRequest(TagObs)
            Dim retVal As RenleTro.GalaxyTrack.IxreLia.Core.LogTagObservationResponse = Me.RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_LogTagObservation(inValue)
            Return retVal.LogTagObservationResult
        End Function
        
        ''' <summary>
        ''' This is the plain inventory wrapper, with the same shape as the plain tag-observation
        ''' one: no ExtraTypes and both wrapping flags set.
        ''' </summary>
        Private Function RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_LogInventoryObservation(ByVal request As RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservationRequest) As RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservationResponse
            Dim info As RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info = New RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info.Action = "http://tempuri.org/IGalaxyTrackData/LogInventoryObservation"
            info.RequestIsWrapped = true
            info.ReplyAction = "http://tempuri.org/IGalaxyTrackData/LogInventoryObservationResponse"
            info.ResponseIsWrapped = true
            Dim result As RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservationResponse
            result = Me.Invoke(Of RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservationRequest, RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservationResponse)(info, request)
            Return result
        End Function
        
        ''' <summary>
        ''' The InventoryObservation alone is wrapped. The StationReply comes back from
        ''' LogInventoryObservationResult.
        ''' </summary>
        Public Function LogInventoryObservation(ByVal InventoryObs As RenleTro.GalaxyTrack.IxreLia.Core.InventoryObservation) As RenleTro.GalaxyTrack.IxreLia.Core.StationReply Implements RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData.LogInventoryObservation
            Dim inValue As RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservationRequest
            inValue = New RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservationRequest(InventoryObs)
            Dim retVal As RenleTro.GalaxyTrack.IxreLia.Core.LogInventoryObservationResponse = Me.RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_LogInventoryObservation(inValue)
            Return retVal.LogInventoryObservationResult
        End Function
        
        ''' <summary>
        ''' StationLogOn takes no arguments, yet its info still lists CoreMessage as an extra type.
        ''' That places it in the same group as AuthenticateStation and the _v2 calls, not with the
        ''' other plain ones.
        ''' </summary>
        Private Function RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_StationLogOn(ByVal request As RenleTro.GalaxyTrack.IxreLia.Core.StationLogOnRequest) As RenleTro.GalaxyTrack.IxreLia.Core.StationLogOnResponse
            Dim info As RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info = New RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info.Action = "http://tempuri.org/IGalaxyTrackData/StationLogOn"
            info.ExtraTypes = New System.Type() {GetType(CoreMessage)}
            info.RequestIsWrapped = true
            info.ReplyAction = "http://tempuri.org/IGalaxyTrackData/StationLogOnResponse"
            info.ResponseIsWrapped = true
            Dim result As RenleTro.GalaxyTrack.IxreLia.Core.StationLogOnResponse
            result = Me.Invoke(Of RenleTro.GalaxyTrack.IxreLia.Core.StationLogOnRequest, RenleTro.GalaxyTrack.IxreLia.Core.StationLogOnResponse)(info, request)
            Return result
        End Function
        
        ''' <summary>
        ''' The request is built with no arguments, so nothing identifying the station is added in
        ''' this method. The StationReply is read from StationLogOnResult.
        ''' </summary>
        Public Function StationLogOn() As RenleTro.GalaxyTrack.IxreLia.Core.StationReply Implements RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData.StationLogOn
            Dim inValue As RenleTro.GalaxyTrack.IxreLia.Core.StationLogOnRequest
            inValue = New RenleTro.GalaxyTrack.IxreLia.Core.StationLogOnRequest
            Dim retVal As RenleTro.GalaxyTrack.IxreLia.Core.StationLogOnResponse = Me.RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_StationLogOn(inValue)
            Return retVal.StationLogOnResult
        End Function
        
        ''' <summary>
        ''' The plain log-off wrapper also sets the CoreMessage extra type. Unlike StationLogOff_v2,
        ''' its result is returned to the caller.
        ''' </summary>
        Private Function RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_StationLogOff(ByVal request As RenleTro.GalaxyTrack.IxreLia.Core.StationLogOffRequest) As RenleTro.GalaxyTrack.IxreLia.Core.StationLogOffResponse
            Dim info As RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info = New RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info.Action = "http://tempuri.org/IGalaxyTrackData/StationLogOff"
            info.ExtraTypes = New System.Type() {GetType(CoreMessage)}
            info.RequestIsWrapped = true
            info.ReplyAction = "http://tempuri.org/IGalaxyTrackData/StationLogOffResponse"
            info.ResponseIsWrapped = true
            Dim result As RenleTro.GalaxyTrack.IxreLia.Core.StationLogOffResponse
            result = Me.Invoke(Of RenleTro.GalaxyTrack.IxreLia.Core.StationLogOffRequest, RenleTro.GalaxyTrack.IxreLia.Core.StationLogOffResponse)(info, request)
            Return result
        End Function
        
        ''' <summary>
        ''' The request is empty, and the StationReply in StationLogOffResult is returned rather
        ''' than discarded as in the _v2 Sub.
        ''' </summary>
        Public Function StationLogOff() As RenleTro.GalaxyTrack.IxreLia.Core.StationReply Implements RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData.StationLogOff
            Dim inValue As RenleTro.GalaxyTrack.IxreLia.Core.StationLogOffRequest
            inValue = New RenleTro.GalaxyTrack.IxreLia.Core.StationLogOffRequest
            Dim retVal As RenleTro.GalaxyTrack.IxreLia.Core.StationLogOffResponse = Me.RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_StationLogOff(inValue)
            Return retVal.StationLogOffResult
        End Function
        
        ''' <summary>
        ''' The plain lookup wrapper sets CoreMessage as an extra type, just as its _v2 counterpart
        ''' does.
        ''' </summary>
        Private Function RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_LookupEPCTagBySerialNumber(ByVal request As RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumberRequest) As RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumberResponse
            Dim info As RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info = New RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel.CFClientBase(Of RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData).CFInvokeInfo
            info.Action = "http://tempuri.org/IGalaxyTrackData/LookupEPCTagBySerialNumber"
            info.ExtraTypes = New System.Type() {GetType(CoreMessage)}
            info.RequestIsWrapped = true
            info.ReplyAction = "http://tempuri.org/IGalaxyTrackData/LookupEPCTagBySerialNumberResponse"
            info.ResponseIsWrapped = true
            Dim result As RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumberResponse
            result = Me.Invoke(Of RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumberRequest, RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumberResponse)(info, request)
            Return result
        End Function
        
        ''' <summary>
        ''' Only the SerialNumber is wrapped. The return type is the same TagLookupReply as the _v2
        ''' lookup, so callers can switch between the two without changing how they read the result.
        ''' </summary>
        Public Function LookupEPCTagBySerialNumber(ByVal SerialNumber As String) As RenleTro.GalaxyTrack.IxreLia.Core.TagLookupReply Implements RenleTro.GalaxyTrack.IxreLia.Core.IGalaxyTrackData.LookupEPCTagBySerialNumber
            Dim inValue As RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumberRequest
            inValue = New RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumberRequest(SerialNumber)
            Dim retVal As RenleTro.GalaxyTrack.IxreLia.Core.LookupEPCTagBySerialNumberResponse = Me.RenleTro_GalaxyTrack_IxreLia_Core_IGalaxyTrackData_LookupEPCTagBySerialNumber(inValue)
            Return retVal.LookupEPCTagBySerialNumberResult
        End Function
        
        ''' <summary>
        ''' The default binding is a CustomBinding assembled from two elements. It adds no security
        ''' element, so whether AddProtectionRequirements does anything for it rests on the base's
        ''' IsSecureMessageBinding.
        ''' </summary>
        Public Shared Function CreateDefaultBinding() As System.ServiceModel.Channels.Binding
            Dim result As System.ServiceModel.Channels.CustomBinding = New System.ServiceModel.Channels.CustomBinding
            ' The encoder is SOAP 1.1 text in UTF-8. SOAP 1.1 brings AddressingVersion.None, which
            ' decides the branch taken later for reply actions. The cast gives access to Add
            ' through the Collection(Of BindingElement) base of the Elements collection.
            CType(result.Elements,System.Collections.ObjectModel.Collection(Of System.ServiceModel.Channels.BindingElement)).Add(New System.ServiceModel.Channels.TextMessageEncodingBindingElement(System.ServiceModel.Channels.MessageVersion.Soap11, System.Text.Encoding.UTF8))
            ' The HTTP transport is added after the encoder. A WCF custom binding expects its
            ' transport element to be the last in the stack.
            CType(result.Elements,System.Collections.ObjectModel.Collection(Of System.ServiceModel.Channels.BindingElement)).Add(New System.ServiceModel.Channels.HttpTransportBindingElement)
            Return result
        End Function
        
        ''' <summary>
        ''' This method registers message-protection parts on the base's Parameters, one key per
        ''' action. It works only after the base constructor has run, and the caller supplies the
        ''' binding whose MessageVersion picks the reply-key set.
        ''' </summary>
        Private Sub AddProtectionRequirements(ByVal val As System.ServiceModel.Channels.Binding)
            ' For a binding the base does not treat as secure, the method returns before creating
            ' any requirements, so Parameters receives nothing from this class.
            If Not MyBase.IsSecureMessageBinding(val) Then
                Return
            End If
            Dim req As System.ServiceModel.Security.ChannelProtectionRequirements
            ' A single ChannelProtectionRequirements gathers every key. Request actions go into
            ' its Incoming parts and reply actions into its Outgoing parts.
            req = New System.ServiceModel.Security.ChannelProtectionRequirements
            ' Each request action from the private wrappers appears twice, once for signature
            ' parts and once for encryption parts. That gives thirteen action strings plus
            ' UNKNOWN_ACTION. An operation added to the class needs both of its lines here, with
            ' the same string as its info.Action.
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/GetVersion", req.IncomingSignatureParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/GetVersion", req.IncomingEncryptionParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/AuthenticateStation", req.IncomingSignatureParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/AuthenticateStation", req.IncomingEncryptionParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/StationLogOff_v2", req.IncomingSignatureParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/StationLogOff_v2", req.IncomingEncryptionParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogTagObservation_v2", req.IncomingSignatureParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogTagObservation_v2", req.IncomingEncryptionParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/SetStationStatus_v2", req.IncomingSignatureParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/SetStationStatus_v2", req.IncomingEncryptionParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogInventoryObservation_v2", req.IncomingSignatureParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogInventoryObservation_v2", req.IncomingEncryptionParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LookupEPCTagBySerialNumber_v2", req.IncomingSignatureParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LookupEPCTagBySerialNumber_v2", req.IncomingEncryptionParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/SetStationStatus", req.IncomingSignatureParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/SetStationStatus", req.IncomingEncryptionParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogTagObservation", req.IncomingSignatureParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogTagObservation", req.IncomingEncryptionParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/StationLogOn", req.IncomingSignatureParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/StationLogOn", req.IncomingEncryptionParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/StationLogOff", req.IncomingSignatureParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/StationLogOff", req.IncomingEncryptionParts, True)
            ' UNKNOWN_ACTION is registered as a literal key alongside the real action strings. It
            ' receives the same signature and encryption treatment, so a message under that key is
            ' covered as well.
            MyBase.ApplyProtection("UNKNOWN_ACTION", req.IncomingSignatureParts, True)
            MyBase.ApplyProtection("UNKNOWN_ACTION", req.IncomingEncryptionParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogInventoryObservation", req.IncomingSignatureParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogInventoryObservation", req.IncomingEncryptionParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LookupEPCTagBySerialNumber", req.IncomingSignatureParts, True)
            MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LookupEPCTagBySerialNumber", req.IncomingEncryptionParts, True)
            ' Without WS-Addressing in the message version, replies carry no action to key on, so
            ' the wildcard action "*" puts every reply under the outgoing signature and encryption
            ' parts. With addressing, each reply action, and the UNKNOWN_ACTION_RESPONSE key, is
            ' added by name in the Else branch. The binding from CreateDefaultBinding uses
            ' MessageVersion.Soap11, which carries AddressingVersion.None, so a client built with it
            ' would take this first branch.
            If (val.MessageVersion.Addressing Is System.ServiceModel.Channels.AddressingVersion.None) Then
                MyBase.ApplyProtection("*", req.OutgoingSignatureParts, True)
                MyBase.ApplyProtection("*", req.OutgoingEncryptionParts, True)
            Else
                ' With addressing present, each of the thirteen reply-action strings is registered
                ' under both Outgoing sets. These strings must stay in step with the ReplyAction
                ' values set in the private wrappers.
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/GetVersionResponse", req.OutgoingSignatureParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/GetVersionResponse", req.OutgoingEncryptionParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/AuthenticateStationResponse", req.OutgoingSignatureParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/AuthenticateStationResponse", req.OutgoingEncryptionParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/StationLogOff_v2Response", req.OutgoingSignatureParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/StationLogOff_v2Response", req.OutgoingEncryptionParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogTagObservation_v2Response", req.OutgoingSignatureParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogTagObservation_v2Response", req.OutgoingEncryptionParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/SetStationStatus_v2Response", req.OutgoingSignatureParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/SetStationStatus_v2Response", req.OutgoingEncryptionParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogInventoryObservation_v2Response", req.OutgoingSignatureParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogInventoryObservation_v2Response", req.OutgoingEncryptionParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LookupEPCTagBySerialNumber_v2Response", req.OutgoingSignatureParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LookupEPCTagBySerialNumber_v2Response", req.OutgoingEncryptionParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/SetStationStatusResponse", req.OutgoingSignatureParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/SetStationStatusResponse", req.OutgoingEncryptionParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogTagObservationResponse", req.OutgoingSignatureParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogTagObservationResponse", req.OutgoingEncryptionParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/StationLogOnResponse", req.OutgoingSignatureParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/StationLogOnResponse", req.OutgoingEncryptionParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/StationLogOffResponse", req.OutgoingSignatureParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/StationLogOffResponse", req.OutgoingEncryptionParts, True)
                ' UNKNOWN_ACTION_RESPONSE is the reply-side counterpart of UNKNOWN_ACTION. It is
                ' registered only in this addressing branch; the wildcard branch covers it
                ' implicitly through "*".
                MyBase.ApplyProtection("UNKNOWN_ACTION_RESPONSE", req.OutgoingSignatureParts, True)
                MyBase.ApplyProtection("UNKNOWN_ACTION_RESPONSE", req.OutgoingEncryptionParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogInventoryObservationResponse", req.OutgoingSignatureParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LogInventoryObservationResponse", req.OutgoingEncryptionParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LookupEPCTagBySerialNumberResponse", req.OutgoingSignatureParts, True)
                MyBase.ApplyProtection("http://tempuri.org/IGalaxyTrackData/LookupEPCTagBySerialNumberResponse", req.OutgoingEncryptionParts, True)
            End If
            ' The requirements object is handed to the base's Parameters only after every part has
            ' been applied, and only on the secure path that did not return early.
            Parameters.Add(req)
        End Sub
    End Class
    
End Namespace
