' Result codes for replies from the remote service and for failures found on this side, plus the
' string values that a production activity's spa type may hold.
Namespace RenleTro.GalaxyTrack.IxreLia.Core
Public Module GalaxyTrackData

	''' <summary>
	''' The XML type name and namespace set the name under which this enum is serialized, so
	''' changing either changes what serializers write and expect to read.
	''' </summary>
	<Serializable()>
	<System.Xml.Serialization.XmlTypeAttribute(TypeName:="GalaxyTrackData.ErrorCode", _
					 [Namespace]:="http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTrack.IxreLia.Core")> _
    Public Enum ErrorCode
        Success = 0
        NotAuthorized = 1
        InvalidActivationKey = 2
        InvalidStationNumber = 3
        DatabaseError = 4
        NotFound = 5
        FrameAlreadyBeingBuilt = 6
        FrameAlreadyComplete = 7
        ServerFault = 8
        NoResponse = 9
        ' Codes set on this side when no reply came; IsTxError counts every code below Username.
        TimeoutError = -8
        StationNotReady = -7
        GeneralException = -6
        InternalCoreFailure = -5
        ProgramRequiresAuth = -4
        SoftwareError = -3
        ''' <summary>
        ''' No member has the value -2.
        ''' </summary>
        Username = -1
        NoErr = 10
        Err = 11
        ObjectNotFound = 12
        AuthTokenInvalid = 13
        SerialNumberInvalid = 14
        ImproperArgument = 15
        DatabaseOperationFailed = 16
        None = 17
        ''' <summary>
        ''' 255 lies outside both numbered runs, 0 to 17 and -8 to -1.
        ''' </summary>
        [Unknown] = 255
    End Enum

    ' ProductionActivity.SpaType values, by serial number.
    Public Const BF_SPATYPE_LB_INVALID_SERIAL As String = "INVALID SERIAL"
    Public Const BF_SPATYPE_CT_HOT As String = "HOT"
    Public Const BF_SPATYPE_CT_REVO As String = "REVO"
    Public Const BF_SPATYPE_INVALID_OTHER As String = "INVALID OTHER"

End Module
End Namespace
