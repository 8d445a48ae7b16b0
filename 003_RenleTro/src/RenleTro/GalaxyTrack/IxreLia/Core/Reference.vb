Option Strict On
Option Explicit On


Namespace RenleTro.GalaxyTrack.IxreLia.Core

    ''' <summary>
    ''' Empty wrapper: XmlSerializer writes it as a bare GetVersion element in the tempuri.org
    ''' namespace, so the call carries no arguments. DebuggerStepThrough, here and on every class
    ''' below, makes the debugger step over these members.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="GetVersion")>  _
    Public Class GetVersionRequest

        ''' <summary>
        ''' XmlSerializer needs a public parameterless constructor to create the object before it
        ''' fills the fields on read. Each wrapper below keeps one for the same reason.
        ''' </summary>
        Public Sub New()
            MyBase.New
        End Sub
    End Class

    ''' <summary>
    ''' Holds the single value GetVersion returns, under the GetVersionResponse root element.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="GetVersionResponse")>  _
    Public Class GetVersionResponse

        ''' <summary>
        ''' IsNullable true writes a Nothing value as an element marked xsi:nil instead of leaving
        ''' it out. Order 0 puts it first in the element sequence.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
        Public GetVersionResult As String

        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' Convenience constructor that fills the one field. Reading from XML goes through the
        ''' parameterless constructor instead.
        ''' </summary>
        Public Sub New(ByVal GetVersionResult As String)
            MyBase.New
            ' Me. is needed because the parameter has the same name as the field. Without it, the
            ' parameter would be assigned to itself and the field would stay Nothing.
            Me.GetVersionResult = GetVersionResult
        End Sub
    End Class

    ''' <summary>
    ''' Sends the activation key as the only child of the AuthenticateStation element.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="AuthenticateStation")>  _
    Public Class AuthenticateStationRequest

        ''' <summary>
        ''' A key left as Nothing is still written, as a nil element, so the element is present in
        ''' every request.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
        Public ActivationKey As String

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(ByVal ActivationKey As String)
            MyBase.New
            Me.ActivationKey = ActivationKey
        End Sub
    End Class

    ''' <summary>
    ''' Reply whose one element holds a CoreAuthResponse. Its inner XML depends on that type's own
    ''' serialization attributes.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="AuthenticateStationResponse")>  _
    Public Class AuthenticateStationResponse

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
        Public AuthenticateStationResult As CoreAuthResponse

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(ByVal AuthenticateStationResult As CoreAuthResponse)
            MyBase.New
            Me.AuthenticateStationResult = AuthenticateStationResult
        End Sub
    End Class

    ''' <summary>
    ''' The v2 log-off sends only the token and no other data.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="StationLogOff_v2")>  _
    Public Class StationLogOff_v2Request

        ''' <summary>
        ''' The token takes Order 0. Each v2 request below also leads with AuthToken at Order 0,
        ''' ahead of its payload.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
        Public AuthToken As String

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(ByVal AuthToken As String)
            MyBase.New
            Me.AuthToken = AuthToken
        End Sub
    End Class

    ''' <summary>
    ''' Has no fields, so this reply serializes as an empty StationLogOff_v2Response element and
    ''' returns no result. The older StationLogOffResponse, by contrast, returns a StationReply.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="StationLogOff_v2Response")>  _
    Public Class StationLogOff_v2Response

        Public Sub New()
            MyBase.New
        End Sub


    End Class

    ''' <summary>
    ''' Sends the token and one TagObservation. The XML order follows the Order values, token first
    ''' and observation second, whatever order the fields are declared in.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="LogTagObservation_v2")>  _
    Public Class LogTagObservation_v2Request

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
        Public AuthToken As String

        ''' <summary>
        ''' Order 1 places the observation after the token. A Nothing observation goes out as a nil
        ''' element rather than being dropped.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=1)>  _
        Public TagObs As TagObservation

        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' Arguments follow the element order: token, then observation.
        ''' </summary>
        Public Sub New(ByVal AuthToken As String, ByVal TagObs As TagObservation)
            MyBase.New
            Me.AuthToken = AuthToken
            Me.TagObs = TagObs
        End Sub
    End Class

    ''' <summary>
    ''' The v2 log, status and inventory replies return a CoreResponse, where their older
    ''' counterparts return a StationReply.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="LogTagObservation_v2Response")>  _
    Public Class LogTagObservation_v2Response

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
        Public LogTagObservation_v2Result As CoreResponse

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(ByVal LogTagObservation_v2Result As CoreResponse)
            MyBase.New
            Me.LogTagObservation_v2Result = LogTagObservation_v2Result
        End Sub
    End Class

    ''' <summary>
    ''' The v2 status call sends a whole StationStatus object after the token. This replaces the
    ''' four separate values that SetStationStatusRequest sends.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="SetStationStatus_v2")>  _
    Public Class SetStationStatus_v2Request

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
        Public AuthToken As String

        ''' <summary>
        ''' Order 1, nullable: a Nothing status is sent as a nil element after the token.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=1)>  _
        Public Status As StationStatus

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(ByVal AuthToken As String, ByVal Status As StationStatus)
            MyBase.New
            Me.AuthToken = AuthToken
            Me.Status = Status
        End Sub
    End Class

    ''' <summary>
    ''' Same shape as the other v2 replies: one nullable CoreResponse element at Order 0.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="SetStationStatus_v2Response")>  _
    Public Class SetStationStatus_v2Response

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
        Public SetStationStatus_v2Result As CoreResponse

        Public Sub New()
            MyBase.New
        End Sub


        Public Sub New(ByVal SetStationStatus_v2Result As CoreResponse)
            MyBase.New
            Me.SetStationStatus_v2Result = SetStationStatus_v2Result
        End Sub
    End Class

    ''' <summary>
    ''' Sends the token, then an InventoryObservation, at Orders 0 and 1.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="LogInventoryObservation_v2")>  _
    Public Class LogInventoryObservation_v2Request

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
        Public AuthToken As String

        ''' <summary>
        ''' A Nothing observation is written as nil, so the request always holds two child elements.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=1)>  _
        Public InventoryObs As InventoryObservation

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(ByVal AuthToken As String, ByVal InventoryObs As InventoryObservation)
            MyBase.New
            Me.AuthToken = AuthToken
            Me.InventoryObs = InventoryObs
        End Sub
    End Class

    ''' <summary>
    ''' The inventory reply follows the same CoreResponse pattern as the v2 tag and status replies.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="LogInventoryObservation_v2Response")>  _
    Public Class LogInventoryObservation_v2Response

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
        Public LogInventoryObservation_v2Result As CoreResponse

        Public Sub New()
            MyBase.New
        End Sub


        Public Sub New(ByVal LogInventoryObservation_v2Result As CoreResponse)
            MyBase.New
            Me.LogInventoryObservation_v2Result = LogInventoryObservation_v2Result
        End Sub
    End Class

    ''' <summary>
    ''' Looks up a tag by serial number after the token. Both strings are nullable, so a Nothing
    ''' serial number is sent as a nil element. The older LookupEPCTagBySerialNumberRequest omits it
    ''' in that case.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="LookupEPCTagBySerialNumber_v2")>  _
    Public Class LookupEPCTagBySerialNumber_v2Request

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
        Public AuthToken As String

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=1)>  _
        Public SerialNumber As String

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(ByVal AuthToken As String, ByVal SerialNumber As String)
            MyBase.New
            Me.AuthToken = AuthToken
            Me.SerialNumber = SerialNumber
        End Sub
    End Class

    ''' <summary>
    ''' Returns a TagLookupReply, the same result type as the older lookup. Here it is nullable, so
    ''' a Nothing result arrives as a nil element.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="LookupEPCTagBySerialNumber_v2Response")>  _
    Public Class LookupEPCTagBySerialNumber_v2Response

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
        Public LookupEPCTagBySerialNumber_v2Result As TagLookupReply

        Public Sub New()
            MyBase.New
        End Sub


        Public Sub New(ByVal LookupEPCTagBySerialNumber_v2Result As TagLookupReply)
            MyBase.New
            Me.LookupEPCTagBySerialNumber_v2Result = LookupEPCTagBySerialNumber_v2Result
        End Sub
    End Class


    ''' <summary>
    ''' The older status call sends its values as four separate elements and no token.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="SetStationStatus")>  _
    Public Class SetStationStatusRequest

        ''' <summary>
        ''' DataType duration maps the string to the XML Schema duration type, whose text form looks
        ''' like PT1H30M for one hour thirty minutes. With no IsNullable, a Nothing UpTime is simply
        ''' omitted.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="duration", [Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public UpTime As String

        ''' <summary>
        ''' Booleans are value types, so this field and the two after it are always written, as true
        ''' or false, at Orders 1 to 3.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", Order:=1)>  _
        Public IsEnabled As Boolean

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", Order:=2)>  _
        Public IsRunning As Boolean

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", Order:=3)>  _
        Public ReaderOnLine As Boolean

        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' Parameter order matches element order: up time, enabled, running, reader online.
        ''' </summary>
        Public Sub New(ByVal UpTime As String, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean)
            MyBase.New
            Me.UpTime = UpTime
            Me.IsEnabled = IsEnabled
            Me.IsRunning = IsRunning
            Me.ReaderOnLine = ReaderOnLine
        End Sub
    End Class

    ''' <summary>
    ''' The result element has no IsNullable. A Nothing StationReply is therefore left out of the
    ''' XML rather than sent as nil.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="SetStationStatusResponse")>  _
    Public Class SetStationStatusResponse

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public SetStationStatusResult As StationReply

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(ByVal SetStationStatusResult As StationReply)
            MyBase.New
            Me.SetStationStatusResult = SetStationStatusResult
        End Sub
    End Class

    ''' <summary>
    ''' The older tag log sends only the observation, with no token.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="LogTagObservation")>  _
    Public Class LogTagObservationRequest

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
        Public TagObs As TagObservation

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(ByVal TagObs As TagObservation)
            MyBase.New
            Me.TagObs = TagObs
        End Sub
    End Class

    ''' <summary>
    ''' Returns a StationReply, nullable, where the v2 tag log returns a CoreResponse.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="LogTagObservationResponse")>  _
    Public Class LogTagObservationResponse

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
        Public LogTagObservationResult As StationReply

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(ByVal LogTagObservationResult As StationReply)
            MyBase.New
            Me.LogTagObservationResult = LogTagObservationResult
        End Sub
    End Class

    ''' <summary>
    ''' Sends one InventoryObservation and no token.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="LogInventoryObservation")>  _
    Public Class LogInventoryObservationRequest

        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' Declared after the parameterless constructor, but Order 0 alone fixes its position in
        ''' the XML, not where it sits in the class.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
        Public InventoryObs As InventoryObservation

        Public Sub New(ByVal InventoryObs As InventoryObservation)
            MyBase.New
            Me.InventoryObs = InventoryObs
        End Sub
    End Class

    ''' <summary>
    ''' Nullable StationReply result, in the same pattern as the other older log replies.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="LogInventoryObservationResponse")>  _
    Public Class LogInventoryObservationResponse

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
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
    ''' Empty wrapper like GetVersionRequest: log-on sends no arguments, and the StationReply in the
    ''' reply is the only data exchanged.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="StationLogOn")>  _
    Public Class StationLogOnRequest

        Public Sub New()
            MyBase.New
        End Sub
    End Class

    ''' <summary>
    ''' The log-on result is nullable, so a Nothing reply is written as a nil element.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="StationLogOnResponse")>  _
    Public Class StationLogOnResponse

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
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
    ''' Log-off likewise sends nothing. StationLogOff_v2Request, by contrast, passes a token.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="StationLogOff")>  _
    Public Class StationLogOffRequest

        Public Sub New()
            MyBase.New
        End Sub
    End Class

    ''' <summary>
    ''' Unlike the empty v2 log-off reply, this one carries a StationReply.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="StationLogOffResponse")>  _
    Public Class StationLogOffResponse

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", IsNullable:=true, Order:=0)>  _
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
    ''' Older lookup by serial number, without a token.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="LookupEPCTagBySerialNumber")>  _
    Public Class LookupEPCTagBySerialNumberRequest

        ''' <summary>
        ''' Not nullable, so a Nothing serial number is dropped from the XML entirely. An empty
        ''' string is still written, as an empty SerialNumber element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public SerialNumber As String

        Public Sub New()
            MyBase.New
        End Sub

        Public Sub New(ByVal SerialNumber As String)
            MyBase.New
            Me.SerialNumber = SerialNumber
        End Sub
    End Class

    ''' <summary>
    ''' Like SetStationStatusResponse, the result is not nullable, so a Nothing TagLookupReply is
    ''' omitted rather than sent as nil.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://tempuri.org/", ElementName:="LookupEPCTagBySerialNumberResponse")>  _
    Public Class LookupEPCTagBySerialNumberResponse

        <System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://tempuri.org/", Order:=0)>  _
        Public LookupEPCTagBySerialNumberResult As TagLookupReply

        Public Sub New()
            MyBase.New
        End Sub

        ''' <summary>
        ''' Sets the one result field. The parameter shadows the field, hence the Me. qualifier
        ''' below.
        ''' </summary>
        Public Sub New(ByVal LookupEPCTagBySerialNumberResult As TagLookupReply)
            MyBase.New
            Me.LookupEPCTagBySerialNumberResult = LookupEPCTagBySerialNumberResult
        End Sub
    End Class

End Namespace
