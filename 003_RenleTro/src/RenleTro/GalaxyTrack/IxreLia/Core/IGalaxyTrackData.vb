Namespace RenleTro.GalaxyTrack.IxreLia.Core

''' <summary>
''' Client contract for the station service; each signature must match the remote operation it
''' calls.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")> _
Public Interface IGalaxyTrackData

#Region "Authentication Methods"

    ''' <summary>
    ''' Takes no token, so it can be called before the station authenticates.
    ''' </summary>
    Function GetVersion() As String

    ''' <summary>
    ''' Takes only the activation key, while every _v2 operation below requires an AuthToken.
    ''' </summary>
    Function AuthenticateStation( _
        ByVal ActivationKey As String) As CoreAuthResponse

#End Region
#Region "Station Management Methods"

    ''' <summary>
    ''' Ends the local session and logs the station off of the remote service
    ''' </summary>
    ''' <param name="AuthToken">Authorization Token.</param>
    Sub StationLogOff_v2(ByVal AuthToken As String)

    ''' <summary>
    ''' Logs tag inventory observations to GT.
    ''' </summary>
    ''' <param name="AuthToken">Authorization Token.</param>
    ''' <param name="TagObs">TagObservation object.</param>
    ''' <returns>CoreResponse object.</returns>
    Function LogTagObservation_v2( _
        ByVal AuthToken As String, _
        ByVal TagObs As TagObservation) As CoreResponse

    ''' <summary>
    ''' Sets the current station's status on the remote server.
    ''' </summary>
    ''' <param name="AuthToken">Authorization Token.</param>
    ''' <param name="Status">StationStatus object.</param>
    ''' <returns>CoreResponse object.</returns>
    Function SetStationStatus_v2( _
        ByVal AuthToken As String, _
        ByVal Status As StationStatus) As CoreResponse

    ''' <summary>
    ''' Logs inventory observations to GT.
    ''' </summary>
    ''' <param name="AuthToken">Authorization Token.</param>
    ''' <param name="InventoryObs">InventoryObservation object.</param>
    ''' <returns>CoreResponse object.</returns>
    Function LogInventoryObservation_v2( _
        ByVal AuthToken As String, _
        ByVal InventoryObs As InventoryObservation) As CoreResponse

#End Region
#Region "Station Query Methods"

    ''' <summary>
    ''' Lookup a number of tags by serial number.
    ''' </summary>
    ''' <param name="AuthToken">Authorization Token.</param>
    ''' <param name="SerialNumber">SerialNumber of the tag to search for</param>
    ''' <returns>TagLookupReply object.</returns>
    Function LookupEPCTagBySerialNumber_v2( _
        ByVal AuthToken As String, _
        ByVal SerialNumber As String) As TagLookupReply

#End Region
#Region "Legacy Methods"

    ''' <summary>
    ''' Legacy calls carry no AuthToken and return StationReply; this one passes status as separate
    ''' fields rather than a StationStatus object.
    ''' </summary>
    Function SetStationStatus( _
        ByVal UpTime As String, _
        ByVal IsEnabled As Boolean, _
        ByVal IsRunning As Boolean, _
        ByVal ReaderOnLine As Boolean) As StationReply

    Function LogTagObservation( _
        ByVal TagObs As TagObservation) As StationReply

    Function StationLogOn() As StationReply

    ''' <summary>
    ''' Unlike StationLogOff_v2, which returns nothing, this reports its outcome in a StationReply.
    ''' </summary>
    Function StationLogOff() As StationReply

    Function LogInventoryObservation( _
        ByVal InventoryObs As InventoryObservation) As StationReply

    ''' <summary>
    ''' Same reply type as the _v2 lookup, but sent without an AuthToken.
    ''' </summary>
    Function LookupEPCTagBySerialNumber( _
        ByVal SerialNumber As String) As TagLookupReply

#End Region
End Interface

End Namespace
