' Defines the error codes for a tag-tracking service and the calls a station makes to it: log on
' and off, report its status, and send tag and inventory observations. Every call except
' GetVersion returns a StationReply.
Option Explicit On
Option Strict On

Imports System.ServiceModel
Imports System.Xml.Serialization

Public Module GalaxyTrackData

#Region " ErrorCode Enum "

  <Serializable()> _
  <XmlType(TypeName:="GalaxyTrackData.ErrorCode")> _
  Public Enum ErrorCode
    Success
    NotAuthorized
    InvalidActivationKey
    InvalidStationNumber  '& Serial Number
    DatabaseError
    NotFound
    ServerFault
    NoResponse
    ''' <summary>
    ''' Unknown is pinned at 255, well clear of the implicit values 0 through 7 that the other
    ''' members take in order.
    ''' </summary>
    Unknown = 255
  End Enum

#End Region ' ErrorCode Enum

End Module

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")> _
Public Interface IGalaxyTrackData

  Function GetVersion() As String

  Function SetStationStatus(ByVal UpTime As String, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean) As StationReply

  Function LogTagObservation(ByVal TagObs As TagObservation) As StationReply

  Function StationLogOn() As StationReply

  Function StationLogOff() As StationReply

  Function LogInventoryObservation(ByVal InventoryObs As InventoryObservation) As StationReply

End Interface
