Option Compare Text

Imports System.Xml.Serialization
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.ServiceModel
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.TDS
Imports System.Runtime.Serialization

Namespace RenleTro.GalaxyTrack.IxreLia.Core

    ''' <summary>
    ''' Represents an observation of an item at a particular location identified by either
    ''' an RFID tag or other electro-mechanical device
    ''' </summary>
    ''' <remarks>The Timestamp is not normally recorded by the receiver.  There are
    ''' options for this that are user-selectable</remarks>
    <Serializable(), XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTrack.IxreLia.Core")>
    <CLSCompliant(False)>
    <Global.RenleTro.Diagnostics.DebuggerDisplay("{ToString(),nq}")>
    Public Class TagObservation

#Region "Observation types"

        ' This enum is used to represent what
        ' the tag "read" did that caused the
        ' tag to be read.  It is a daunting
        ' list, but all of these operations
        ' happen throughout the entire IxreLia
        ' project.  For this reason, the enum
        ' is defined in the TagObservation class
        ' rather than in any particular application.
        ' In general, all observation types are
        ' implemented, even if they don't all appear
        ' in every factory.  This is done to help
        ' individual enhancements as they arise.
        <Serializable, XmlTypeAttribute(TypeName:="TagObservation.ObservationType", [Namespace]:="http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTrack.IxreLia.Core")>
        Public Enum ObservationType
            ''' <summary>
            ''' Members take implicit values 0 to 18 in declaration order, so inserting one
            ''' renumbers every member after it. Unknown is 0, which is the value a new observation
            ''' starts with.
            ''' </summary>
            Unknown
            Initialize
            FailedTag
            Visibility
            Kill
            ProductionEntry
            FiberGlass
            Framing
            FrameBuilding
            FrameComplete
            HoleCut
            Plumbing
            Quality
            Foaming
            FoamingClicks
            LineExit
            ProductionExit
            Shipping
            sgtin396
        End Enum

#End Region

#Region "Data declarations"
        ''' <summary>The primary key on the Observations table of the database</summary>
        <XmlIgnore()>
        Public IdentKey As Long

        ' The input can be as numbers or as text
        ' is passsed to us.  Until we have an 
        ' opportunity to decode it, it has to be
        ' held in a text variable for later decoding.
        Protected mEPCData As String

        ' The TagId is always the decoded TagId,
        ' and reflects the code to what is in
        ' mEPCData
        Protected mTagId As EPCEncoding

        ''' <summary> Date and time tag observed </summary>
        <XmlElement(Order:=0)>
        Public Timestamp As Date

        '-- Note: EPCData is set to NillableProperty
        ' This allows XML serialization to work properly
        ' and produce NULLS for XML fields when the property
        ' has no value stored in it.
        ''' <summary>Tag data provided by the reader</summary>
        <XmlElement(Order:=1, IsNullable:=True)>
        Public Property EPCData() As String
            Get
                Return mEPCData
            End Get
            Set(ByVal value As String)
                If value IsNot Nothing Then
                    ' Clearing through the TagId setter also clears mEPCData, so no tag from an
                    ' earlier value survives a new one.
                    Me.TagId = Nothing
                    ' Any previous value was cleared on the line above, so text that fails to
                    ' parse is written back here after TryParse returns. This lets TagAsString and
                    ' the XML still carry the raw reader input.
                    If EPCEncodingFactory.TryParse(value, Me.TagId) = False Then
                        mEPCData = value
                    End If
                Else
                    mEPCData = Nothing
                    mTagId = Nothing
                End If
            End Set
        End Property

        ''' <summary> Stores the parsed and decoded tag data </summary>
        <XmlIgnore()>
        Public Property TagId() As EPCEncoding
            Get
                Return mTagId
            End Get
            Set(ByVal value As EPCEncoding)
                If value IsNot Nothing Then
                    mTagId = value
                    ' Keeps the text form in step with the decoded tag, so EPCData always reads
                    ' back as the full hex string of whatever tag was set.
                    mEPCData = mTagId.GetHexStringFull
                Else
                    mTagId = Nothing
                    mEPCData = Nothing
                End If
            End Set
        End Property

        ''' <summary> 
        ''' Returns the BRIREZOTag class or nothing 
        ''' based on whether or not it is present
        ''' </summary>
        <XmlIgnore()>
        Public ReadOnly Property BRIREZOTag() As BRIREZO96
            Get
                ' Returns Nothing both when no tag is set and when the tag uses another encoding.
                Return TryCast(Me.TagId, BRIREZO96)
            End Get
        End Property

        ''' <summary>Returns or sets a string value that holds the 
        ''' Galaxy Track formatted BRIREZO tag value</summary>
        ''' <remarks>The BRIREZOTag property can be set to any
        ''' properly formatted Galaxy Track BRIREZO tag.  It
        ''' can also be seen as either a Pure Identity URI
        ''' or a data stream.  If the BRIREZOTag property is
        ''' not blank, then this property will return a
        ''' Galaxy Track format tag always, regardless of how 
        ''' it was set.</remarks>
        <XmlElement("TagId")>
        Protected Property XmlTagId() As String
            Get
                Return mTagId.ToString
            End Get
            Set(ByVal value As String)
                mTagId = Nothing
                ' This writes the field directly, bypassing the TagId setter, so mEPCData is left
                ' as it was. A value that fails to parse leaves the tag as Nothing because of the
                ' line above.
                EPCEncodingFactory.TryParse(value, mTagId)
            End Set
        End Property

        ''' <summary> Returns a string representing the tag value</summary>
        Public ReadOnly Property TagAsString() As String
            Get
                ' The URI form of the decoded tag is preferred. Without a decoded tag this returns
                ' the raw text, which may be Nothing.
                If Me.mTagId IsNot Nothing Then
                    Return Me.TagId.GetTagUriString
                Else
                    Return mEPCData
                End If
            End Get
        End Property


        ''' <summary> Antennae where the event occured.  Also indicates if
        ''' machine was an RFID reader </summary>
        <XmlElement(Order:=3)>
        Public ReaderId As Integer

        ''' <summary>Errors that can be transmitted by RFID readers</summary>
        <XmlElement(Order:=6)>
        Public ErrorCode As Integer


        ''' <summary> Code that identifies the test or test result </summary>
        <XmlElement(Order:=7, IsNullable:=True)>
        Public Code1 As String


        ''' <summary> This is the device serial number.  For RFID devices, it has the IP address.  For other devices, this can be in a different format to give contact information to the controller to determine the source of the observation. </summary>
        <XmlElement(Order:=8, IsNullable:=True)>
        Public DeviceSerialNumber As String

        <XmlElement(Order:=9)>
        Public FoamClickCount As Integer

#End Region

#Region "Constructors"
        ''' <summary>
        ''' XmlSerializer needs a public parameterless constructor to build instances while reading
        ''' XML.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal Timestamp As Date, _
            ByVal EPCData As String, _
            ByVal StationName As String, _
            ByVal ReaderId As Integer, _
            ByVal Antenna As Integer, _
            ByVal ObsType As ObservationType)
            Me.Timestamp = Timestamp
            ' This goes through the EPCData property so the text is parsed into TagId at
            ' construction.
            Me.EPCData = EPCData
            Me.StationName = StationName
            Me.ReaderId = ReaderId
            Me.Antenna = Antenna
            Me.ObsType = ObsType
        End Sub

        Public Sub New(ByVal Timestamp As Date, _
                       ByVal TagId As EPCEncoding, _
                       ByVal StationName As String, _
                       ByVal ReaderId As Integer, _
                       ByVal Antenna As Integer, _
                       ByVal ObsType As ObservationType)
            Me.Timestamp = Timestamp
            ' Setting TagId also fills EPCData with the tag's full hex string.
            Me.TagId = TagId
            Me.StationName = StationName
            Me.ReaderId = ReaderId
            Me.Antenna = Antenna
            Me.ObsType = ObsType
        End Sub

#End Region

#Region "Properties"
        ''' <summary>Name of the Work Station where the event occured (ie. Frame Building, Quality, Hole Cut) </summary>
        <XmlElement(Order:=2, IsNullable:=True)>
        Public StationName As String

        ''' <summary>Antennae and virtual antennae where the event occured.  Also indicates if
        ''' machine was an RFID reader</summary>
        <XmlElement(Order:=4)>
        Public Antenna As Integer

        ''' <summary>The type of observation that occured</summary>
        <XmlElement(Order:=5)>
        Public ObsType As ObservationType

        Public ReadOnly Property ReadLocation() As String
            Get
                ' Local copies: reading the location leaves the observation's fields as they are.
                Dim name As String = If(StationName, "")
                If (name.Length > 100) Then
                    name = name.Substring(0, 100)
                End If

                Dim ant As Integer = Antenna
                If (ant >= 100) Then
                    ant = 0
                End If

                ' Example: StationName "Quality" with Antenna 3 gives "Quality 3". The station
                ' name is cut to 100 characters, and an antenna of 100 or more is shown as 0.
                Return String.Format("{0} {1}", name, ant Mod 100)
            End Get
        End Property

        Public Shared Function ObservationTypeToString(ByVal ObsType As ObservationType) As String
            Select Case ObsType
                Case ObservationType.Initialize
                    Return "Initialize"
                Case ObservationType.FailedTag
                    Return "Failed Tag"
                Case ObservationType.Visibility
                    Return "Visibility"
                Case ObservationType.Kill
                    Return "Kill"
                Case ObservationType.ProductionEntry
                    Return "Production Entry"
                Case ObservationType.FiberGlass
                    Return "Fiber Glass"
                Case ObservationType.Framing
                    Return "Framing"
                Case ObservationType.FrameBuilding
                    Return "Frame Building"
                Case ObservationType.FrameComplete
                    Return "Frame Complete"
                Case ObservationType.HoleCut
                    Return "Hole Cut"
                Case ObservationType.Plumbing
                    Return "Plumbing"
                Case ObservationType.Quality
                    Return "Quality"
                Case ObservationType.Foaming
                    Return "Foaming"
                Case ObservationType.FoamingClicks
                    Return "Foaming Clicks"
                Case ObservationType.LineExit
                    Return "Line Exit"
                Case ObservationType.ProductionExit
                    Return "Production Exit"
                Case ObservationType.Shipping
                    Return "Shipping"
                Case ObservationType.sgtin396
                    Return "sgtin396"
                ' This covers Unknown and any integer that is not a defined member of the enum.
                Case Else
                    Return "Unknown"
            End Select
        End Function

        ''' <summary>
        ''' This gives the spaced display name, e.g. "Frame Building", which SetObsType accepts
        ''' back.
        ''' </summary>
        Public ReadOnly Property ObsTypeAsString() As String
            Get
                Return ObservationTypeToString(Me.ObsType)
            End Get
        End Property

        Public Sub SetObsType(ByVal value As String)
            ' Option Compare Text makes these matches ignore case, so "hole cut" also sets
            ' HoleCut. Text that matches nothing becomes Unknown rather than raising an error.
            ' Keep this list in step with ObservationTypeToString so names round-trip.
            Select Case value
                Case "Initialize"
                    ObsType = ObservationType.Initialize
                Case "Failed Tag"
                    ObsType = ObservationType.FailedTag
                Case "Visibility"
                    ObsType = ObservationType.Visibility
                Case "Kill"
                    ObsType = ObservationType.Kill
                Case "Production Entry"
                    ObsType = ObservationType.ProductionEntry
                ' "System Entry" is accepted but stored as ProductionEntry.
                ' ObservationTypeToString never produces it, so it reads back as "Production
                ' Entry".
                Case "System Entry"
                    ObsType = ObservationType.ProductionEntry
                    Trace.TraceWarning("writing old system entry as for production entry")
                Case "Fiber Glass"
                    ObsType = ObservationType.FiberGlass
                Case "Framing"
                    ObsType = ObservationType.Framing
                Case "Frame Building"
                    ObsType = ObservationType.FrameBuilding
                Case "Frame Complete"
                    ObsType = ObservationType.FrameComplete
                Case "Hole Cut"
                    ObsType = ObservationType.HoleCut
                Case "Plumbing"
                    ObsType = ObservationType.Plumbing
                Case "Quality"
                    ObsType = ObservationType.Quality
                Case "Foaming"
                    ObsType = ObservationType.Foaming
                Case "Foaming Clicks"
                    ObsType = ObservationType.FoamingClicks
                Case "Line Exit"
                    ObsType = ObservationType.LineExit
                Case "Production Exit"
                    ObsType = ObservationType.ProductionExit
                Case "Shipping"
                    ObsType = ObservationType.Shipping
                Case "sgtin396"
                    ObsType = ObservationType.sgtin396
                Case Else
                    ObsType = ObservationType.Unknown
            End Select
        End Sub

#End Region

#Region "Functions"
        Public Function Clone() As TagObservation
            Dim newObs As New TagObservation
            newObs.IdentKey = Me.IdentKey
            newObs.Timestamp = Me.Timestamp
            newObs.mEPCData = Me.mEPCData
            ' Fields are copied directly rather than through the properties, so nothing is parsed
            ' again and raw unparsed text is kept exactly. The clone shares the same EPCEncoding
            ' instance as the original.
            newObs.mTagId = Me.mTagId
            newObs.StationName = Me.StationName
            newObs.ReaderId = Me.ReaderId
            newObs.Antenna = Me.Antenna
            newObs.ObsType = Me.ObsType
            newObs.ErrorCode = Me.ErrorCode
            newObs.Code1 = Me.Code1
            newObs.DeviceSerialNumber = Me.DeviceSerialNumber
            newObs.FoamClickCount = Me.FoamClickCount
            Return newObs
        End Function


        Public Overrides Function ToString() As String
            ' ObsType.ToString() gives the enum member name, e.g. "HoleCut", not the spaced form
            ' from ObsTypeAsString.
            Return String.Format("{0}: {1} @ {2}.{3}.{4} ({5}; {6}; {7}) DevSN:{8} FoamCount:{9}", _
                                    Timestamp, _
                                    TagAsString, _
                                    StationName, _
                                    ReaderId.ToString(), _
                                    Antenna.ToString(), _
                                    ObsType.ToString(), _
                                    ErrorCode.ToString(), _
                                    Code1, _
                                    DeviceSerialNumber, _
                                    FoamClickCount.ToString())
        End Function
#End Region

    End Class

End Namespace
