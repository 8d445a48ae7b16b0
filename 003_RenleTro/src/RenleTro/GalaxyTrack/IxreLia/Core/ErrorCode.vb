Namespace RenleTro.GalaxyTrack.IxreLia.Core
Public Module GalaxyTrackData

	''' <summary>
	''' XmlSerializer writes enum members by name, so renaming one changes the wire value; the type
	''' name and namespace must match the service.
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
        [Unknown] = 255
    End Enum

End Module
End Namespace
