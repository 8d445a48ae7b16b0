' Frame states, serialized under the XML name GalaxyTrackData.FrameStatus.
Namespace RenleTro.GalaxyTrack.IxreLia.Core
<Serializable()> _
<System.Xml.Serialization.XmlTypeAttribute(TypeName:="GalaxyTrackData.FrameStatus", _
				 [Namespace]:="http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTrack.IxreLia.Core")> _
Public Enum FramingStatus
	''' <summary>
	''' An unset field holds 0, NotFramed, not None.
	''' </summary>
	None = 255
	NotFramed = 0
	Ready = 1
	Building = 15
	Complete = 254
End Enum
End Namespace
