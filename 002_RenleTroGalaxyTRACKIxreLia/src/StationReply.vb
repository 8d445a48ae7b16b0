' Carries the host's reply about a station: either its name, description, address, alias and
' license, or an error code and message passed to CoreMessage.
Imports System.Xml.Serialization

Public Class StationReply
    Inherits CoreMessage

    <XmlElement(Order:=3)> Public StationName As String
    <XmlElement(Order:=4)> Public StationDescription As String
    <XmlElement(Order:=5)> Public StationIPAddress As String
    <XmlElement(Order:=6)> Public StationAlias As String
    ''' <summary>
    ''' IsNullable makes XmlSerializer write an explicit nil element when License is Nothing instead
    ''' of leaving it out.
    ''' </summary>
    <XmlElement(IsNullable:=True, Order:=7)> Public License As String

    Public Sub New()
    End Sub

    Public Sub New(ByVal ErrCode As GalaxyTrackData.ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

    Public Sub New(ByVal StationName As String, ByVal StationDescription As String, ByVal StationIPAddress As String, ByVal StationAlias As String, ByVal License As String)
        Me.StationName = StationName
        Me.StationDescription = StationDescription
        Me.StationIPAddress = StationIPAddress
        Me.StationAlias = StationAlias
        Me.License = License
    End Sub

    Public Overrides Function ToString() As String
        ' An error reply prints only its message; concatenating with an empty string turns a
        ' Nothing message into an empty result.
        If IsError Then
            Return "" & ErrMsg
        End If
        Return String.Format("Name=[{0}] Desc=[{1}] IPAddress=[{2}] Alias=[{3}] License=[{4}]", StationName, StationDescription, StationIPAddress, StationAlias, License)
    End Function
End Class
