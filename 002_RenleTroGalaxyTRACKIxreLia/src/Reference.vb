' Provides a client proxy for a SOAP 1.1 tracking-data service, together with the wrapper classes
' that carry each operation's request and reply through XmlSerializer in the shared urn namespace.
' Each public client method builds a request wrapper and passes it to a private Local method. The
' Local method fills a CFInvokeInfo with the operation's action and reply action and calls the
' base Invoke. The public method then returns the single result field of the reply wrapper. At
' construction, the client also registers per-action signature and encryption requirements when
' the base class reports the binding as a secure message binding.
Option Strict Off
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.ServiceModel
Imports System.Xml.Serialization
Imports RenleTro.GalaxyTRACK.IxreLia.Microsoft.Tools.ServiceModel


''' <summary>
''' Reply wrapper for SetStationStatus; its root element name matches the last segment of the reply
''' action set in SetStationStatusLocal.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", ElementName:="SetStationStatusResponse")>  _
Public Class SetStationStatusResponse
    
    ''' <summary>
    ''' This field has no IsNullable, so XmlSerializer omits the element when it is Nothing. A reply
    ''' without the element leaves it Nothing, and SetStationStatus then returns Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", Order:=0)>  _
    Public SetStationStatusResult As StationReply
    
    ''' <summary>
    ''' XmlSerializer needs this parameterless constructor to create the instance before it assigns
    ''' the elements it reads.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal SetStationStatusResult As StationReply)
        MyBase.New
        Me.SetStationStatusResult = SetStationStatusResult
    End Sub
End Class

''' <summary>
''' The root element name LogTagObservation differs from the class name, and that name is what
''' appears on the wire as the wrapper of the request body.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", ElementName:="LogTagObservation")>  _
Public Class LogTagObservationRequest
    
    ''' <summary>
    ''' Because IsNullable is true, a Nothing TagObs is still written as an element marked xsi:nil
    ''' rather than being dropped, so the wrapper always contains it.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", Order:=0, IsNullable:=true)>  _
    Public TagObs As TagObservation
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal TagObs As TagObservation)
        MyBase.New
        Me.TagObs = TagObs
    End Sub
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", ElementName:="LogTagObservationResponse")>  _
Public Class LogTagObservationResponse
    
    ''' <summary>
    ''' IsNullable is true, so a reply may carry an explicit nil element here, which reads back as
    ''' Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", Order:=0, IsNullable:=true)>  _
    Public LogTagObservationResult As StationReply
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal LogTagObservationResult As StationReply)
        MyBase.New
        Me.LogTagObservationResult = LogTagObservationResult
    End Sub
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", ElementName:="LogInventoryObservation")>  _
Public Class LogInventoryObservationRequest
    
    ''' <summary>
    ''' Same rule as TagObs: a Nothing InventoryObs is serialized as a nil element, not omitted.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", Order:=0, IsNullable:=true)>  _
    Public InventoryObs As InventoryObservation
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal InventoryObs As InventoryObservation)
        MyBase.New
        Me.InventoryObs = InventoryObs
    End Sub
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", ElementName:="LogInventoryObservationResponse")>  _
Public Class LogInventoryObservationResponse
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", Order:=0, IsNullable:=true)>  _
    Public LogInventoryObservationResult As StationReply
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal LogInventoryObservationResult As StationReply)
        MyBase.New
        Me.LogInventoryObservationResult = LogInventoryObservationResult
    End Sub
End Class

''' <summary>
''' This request has no fields, so its body is only the empty StationLogOn wrapper element.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", ElementName:="StationLogOn")>  _
Public Class StationLogOnRequest
    
    Public Sub New()
        MyBase.New
    End Sub
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", ElementName:="StationLogOnResponse")>  _
Public Class StationLogOnResponse
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", Order:=0, IsNullable:=true)>  _
    Public StationLogOnResult As StationReply
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal StationLogOnResult As StationReply)
        MyBase.New
        Me.StationLogOnResult = StationLogOnResult
    End Sub
End Class

''' <summary>
''' Like the log-on request, this serializes to an empty StationLogOff wrapper element.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", ElementName:="StationLogOff")>  _
Public Class StationLogOffRequest
    
    Public Sub New()
        MyBase.New
    End Sub
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", ElementName:="StationLogOffResponse")>  _
Public Class StationLogOffResponse
    
    <System.Xml.Serialization.XmlElementAttribute([Namespace]:="urn:RenleTro/GalaxyTrack/IxreLia", Order:=0, IsNullable:=true)>  _
    Public StationLogOffResult As StationReply
    
    Public Sub New()
        MyBase.New
    End Sub
    
    Public Sub New(ByVal StationLogOffResult As StationReply)
        MyBase.New
        Me.StationLogOffResult = StationLogOffResult
    End Sub
End Class

''' <summary>
''' Implements IGalaxyTrackData by pairing each interface method with a private Local method, so the
''' six operations share one invocation pattern.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute()>  _
Public Class GalaxyTrackDataClient
    Inherits Microsoft.Tools.ServiceModel.CFClientBase(Of IGalaxyTrackData)
    Implements IGalaxyTrackData
    
    ''' <summary>
    ''' Shared and writable: a new value applies to every client built afterwards through the
    ''' parameterless constructor, while a client built with an explicit address ignores it.
    ''' </summary>
    Public Shared EndpointAddress As System.ServiceModel.EndpointAddress = New System.ServiceModel.EndpointAddress("http://myrrh:8888/GalaxyTrackData.asmx")
    
    ''' <summary>
    ''' Chains to the two-argument constructor so the default binding also goes through
    ''' AddProtectionRequirements.
    ''' </summary>
    Public Sub New()
        Me.New(GalaxyTrackDataClient.CreateDefaultBinding(), GalaxyTrackDataClient.EndpointAddress)
    End Sub

    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
        ' Runs after the base constructor. The protection setup reads the message version of this
        ' same binding to choose between wildcard and per-reply actions.
        AddProtectionRequirements(binding)
    End Sub
    
    ''' <summary>
    ''' Template for all six Local methods: Action and ReplyAction name the operation in the service
    ''' namespace, and both wrapped flags tell Invoke that the body is the XmlRoot wrapper element
    ''' rather than its bare contents.
    ''' </summary>
    Private Function GetVersionLocal(ByVal GetVersionRequest As GetVersionRequest) As GetVersionResponse
        
        Dim info As CFClientBase(Of IGalaxyTrackData).CFInvokeInfo = New CFClientBase(Of IGalaxyTrackData).CFInvokeInfo()
        info.Action = "urn:RenleTro/GalaxyTrack/IxreLia:GetVersion"
        info.RequestIsWrapped = true
        info.ReplyAction = "urn:RenleTro/GalaxyTrack/IxreLia:GetVersionResponse"
        info.ResponseIsWrapped = true
        
        ' The type arguments choose how the request is serialized and the reply deserialized, so
        ' they must be the matching wrapper pair for this action.
        Dim Reply As GetVersionResponse = Invoke(Of GetVersionRequest, GetVersionResponse)(info, GetVersionRequest)
        Return Reply
    End Function
    
    ''' <summary>
    ''' Requests carry no arguments here; only the string result is unwrapped from the reply.
    ''' </summary>
    Public Function GetVersion() As String Implements IGalaxyTrackData.GetVersion
        Dim Request As GetVersionRequest = New GetVersionRequest()
        Dim Reply As GetVersionResponse = Me.GetVersionLocal(Request)
        ' If Invoke returned Nothing, reading the result field would raise NullReferenceException
        ' here instead of returning Nothing; the other five public methods behave the same way.
        Return Reply.GetVersionResult
    End Function
    
    ''' <summary>
    ''' ReplyAction here must equal the entry for SetStationStatusResponse in the Else branch of
    ''' AddProtectionRequirements.
    ''' </summary>
    Private Function SetStationStatusLocal(ByVal SetStationStatusRequest As SetStationStatusRequest) As SetStationStatusResponse
        
        Dim info As CFClientBase(Of IGalaxyTrackData).CFInvokeInfo = New CFClientBase(Of IGalaxyTrackData).CFInvokeInfo()
        info.Action = "urn:RenleTro/GalaxyTrack/IxreLia:SetStationStatus"
        info.RequestIsWrapped = true
        info.ReplyAction = "urn:RenleTro/GalaxyTrack/IxreLia:SetStationStatusResponse"
        info.ResponseIsWrapped = true
        
        Dim Reply As SetStationStatusResponse = Invoke(Of SetStationStatusRequest, SetStationStatusResponse)(info, SetStationStatusRequest)
        Return Reply
    End Function
    
    ''' <summary>
    ''' The four arguments are passed by position to the request constructor, so swapping two of the
    ''' three Booleans still compiles without notice.
    ''' </summary>
    Public Function SetStationStatus(ByVal UpTime As String, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean) As StationReply Implements IGalaxyTrackData.SetStationStatus
        Dim Request As SetStationStatusRequest = New SetStationStatusRequest(UpTime, IsEnabled, IsRunning, ReaderOnLine)
        Dim Reply As SetStationStatusResponse = Me.SetStationStatusLocal(Request)
        Return Reply.SetStationStatusResult
    End Function
    
    ''' <summary>
    ''' Same pattern as GetVersionLocal, using the LogTagObservation action pair.
    ''' </summary>
    Private Function LogTagObservationLocal(ByVal LogTagObservationRequest As LogTagObservationRequest) As LogTagObservationResponse
        
        Dim info As CFClientBase(Of IGalaxyTrackData).CFInvokeInfo = New CFClientBase(Of IGalaxyTrackData).CFInvokeInfo()
        info.Action = "urn:RenleTro/GalaxyTrack/IxreLia:LogTagObservation"
        info.RequestIsWrapped = true
        info.ReplyAction = "urn:RenleTro/GalaxyTrack/IxreLia:LogTagObservationResponse"
        info.ResponseIsWrapped = true
        
        Dim Reply As LogTagObservationResponse = Invoke(Of LogTagObservationRequest, LogTagObservationResponse)(info, LogTagObservationRequest)
        Return Reply
    End Function
    
    ''' <summary>
    ''' TagObs may be Nothing; per the IsNullable setting on the request field, it is then sent as a
    ''' nil element.
    ''' </summary>
    Public Function LogTagObservation(ByVal TagObs As TagObservation) As StationReply Implements IGalaxyTrackData.LogTagObservation
        Dim Request As LogTagObservationRequest = New LogTagObservationRequest(TagObs)
        Dim Reply As LogTagObservationResponse = Me.LogTagObservationLocal(Request)
        Return Reply.LogTagObservationResult
    End Function
    
    ''' <summary>
    ''' Same pattern as GetVersionLocal, using the LogInventoryObservation action pair.
    ''' </summary>
    Private Function LogInventoryObservationLocal(ByVal LogInventoryObservationRequest As LogInventoryObservationRequest) As LogInventoryObservationResponse
        
        Dim info As CFClientBase(Of IGalaxyTrackData).CFInvokeInfo = New CFClientBase(Of IGalaxyTrackData).CFInvokeInfo()
        info.Action = "urn:RenleTro/GalaxyTrack/IxreLia:LogInventoryObservation"
        info.RequestIsWrapped = true
        info.ReplyAction = "urn:RenleTro/GalaxyTrack/IxreLia:LogInventoryObservationResponse"
        info.ResponseIsWrapped = true
        
        Dim Reply As LogInventoryObservationResponse = Invoke(Of LogInventoryObservationRequest, LogInventoryObservationResponse)(info, LogInventoryObservationRequest)
        Return Reply
    End Function
    
    ''' <summary>
    ''' The result comes from a nullable element, so a nil reply element surfaces here as Nothing.
    ''' </summary>
    Public Function LogInventoryObservation(ByVal InventoryObs As InventoryObservation) As StationReply Implements IGalaxyTrackData.LogInventoryObservation
        Dim Request As LogInventoryObservationRequest = New LogInventoryObservationRequest(InventoryObs)
        Dim Reply As LogInventoryObservationResponse = Me.LogInventoryObservationLocal(Request)
        Return Reply.LogInventoryObservationResult
    End Function
    
    ''' <summary>
    ''' Same pattern as GetVersionLocal, using the StationLogOn action pair.
    ''' </summary>
    Private Function StationLogOnLocal(ByVal StationLogOnRequest As StationLogOnRequest) As StationLogOnResponse
        
        Dim info As CFClientBase(Of IGalaxyTrackData).CFInvokeInfo = New CFClientBase(Of IGalaxyTrackData).CFInvokeInfo()
        info.Action = "urn:RenleTro/GalaxyTrack/IxreLia:StationLogOn"
        info.RequestIsWrapped = true
        info.ReplyAction = "urn:RenleTro/GalaxyTrack/IxreLia:StationLogOnResponse"
        info.ResponseIsWrapped = true
        
        Dim Reply As StationLogOnResponse = Invoke(Of StationLogOnRequest, StationLogOnResponse)(info, StationLogOnRequest)
        Return Reply
    End Function
    
    ''' <summary>
    ''' Takes no input; the request is only the empty wrapper, and the reply is read the same way as
    ''' for the logging operations.
    ''' </summary>
    Public Function StationLogOn() As StationReply Implements IGalaxyTrackData.StationLogOn
        Dim Request As StationLogOnRequest = New StationLogOnRequest()
        Dim Reply As StationLogOnResponse = Me.StationLogOnLocal(Request)
        Return Reply.StationLogOnResult
    End Function
    
    ''' <summary>
    ''' Same pattern as GetVersionLocal, using the StationLogOff action pair.
    ''' </summary>
    Private Function StationLogOffLocal(ByVal StationLogOffRequest As StationLogOffRequest) As StationLogOffResponse
        
        Dim info As CFClientBase(Of IGalaxyTrackData).CFInvokeInfo = New CFClientBase(Of IGalaxyTrackData).CFInvokeInfo()
        info.Action = "urn:RenleTro/GalaxyTrack/IxreLia:StationLogOff"
        info.RequestIsWrapped = true
        info.ReplyAction = "urn:RenleTro/GalaxyTrack/IxreLia:StationLogOffResponse"
        info.ResponseIsWrapped = true
        
        Dim Reply As StationLogOffResponse = Invoke(Of StationLogOffRequest, StationLogOffResponse)(info, StationLogOffRequest)
        Return Reply
    End Function
    
    ''' <summary>
    ''' Mirror of StationLogOn with the log-off actions and wrappers.
    ''' </summary>
    Public Function StationLogOff() As StationReply Implements IGalaxyTrackData.StationLogOff
        Dim Request As StationLogOffRequest = New StationLogOffRequest()
        Dim Reply As StationLogOffResponse = Me.StationLogOffLocal(Request)
        Return Reply.StationLogOffResult
    End Function
    
    ''' <summary>
    ''' This binding uses SOAP 1.1 text encoding in UTF-8 over plain HTTP, with no security
    ''' element. SOAP 1.1 carries AddressingVersion.None, which selects the first branch in
    ''' AddProtectionRequirements if that method gets past its check.
    ''' </summary>
    Public Shared Function CreateDefaultBinding() As System.ServiceModel.Channels.Binding
        ' A CustomBinding stacks its elements in insertion order, and WCF requires the transport
        ' element to come last, so the encoding element must be added first.
        Dim Result As System.ServiceModel.Channels.CustomBinding = New System.ServiceModel.Channels.CustomBinding()
        Result.Elements.Add(New System.ServiceModel.Channels.TextMessageEncodingBindingElement(System.ServiceModel.Channels.MessageVersion.Soap11, System.Text.Encoding.UTF8))
        Result.Elements.Add(New System.ServiceModel.Channels.HttpTransportBindingElement())
        Return Result
    End Function
    
    ''' <summary>
    ''' Builds one ChannelProtectionRequirements and adds it to the client's Parameters, keyed by
    ''' action strings that must match those set in the Local methods.
    ''' </summary>
    Private Sub AddProtectionRequirements(ByVal remoteBinding As System.ServiceModel.Channels.Binding)
        ' When the check fails, nothing is built or added, so Parameters keeps only what the base
        ' class put there.
        If Not (CFClientBase(Of IGalaxyTrackData).IsSecureMessageBinding(remoteBinding)) Then
            Return
        End If
        ' Collects, per action, which message parts are signed and which are encrypted.
        Dim Info As System.ServiceModel.Security.ChannelProtectionRequirements = New System.ServiceModel.Security.ChannelProtectionRequirements()
        ' The incoming lists get each of the six request actions twice, once for signature parts
        ' and once for encryption parts, which gives twelve calls in this block.
        CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:GetVersion", Info.IncomingSignatureParts,  _
                true)
        CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:GetVersion", Info.IncomingEncryptionParts,  _
                true)
        CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:SetStationStatus", Info.IncomingSignatureParts,  _
                true)
        CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:SetStationStatus", Info.IncomingEncryptionParts,  _
                true)
        CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:LogTagObservation", Info.IncomingSignatureParts,  _
                true)
        CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:LogTagObservation", Info.IncomingEncryptionParts,  _
                true)
        CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:LogInventoryObservation", Info.IncomingSignatureParts,  _
                true)
        CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:LogInventoryObservation", Info.IncomingEncryptionParts,  _
                true)
        CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:StationLogOn", Info.IncomingSignatureParts,  _
                true)
        CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:StationLogOn", Info.IncomingEncryptionParts,  _
                true)
        CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:StationLogOff", Info.IncomingSignatureParts,  _
                true)
        CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:StationLogOff", Info.IncomingEncryptionParts,  _
                true)
        ' Without addressing a reply carries no action, so the wildcard action covers every
        ' reply. With addressing, each reply action is listed. A new operation needs its request
        ' action in the incoming list above and its reply action in the Else list.
        If (remoteBinding.MessageVersion.Addressing Is System.ServiceModel.Channels.AddressingVersion.None) Then
            ' One wildcard entry for signature parts and one for encryption parts replace the six
            ' per-reply entries of the Else branch.
            CFClientBase(Of IGalaxyTrackData).ApplyProtection("*", Info.OutgoingSignatureParts,  _
                    true)
            CFClientBase(Of IGalaxyTrackData).ApplyProtection("*", Info.OutgoingEncryptionParts,  _
                    true)
        Else
            ' Each string here must equal the ReplyAction in the matching Local method; renaming
            ' an action in one place without the other leaves that reply outside these
            ' requirements.
            CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:GetVersionResponse", Info.OutgoingSignatureParts,  _
                    true)
            CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:GetVersionResponse", Info.OutgoingEncryptionParts,  _
                    true)
            CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:SetStationStatusResponse", Info.OutgoingSignatureParts,  _
                    true)
            CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:SetStationStatusResponse", Info.OutgoingEncryptionParts,  _
                    true)
            CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:LogTagObservationResponse", Info.OutgoingSignatureParts,  _
                    true)
            CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:LogTagObservationResponse", Info.OutgoingEncryptionParts,  _
                    true)
            CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:LogInventoryObservationResponse", Info.OutgoingSignatureParts,  _
                    true)
            CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:LogInventoryObservationResponse", Info.OutgoingEncryptionParts,  _
                    true)
            CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:StationLogOnResponse", Info.OutgoingSignatureParts,  _
                    true)
            CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:StationLogOnResponse", Info.OutgoingEncryptionParts,  _
                    true)
            CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:StationLogOffResponse", Info.OutgoingSignatureParts,  _
                    true)
            CFClientBase(Of IGalaxyTrackData).ApplyProtection("urn:RenleTro/GalaxyTrack/IxreLia:StationLogOffResponse", Info.OutgoingEncryptionParts,  _
                    true)
        End If
        ' AddProtectionRequirements runs only from the constructor, so each client holds at most one
        ' requirement set.
        Me.Parameters.Add(Info)
    End Sub
End Class
