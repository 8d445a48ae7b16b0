Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Xml.Serialization
Imports System.ServiceModel

Imports RenleTro.RFID.EPCglobal ' For RFID Types
Imports RenleTro.GalaxyTrack.IxreLia
Imports RenleTro.GalaxyTrack.IxreLia.Core.GalaxyTrackData


Namespace RenleTro.GalaxyTrack.IxreLia.Core

	''' <summary>
	''' Base class for all messages exchanged with the Web Service
	''' </summary>
	<Serializable(), XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTrack.IxreLia.Core"), CLSCompliant(False)> _
	Public MustInherit Class CoreMessage

		Public Sub New()
			CurrentTime = DateTime.Now
			ErrCode = ErrorCode.NoErr
			ErrMsg = ""
		End Sub

		Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
			Me.New()


			Me.ErrCode = ErrCode
			Me.ErrMsg = ErrMsg
		End Sub


		''' <summary>
		''' This does not chain to New(). It copies all three fields, so the copy keeps the original
		''' timestamp. Passing Nothing throws NullReferenceException.
		''' </summary>
		Public Sub New(ByVal Msg As CoreMessage)
			' Always copy from our base class
			CurrentTime = Msg.CurrentTime
			ErrCode = Msg.ErrCode
			ErrMsg = Msg.ErrMsg
		End Sub

		''' <summary>
		''' Populate the Error Code and Error Message
		''' </summary>
		''' <param name="ErrCode">Answer Error Code value</param>
		''' <param name="ErrMsg">Answer Error Message value</param>
		''' <remarks></remarks>
		Public Sub SetError(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
			Me.ErrCode = ErrCode
			Me.ErrMsg = ErrMsg
		End Sub


		''' <summary>
		''' Clears the error value in a Reply.  Used when editing 
		''' a StationReply (or other reply) and then Setting them
		''' </summary>
		''' <remarks>Not neccessary for Current Time</remarks>
		Public Sub ClearError()
			' This also restamps CurrentTime, so a cleared reply carries the time it was cleared
			' rather than the time it was created.
			CurrentTime = DateTime.Now
			ErrCode = ErrorCode.NoErr
			ErrMsg = ""
		End Sub

		''' <summary>
		''' Determines if the current state is considered an error
		''' </summary>
		''' <value>True if an Error, False Otherwise</value>
		''' <returns></returns>
		''' <remarks>For common BO.IsError</remarks>
		Public ReadOnly Property IsError() As Boolean
			Get
				' Every code but NoErr counts, including the codes set on this side when no reply
				' came.
				Return ErrCode <> ErrorCode.NoErr
			End Get
		End Property


		''' <summary>
		''' Determines if the current state is considered an error
		''' </summary>
		''' <value>True if an Error, False Otherwise</value>
		''' <returns></returns>
		''' <remarks>For common BO.IsError</remarks>
		Public ReadOnly Property IsTxError() As Boolean
			Get
				' This relies on the declared order of the ErrorCode values: any code that sorts
				' below Username counts here.
				Return ErrCode < ErrorCode.Username
			End Get
		End Property

		' Establish The Currrent Time
		<XmlElement([Order]:=0)> _
		Public CurrentTime As DateTime

		' The Error Code to be associated with this object
		<XmlElement([Order]:=1)> _
		Public ErrCode As GalaxyTrackData.ErrorCode

		' The Error Message to be associated with this object
		<XmlElement([Order]:=2, IsNullable:=True)> _
		Public ErrMsg As String


		Public Overrides Function ToString() As String
			Return [String].Format("ErrCode=[{0}] ErrMsg=[{1}]", ErrCode.ToString(), ErrMsg)

		End Function

	End Class


	''' <summary>
	''' This gets returned by most Web Service calls for Status only
	''' </summary>
	''' <remarks></remarks>
	<Serializable(), RenleTro.Diagnostics.DebuggerDisplay("{ToString(),nq}"), CLSCompliant(False), XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTrack.IxreLia.Core")> _
	Public Class CoreResponse
		Inherits CoreMessage

		Public Sub New()
		End Sub

		Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
			MyBase.New(ErrCode, ErrMsg)
		End Sub

		Public Overrides Function ToString() As String
			Return [String].Format("ErrCode=[{0}] ErrMsg=[{1}]", ErrCode.ToString(), ErrMsg)
		End Function

	End Class

	''' <summary>
	''' The reply after a GP Authentication request.  Includes User return values
	''' </summary>
	''' <remarks></remarks>
	<Serializable(), RenleTro.Diagnostics.DebuggerDisplay("{ToString(),nq}"), CLSCompliant(False), XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTrack.IxreLia.Core")> _
	Public Class CoreAuthResponse
		Inherits CoreMessage


		Public Sub New()
			AuthToken = Nothing
			SpaType = Nothing
		End Sub


		Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
			MyBase.New(ErrCode, ErrMsg)
		End Sub

		Public Sub New(ByVal AuthToken As String)
			' Chaining to New() first sets AuthToken and SpaType to Nothing and stamps the base
			' fields, before the token is assigned.
			Me.New
			Me.AuthToken = AuthToken
		End Sub

		Public Sub New(ByVal Authtoken As String, ByVal SpaType As String)
			Me.New(Authtoken)
			Me.SpaType = SpaType
		End Sub

		<XmlElement([Order]:=0)> _
		Public AuthToken As String

		<XmlElement([Order]:=1)> _
		Public SpaType As String

		Public Overrides Function ToString() As String
			' Customize to acknolwedge processing errors
			If Me.IsError Then		' This is a processing Error
				Return [String].Format("ErrCode=[{0}] ErrMsg=[{1}]", Me.ErrCode, Me.ErrMsg)
			Else
				If Not String.IsNullOrEmpty(SpaType) Then
					Return [String].Format("AuthToken=[{0}] SpaType=[{1}]", Me.AuthToken, Me.SpaType)
				Else
					Return [String].Format("AuthToken=[{0}]", Me.AuthToken)
				End If
			End If
		End Function


	End Class


	''' <summary>
	''' This object is used to reply after a Tag Lookup.  Provides binry TAG Data
	''' back to the Browser for processing.
	''' </summary>
	''' <remarks></remarks>
	<XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTrack.IxreLia.Core")> _
	Public Class TagLookupReply
		Inherits CoreMessage

		Public Sub New()

		End Sub

		''' <summary>
		''' The base parameterless constructor runs implicitly, so CurrentTime is stamped and
		''' ErrCode is NoErr.
		''' </summary>
		Public Sub New(ByVal EPCData As String)
			Me.EPCData = EPCData
		End Sub


		Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
			MyBase.New(ErrCode, ErrMsg)
		End Sub

		<XmlElement([Order]:=0, IsNullable:=True)> _
		Public EPCData As String

	End Class


	''' <summary>
	''' Represents the information contained in an Inventory Scan event.
	''' </summary>
	''' <remarks></remarks>
	<Serializable(), XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTrack.IxreLia.Core"), CLSCompliant(False)> _
	Public Class InventoryObservation

		Public Sub New()
			' A key of 0 means the object has not yet been assigned one; both constructors start
			' there.
			Me.Identkey = 0
		End Sub


		Public Sub New(ByVal InventoryId As String, ByVal SerialNumber As String, ByVal Location As String, ByVal ScanTimestamp As DateTime, ByVal Quantity As Integer)
			Me.Identkey = 0
			Me.InventoryId = InventoryId
			Me.SerialNumber = SerialNumber
			Me.Location = Location
			Me.ScanTimestamp = ScanTimestamp
			Me.Quantity = Quantity
			Me.ModelNumber = Nothing
		End Sub

		<XmlElement([Order]:=0)> _
		Public InventoryId As String		   'The Inventory Unique ID
		<XmlElement([Order]:=1)> _
		Public SerialNumber As String		   'AKA SPAID field
		<XmlElement([Order]:=2)> _
		Public Location As String		       'Physical Location raw value retreived from the RFID Reader (or Lookup later - not now)
		<XmlElement([Order]:=3)> _
		Public Quantity As Integer 	           'Qty
		<XmlElement([Order]:=4)> _
		Public ModelNumber As String       'The MODEL of the TAG
		<XmlElement([Order]:=5)> _
		Public ScanTimestamp As DateTime	   'When the Scan event took place

		''' <summary>
		''' Identkey is not written to XML, so a deserialized object always has 0 here.
		''' </summary>
		<XmlIgnore()> _
		Public Identkey As Integer 		       '(Used later in SubSystems)

		#Region "ToString() as object"
		'/// <summary>
		'/// When the object is called via a ToString() it will name itself accordingly
		'/// </summary>
		Public Overrides Function ToString() As String
			Const [Format] As String = "{0}; {1}; {2}; {3}; {4}; {5}"
			Dim oFields(5) As Object
			oFields(0) = Me.InventoryId
			oFields(1) = Me.SerialNumber
			oFields(2) = Me.ModelNumber
			oFields(3) = Me.Quantity.ToString()
			oFields(4) = Me.Location
			oFields(5) = Me.ScanTimestamp.ToString()
			Return [String].Format([Format], oFields)
		End Function
		#End Region

	End Class

	''' <summary>
	''' This is used to respond to list of active Spas pending Production or SHip Transfer
	''' </summary>
	''' <remarks></remarks>
	<Serializable()> _
	Public Class ProductionActListReply
		Inherits CoreMessage


		Public Sub New()
			MyBase.New()
		End Sub

		Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
			MyBase.New(ErrCode, ErrMsg)
		End Sub

		''' <summary>
		''' Only this constructor creates the list; the other constructors leave Spas Nothing.
		''' AddRange copies the element references into a new list, so later adds or removes on the
		''' caller's list do not reach Spas, but the items themselves are shared. Passing Nothing
		''' gives an empty list.
		''' </summary>
		Public Sub New(ByVal value As List(Of ProductionActivity))
			' The list is created before the null check so that Spas is never Nothing after this
			' constructor.
			Spas = New List(Of ProductionActivity)()
			If value IsNot Nothing Then
				Spas.AddRange(value)
			End If
		End Sub

		<XmlElement([Order]:=0)>
		Public Spas As List(Of ProductionActivity)

	End Class

	''' <summary>
	''' Represents the information used to determine the pending status of Spas
	''' </summary>
	<Serializable()>
	Public Class ProductionActivity

        Public Sub New()
            _ID = 0
            EPC = Nothing
            SerialNumber = Nothing
            Model = Nothing
            ' This must come after SerialNumber is set. Setting SerialNumber to Nothing just above
            ' already set SpaType to the invalid-serial marker, and this line clears it again. A
            ' new instance therefore has SpaType Nothing until a serial is assigned.
            SpaType = Nothing
            LastLocationDate = Date.MinValue
            LastLocationID = Nothing
            ProductionLineEnter = Date.MinValue
            FrameStatus = FramingStatus.NotFramed
            FrameStationID = Nothing
            QualityEnter = Date.MinValue
            QualityStatus = Nothing
            QualityLastSeen = Date.MinValue
            FoamClickCount = 0
            BuildingExit = Date.MinValue
        End Sub

		Public Sub New(ByVal EPC As String, ByVal SerialNumber As String)
			Me.New()
			Me.EPC = EPC
			Me.SerialNumber = SerialNumber
		End Sub

		<XmlElement([Order]:=0)>
		Public _ID As Integer
        <XmlElement([Order]:=1)>
        Public EPC As String
        Private _serialNumber As String = Nothing
        <XmlElement([Order]:=2)>
        Public Property SerialNumber() As String
            Get
                Return _serialNumber
            End Get
            Set(ByVal value As String)
                ' Every assignment, including one made during deserialization, recomputes SpaType.
                ' SpaType is a later element, so a SpaType present in incoming XML replaces the
                ' derived value.
                _serialNumber = value
                SpaTypeMakeup()
            End Set
        End Property
        <XmlElement([Order]:=3)>
        Public Model As String
        <XmlElement([Order]:=4)>
        Public SpaType As String
        <XmlElement([Order]:=5)>
        Public LastLocationDate As DateTime
        <XmlElement([Order]:=6)>
        Public LastLocationID As String
        <XmlElement([Order]:=7)>
        Public ProductionLineEnter As DateTime
        <XmlElement([Order]:=8)>
        Public FrameStatus As FramingStatus
        <XmlElement([Order]:=9)>
        Public FrameStationID As String
        <XmlElement([Order]:=10)>
        Public QualityEnter As DateTime
        <XmlElement([Order]:=11)>
        Public QualityStatus As String
        <XmlElement([Order]:=12)>
        Public QualityLastSeen As DateTime
        <XmlElement([Order]:=13)>
        Public FoamClickCount As Integer
        <XmlElement([Order]:=14)>
        Public BuildingExit As DateTime

        Private Const SERIAL_PATTERN_HOT As String = "^H[0-9]{6}$"
        Private Const SERIAL_PATTERN_REVO As String = "^R[0-9]{6}$"

        ''' <summary>
        ''' The serial must be exactly one uppercase letter and six digits. "H123456" gives the HOT
        ''' type and "R000001" the REVO type. "H12345", "h123456" or "H1234567" give the
        ''' invalid-other type, and Nothing gives the invalid-serial type.
        ''' </summary>
        Private Sub SpaTypeMakeup()
            If Me.SerialNumber Is Nothing Then
                Me.SpaType = GalaxyTrackData.BF_SPATYPE_LB_INVALID_SERIAL
                Return
            ElseIf System.Text.RegularExpressions.Regex.IsMatch(Me.SerialNumber, SERIAL_PATTERN_HOT) Then
                Me.SpaType = GalaxyTrackData.BF_SPATYPE_CT_HOT
                Return
            ElseIf System.Text.RegularExpressions.Regex.IsMatch(Me.SerialNumber, SERIAL_PATTERN_REVO) Then
                Me.SpaType = GalaxyTrackData.BF_SPATYPE_CT_REVO
                Return
            Else
                Me.SpaType = GalaxyTrackData.BF_SPATYPE_INVALID_OTHER
                Return
            End If
        End Sub


        ''' <summary>
        ''' When the object is called via a ToString() it will name itself accordingly
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Each field is converted to String implicitly, so numbers, dates and the FrameStatus
            ' value follow the current culture. Nothing fields become empty entries between the
            ' separators.
            Return String.Join("; ", New String() {_ID, EPC, SerialNumber, _
                                                   Model, SpaType, LastLocationDate, _
                                                   LastLocationID, ProductionLineEnter, _
                                                   FrameStatus, FrameStationID, _
                                                   QualityEnter, QualityStatus, _
                                                   QualityLastSeen, FoamClickCount, BuildingExit})
        End Function

    End Class

    ''' <summary>
    ''' contains information about a read point that is not version dependant
    ''' </summary>
    <Serializable()>
    Public Class ReadLocation

        <XmlElement([Order]:=0)>
        Public Location As String
        <XmlElement([Order]:=1)>
        Public Description As String
        <XmlElement([Order]:=2)>
        Public ObservationType As String
        <XmlElement([Order]:=3)>
        Public Active As Boolean

    End Class

    ''' <summary>
    ''' Represnts the reply that is provided to a GSR request for station status
    ''' </summary>
    ''' <remarks></remarks>
    Public Class StationReply
        Inherits CoreMessage


        Public Sub New()
        End Sub


        Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
            MyBase.New(ErrCode, ErrMsg)
        End Sub

        Public Sub New(ByVal StationName As String, ByVal StationDescription As String, ByVal StationIPAddress As String, ByVal StationAlias As String, ByVal License As String)
            MyBase.New()
            Me.StationName = StationName
            Me.StationDescription = StationDescription
            Me.StationIPAddress = StationIPAddress
            Me.StationAlias = StationAlias
            Me.License = License
        End Sub

        <XmlElement([Order]:=3)> _
        Public StationName As String

        <XmlElement([Order]:=4)> _
        Public StationDescription As String

        <XmlElement([Order]:=5)> _
        Public StationIPAddress As String

        <XmlElement([Order]:=6)> _
        Public StationAlias As String

        <XmlElement([Order]:=7, IsNullable:=True)> _
        Public License As String


        Public Overrides Function ToString() As String
            ' Every code but NoErr prints the message, as IsError says. NoErr prints the station
            ' fields.
            If Me.IsError Then
                Return "ErrMsg=" & Me.ErrMsg
            Else
                Return [String].Format("Name=[{0}] Desc=[{1}] IPAddress=[{2}] [{3}] License=[{4}]", _
                StationName, StationDescription, StationIPAddress, StationAlias, License)
            End If

        End Function


    End Class

    ''' <summary>
	''' Provides timer events for reader read points
	''' </summary>
	''' <remarks></remarks>
	Public Class StartStopTimer
		Implements IDisposable

		Public Sub New(Callback As TimerCallback, Period As TimeSpan)

			' Save the destination
			mCallback = Callback
			mPeriod = Period
		End Sub

		Public Sub Reset()
			' Cancel the running event
			Me.Stop()
			' Restart a new event to occur
			Me.Start()
		End Sub

		''' <summary>
		''' Disposing the timer does not wait for a callback that is already running, so the
		''' callback can still be executing after Stop returns.
		''' </summary>
		Public Sub [Stop]()
			If mTimer IsNot Nothing Then
				' Make sure the timer is stopped by this routine (for now, anyway)
				mTimer.Dispose()
				' Cause any running timer activity to halt
				mTimer = Nothing
			End If
		End Sub

		''' <summary>
		''' This timer is one-shot: the due time is the period and the repeat is Timeout.Infinite,
		''' so it fires once. Start does nothing while mTimer is set, and mTimer stays set after the
		''' callback has run, so use Reset to arm it again. A period over Int32.MaxValue
		''' milliseconds (about 24.8 days) makes the conversion throw OverflowException. Fractional
		''' milliseconds are rounded.
		''' </summary>
		Public Sub Start()
			If mTimer Is Nothing Then
				' Timer is not running so we can start it NOW
				mTimer = New Timer(mCallback, Nothing, CType(mPeriod.TotalMilliseconds(), Integer), Timeout.Infinite)
			End If
		End Sub

		#Region "IDisposable Support"
		Public Sub Dispose() Implements IDisposable.Dispose
			' Make sure the timer is stopped by this routine (for now, anyway)
			If mTimer IsNot Nothing Then
				mTimer.Dispose()
			End If
		End Sub
		#End Region

		Protected mCallback As TimerCallback
		Protected mPeriod As TimeSpan
		Protected mTimer As Timer

	End Class


	''' <summary>
	''' Basic Station Status Serialazable Object
	''' </summary>
	''' <remarks></remarks>
	<Serializable(), System.Xml.Serialization.XmlRoot("Status"), DebuggerStepThrough(), System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTrack.IxreLia.Core"), _
		RenleTro.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
	Public Class StationStatus

		Public Sub New()
		End Sub

		''' <summary>
		''' IsOnLine is always True from this constructor; only the parameterless constructor leaves
		''' it False. SoftwareVersion and FirmwareVersion stay Nothing until assigned.
		''' </summary>
		Public Sub New(ByVal UpTime As TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderIsOnline As Boolean)

			Me.UpTime = GetDurationString(UpTime)
			' This constructor marks the station as online because it describes the station that
			' is building the status.
			Me.IsOnLine = True
			Me.IsEnabled = IsEnabled
			Me.IsRunning = IsRunning
			Me.ReaderIsOnLine = ReaderIsOnline

		End Sub

		<XmlElement([Order]:=0, DataType:="duration")> _
		Public UpTime As String
		<XmlElement([Order]:=1)> _
		Public IsOnLine As Boolean
		<XmlElement([Order]:=2)> _
		Public IsEnabled As Boolean
		<XmlElement([Order]:=3)> _
		Public IsRunning As Boolean
		<XmlElement([Order]:=4)> _
		Public ReaderIsOnLine As Boolean
		<XmlElement([Order]:=5)> _
		Public SoftwareVersion As String
		<XmlElement([Order]:=6)> _
		Public FirmwareVersion As String


		Public Sub SetUpTime(ByVal UpTime As TimeSpan)
			Me.UpTime = GetDurationString(UpTime)
		End Sub


        ''' <summary>
        ''' For example, TimeSpan(1, 2, 3, 4, 5) gives "PT1D2H3M4.005S". Each part is written even
        ''' when it is zero, so TimeSpan.Zero gives "PT0D0H0M0.000S".
        ''' </summary>
        Public Function GetDurationString(UpTime As TimeSpan) As String
            Return "PT" & _
                UpTime.Days.ToString() & "D" & _
                UpTime.Hours.ToString() & "H" & _
                UpTime.Minutes.ToString() & "M" & _
                UpTime.Seconds.ToString() & "." & _
                UpTime.Milliseconds.ToString("000") & "S"
        End Function
		''' <summary>
		'''  When the object is called via a ToString() it will name itself accordingly
		''' </summary>
		Public Overrides Function ToString() As String
            Return String.Join("; ", New String() {
                                      If(Me.IsOnLine, "Up:Online", "Up:Offline"),
                                      If(Me.IsEnabled, "IsEnabled", "IsDisabled"),
                                      If(Me.IsRunning, "IsRunning", "IsStopped"),
                                      If(Me.ReaderIsOnLine, "ReaderOnLine", "ReaderOffLine"),
                                      Me.SoftwareVersion,
                                      Me.FirmwareVersion
                                      })
        End Function

        ''' <summary>
        ''' Passing Nothing for either argument throws NullReferenceException. All seven terms are
        ''' always evaluated because And does not short-circuit. UpTime is compared as text, so two
        ''' statuses built at different moments rarely match. String.Compare treats two Nothing
        ''' versions as equal.
        ''' </summary>
        Public Shared Function Compare(ss1 As StationStatus, ss2 As StationStatus) As Boolean
            Return String.Compare(ss1.UpTime, ss2.UpTime) = 0 And
                    ss1.IsOnLine = ss2.IsOnLine And
                    ss1.IsEnabled = ss2.IsEnabled And
                    ss1.IsRunning = ss2.IsRunning And
                    ss1.ReaderIsOnLine = ss2.ReaderIsOnLine And
                    String.Compare(ss1.SoftwareVersion, ss2.SoftwareVersion) = 0 And
                    String.Compare(ss1.FirmwareVersion, ss2.FirmwareVersion) = 0
        End Function

        Public Function CompareTo(StnStatus As StationStatus) As Boolean
            Return StationStatus.Compare(Me, StnStatus)
        End Function

        ''' <summary>
        ''' Because = is overloaded and calls CompareTo on the left operand, "ss1 = Nothing" throws.
        ''' Use Is Nothing to test for null.
        ''' </summary>
        Public Shared Operator =(ss1 As StationStatus, ss2 As StationStatus) As Boolean
            Return ss1.CompareTo(ss2)
        End Operator

        Public Shared Operator <>(ss1 As StationStatus, ss2 As StationStatus) As Boolean
            Return ss1.CompareTo(ss2) = False
        End Operator

	End Class

End Namespace
