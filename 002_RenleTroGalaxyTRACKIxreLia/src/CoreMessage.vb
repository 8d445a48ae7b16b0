Option Explicit On
Option Strict On


Imports System.ServiceModel

''' <summary>
''' Base Class for All Messages within Request/Reply Mechanism
''' </summary>
<Serializable()> <CLSCompliant(False)> Public MustInherit Class CoreMessage

    ''' <summary>
    ''' XmlSerializer calls this on deserialization, then overwrites the fields present in the
    ''' XML. A reply missing ErrCode therefore reads as Success, and a missing CurrentTime keeps
    ''' the local time of receipt.
    ''' </summary>
    Sub New()
        CurrentTime = Date.Now
        ErrCode = GalaxyTrackData.ErrorCode.Success
        ErrMsg = ""
    End Sub

    Sub New(ErrCode As GalaxyTrackData.ErrorCode, ErrMsg As String)
        ' This runs first so CurrentTime gets its default before the error fields are set.
        Me.New()
        Me.ErrCode = ErrCode
        Me.ErrMsg = ErrMsg
    End Sub

    '' <summary>
    '' Current Time
    '' </summary>
    <Xml.Serialization.XmlElement( _
        Order:=0)> _
    Public CurrentTime As Date

    '' <summary>
    '' Any Error Response to the Client
    '' </summary>
    <Xml.Serialization.XmlElement( _
        Order:=1)> _
    Public ErrCode As GalaxyTrackData.ErrorCode

    '' <summary>
    '' Text Message in the case of an Error
    '' </summary>
    <Xml.Serialization.XmlElement( _
        Order:=2)> _
    Public ErrMsg As String

    '' <summary>
    '' Determines whether the Message Constitutues an Error
    '' </summary>
    Public ReadOnly Property IsError() As Boolean
        Get
            Return ErrCode <> GalaxyTrackData.ErrorCode.Success
        End Get
    End Property

    '' <summary>
    '' Read Only Flag that indicates whether the Error Code lies below Success.
    '' </summary>
    Public ReadOnly Property IsTxError() As Boolean
        Get
            ' This relies on the enum order. Only codes numerically below Success count as
            ' transmission errors. Codes above it still make IsError true.
            Return ErrCode < GalaxyTrackData.ErrorCode.Success
        End Get
    End Property

End Class
