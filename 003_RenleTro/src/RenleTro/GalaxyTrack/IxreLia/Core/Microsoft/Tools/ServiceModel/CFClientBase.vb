Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Security
Imports System.Xml
Imports System.Xml.Serialization

Namespace RenleTro.GalaxyTrack.IxreLia.Core.Microsoft.Tools.ServiceModel

    ''' <summary>
    ''' Base of the generated clients: each call goes out as one request message over the binding,
    ''' the wrapper classes written and read with XmlSerializer. A SOAP fault becomes a CFFaultException.
    ''' </summary>
    Public MustInherit Class CFClientBase(Of TChannel As Class)

        ''' <summary>
        ''' Per-operation call settings: Action becomes the request message's action, and ExtraTypes
        ''' goes to every XmlSerializer that Invoke builds for the request and reply types.
        ''' </summary>
        Protected Class CFInvokeInfo
            Public Action As String
            Public ReplyAction As String
            Public RequestIsWrapped As Boolean
            Public ResponseIsWrapped As Boolean
            Public ExtraTypes As Type()
        End Class

        ''' <summary>
        ''' The cache is keyed by type alone, with one dictionary for each TChannel, so the extra
        ''' types given on the first request for a type fix its serializer from then on.
        ''' </summary>
        Private Shared ReadOnly s_Serializers As New Dictionary(Of Type, XmlSerializer)
        Private ReadOnly m_Binding As Binding
        Private ReadOnly m_RemoteAddress As EndpointAddress
        ''' <summary>
        ''' These are passed to BuildChannelFactory on every call, so entries that derived classes
        ''' add through Parameters apply to each later Invoke.
        ''' </summary>
        Private ReadOnly m_Parameters As New BindingParameterCollection()

        Protected Sub New(ByVal binding As Binding, ByVal remoteAddress As EndpointAddress)
            m_Binding = binding
            m_RemoteAddress = remoteAddress
        End Sub

        Protected ReadOnly Property Parameters() As BindingParameterCollection
            Get
                Return m_Parameters
            End Get
        End Property

        ''' <summary>
        ''' A new factory and channel are built, opened and torn down on every call, and nothing is
        ''' pooled between calls. TREQUEST and TREPLY are written and read as the whole message
        ''' body.
        ''' </summary>
        Protected Function Invoke(Of TREQUEST, TREPLY)(ByVal info As CFInvokeInfo, ByVal request As TREQUEST) As TREPLY
            Dim factory As IChannelFactory(Of IRequestChannel) = m_Binding.BuildChannelFactory(Of IRequestChannel)(m_Parameters)
            factory.Open()
            ' Mono's HTTP channel completes on the caller's SynchronizationContext, which a window
            ' thread waiting here would never run: the call runs without it.
            Dim context As Global.System.Threading.SynchronizationContext = Global.System.Threading.SynchronizationContext.Current
            Global.System.Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
            Try
                Dim channel As IRequestChannel = factory.CreateChannel(m_RemoteAddress)
                channel.Open()
                Dim msg As Message = Message.CreateMessage(m_Binding.MessageVersion, info.Action, _
                    New SerializerBodyWriter(GetSerializer(GetType(TREQUEST), info.ExtraTypes), request))
                Dim reply As Message = channel.Request(msg)
                If reply.IsFault Then
                    ' The fault is read with no size limit, and only its reason text, in the
                    ' translation matching the current culture, reaches the caller.
                    Throw New CFFaultException(MessageFault.CreateFault(reply, Integer.MaxValue).Reason.GetMatchingTranslation().Text)
                End If
                Dim result As TREPLY
                ' The reader starts at the first body element, which XmlSerializer reads as one
                ' TREPLY.
                Using reader As XmlDictionaryReader = reply.GetReaderAtBodyContents()
                    result = DirectCast(GetSerializer(GetType(TREPLY), info.ExtraTypes).Deserialize(reader), TREPLY)
                End Using
                channel.Close()
                Return result
            Finally
                Global.System.Threading.SynchronizationContext.SetSynchronizationContext(context)
                ' This runs on success, fault or exception alike: the caller's context is restored
                ' first, then the factory is aborted rather than closed.
                factory.Abort()
            End Try
        End Function

        ''' <summary>True when the binding carries message security.</summary>
        Protected Shared Function IsSecureMessageBinding(ByVal binding As Binding) As Boolean
            ' Find returns the first binding element of that type, or Nothing when there is none.
            Return binding.CreateBindingElements().Find(Of SecurityBindingElement)() IsNot Nothing
        End Function

        Protected Shared Sub ApplyProtection(ByVal action As String, ByVal parts As ScopedMessagePartSpecification, ByVal protect As Boolean)
            If protect Then
                ' MessagePartSpecification(True) covers the whole body, so the body of messages
                ' with this action joins the protected parts.
                parts.AddParts(New MessagePartSpecification(True), action)
            End If
        End Sub

        ' One serializer per wrapper type: serializers built with extra types are not cached by the framework.
        Private Shared Function GetSerializer(ByVal t As Type, ByVal extraTypes As Type()) As XmlSerializer
            SyncLock s_Serializers
                If Not s_Serializers.ContainsKey(t) Then
                    s_Serializers(t) = New XmlSerializer(t, If(extraTypes, Type.EmptyTypes))
                End If
                Return s_Serializers(t)
            End SyncLock
        End Function

        Private Class SerializerBodyWriter
            Inherits BodyWriter

            Private ReadOnly m_Serializer As XmlSerializer
            Private ReadOnly m_Body As Object

            Public Sub New(ByVal serializer As XmlSerializer, ByVal body As Object)
                ' True makes the writer buffered, so the body can be written more than once.
                MyBase.New(True)
                m_Serializer = serializer
                m_Body = body
            End Sub

            Protected Overrides Sub OnWriteBodyContents(ByVal writer As XmlDictionaryWriter)
                m_Serializer.Serialize(writer, m_Body)
            End Sub
        End Class

    End Class

End Namespace
