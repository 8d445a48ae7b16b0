' Stands in for the maker's LLRP library (RenleTro.RFID.EPCglobal.LLRP and its Motorola extensions):
' the messages and parameters LLRPControl uses, as plain holders. Parameter type numbers are the
' LLRP 1.0.1 ones; a parameter takes its type from its class name. LLRPComm (LLRPComm.vb) is the
' link to a simulated reader.
Namespace RenleTro.RFID.EPCglobal.LLRP

    Public Enum ParameterType
        AntennaID = 1 : First_Seen_Timestamp_UTC = 2 : First_Seen_Timestamp_Uptime = 3
        Last_Seen_Timestamp_UTC = 4 : Last_Seen_Timestamp_Uptime = 5 : PeakRSSI = 6 : ChannelIndex = 7
        TagSeenCount = 8 : ROSpecID = 9 : InventoryParameterSpecID = 10 : C1G2PC = 12 : EPC_96 = 13
        EPC96 = 13 : SpecIndex = 14 : AccessSpecID = 16 : GeneralDeviceCapabilities = 137
        ReceiveSensitivityTableEntry = 139 : RegulatoryCapabilities = 143 : UHFBandCapabilities = 144
        TransmitPowerLevelTableEntry = 145 : ROSpec = 177 : ROBoundarySpec = 178 : ROSpecStartTrigger = 179
        ROSpecStopTrigger = 182 : AISpec = 183 : AISpecStopTrigger = 184 : InventoryParameterSpec = 186
        AccessSpec = 207 : AccessSpecStopTrigger = 208 : AccessCommand = 209 : Identification = 218
        AntennaConfiguration = 222 : RFReceiver = 223 : RFTransmitter = 224 : ROReportSpec = 237
        TagReportContentSelector = 238 : AccessReportSpec = 239 : TagReportData = 240 : EPCData = 241
        ReaderEventNotificationSpec = 244 : EventNotificationState = 245 : ReaderEventNotificationData = 246
        LLRPStatus = 287 : C1G2LLRPCapabilities = 327 : C1G2InventoryCommand = 330 : C1G2Filter = 331
        C1G2TagInventoryMask = 332 : C1G2TagInventoryStateUnawareFilterAction = 333 : C1G2RFControl = 335
        C1G2SingulationControl = 336 : C1G2TagSpec = 338 : C1G2TargetTag = 339 : C1G2Read = 341
        C1G2Write = 342 : C1G2EPCMemorySelector = 348 : C1G2_OpSpec_Result = 349 : C1G2ReadOpSpecResult = 349
        Write_OpSpecResult = 350 : C1G2WriteOpSpecResult = 350 : C1G2Kill_OpSpecResult = 351
        C1G2Lock_OpSpecResult = 352 : BlockWrite_OpSpecResult = 354 : C1G2XPCW_OpSpec_Result = 1000
        Impinj_RFPhaseAngle = 1001
    End Enum
    Public Enum StatusCode As UShort
        M_Success = 0 : M_UnsupportedMessage = 108
    End Enum
    Public Enum GetReaderConfigRequestedData
        All = 0 : ReaderIdentification = 1
    End Enum
    Public Enum GetReaderCapabilitiesRequestedData
        All = 0
    End Enum
    Public Enum IdentificationType
        MAC_EUI64 = 0 : EPC = 1
    End Enum
    Public Enum NotificationEventType
        Upon_Hopping_To_Next_Channel = 0 : GPI_Event = 1 : ROSpec_Event = 2 : Report_Buffer_Fill_Warning = 3
        Reader_Exception_Event = 4
    End Enum
    Public Enum C1G2TruncateAction
        Unspecified = 0
    End Enum
    Public Enum C1G2StateUnawareAction
        [Select] = 0
    End Enum
    Public Enum C1G2MemoryBank
        Reserved = 0 : EPC = 1 : TID = 2 : User = 3
    End Enum
    Public Enum AirProtocols
        EPCGlobal_Class1_Gen2 = 1
    End Enum
    Public Enum AISpecStopTriggerType
        Null = 0 : Duration = 1
    End Enum
    Public Enum ROSpecStopTriggerType
        Null = 0 : Duration = 1
    End Enum
    Public Enum ROSpecStartTriggerType
        Null = 0
    End Enum
    Public Enum ROReportTriggerType
        Upon_N_Tags_Or_End_Of_ROSpec = 1
    End Enum
    Public Enum ROSpecState
        Disabled = 0 : Inactive = 1 : Active = 2
    End Enum
    Public Enum AccessSpecState
        Disabled = 0 : Active = 1
    End Enum
    Public Enum AccessSpecStopTriggerType
        Null = 0 : Operation_Count = 1
    End Enum
    Public Enum AccessReportTriggerType
        Upon_Completion_Of_AccessSpec = 1
    End Enum
    Public Enum ReadDataResult
        Success = 0 : Memory_Overrun_Error = 3
    End Enum
    Public Enum WriteResultType
        Success = 0 : Memory_Overrun_Error = 3
    End Enum

    Public MustInherit Class Parameter
        Public Type As ParameterType
        Public SubParameters As New List(Of Parameter)
        Protected Sub New()
            Type = CType([Enum].Parse(GetType(ParameterType), Me.GetType().Name), ParameterType)
        End Sub
    End Class

    Public MustInherit Class Message
        Public SubParameters As New List(Of Parameter)
    End Class

    Public Class SET_READER_CONFIG : Inherits Message
        Public MessageID As UInt32, ResetToFactoryDefault As Boolean
        Public Sub New(ByVal MessageID As UInt32, ByVal ResetToFactoryDefault As Boolean)
            Me.MessageID = MessageID : Me.ResetToFactoryDefault = ResetToFactoryDefault
        End Sub
    End Class
    Public Class SET_READER_CONFIG_RESPONSE : Inherits Message
        Public LLRPStatus As New LLRPStatus()
    End Class
    Public Class ERROR_MESSAGE : Inherits Message
        Public LLRPStatus As New LLRPStatus()
    End Class
    Public Class RO_ACCESS_REPORT : Inherits Message
        Private mTRD As New List(Of TagReportData)
        Public ReadOnly Property TagReportData() As List(Of TagReportData)
            Get
                Return mTRD
            End Get
        End Property
    End Class

    Public Class LLRPStatus : Inherits Parameter
        Public StatusCode As StatusCode, ErrorDescription As String
        Public Overrides Function ToString() As String
            Return StatusCode.ToString() & " " & ErrorDescription
        End Function
    End Class

    ' Parameters the reader supplies.
    Public Class Identification : Inherits Parameter
        Public IDType As IdentificationType, ReaderID As New List(Of Byte)
    End Class
    Public Class GeneralDeviceCapabilities : Inherits Parameter
        Public Property DeviceManufacturerName As UInt32
        Public Property ModelName As UInt32
        Public Property ReaderFirmwareVersion As String
        Public Property MaxNumberOfAntennaSupported As UShort
    End Class
    Public Class ReceiveSensitivityTableEntry : Inherits Parameter
        Public Property Index As UShort
        Public Property ReceiveSensitivityValue As UShort
    End Class
    Public Class RegulatoryCapabilities : Inherits Parameter
    End Class
    Public Class UHFBandCapabilities : Inherits Parameter
    End Class
    Public Class TransmitPowerLevelTableEntry : Inherits Parameter
        Public Property Index As UShort
        Public Property TransmitPowerValue As UShort
    End Class
    Public Class C1G2LLRPCapabilities : Inherits Parameter
    End Class
    Public Class ReaderEventNotificationData : Inherits Parameter
    End Class
    Public Class TagReportData : Inherits Parameter
    End Class
    Public Class EPC96 : Inherits Parameter
        Public EPCAsWords As UShort()
    End Class
    Public Class EPCData : Inherits Parameter
        Public EPCAsWords As UShort()
    End Class
    Public Class ROSpecID : Inherits Parameter
        Public Property ROSpecID As UInt32
    End Class
    Public Class AntennaID : Inherits Parameter
        Public Property AntennaID As UShort
    End Class
    Public Class PeakRSSI : Inherits Parameter
        Public Property PeakRSSI As SByte
    End Class
    Public Class C1G2PC : Inherits Parameter
        Public PCBits As UShort
    End Class
    Public Class AccessSpecID : Inherits Parameter
        Public Property AccessSpecID As UInt32
    End Class
    Public Class C1G2ReadOpSpecResult : Inherits Parameter
        Public Result As ReadDataResult, OpSpecID As UShort
        Public Property ReadData As New List(Of UShort)
    End Class
    Public Class C1G2WriteOpSpecResult : Inherits Parameter
        Public Property Result As WriteResultType
        Public OpSpecID As UShort, NumWordsWritten As UShort
    End Class

    ' Parameters the controller builds.
    Public Class ReaderEventNotificationSpec : Inherits Parameter
        Public EventNotificationState As New List(Of EventNotificationState)
    End Class
    Public Class EventNotificationState : Inherits Parameter
        Public EventType As NotificationEventType, NotificationState As Boolean
        Public Sub New(ByVal EventType As NotificationEventType, ByVal NotificationState As Boolean)
            Me.EventType = EventType : Me.NotificationState = NotificationState
        End Sub
    End Class
    Public Class AntennaConfiguration : Inherits Parameter
        Public AntennaID As UShort
        Public RFReceiver As New List(Of RFReceiver), RFTransmitter As New List(Of RFTransmitter)
        Public AirProtocolInventoryCommandSettings As New List(Of C1G2InventoryCommand)
        Public Sub New(ByVal AntennaID As UShort)
            Me.AntennaID = AntennaID
        End Sub
    End Class
    Public Class RFReceiver : Inherits Parameter
        Public ReceiverSensitivity As UShort
        Public Sub New(ByVal ReceiverSensitivity As UShort)
            Me.ReceiverSensitivity = ReceiverSensitivity
        End Sub
    End Class
    Public Class RFTransmitter : Inherits Parameter
        Public HopTableID As UShort, ChannelIndex As UShort, TransmitPower As UShort
        Public Sub New(ByVal HopTableID As UShort, ByVal ChannelIndex As UShort, ByVal TransmitPower As UShort)
            Me.HopTableID = HopTableID : Me.ChannelIndex = ChannelIndex : Me.TransmitPower = TransmitPower
        End Sub
    End Class
    Public Class C1G2InventoryCommand : Inherits Parameter
        Public TagInventoryStateAware As Boolean
        Public Sub New(ByVal TagInventoryStateAware As Boolean)
            Me.TagInventoryStateAware = TagInventoryStateAware
        End Sub
    End Class
    Public Class C1G2RFControl : Inherits Parameter
        Public ModeIndex As UShort, Tari As UShort
        Public Sub New(ByVal ModeIndex As UShort, ByVal Tari As UShort)
            Me.ModeIndex = ModeIndex : Me.Tari = Tari
        End Sub
    End Class
    Public Class C1G2SingulationControl : Inherits Parameter
        Public Session As Byte, TagPopulation As UShort, TagTransitTime As UInt32
        Public Sub New(ByVal Session As Byte, ByVal TagPopulation As UShort, ByVal TagTransitTime As UInt32)
            Me.Session = Session : Me.TagPopulation = TagPopulation : Me.TagTransitTime = TagTransitTime
        End Sub
    End Class
    Public Class C1G2Filter : Inherits Parameter
        Public TruncateAction As C1G2TruncateAction
    End Class
    Public Class C1G2TagInventoryMask : Inherits Parameter
        Public MB As C1G2MemoryBank, Pointer As UShort, MaskBitCount As UShort, TagMask As Byte()
        Public Sub New(ByVal MB As C1G2MemoryBank, ByVal Pointer As UShort, ByVal MaskBitCount As UShort, ByVal TagMask As Byte())
            Me.MB = MB : Me.Pointer = Pointer : Me.MaskBitCount = MaskBitCount : Me.TagMask = TagMask
        End Sub
    End Class
    Public Class C1G2TagInventoryStateUnawareFilterAction : Inherits Parameter
        Public Action As C1G2StateUnawareAction
        Public Sub New(ByVal Action As C1G2StateUnawareAction)
            Me.Action = Action
        End Sub
    End Class
    Public Class InventoryParameterSpec : Inherits Parameter
        Public InventoryParameterSpecID As UShort, ProtocolID As AirProtocols
        Public Sub New(ByVal InventoryParameterSpecID As UShort, ByVal ProtocolID As AirProtocols)
            Me.InventoryParameterSpecID = InventoryParameterSpecID : Me.ProtocolID = ProtocolID
        End Sub
    End Class
    Public Class AISpec : Inherits Parameter
        Public AntennaIDs As New List(Of Integer)
    End Class
    Public Class AISpecStopTrigger : Inherits Parameter
        Public TriggerType As AISpecStopTriggerType, DurationTrigger As UInt32
        Public Sub New(ByVal TriggerType As AISpecStopTriggerType, ByVal DurationTrigger As UInt32)
            Me.TriggerType = TriggerType : Me.DurationTrigger = DurationTrigger
        End Sub
    End Class
    Public Class ROBoundarySpec : Inherits Parameter
        Public ROSpecStartTrigger As ROSpecStartTrigger, ROSpecStopTrigger As ROSpecStopTrigger
    End Class
    Public Class ROSpecStartTrigger : Inherits Parameter
        Public TriggerType As ROSpecStartTriggerType
        Public Sub New(ByVal TriggerType As ROSpecStartTriggerType)
            Me.TriggerType = TriggerType
        End Sub
    End Class
    Public Class ROSpecStopTrigger : Inherits Parameter
        Public TriggerType As ROSpecStopTriggerType, DurationTriggerValue As UInt32
        Public Sub New(ByVal TriggerType As ROSpecStopTriggerType, ByVal DurationTriggerValue As UInt32)
            Me.TriggerType = TriggerType : Me.DurationTriggerValue = DurationTriggerValue
        End Sub
    End Class
    Public Class TagReportContentSelector : Inherits Parameter
        Public Property EnableROSpecID As Boolean
        Public Property EnableSpecIndex As Boolean
        Public Property EnableInventoryParameterSpecID As Boolean
        Public Property EnableAntennaID As Boolean
        Public Property EnableChannelIndex As Boolean
        Public Property EnablePeakRSSI As Boolean
        Public Property EnableFirstSeenTimestamp As Boolean
        Public Property EnableLastSeenTimestamp As Boolean
        Public Property EnableTagSeenCount As Boolean
        Public Property EnableAccessSpecID As Boolean
    End Class
    Public Class C1G2EPCMemorySelector : Inherits Parameter
        Public EnableCRC As Boolean, EnablePCBits As Boolean
        Public Sub New(ByVal EnableCRC As Boolean, ByVal EnablePCBits As Boolean)
            Me.EnableCRC = EnableCRC : Me.EnablePCBits = EnablePCBits
        End Sub
    End Class
    Public Class ROReportSpec : Inherits Parameter
        Public ROReportTrigger As ROReportTriggerType, N As UShort
        Public Sub New(ByVal ROReportTrigger As ROReportTriggerType, ByVal N As UShort)
            Me.ROReportTrigger = ROReportTrigger : Me.N = N
        End Sub
    End Class
    Public Class ROSpec : Inherits Parameter
        Public Property ROSpecID As UInt32
        Public Priority As Byte, CurrentState As ROSpecState
        Public Sub New(ByVal ROSpecID As UInt32, ByVal Priority As Byte, ByVal CurrentState As ROSpecState)
            Me.ROSpecID = ROSpecID : Me.Priority = Priority : Me.CurrentState = CurrentState
        End Sub
    End Class
    Public Class AccessSpecStopTrigger : Inherits Parameter
        Public TriggerType As AccessSpecStopTriggerType, OperationCountValue As UShort
        Public Sub New(ByVal TriggerType As AccessSpecStopTriggerType, ByVal OperationCountValue As UShort)
            Me.TriggerType = TriggerType : Me.OperationCountValue = OperationCountValue
        End Sub
    End Class
    Public Class C1G2TagSpec : Inherits Parameter
    End Class
    Public Class C1G2TargetTag : Inherits Parameter
        Public MB As C1G2MemoryBank, Match As Boolean, Pointer As UShort, MaskBitCount As UShort
        Public TagMask As Byte(), DataBitCount As UShort, TagData As Byte()
        Public Sub New(ByVal MB As C1G2MemoryBank, ByVal Match As Boolean, ByVal Pointer As UShort, ByVal MaskBitCount As UShort, _
                       ByVal TagMask As Byte(), ByVal DataBitCount As UShort, ByVal TagData As Byte())
            Me.MB = MB : Me.Match = Match : Me.Pointer = Pointer : Me.MaskBitCount = MaskBitCount
            Me.TagMask = TagMask : Me.DataBitCount = DataBitCount : Me.TagData = TagData
        End Sub
    End Class
    Public Class AccessCommand : Inherits Parameter
    End Class
    Public Class C1G2Read : Inherits Parameter
        Public OpSpecID As UShort, AccessPassword As UInt32, MB As C1G2MemoryBank, WordPointer As UShort, WordCount As UShort
        Public Sub New(ByVal OpSpecID As UShort, ByVal AccessPassword As UInt32, ByVal MB As C1G2MemoryBank, ByVal WordPointer As UShort, ByVal WordCount As UShort)
            Me.OpSpecID = OpSpecID : Me.AccessPassword = AccessPassword : Me.MB = MB
            Me.WordPointer = WordPointer : Me.WordCount = WordCount
        End Sub
    End Class
    Public Class C1G2Write : Inherits Parameter
        Public OpSpecID As UShort, AccessPassword As UInt32, MB As C1G2MemoryBank, WordPointer As UShort, WriteData As List(Of UShort)
        Public Sub New(ByVal OpSpecID As UShort, ByVal AccessPassword As UInt32, ByVal MB As C1G2MemoryBank, ByVal WordPointer As UShort, ByVal WriteData As List(Of UShort))
            Me.OpSpecID = OpSpecID : Me.AccessPassword = AccessPassword : Me.MB = MB
            Me.WordPointer = WordPointer : Me.WriteData = WriteData
        End Sub
    End Class
    Public Class AccessReportSpec : Inherits Parameter
        Public AccessReportTrigger As AccessReportTriggerType
        Public Sub New(ByVal AccessReportTrigger As AccessReportTriggerType)
            Me.AccessReportTrigger = AccessReportTrigger
        End Sub
    End Class
    Public Class AccessSpec : Inherits Parameter
        Public Property AccessSpecID As UInt32
        Public AntennaID As UShort, ProtocolID As AirProtocols, CurrentState As AccessSpecState, ROSpecID As UInt32
        Public Sub New(ByVal AccessSpecID As UInt32, ByVal AntennaID As UShort, ByVal ProtocolID As AirProtocols, _
                       ByVal CurrentState As AccessSpecState, ByVal ROSpecID As UInt32)
            Me.AccessSpecID = AccessSpecID : Me.AntennaID = AntennaID : Me.ProtocolID = ProtocolID
            Me.CurrentState = CurrentState : Me.ROSpecID = ROSpecID
        End Sub
    End Class

End Namespace

Namespace RenleTro.RFID.Motorola.LLRP
    ' The real library registers its Motorola message and parameter decoders here; the stand-in
    ' decodes nothing, so there is nothing to register.
    Public Class MessageFactory
        Public Shared Sub Register()
        End Sub
    End Class
    Public Class ParameterFactory
        Public Shared Sub Register()
        End Sub
    End Class
End Namespace
