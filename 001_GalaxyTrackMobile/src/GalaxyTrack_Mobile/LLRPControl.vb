' Drives an LLRP RFID reader from one worker thread: public methods only queue CtrlEvent commands,
' reader reports are queued by the LLRPComm callback, and ThreadMain connects, initialises and
' drains both queues. Starting an operation deletes all reader specs, then adds, enables and
' starts a fresh ROSpec and, for writes, an AccessSpec. A tag write runs in three phases tied to
' ROSpec ids 301, 302 and 303: read the TID, write the EPC against that TID, then read back and
' compare. Power and sensitivity requests in dBm are snapped to the reader's capability tables and
' sent as table indexes.
Imports System.Threading
Imports RenleTro.Threading
Imports RenleTro.Logger
Imports RenleTro.Utility
Imports RenleTro.RFID.EPCglobal.LLRP
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.TDS

Namespace GalaxyTrack_Mobile

    ''' <summary>
    ''' State shared between callers and the worker is limited to the two BlockingQueues, the two
    ''' stop events and mAntennaConfig; every call on mLLRPComm is made from methods reached from
    ''' ThreadMain.
    ''' </summary>
    Public Class LLRPControl : Inherits ThreadManager

        'This statement registers the Motorola-specific LLRP extensions
        'so they can be recognized during deserialization.
        Shared Sub New()
            ' A Shared constructor runs once, before the first instance is created or a shared
            ' member is used, so the factories hold the extensions before any LLRPComm built here
            ' can receive a message.
            RenleTro.RFID.Motorola.LLRP.MessageFactory.Register()
            RenleTro.RFID.Motorola.LLRP.ParameterFactory.Register()
        End Sub

#Region "Delegates and Events"
        ''' <summary>
        ''' Every RaiseEvent in this class sits in a method reached from ThreadMain, so handlers run
        ''' on the worker thread and hold up command and tag-report processing until they return.
        ''' </summary>
        Public Delegate Sub ConnectionStatusChangedDelegate( _
            ByVal IsConnected As Boolean)
        Public Delegate Sub InventoryTagReadDelegate( _
            ByVal sender As LLRPControl, ByVal Tag As TagActivity)
        Public Delegate Sub RFIDTagsReadDelegate(ByVal sender As Object, ByVal TagList As List(Of TagActivity))
        Public Delegate Sub StatusChangeDelegate(ByVal sender As LLRPControl, ByVal Status As CtrlState)
        Public Delegate Sub WriteDataResponseDelegate( _
            ByVal sender As LLRPControl, _
            ByVal Status As Boolean, _
            ByVal DataWritten As RenleTro.RFID.EPCglobal.TDS.EPCEncoding, _
            ByVal FailedMsg As String)
        Public Delegate Sub RFIDProcessTimeoutDelegate(ByVal sender As LLRPControl)

        ''' <summary>
        ''' Raised with True only after InitDevice succeeds, and with False by every
        ''' DisconnectReader call, including the one at shutdown and after a failed initialisation,
        ''' even when no connection existed.
        ''' </summary>
        Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
        Public Event InventoryTagRead As InventoryTagReadDelegate
        Public Event RFIDTagsRead As RFIDTagsReadDelegate
        ''' <summary>
        ''' Raised from SetState, and only when the state actually changes.
        ''' </summary>
        Public Event StatusChange As StatusChangeDelegate
        ''' <summary>
        ''' Raised with True and the read-back encoding on success, or with False, Nothing and a
        ''' message on failure; in both cases a WriteTagStop command has already been queued.
        ''' </summary>
        Public Event WriteDataResponse As WriteDataResponseDelegate
        Public Event RFIDProcessTimeout As RFIDProcessTimeoutDelegate
#End Region

#Region "Internal Enumerations and Classes"
        ''' <summary>
        ''' Worker state that decides how HandleTagReport treats each report: Idle drops it,
        ''' ReadingTag and Inventory collect tags for RFIDTagsRead, and WritingTag feeds the write
        ''' state machine.
        ''' </summary>
        Public Enum CtrlState
            Idle
            Initializing
            ReadingTag
            WritingTag
            Inventory
            GetReaderStatus
            Stopped
            Faulted
        End Enum

        ''' <summary>
        ''' Command ids carried on mCommandQueue; some are queued by the public methods, others
        ''' (TagWritten, TagWriteFailed, TagWriteVerifyFailed) by the write handlers and the write
        ''' timer, so outcomes are acted on by HandleCommand in a later drain.
        ''' </summary>
        Public Enum CtrlEventId
            ReadTag
            CancelReadTag
            ReadTagStart
            ReadTagStop
            TagsRead
            InventoryStart
            InventoryStop
            WriteTagStart
            WriteTagStop
            TagWritten
            TagWriteFailed
            TagWriteVerifyFailed
            ProcessTimeout
            GetReaderStatus
        End Enum

        ''' <summary>
        ''' Queue item pairing a command id with an optional payload whose type depends on the id: a
        ''' ReadTagRequest for ReadTag, a WriteTagRequest for WriteTagStart, a message String for
        ''' the failure ids and an EPCEncoding for TagWritten.
        ''' </summary>
        Public Class CtrlEvent
            Public EventId As CtrlEventId
            Public Data As Object
            Public Sub New(ByVal EventId As CtrlEventId)
                Me.New(EventId, Nothing)
            End Sub
            Public Sub New(ByVal EventId As CtrlEventId, ByVal Data As Object)
                Me.EventId = EventId
                Me.Data = Data
            End Sub
            ''' <summary>
            ''' Gives the id name plus ": " and the payload text when a payload is present, e.g.
            ''' "TagWriteFailed: No Tag Found".
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim RetVal As String = EventId.ToString()
                If Not Data Is Nothing Then
                    RetVal &= ": " & Data.ToString()
                End If
                Return RetVal
            End Function
        End Class

        ''' <summary>
        ''' Requested per-antenna settings held in mAntennaConfig; values are stored as given and
        ''' only snapped to the reader's tables when BuildAntennaConfiguration builds a ROSpec.
        ''' </summary>
        Public Class AntennaConfig
            Public TxPower_dBm As Double
            Public RxSensitivity_dBm As Integer
            Public Sub New(ByVal TxPower_dBm As Double, ByVal RxSens_dBm As Integer)
                Me.TxPower_dBm = TxPower_dBm
                Me.RxSensitivity_dBm = RxSens_dBm
            End Sub
        End Class

        ''' <summary>
        ''' Snapshot returned by GetAntennaStatus; Clone goes through the copy constructor, and
        ''' since all three fields are value types the clone does not follow later changes to the
        ''' original.
        ''' </summary>
        Public Class AntennaStatus
            Public Available As Boolean
            Public Active As Boolean
            Public TxPower_dBm As Double
            Public Sub New(ByVal Available As Boolean, ByVal Active As Boolean, ByVal TxPower_dBm As Double)
                Me.Available = Available
                Me.Active = Active
                Me.TxPower_dBm = TxPower_dBm
            End Sub
            Public Sub New(ByVal AntennaStatus As AntennaStatus)
                Me.Available = AntennaStatus.Available
                Me.Active = AntennaStatus.Active
                Me.TxPower_dBm = AntennaStatus.TxPower_dBm
            End Sub
            Public Function Clone() As AntennaStatus
                Return New AntennaStatus(Me)
            End Function
        End Class

        ''' <summary>
        ''' Per-antenna read bookkeeping: a ManualResetEvent serves as the enabled flag so it can be
        ''' tested without blocking, and Enable and SetTagData together hand one tag to the
        ''' ReadTagRequest that enabled the antenna.
        ''' </summary>
        Protected Class AntennaControl
            Protected mAntennaId As Integer
            Protected mTxPowerIndex As Integer
            Protected mTxPower_dBm As Double
            Protected mAccessSpec As AccessSpec
            Protected mEnabledEvent As ManualResetEvent
            Protected mReadTagRequest As ReadTagRequest
            Protected mStartReadTime As Date
            Protected mTotalElapsedTimes As Double = 0.0
            Protected mNumReads As Integer = 0

            Public Sub New(ByVal AntennaId As Integer, ByVal TxPowerIndex As Integer, ByVal TxPower_dBm As Double)
                mAntennaId = AntennaId
                mTxPowerIndex = TxPowerIndex
                mTxPower_dBm = TxPower_dBm
                mAccessSpec = Nothing
                mEnabledEvent = New ManualResetEvent(False)
                mReadTagRequest = Nothing
            End Sub

            Public ReadOnly Property AntennaId() As Integer
                Get
                    Return mAntennaId
                End Get
            End Property

            Public ReadOnly Property TxPowerIndex() As Integer
                Get
                    Return mTxPowerIndex
                End Get
            End Property

            Public ReadOnly Property TxPower_dBm() As Double
                Get
                    Return mTxPower_dBm
                End Get
            End Property

            Public ReadOnly Property IsValid() As Boolean
                Get
                    Return Me.AccessSpec Is Nothing
                End Get
            End Property

            Public Property AccessSpec() As AccessSpec
                Get
                    Return mAccessSpec
                End Get
                Set(ByVal Value As AccessSpec)
                    mAccessSpec = Value
                End Set
            End Property

            ''' <summary>
            ''' WaitOne with a zero timeout only samples the event, so this reads the flag without
            ''' blocking.
            ''' </summary>
            Public ReadOnly Property IsEnabled() As Boolean
                Get
                    Return mEnabledEvent.WaitOne(0, False)
                End Get
            End Property

            ''' <summary>
            ''' The request is stored before the event is set, so SetTagData, which acts only while
            ''' the event is set, finds a request to add to.
            ''' </summary>
            Public Sub Enable(ByVal ReadTagReq As ReadTagRequest)
                mReadTagRequest = ReadTagReq
                mStartReadTime = Date.Now()
                mEnabledEvent.Set()
            End Sub

            Public Sub Disable()
                mEnabledEvent.Reset()
            End Sub

            ''' <summary>
            ''' Disables first, so the first call after Enable adds its tag and completes the
            ''' request, waking any WaitForComplete caller, while later calls find the antenna
            ''' disabled and are ignored.
            ''' </summary>
            Public Sub SetTagData(ByVal TagData As EPCMemory)
                If IsEnabled Then
                    Disable()
                    mReadTagRequest.TagDataList.Add(TagData)
                    mReadTagRequest.SetComplete()
                End If
            End Sub

        End Class

        ''' <summary>
        ''' Receive-sensitivity table held as a SortedList keyed by sensitivity value with the
        ''' reader's table index as the value, so keys iterate in ascending order for the
        ''' nearest-value search. Values are relative to ABSOLUTE_SENSITIVITY: a dBm figure is -80
        ''' plus the stored value, e.g. a stored 28 is -52 dBm.
        ''' </summary>
        Protected Class RxSensitivityList
            Protected mRxSensitivityAndIndex As _
                New SortedList(Of UShort, UShort)
            Protected Const ABSOLUTE_SENSITIVITY As Integer = -80

            Public Sub New()
            End Sub

            Public ReadOnly Property Count() As Integer
                Get
                    Return mRxSensitivityAndIndex.Count
                End Get
            End Property

            ''' <summary>
            ''' Reverse lookup from table index to value: IndexOfValue finds where the index sits
            ''' among the values and Keys at that position gives the value. An index not in the
            ''' table yields 0, which RxSensitivity_dBm then reports as -80.
            ''' </summary>
            Default Public ReadOnly Property RxSensitivity(ByVal Index As UShort) As UShort
                Get
                    If mRxSensitivityAndIndex.ContainsValue(Index) Then
                        Return mRxSensitivityAndIndex.Keys(mRxSensitivityAndIndex.IndexOfValue(Index))
                    End If
                    Return 0
                End Get
            End Property

            Public ReadOnly Property RxSensitivity_dBm(ByVal Index As UShort) As Integer
                Get
                    Return ABSOLUTE_SENSITIVITY + Me.RxSensitivity(Index)
                End Get
            End Property

            ''' <summary>
            ''' Converts dBm to the stored scale, searches and converts back: -52 dBm becomes 28,
            ''' and with table values 20 and 30 the search compares 8 with 2, picks 30 and returns
            ''' -50 dBm.
            ''' </summary>
            Public Function FindClosestRxSensitivity(ByVal LookupRxSensitivity_dBm As Integer) As Integer
                Dim LookupRxSensitivity As UShort = LookupRxSensitivity_dBm - ABSOLUTE_SENSITIVITY
                Dim RetVal As UShort = FindClosestRxSensitivity(LookupRxSensitivity)
                Return ABSOLUTE_SENSITIVITY + RetVal
            End Function

            ''' <summary>
            ''' Walks keys in ascending order, remembering the last key not above the lookup; at the
            ''' first key above it the nearer neighbour wins and a tie goes to the upper key, e.g.
            ''' keys 20 and 30 with lookup 25 give 30. A lookup above every key returns the largest
            ''' key. Fewer than two entries return 0 at once, and because LowerSens starts at 0 a
            ''' lookup below the smallest key may return 0 when it is nearer 0 than that key.
            ''' </summary>
            Public Function FindClosestRxSensitivity(ByVal LookupRxSensitivity As UShort) As UShort
                If Me.Count <= 1 Then Return 0
                Dim LowerSens As UShort = 0
                For Each RxSens As UShort In mRxSensitivityAndIndex.Keys
                    If RxSens > LookupRxSensitivity Then
                        ' Find closest and return CLOSER RxSensitivity power level ...
                        If LookupRxSensitivity - LowerSens < RxSens - LookupRxSensitivity Then
                            Return LowerSens
                        End If
                        Return RxSens
                    End If
                    LowerSens = RxSens
                Next
                Return LowerSens
            End Function

            ''' <summary>
            ''' Same search, but also hands back the chosen entry's reader index through
            ''' RxSensitivityIndex and its value in dBm; the UShort overload below does the work.
            ''' </summary>
            Public Sub FindClosestRxSensitivity( _
                ByVal LookupRxSensitivity_dBm As Integer, _
                ByRef RxSensitivityIndex As Integer, _
                ByRef RxSensitivity_dBm As Integer)

                Dim LookupRxSensitivity As UShort = LookupRxSensitivity_dBm - ABSOLUTE_SENSITIVITY
                Dim RxSensitivity As UShort = 0
                FindClosestRxSensitivity( _
                    LookupRxSensitivity, RxSensitivityIndex, RxSensitivity)
                RxSensitivity_dBm = ABSOLUTE_SENSITIVITY + RxSensitivity
            End Sub

            ''' <summary>
            ''' Iterates key/value pairs so the index travels with its value and needs no second
            ''' lookup. Both outputs are zeroed first, so with fewer than two entries the caller
            ''' gets index 0 and value 0, which the dBm overload turns into -80.
            ''' </summary>
            Public Sub FindClosestRxSensitivity( _
                ByVal LookupRxSensitivity As UShort, _
                ByRef RxSensitivityIndex As Integer, _
                ByRef RxSensitivity As UShort)

                RxSensitivityIndex = 0
                RxSensitivity = 0
                If Me.Count <= 1 Then Return

                Dim LowerIndex As UShort = 0
                Dim LowerSens As UShort = 0

                For Each RxSensKVP As KeyValuePair(Of UShort, UShort) In Me.mRxSensitivityAndIndex
                    Dim Index As UShort = RxSensKVP.Value()
                    Dim Sens As UShort = RxSensKVP.Key()
                    If Sens > LookupRxSensitivity Then
                        ' Find closest and return CLOSER RxSensitivity power level ...
                        If LookupRxSensitivity - LowerSens < Sens - LookupRxSensitivity Then
                            RxSensitivityIndex = LowerIndex
                            RxSensitivity = LowerSens
                        Else
                            RxSensitivityIndex = Index
                            RxSensitivity = Sens
                        End If
                        Return
                    End If
                    LowerIndex = Index
                    LowerSens = Sens
                Next
                RxSensitivityIndex = LowerIndex
                RxSensitivity = LowerSens
            End Sub

            ''' <summary>
            ''' Snaps a dBm request to the nearest table value, then maps that value to its index;
            ''' CUShort throws OverflowException for any figure below -80 dBm because the difference
            ''' would be negative.
            ''' </summary>
            Public Function GetRxSensitivityIndex(ByVal RxSensitivity_dBm As Integer) As UShort
                Return Me.GetRxSensitivityIndex(Me.FindClosestRxSensitivity(CUShort(RxSensitivity_dBm - ABSOLUTE_SENSITIVITY)))
            End Function

            ''' <summary>
            ''' Exact lookup by value; a value absent from the table, including the 0 that tiny
            ''' tables return from the search, yields index 0.
            ''' </summary>
            Public Function GetRxSensitivityIndex(ByVal RxSensitivity As UShort) As UShort
                If mRxSensitivityAndIndex.ContainsKey(RxSensitivity) Then Return mRxSensitivityAndIndex(RxSensitivity)
                Return 0
            End Function

            ''' <summary>
            ''' Keys on the sensitivity value, so SortedList.Add throws ArgumentException if the
            ''' reader lists the same value twice; the exception leaves GetReaderCapabilities and is
            ''' caught by ThreadMain.
            ''' </summary>
            Public Sub Add(ByVal Index As UShort, ByVal RxSensitivity As UShort)
                mRxSensitivityAndIndex.Add(RxSensitivity, Index)
            End Sub

            Public Sub Clear()
                mRxSensitivityAndIndex.Clear()
            End Sub

            Public Sub DebugPrint()
                For Each RxSens As UShort In mRxSensitivityAndIndex.Keys
                    Dim Index As Integer = mRxSensitivityAndIndex(RxSens)
                    Dim RxSensitivity_dBm As Integer = Me.RxSensitivity_dBm(RxSens)
                Next
            End Sub

        End Class


        ''' <summary>
        ''' Same structure as RxSensitivityList for transmit power: keys are the reader's power
        ''' values in hundredths of a dBm, as TxPower_dBm's division by 100.0 shows, and values are
        ''' table indexes.
        ''' </summary>
        Protected Class TxPowerList
            Protected mTxPowerAndIndex As New SortedList(Of UShort, UShort)

            Public Sub New()
                MyBase.New()
            End Sub

            Public ReadOnly Property Count() As Integer
                Get
                    Return mTxPowerAndIndex.Count
                End Get
            End Property

            ''' <summary>
            ''' Index-to-power reverse lookup by value position; an index not present returns 0.
            ''' </summary>
            Default Public ReadOnly Property TxPower(ByVal Index As UShort) As UShort
                Get
                    If mTxPowerAndIndex.ContainsValue(Index) Then
                        Return mTxPowerAndIndex.Keys(mTxPowerAndIndex.IndexOfValue(Index))
                    Else
                        Return 0
                    End If
                End Get
            End Property

            Public ReadOnly Property TxPower_dBm(ByVal Index As UShort) As Double
                Get
                    Return Me.TxPower(Index) / 100.0
                End Get
            End Property

            ''' <summary>
            ''' Scales to hundredths with rounding, e.g. 20.0 dBm becomes 2000 and 20.046 dBm
            ''' becomes 2005, searches, and scales the chosen value back to dBm.
            ''' </summary>
            Public Function FindClosestTxPower(ByVal LookupTxPower_dBm As Double) As Double
                Dim LookupTxPower As UShort = Math.Round(LookupTxPower_dBm * 100.0, 0)
                Dim TxPower As UShort = Me.FindClosestTxPower(LookupTxPower)
                Return TxPower / 100.0
            End Function


            ''' <summary>
            ''' Same nearest-value rules as the sensitivity table. With keys 1900, 2000 and 2100,
            ''' lookup 2040 stops at 2100 and, since 40 is less than 60, returns 2000; lookup 2050
            ''' compares 50 with 50 and returns 2100; lookup 2500 returns 2100; a one-entry table
            ''' returns 0.
            ''' </summary>
            Public Function FindClosestTxPower(ByVal LookupTxPower As UShort) As UShort
                If Me.Count <= 1 Then Return 0
                Dim LowerPower As UShort = 0
                For Each TxPower As UShort In mTxPowerAndIndex.Keys
                    If TxPower > LookupTxPower Then
                        ' Find closest and return CLOSER TxPower power level ...
                        If LookupTxPower - LowerPower < TxPower - LookupTxPower Then
                            Return LowerPower
                        End If
                        Return TxPower
                    End If
                    LowerPower = TxPower
                Next
                Return LowerPower
            End Function

            ''' <summary>
            ''' Outputs both the index and the dBm of the nearest entry; with the keys above, 20.4
            ''' dBm gives the index stored for 2000 and 20.0 dBm.
            ''' </summary>
            Public Sub FindClosestTxPower( _
                ByVal LookupTxPower_dBm As Double, _
                ByRef TxPowerIndex As Integer, _
                ByRef TxPower_dBm As Double)

                Dim LookupTxPower As UShort = Math.Round(LookupTxPower_dBm * 100.0, 0)
                Dim TxPower As UShort = 0
                Me.FindClosestTxPower(LookupTxPower, TxPowerIndex, TxPower)
                TxPower_dBm = TxPower / 100.0
            End Sub


            ''' <summary>
            ''' Zeroes both outputs first, then carries each entry's index alongside its key so the
            ''' chosen index is known without another lookup.
            ''' </summary>
            Public Sub FindClosestTxPower( _
                ByVal LookupTxPower As UShort, _
                ByRef TxPowerIndex As Integer, _
                ByRef TxPower As UShort)
                TxPowerIndex = 0
                TxPower = 0
                If Me.Count <= 1 Then Return
                Dim LowerIndex As UShort = 0
                Dim LowerPower As UShort = 0
                For Each TxPowerKVP As KeyValuePair(Of UShort, UShort) In Me.mTxPowerAndIndex
                    Dim Index As UShort = TxPowerKVP.Value()
                    Dim Power As UShort = TxPowerKVP.Key()
                    If Power > LookupTxPower Then
                        ' Find closest and return CLOSER TxPower power level ...
                        If LookupTxPower - LowerPower < Power - LookupTxPower Then
                            TxPowerIndex = LowerIndex
                            TxPower = LowerPower
                        Else
                            TxPowerIndex = Index
                            TxPower = Power
                        End If
                        Return
                    End If
                    LowerIndex = Index
                    LowerPower = Power
                Next
                TxPowerIndex = LowerIndex
                TxPower = LowerPower
            End Sub

            ''' <summary>
            ''' Rounds dBm to hundredths, snaps to the nearest table entry and returns that entry's
            ''' index; SetReaderConfiguration calls it with mTxPower_dBm, so the 20.0 dBm default
            ''' resolves to the index of whichever table value is nearest 2000.
            ''' </summary>
            Public Function GetTxPowerIndex(ByVal TxPower_dBm As Double) As UShort
                Return Me.GetTxPowerIndex(Me.FindClosestTxPower(CUShort(Math.Round(TxPower_dBm * 100.0, 0))))
            End Function

            ''' <summary>
            ''' A value absent from the table gives index 0.
            ''' </summary>
            Public Function GetTxPowerIndex(ByVal TxPower As UShort) As UShort
                If mTxPowerAndIndex.ContainsKey(TxPower) Then Return mTxPowerAndIndex(TxPower)
                Return 0
            End Function

            ''' <summary>
            ''' Keys on the power value, so a power listed twice by the reader makes SortedList.Add
            ''' throw ArgumentException during GetReaderCapabilities.
            ''' </summary>
            Public Sub Add(ByVal Index As UShort, ByVal TxPower As UShort)
                mTxPowerAndIndex.Add(TxPower, Index)
            End Sub

            Public Sub Clear()
                mTxPowerAndIndex.Clear()
            End Sub

            Public Sub DebugPrint()
                For Each TxPower As UShort In mTxPowerAndIndex.Keys
                    Dim Index As Integer = mTxPowerAndIndex(TxPower)
                    Dim TxPower_dBm As Double = TxPower / 100.0
                Next
            End Sub

        End Class

        ''' <summary>
        ''' State of one tag write: what to write and on which antenna, the phase reached in Status,
        ''' the tag chosen in the TID phase, the last error text, and a one-shot timer for the write
        ''' phase. HandleWriteTagRequest keeps its own copy in mWriteTagReq, and only that copy is
        ''' advanced by the handlers.
        ''' </summary>
        Protected Class WriteTagRequest
            Public AntennaId As UShort
            Public TagDataToWrite As EPCEncoding
            Public Timeout_ms As UInt32
            Public LastError As String
            Public Status As TagStatus = TagStatus.None
            Public ActiveTag As TagActivity
            Private mWriteTimer As System.Threading.Timer
            Public Sub New( _
                ByVal AntennaId As UShort, _
                ByVal TagData As EPCEncoding, _
                ByVal Timeout_ms As UInt32)
                MyBase.New()
                Me.AntennaId = AntennaId
                Me.TagDataToWrite = EPCEncodingFactory.Create(TagData)
                Me.Timeout_ms = Timeout_ms
            End Sub
            ''' <summary>
            ''' Copy constructor used when a queued request becomes mWriteTagReq; it copies the
            ''' fields but not the timer, so the copy starts with no timer running.
            ''' </summary>
            Public Sub New(ByVal NewValue As WriteTagRequest)
                MyBase.New()
                Me.AntennaId = NewValue.AntennaId
                Me.TagDataToWrite = EPCEncodingFactory.Create(NewValue.TagDataToWrite)
                Me.Timeout_ms = NewValue.Timeout_ms
                Me.LastError = NewValue.LastError
                Me.Status = NewValue.Status
                Me.ActiveTag = NewValue.ActiveTag
            End Sub
            ''' <summary>
            ''' Write phases as HandleWriteTagRead uses them: None waits for the TID read (ROSpec
            ''' 301), Read for the EPC write result (302), WriteSuccess for the read-back (303), and
            ''' Verified ends the write; in WriteError reports are ignored and the still-running
            ''' timer ends the write.
            ''' </summary>
            Public Enum TagStatus
                None
                Read
                WriteError
                WriteSuccess
                Verified
            End Enum
            ''' <summary>
            ''' A period of 0 makes System.Threading.Timer fire once, Timeout_ms after creation; the
            ''' callback runs on a thread-pool thread, which is why HandleWriteTimeout only enqueues
            ''' a command.
            ''' </summary>
            Public Sub StartTimer(ByVal callBack As TimerCallback)
                mWriteTimer = New System.Threading.Timer(callBack, Nothing, Me.Timeout_ms, 0)
            End Sub
            Public Sub KillTimer()
                If mWriteTimer IsNot Nothing Then
                    mWriteTimer.Dispose()
                End If
            End Sub
            ''' <summary>
            ''' Expected word count for the write: one more than the encoding's NumWords, and
            ''' HandleWriteTagResponse moves on to verification only when the reader reports exactly
            ''' this many words written. No encoding gives 0; an encoding that is not an EPCMemory
            ''' makes DirectCast throw InvalidCastException.
            ''' </summary>
            Public ReadOnly Property NumWordsToWrite() As UShort
                Get
                    If Me.TagDataToWrite Is Nothing Then Return 0
                    Return DirectCast(Me.TagDataToWrite, EPCMemory).NumWords + 1
                End Get
            End Property
        End Class

        ''' <summary>
        ''' Timed read request: DurationTime_ms becomes the AISpec duration in HandleReadTagRequest,
        ''' TagDataList collects tags added through AntennaControl.SetTagData, and the
        ''' ManualResetEvent, once set, stays set, so IsComplete and WaitForComplete keep returning
        ''' True.
        ''' </summary>
        Protected Class ReadTagRequest
            Public AntennaId As Integer
            Public TagDataList As List(Of EPCMemory)
            Public DurationTime_ms As UInt32 = 0
            Protected mReadCompleteEvent As ManualResetEvent

            Public Sub New(ByVal DurationTime_ms As UInt32)
                Me.DurationTime_ms = DurationTime_ms
                TagDataList = New List(Of EPCMemory)()
                mReadCompleteEvent = New ManualResetEvent(False)
            End Sub

            Public ReadOnly Property IsComplete() As Boolean
                Get
                    Return mReadCompleteEvent.WaitOne(0, False)
                End Get
            End Property

            Public ReadOnly Property WaitHandle() As WaitHandle
                Get
                    Return mReadCompleteEvent
                End Get
            End Property

            ''' <summary>
            ''' Blocks up to Timeout_ms and returns False if the request has not completed by then.
            ''' </summary>
            Public Function WaitForComplete(ByVal Timeout_ms As Integer) As Boolean
                Return mReadCompleteEvent.WaitOne(Timeout_ms, False)
            End Function

            Public Sub SetComplete()
                mReadCompleteEvent.Set()
            End Sub

        End Class

        ''' <summary>
        ''' Same completion pattern as ReadTagRequest for a kill operation, carrying the encoding of
        ''' the target tag and its 32-bit kill password.
        ''' </summary>
        Protected Class KillTagRequest
            Public AntennaId As UShort
            Public TagToKill As EPCEncoding
            Public KillPassword As UInt32
            Public TagDataList As List(Of EPCMemory)
            Protected mKillCompleteEvent As ManualResetEvent

            Public Sub New(ByVal AntennaId As UShort, ByVal TagToKill As EPCEncoding, ByVal KillPassword As UInt32)
                Me.AntennaId = AntennaId
                Me.TagToKill = EPCEncodingFactory.Create(TagToKill)
                Me.KillPassword = KillPassword
                mKillCompleteEvent = New ManualResetEvent(False)
            End Sub

            Public ReadOnly Property IsComplete() As Boolean
                Get
                    Return mKillCompleteEvent.WaitOne(0, False)
                End Get
            End Property

            Public ReadOnly Property WaitHandle() As WaitHandle
                Get
                    Return mKillCompleteEvent
                End Get
            End Property

            Public Function WaitForComplete(ByVal Timeout_ms As Integer) As Boolean
                Return mKillCompleteEvent.WaitOne(Timeout_ms, False)
            End Function

            Public Sub SetComplete()
                mKillCompleteEvent.Set()
            End Sub
        End Class

        ''' <summary>
        ''' Pairs an AccessSpec with a count of responses seen for it; it is the value type stored
        ''' in AccessSpecManager.
        ''' </summary>
        Protected Class FinishSpec
            Public ASpec As AccessSpec
            Public NumResponses As Integer = 0
            Public Sub New(ByVal ASpec As AccessSpec)
                Me.ASpec = ASpec
                Me.NumResponses = 0
            End Sub
            Public Sub IncrementResponse()
                Me.NumResponses += 1
            End Sub
        End Class

        ''' <summary>
        ''' SortedList of FinishSpec keyed by AccessSpecID. Add derives the key from the spec and
        ''' throws ArgumentException if that id is already present, while RemoveAccessSpec checks
        ''' first, so removing an unknown spec does nothing.
        ''' </summary>
        Protected Class AccessSpecManager : Inherits SortedList(Of UInt32, FinishSpec)
            Private mNextAccessSpecId As UInt32 = 1
            Public Sub New()
                MyBase.New()
            End Sub
            Public Overloads Sub Add(ByVal Spec As AccessSpec)
                Me.Add(Spec.AccessSpecID(), New FinishSpec(Spec))
            End Sub
            Public Sub RemoveAccessSpec(ByVal Spec As AccessSpec)
                If Me.ContainsKey(Spec.AccessSpecID()) Then
                    Me.Remove(Spec.AccessSpecID())
                End If
            End Sub
            ''' <summary>
            ''' Increments before returning, so the first call returns 2, then 3 and so on; the zero
            ''' check keeps the counter off 0, so 0 is never returned.
            ''' </summary>
            Public Function NextAvailableAccessSpecId() As UInt32
                If mNextAccessSpecId = 0 Then mNextAccessSpecId = 1
                mNextAccessSpecId += 1
                Return mNextAccessSpecId
            End Function
        End Class
#End Region

        ''' <summary>
        ''' Bounds and default for the liveness-probe interval; mWakeupInterval starts at the
        ''' minimum, so a connected, quiet worker probes the reader after 10 seconds without queue
        ''' activity or shutdown.
        ''' </summary>
        Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 10000
        Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
        Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 60000

        Protected mWakeupInterval As Integer = MIN_WAKEUP_INTERVAL_MS
        Protected mWasConnected As Boolean = False

        ''' <summary>
        ''' Cap applied to the antenna count the reader reports, e.g. a reader reporting 8 antennas
        ''' is treated as having 4.
        ''' </summary>
        Protected Const MAX_ANTENNAS = 4
        Protected mLLRPComm As LLRPComm
        Protected mIPAddress As String
        Protected mPortName As String
        Protected mBaudRate As Integer
        Protected mId As String = Nothing
        Protected mMfrNameCode As UInt32
        Protected mModelNameCode As UInt32
        Protected mFirmwareVersion As String
        Protected mNumAntennas As Integer
        Protected mTxPowerList As New TxPowerList()
        Protected mRxSensitivityList As New RxSensitivityList()
        Protected mROSpec As ROSpec
        Protected mASpec As AccessSpec
        ''' <summary>
        ''' Both queues cross threads: public methods fill mCommandQueue from the caller's thread
        ''' and the RO_ACCESS_REPORT handler fills mTagEventQueue, while Dequeue is called only in
        ''' ThreadMain. Their wait handles let ThreadMain leave its idle wait early.
        ''' </summary>
        Protected mCommandQueue As BlockingQueue(Of CtrlEvent)
        Protected mTagEventQueue As BlockingQueue(Of List(Of TagReportData))
        ''' <summary>
        ''' Written only through SetState; HandleTagReport reads it to route each report and IsIdle
        ''' exposes it to callers.
        ''' </summary>
        Protected mCurrentState As CtrlState = CtrlState.Idle
        ''' <summary>
        ''' Defaults used by SetReaderConfiguration for the initial antenna setup; they are snapped
        ''' to the nearest table entries, so the reader may run at slightly different values.
        ''' </summary>
        Protected mTxPower_dBm As Double = 20.0
        Protected mRxSensitivity_dBm As Integer = -52
        ''' <summary>
        ''' mAntennaConfig holds the per-antenna requests from SetAntennaConfiguration and drives
        ''' every ROSpec: its keys become the AISpec antenna list and each entry becomes an
        ''' AntennaConfiguration. mAntennaControlList is keyed by antenna id and is what
        ''' GetAntennaStatus consults.
        ''' </summary>
        Protected mAntennaConfig As New SortedList(Of Integer, AntennaConfig)
        Protected mAntennaControlList As New SortedList(Of Integer, AntennaControl)
        ''' <summary>
        ''' mWriteTagReq is the worker's copy of the current write; mROSpec, mASpec and mAccessSpec
        ''' hold the most recently built specs so their ids can be passed to the enable and start
        ''' calls.
        ''' </summary>
        Protected mWriteTagReq As WriteTagRequest
        Protected mAccessSpec As AccessSpec
        ''' <summary>
        ''' Auto-reset events the worker sets once a stop has been carried out, and the WithWait
        ''' methods wait on them. An auto-reset event set with no waiter stays set until the next
        ''' wait, so a stop completed with nobody waiting lets the following wait return at once.
        ''' </summary>
        Protected mReadTagStopped As New AutoResetEvent(False)
        Protected mWriteTagStopped As New AutoResetEvent(False)
        ''' <summary>
        ''' Milliseconds ThreadMain waits for shutdown at the top of each pass.
        ''' </summary>
        Protected Const ThreadSleep As Integer = 250

        ''' <summary>
        ''' Only records the address and creates the queues; no connection is tried here, since
        ''' ThreadMain connects whenever it finds IsConnected False. An empty address makes
        ''' ConnectToReader try the serial port name instead, if one is set.
        ''' </summary>
        Public Sub New(ByVal IPAddress As String)
            Me.mIPAddress = IPAddress
            mCommandQueue = New BlockingQueue(Of CtrlEvent)(False)
            mTagEventQueue = New BlockingQueue(Of List(Of TagReportData))(False)
        End Sub

        Public Property IPAddress() As String
            Get
                Return mIPAddress
            End Get
            Set(ByVal Value As String)
                mIPAddress = Value
            End Set
        End Property

        ''' <summary>
        ''' False while no LLRPComm exists, which is the case before the first connection and after
        ''' DisconnectReader clears it.
        ''' </summary>
        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return mLLRPComm IsNot Nothing AndAlso mLLRPComm.IsConnected()
            End Get
        End Property

        Public ReadOnly Property Id() As String
            Get
                Return mId
            End Get
        End Property

        ''' <summary>
        ''' Maps the manufacturer code stored by GetReaderCapabilities to a name; any other code,
        ''' including 0 before capabilities are read, is shown as its decimal number.
        ''' </summary>
        Public ReadOnly Property MfrName() As String
            Get
                Select Case mMfrNameCode
                    Case 231
                        Return "Symbol"
                    Case 1
                        Return "Low Cost Code"
                    Case 24
                        Return "Psion"
                    Case Else
                        Return mMfrNameCode.ToString()
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Model code to display name; codes not listed are shown as their decimal number.
        ''' </summary>
        Public ReadOnly Property ModelName() As String
            Get
                Select Case mModelNameCode
                    Case 231
                        Return "Symbol"
                    Case 101
                        Return "XR450(OUS)"
                    Case 201
                        Return "XR440"
                    Case 101
                        Return "XR450(US)"
                    Case 301
                        Return "XR480"
                    Case 101
                        Return "XR450(OUS)"
                    Case 301
                        Return "Omni 8000"
                    Case Else
                        Return mModelNameCode.ToString()
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Returns the firmware string once GetReaderCapabilities has stored a non-empty one,
        ''' otherwise a fixed text.
        ''' </summary>
        Public ReadOnly Property FirmwareVersion() As String
            Get
                If Not String.IsNullOrEmpty(mFirmwareVersion) Then
                    Return mFirmwareVersion
                End If
                Return "Symbol"
            End Get
        End Property

        Public ReadOnly Property NumAntennas() As Integer
            Get
                Return mNumAntennas
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return "LLRPControl"
            End Get
        End Property

        ''' <summary>
        ''' True only in Idle; stop commands leave the state Stopped and only a successful
        ''' ConnectToReader sets Idle, so after the first stop this stays False until a reconnect.
        ''' </summary>
        Public ReadOnly Property IsIdle() As Boolean
            Get
                Return mCurrentState = CtrlState.Idle
            End Get
        End Property

        Public Sub ClearAntennaConfiguration()
            mAntennaConfig.Clear()
        End Sub
        ''' <summary>
        ''' Valid ids run from 1 to the capped antenna count; before the first successful
        ''' initialisation mNumAntennas is 0 and every id is rejected.
        ''' </summary>
        Public Function IsValidAntennaId(ByVal AntennaId As Integer) As Boolean
            Return 1 <= AntennaId AndAlso AntennaId <= mNumAntennas
        End Function
        ''' <summary>
        ''' Adds or updates the stored request without checking the id or the ranges. Nothing is
        ''' sent to the reader here; BuildROSpec reads mAntennaConfig each time it runs, so the
        ''' change takes effect with the next ROSpec the worker builds.
        ''' </summary>
        Public Sub SetAntennaConfiguration( _
            ByVal AntennaId As Integer, _
            ByVal TxPower_dBm As Double, _
            ByVal RxSensitivity_dBm As Integer)
            If mAntennaConfig.ContainsKey(AntennaId) Then
                mAntennaConfig(AntennaId).TxPower_dBm = TxPower_dBm
                mAntennaConfig(AntennaId).RxSensitivity_dBm = RxSensitivity_dBm
            Else
                mAntennaConfig.Add( _
                    AntennaId, _
                    New AntennaConfig(TxPower_dBm, RxSensitivity_dBm))
            End If
        End Sub

        ''' <summary>
        ''' Returns the stored request, not the snapped value the reader actually uses; 0 for an
        ''' antenna with no configuration.
        ''' </summary>
        Public Function GetAntennaTxPower(ByVal AntennaId As Integer) As Double
            If mAntennaConfig.ContainsKey(AntennaId) Then
                Return mAntennaConfig(AntennaId).TxPower_dBm
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Stored request in dBm, not the snapped table value; 0 for an antenna with no
        ''' configuration.
        ''' </summary>
        Public Function GetAntennaRxSensitivity(ByVal AntennaId As Integer) As Integer
            If mAntennaConfig.ContainsKey(AntennaId) Then
                Return mAntennaConfig(AntennaId).RxSensitivity_dBm
            End If
            Return 0
        End Function

        ''' <summary>
        ''' Returns Nothing for an id missing from mAntennaControlList, which InitDevice empties;
        ''' otherwise a fresh AntennaStatus built from the control's current flags and power.
        ''' </summary>
        Public Function GetAntennaStatus( _
            ByVal AntennaId As Integer) As AntennaStatus
            If Not mAntennaControlList.ContainsKey(AntennaId) Then Return Nothing
            Dim AntControl As AntennaControl = mAntennaControlList(AntennaId)
            If AntControl Is Nothing Then Return Nothing
            Return New AntennaStatus( _
                AntControl.IsValid(), _
                AntControl.IsEnabled(), _
                AntControl.TxPower_dBm())
        End Function

        ''' <summary>
        ''' Timed read of 60000 ms, which fits within the UInt16 overload's 65535 ms ceiling.
        ''' </summary>
        Public Sub ReadTag()
            ReadTag(60000)
        End Sub

        ''' <summary>
        ''' Queues a ReadTag command carrying a ReadTagRequest and returns at once; the worker
        ''' switches to ReadingTag and runs an inventory whose AISpec stops after Timeout_ms, and
        ''' tags arrive through RFIDTagsRead.
        ''' </summary>
        Public Sub ReadTag ( _
            ByVal Timeout_ms As UInt16)
            Dim ReadTagReq As New ReadTagRequest( _
                Timeout_ms)
            mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTag, ReadTagReq))
        End Sub

        ''' <summary>
        ''' Queues a stop and blocks up to Timeout_ms until the worker has deleted the specs and set
        ''' mReadTagStopped; logs and returns False on timeout. Called from a handler of this
        ''' class's events it blocks the worker itself, so the stop cannot run until the wait has
        ''' timed out.
        ''' </summary>
        Public Function StopReadTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
            Dim RetVal = False
            Me.StopReadTag()
            If mReadTagStopped.WaitOne(Timeout_ms, False) Then
                RetVal = True
            Else
                AppLogger.LogMsgUncond(LogLevel.Error, "Failed to stop read tag")
            End If
            Return RetVal
        End Function

        ''' <summary>
        ''' ReadTagStop and InventoryStop are handled alike: all specs deleted, mReadTagStopped set,
        ''' state Stopped.
        ''' </summary>
        Public Sub StopReadTag()
            mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStop))
        End Sub
        ''' <summary>
        ''' Starts an open-ended inventory from BuildROSpec's no-stop-trigger overload, which runs
        ''' until StopReadTag or StopInventory deletes its specs.
        ''' </summary>
        Public Sub StartReadTag(ByVal TimeOut_ms As Integer)
            mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.ReadTagStart))
        End Sub

        ''' <summary>
        ''' Waits on the same event as StopReadTagWithWait, so a stop from either method can satisfy
        ''' either wait.
        ''' </summary>
        Public Function StopInventoryWithWait(ByVal Timeout_ms As Integer) As Boolean
            Dim RetVal = False
            Me.StopInventory()
            If mReadTagStopped.WaitOne(Timeout_ms, False) Then
                RetVal = True
            Else
                AppLogger.LogMsg(LogLevel.Error, "Failed to stop inventory")
            End If
            Return RetVal
        End Function

        Public Sub StopInventory()
            mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.InventoryStop))
        End Sub

        ''' <summary>
        ''' Queues a three-phase write of TagData on AntennaId and returns at once; the worker
        ''' switches to WritingTag. TimeOut_ms bounds only the write phase, both as its ROSpec
        ''' duration and as the timer that reports "No Tag Found"; the TID-read and verify phases
        ''' use a fixed 25000 ms AISpec duration. The outcome arrives through WriteDataResponse.
        ''' </summary>
        Public Sub StartWriteTag( _
            ByVal AntennaId As UInt16, _
            ByVal TimeOut_ms As UInt32, _
            ByVal TagData As EPCEncoding)
            Dim WriteTagReq As New WriteTagRequest( _
                AntennaId, TagData, TimeOut_ms)
            mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStart, WriteTagReq))
        End Sub

        ''' <summary>
        ''' Waits on mWriteTagStopped, which HandleWriteTagStop sets after deleting specs and
        ''' killing the write timer; since success and failure also queue that stop, a finished
        ''' write can satisfy a later wait at once.
        ''' </summary>
        Public Function StopWriteTagWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
            Dim RetVal = False
            Me.StopWriteTag()
            If mWriteTagStopped.WaitOne(Timeout_ms, False) Then
                RetVal = True
            Else
                AppLogger.LogMsgUncond(LogLevel.Error, "Failed to stop Write tag")
            End If
            Return RetVal

        End Function

        Public Sub StopWriteTag()
            mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStop))
        End Sub

        Protected Overrides Sub ThreadMain()
            Dim BreakFlag As Boolean = False
            ' ShutdownEvent plus both queues' wait handles; polling them during the idle wait lets
            ' a shutdown, a new command or a new report end it early.
            Dim ShutdownWaitHandles() As WaitHandle = New WaitHandle() _
                {ShutdownEvent, _
                    mCommandQueue.WaitDequeue, _
                    mTagEventQueue.WaitDequeue()}

            Dim WaitCheckTime As Date = Now()

            Dim DropOut As Boolean = False
            Dim I As Integer = 0

            Do
                Try
                    If ShutdownEvent.WaitOne(ThreadSleep, False) = True Then
                        BreakFlag = True
                        Continue Do
                    End If
                    If Me.IsConnected() = False Then
                        ConnectToReader()
                    Else
                        I = 0
                        ' Commands are drained fully before reports, so a stop queued behind
                        ' reports is carried out before those reports are routed; commands the
                        ' handlers queue themselves, such as WriteTagStop after TagWritten, are
                        ' taken in the same drain because IsEmpty is checked again each time.
                        Do While mCommandQueue.IsEmpty() = False
                            HandleCommand(mCommandQueue.Dequeue())
                        Loop

                        ' Capping reports per pass keeps command handling responsive during a
                        ' burst; the rest wait for the next pass.
                        Do While mTagEventQueue.IsEmpty() = False AndAlso _
                            I <= 4

                            HandleTagReport(mTagEventQueue.Dequeue())
                            I += 1
                        Loop

                        ' Idle wait: each round polls the three handles for up to 100 ms each, and
                        ' OrElse skips the remaining waits once one has fired. The wait ends when
                        ' any handle fires or once mWakeupInterval has passed since it began; in
                        ' the second case GetSupportedVersion serves as a liveness probe, and a
                        ' failed probe sets Faulted and drops the connection so the next pass
                        ' reconnects.
                        DropOut = False
                        WaitCheckTime = Now().AddMilliseconds(mWakeupInterval)
                        Do
                            For I = 0 To ShutdownWaitHandles.Count() - 1
                                DropOut = DropOut OrElse ShutdownWaitHandles(I).WaitOne(100, False)
                            Next I
                            If Now().CompareTo(WaitCheckTime) > 0 Then
                                DropOut = True
                                If mLLRPComm.GetSupportedVersion(CType(1, UInt16), CType(1, UInt16)) = False Then
                                    SetState(CtrlState.Faulted)
                                    DisconnectReader()
                                End If
                            End If
                        Loop While DropOut = False
                    End If
                Catch ex As Exception
                    SetState(CtrlState.Faulted)
                    AppLogger.LogMsg(LogLevel.Error, "LLRPControl: ThreadMin: {0}", ex.Message)
                End Try

            Loop While BreakFlag = False

            DisconnectReader()
            SetState(CtrlState.Stopped)
        End Sub

        ''' <summary>
        ''' Maps each command to a state change and handler. TagWritten and both failure ids queue
        ''' WriteTagStop before raising WriteDataResponse, so specs are deleted and the timer killed
        ''' later in the same drain, after the event handlers return. Ids with no Case here are
        ''' ignored.
        ''' </summary>
        Private Sub HandleCommand(ByVal Cmd As CtrlEvent)
            Select Case Cmd.EventId
                Case CtrlEventId.ReadTag
                    SetState(CtrlState.ReadingTag)
                    Me.HandleReadTagRequest(CType(Cmd.Data, ReadTagRequest))
                Case CtrlEventId.CancelReadTag
                    SetState(CtrlState.Stopped)
                    Me.HandleCancelReadTagRequest(CType(Cmd.Data, ReadTagRequest))
                Case CtrlEventId.ReadTagStart
                    SetState(CtrlState.ReadingTag)
                    Me.HandleReadTagStart()
                Case CtrlEventId.TagsRead
                    RaiseEvent RFIDTagsRead(Me, CType(Cmd.Data, List(Of TagActivity)))
                Case CtrlEventId.InventoryStop, CtrlEventId.ReadTagStop
                    Me.HandleInventoryStop()
                    SetState(CtrlState.Stopped)
                Case CtrlEventId.WriteTagStart
                    SetState(CtrlState.WritingTag)
                    Me.HandleWriteTagRequest( _
                        DirectCast(Cmd.Data, WriteTagRequest))
                Case CtrlEventId.TagWritten
                    Me.StopWriteTag()
                    RaiseEvent WriteDataResponse(Me, True, TryCast(Cmd.Data, EPCEncoding), Nothing)
                Case CtrlEventId.TagWriteFailed, CtrlEventId.TagWriteVerifyFailed
                    Me.StopWriteTag()
                    ' Cmd.Data.ToString() needs a payload; every TagWriteFailed and
                    ' TagWriteVerifyFailed queued in this class carries a message string.
                    RaiseEvent WriteDataResponse(Me, False, Nothing, Cmd.Data.ToString())
                Case CtrlEventId.WriteTagStop
                    SetState(CtrlState.Stopped)
                    Me.HandleWriteTagStop()
            End Select
        End Sub

        ''' <summary>
        ''' Raises StatusChange only on a real transition, e.g. Stopped to ReadingTag, never for
        ''' Stopped to Stopped, and records the state in either case.
        ''' </summary>
        Protected Sub SetState(ByVal NewState As CtrlState)
            ' Only call SetState once in each event or command handler
            If Me.mCurrentState <> NewState Then
                RaiseEvent StatusChange(Me, NewState)
            End If
            Me.mCurrentState = NewState
        End Sub

        ''' <summary>
        ''' Connects by IP when an address is set, otherwise by serial port when a port name is set;
        ''' with neither, Connected stays False. A failed attempt sets Stopped and sleeps 1 s, which
        ''' with ThreadSleep spaces retries about 1.25 s apart. The connection is announced only
        ''' after InitDevice succeeds; otherwise DisconnectReader runs and raises
        ''' ConnectionStatusChanged(False).
        ''' </summary>
        Private Sub ConnectToReader()
            Me.SetState(CtrlState.Initializing)
            Dim Connected As Boolean = False

            If Not String.IsNullOrEmpty(Me.mIPAddress) Then
                Connected = Me.ConnectToReader(Me.mIPAddress)
            ElseIf Not String.IsNullOrEmpty(Me.mPortName) Then
                Connected = Me.ConnectToReader(Me.mPortName, Me.mBaudRate)
            End If

            If Connected = False Then
                Me.SetState(CtrlState.Stopped)
                Thread.Sleep(1000)
            Else
                If Me.InitDevice() Then
                    Me.mWasConnected = True
                    RaiseEvent ConnectionStatusChanged(True)
                    Me.SetState(CtrlState.Idle)
                Else
                    Me.DisconnectReader()
                End If
            End If
        End Sub

        ''' <summary>
        ''' The three LLRPComm handlers are attached only when a new LLRPComm is created; an
        ''' existing one is disconnected and reused with its handlers still attached. Returns
        ''' whether the serial connection was made.
        ''' </summary>
        Private Function ConnectToReader(ByVal PortName As String, ByVal BaudRate As Integer) As Boolean
            If mLLRPComm Is Nothing Then
                mLLRPComm = New LLRPComm()

                AddHandler mLLRPComm.OnRoAccessReportReceived, _
                    New LLRPComm.OnRoAccessReportReceivedDelegate(AddressOf mLLRPComm_OnROAccessReportReceived)
                AddHandler mLLRPComm.OnReaderEventNotification, _
                    New LLRPComm.OnReaderEventNotificationDelegate(AddressOf mLLRPComm_OnReaderEventNotification)
                AddHandler mLLRPComm.OnKeepAlive, _
                    New LLRPComm.OnKeepAliveDelegate(AddressOf mLLRPComm_OnKeepAlive)

            Else
                mLLRPComm.Disconnect()
            End If

            Return mLLRPComm.ConnectSerialAndWait(PortName, BaudRate)
        End Function

        ''' <summary>
        ''' Network counterpart with the same handler rule; returns whether ConnectAndWait reached
        ''' the reader at IPAddress.
        ''' </summary>
        Private Function ConnectToReader(ByVal IPAddress As String) As Boolean
            If mLLRPComm Is Nothing Then
                mLLRPComm = New LLRPComm()

                AddHandler mLLRPComm.OnRoAccessReportReceived, _
                    New LLRPComm.OnRoAccessReportReceivedDelegate(AddressOf mLLRPComm_OnROAccessReportReceived)
                AddHandler mLLRPComm.OnReaderEventNotification, _
                    New LLRPComm.OnReaderEventNotificationDelegate(AddressOf mLLRPComm_OnReaderEventNotification)
                AddHandler mLLRPComm.OnKeepAlive, _
                    New LLRPComm.OnKeepAliveDelegate(AddressOf mLLRPComm_OnKeepAlive)
            Else
                mLLRPComm.Disconnect()
            End If

            Return mLLRPComm.ConnectAndWait(IPAddress)
        End Function

        ''' <summary>
        ''' Raises the disconnected event first, then detaches handlers using new delegates for the
        ''' same methods, which match the attached ones by target and method, resets the reader
        ''' while the link is still up, and drops the LLRPComm so the next ConnectToReader builds a
        ''' fresh one with handlers attached.
        ''' </summary>
        Private Sub DisconnectReader()
            RaiseEvent ConnectionStatusChanged(False)
            If Not mLLRPComm Is Nothing Then
                RemoveHandler mLLRPComm.OnRoAccessReportReceived, _
                    New LLRPComm.OnRoAccessReportReceivedDelegate(AddressOf mLLRPComm_OnROAccessReportReceived)
                RemoveHandler mLLRPComm.OnReaderEventNotification, _
                    New LLRPComm.OnReaderEventNotificationDelegate(AddressOf mLLRPComm_OnReaderEventNotification)
                RemoveHandler mLLRPComm.OnKeepAlive, _
                    New LLRPComm.OnKeepAliveDelegate(AddressOf mLLRPComm_OnKeepAlive)

                If Me.mLLRPComm.IsConnected() Then
                    Me.ResetDevice()
                    mLLRPComm.Disconnect()
                End If
                mLLRPComm = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Bring-up sequence in which each step runs only if the previous one succeeded: reset and
        ''' clear specs, read identification, read capabilities, require at least one antenna and a
        ''' non-empty power table, apply the reader configuration, then enable events and reports.
        ''' The antenna count and control list are cleared first, so a failed bring-up leaves no
        ''' antenna data from an earlier connection.
        ''' </summary>
        Protected Function InitDevice() As Boolean
            mNumAntennas = 0
            mAntennaControlList.Clear()

            Dim RetVal = Me.ResetDevice()
            If RetVal = True Then RetVal = Me.GetReaderIdentification()
            If RetVal = True Then RetVal = Me.GetReaderCapabilities()
            If RetVal = True Then
                RetVal = Me.mNumAntennas > 0 AndAlso Me.mTxPowerList.Count > 0
            End If
            If RetVal = True Then RetVal = Me.SetReaderConfiguration()
            If RetVal = True Then
                RetVal = Me.mLLRPComm.EnableEventsAndReports()
            End If
            Return RetVal
        End Function

        ''' <summary>
        ''' Factory reset followed by deletion of all specs; the deletion runs only when the reset
        ''' reports success.
        ''' </summary>
        Protected Function ResetDevice() As Boolean
            Dim RetVal As Boolean = Me.mLLRPComm.ResetToFactoryDefaults()
            If RetVal Then RetVal = Me.DeleteAllSpecs()
            Return RetVal
        End Function

        ''' <summary>
        ''' Requests only the identification part of the reader configuration, passing Byte.MinValue
        ''' (0) for the three remaining arguments. Returns True whenever the request succeeds, even
        ''' if no Identification parameter comes back, in which case mId keeps its earlier value.
        ''' </summary>
        Protected Function GetReaderIdentification() As Boolean
            ' Get Reader ID ...
            Dim Params As List(Of Parameter) = Nothing
            If Me.mLLRPComm.GetReaderConfig( _
                GetReaderConfigRequestedData.ReaderIdentification, _
                Params, [Byte].MinValue, [Byte].MinValue, [Byte].MinValue) Then
                For Each Param As Parameter In Params
                    Select Case Param.Type
                        Case ParameterType.Identification
                            Dim ReaderIdent As Identification = DirectCast(Param, Identification)
                            ' Formats the id by its type: a MAC-EUI64 as hex byte pairs; an EPC as
                            ' "EPC-", its length in bits and its bytes in X2 format, e.g. a
                            ' 12-byte id gives "EPC-96: " and 24 hex digits; any other type
                            ' through AsString with an empty string argument.
                            Select Case ReaderIdent.IDType
                                Case IdentificationType.MAC_EUI64
                                    ' ID is the reader's MAC-EUI64 ...
                                    mId = ArrayEx.AsString(Of Byte)(ReaderIdent.ReaderID.ToArray(), "X2")
                                Case IdentificationType.EPC
                                    ' ID is an EPC ...
                                    mId = String.Format("EPC-{0}: {1}", ReaderIdent.ReaderID.Count() * 8, _
                                        ArrayEx.AsString(Of Byte)(ReaderIdent.ReaderID.ToArray(), "X2", ""))
                                Case Else
                                    ' ID is ASCII ...
                                    mId = ArrayEx.AsString(Of Byte)(ReaderIdent.ReaderID.ToArray(), "")
                            End Select
                    End Select
                Next
                Return True
            End If

            ' Read command failed.  Should never happen:
            AppLogger.LogMsg(LogLevel.Error, "Read Reader Identification failed")
            Return False
        End Function

        ''' <summary>
        ''' Clears both tables, then fills them from one capabilities reply: manufacturer, model,
        ''' firmware, capped antenna count and sensitivity entries from GeneralDeviceCapabilities,
        ''' and power entries from the UHF band inside RegulatoryCapabilities; other parameters are
        ''' skipped. A reply lacking these still returns True with empty tables, which InitDevice
        ''' then rejects through its antenna and power-table check.
        ''' </summary>
        Protected Function GetReaderCapabilities() As Boolean
            ' Get Reader capabilities ...
            mTxPowerList.Clear()
            mRxSensitivityList.Clear()

            Dim Caps As List(Of Parameter) = Nothing
            If Me.mLLRPComm.GetReaderCapabilities( _
                GetReaderCapabilitiesRequestedData.All, _
                Caps) = True Then

                For Each Param As Parameter In Caps
                    Select Case Param.Type
                        Case ParameterType.GeneralDeviceCapabilities
                            Dim DeviceCap As GeneralDeviceCapabilities = _
                                DirectCast(Param, GeneralDeviceCapabilities)
                            Me.mMfrNameCode = DeviceCap.DeviceManufacturerName()
                            Me.mModelNameCode = DeviceCap.ModelName()
                            Me.mFirmwareVersion = DeviceCap.ReaderFirmwareVersion()
                            Me.mNumAntennas = Math.Min(DeviceCap.MaxNumberOfAntennaSupported(), MAX_ANTENNAS)
                            For Each SubParam As Parameter In DeviceCap.SubParameters
                                If SubParam.Type = ParameterType.ReceiveSensitivityTableEntry Then
                                    Dim RxSens As ReceiveSensitivityTableEntry = _
                                        DirectCast(SubParam, ReceiveSensitivityTableEntry)
                                    Me.mRxSensitivityList.Add(RxSens.Index(), RxSens.ReceiveSensitivityValue())
                                End If
                            Next SubParam
                        Case ParameterType.C1G2LLRPCapabilities
                        Case ParameterType.RegulatoryCapabilities
                            Dim RegCapabilities As RegulatoryCapabilities = _
                                DirectCast(Param, RegulatoryCapabilities)
                            ' Get the antenna TxPower levels ...
                            For Each SubParam As Parameter In RegCapabilities.SubParameters
                                If SubParam.Type = ParameterType.UHFBandCapabilities Then
                                    Dim UHFBandCapabilities As UHFBandCapabilities = _
                                        DirectCast(SubParam, UHFBandCapabilities)
                                    For Each SubParam2 As Parameter In UHFBandCapabilities.SubParameters
                                        If SubParam2.Type = ParameterType.TransmitPowerLevelTableEntry Then
                                            Dim TxPowerLevelTableEntry As TransmitPowerLevelTableEntry = _
                                                DirectCast(SubParam2, TransmitPowerLevelTableEntry)
                                            Me.mTxPowerList.Add( _
                                                TxPowerLevelTableEntry.Index(), _
                                                TxPowerLevelTableEntry.TransmitPowerValue())
                                        End If
                                    Next SubParam2
                                End If
                            Next SubParam
                        Case Else

                    End Select
                Next Param
                Return True
            End If
            AppLogger.LogMsg(LogLevel.Error, "Failed to read the reader capabilities")
            Return False
        End Function

        ''' <summary>
        ''' Sends one SET_READER_CONFIG that enables five reader event notifications and sets up
        ''' antenna 1 with the default sensitivity and power indexes. Per-antenna values from
        ''' mAntennaConfig are not sent here; they go out with each ROSpec's InventoryParameterSpec.
        ''' </summary>
        Protected Function SetReaderConfiguration() As Boolean
            ' Set the reader configuration ...
            Dim ReaderEventNtfSpec As New ReaderEventNotificationSpec()

            ReaderEventNtfSpec.EventNotificationState.Add( _
             New EventNotificationState(NotificationEventType.Upon_Hopping_To_Next_Channel, True))

            ReaderEventNtfSpec.EventNotificationState.Add( _
             New EventNotificationState(NotificationEventType.GPI_Event, True))

            ReaderEventNtfSpec.EventNotificationState.Add( _
             New EventNotificationState(NotificationEventType.ROSpec_Event, True))

            ReaderEventNtfSpec.EventNotificationState.Add( _
             New EventNotificationState(NotificationEventType.Report_Buffer_Fill_Warning, True))

            ReaderEventNtfSpec.EventNotificationState.Add( _
             New EventNotificationState(NotificationEventType.Reader_Exception_Event, True))

            ' The defaults pass through the nearest-value search: -52 dBm becomes lookup value 28,
            ' and the index of the table entry nearest 28 is what the reader receives.
            Dim TxPowerIndex As UShort = mTxPowerList.GetTxPowerIndex(mTxPower_dBm)
            Dim RxSensitivityIndex As UShort = mRxSensitivityList.GetRxSensitivityIndex(mRxSensitivity_dBm)

            ' Build the antenna configuration ...
            Dim AntennaConfig As New AntennaConfiguration(1)
            AntennaConfig.RFReceiver.Add(New RFReceiver(RxSensitivityIndex))
            AntennaConfig.RFTransmitter.Add( _
                New RFTransmitter(1, 1, TxPowerIndex))

            ' Add C1G2IC information for the antenna ...
            Dim C1G2IC As New C1G2InventoryCommand(False)
            C1G2IC.SubParameters.Add(New C1G2RFControl(3, 0))
            C1G2IC.SubParameters.Add(New C1G2SingulationControl(0, 0, 0))
            AntennaConfig.AirProtocolInventoryCommandSettings.Add(C1G2IC)

            Dim SetConfigCmd As New SET_READER_CONFIG(0, False)
            SetConfigCmd.SubParameters.Add(ReaderEventNtfSpec)
            SetConfigCmd.SubParameters.Add(AntennaConfig)

            ' Create blank response message to hold a failed response (if any)
            Dim ResponseMessage As Message = Nothing
            ' Create blank response message to hold an error response (if any)
            Dim ErrorMessage As ERROR_MESSAGE = Nothing

            ' The outcome is read from whichever out parameter comes back filled: a reply whose
            ' status is checked, an ERROR_MESSAGE, or neither.
            Dim Sent As Boolean = Me.mLLRPComm.SendMessage(Of Message)( _
                DirectCast(SetConfigCmd, Message), ResponseMessage, ErrorMessage)

            Dim RetVal As Boolean = True

            If Not ResponseMessage Is Nothing Then
                Dim SetReaderConfigResp As SET_READER_CONFIG_RESPONSE = _
                    TryCast(ResponseMessage, SET_READER_CONFIG_RESPONSE)
                If Not SetReaderConfigResp Is Nothing Then
                    If SetReaderConfigResp.LLRPStatus.StatusCode = StatusCode.M_Success Then
                        RetVal = True
                    Else
                        AppLogger.LogMsg(LogLevel.Error, "SET_READER_CONFIG returned a failure status code: {0}", SetReaderConfigResp.LLRPStatus.ToString())
                    End If
                End If
            ElseIf Not ErrorMessage Is Nothing Then
                AppLogger.LogMsg(LogLevel.Error, "SET_READER_Configuration Error Message: {0} [{1}] - {2}", CType(ErrorMessage.LLRPStatus.StatusCode, UInt16), ErrorMessage.LLRPStatus.StatusCode.ToString(), ErrorMessage.LLRPStatus.ErrorDescription)
            Else
                AppLogger.LogMsg(LogLevel.Error, "SET_READER_CONFIG failed (response unknown)")
            End If

            Return RetVal
        End Function

        ''' <summary>
        ''' Under LLRP an id of 0 addresses every ROSpec and every AccessSpec, so this clears all
        ''' specs on the reader; the value returned is that of the AccessSpec deletion. Each start
        ''' and stop handler calls this first, so specs from an earlier operation stop producing
        ''' reports.
        ''' </summary>
        Protected Function DeleteAllSpecs() As Boolean
            ' Delete all ROSpecs reader events ...
            Dim RetVal As Boolean = False
            RetVal = Me.mLLRPComm.DeleteROSpec(0)

            ' Delete all AcessSpecs reader events ...
            RetVal = Me.mLLRPComm.DeleteAccessSpec(0)
            Return RetVal
        End Function

        ''' <summary>
        ''' Called by LLRPComm; it does no processing, only queues the report's tag list so
        ''' HandleTagReport runs on the worker thread in order with commands.
        ''' </summary>
        Protected Sub mLLRPComm_OnROAccessReportReceived( _
            ByVal sender As LLRPComm, _
            ByVal ROAccessReport As RO_ACCESS_REPORT)
            If Not ROAccessReport Is Nothing Then
                Me.mTagEventQueue.Enqueue(ROAccessReport.TagReportData(), False)
            End If
        End Sub

        Protected Sub mLLRPComm_OnReaderEventNotification(ByVal sender As LLRPComm, ByVal ReaderEventNtfData As ReaderEventNotificationData)
        End Sub

        Protected Sub mLLRPComm_OnKeepAlive(ByVal sender As LLRPComm)
        End Sub

        ''' <summary>
        ''' Snaps the requested power and sensitivity to the nearest table entries, then converts
        ''' them to the indexes the reader expects; e.g. 20.4 dBm with table values 2000 and 2100
        ''' becomes the index stored for 2000. The same C1G2InventoryCommand object is attached to
        ''' each antenna built for one ROSpec.
        ''' </summary>
        Protected Function BuildAntennaConfiguration( _
            ByVal AntennaId As UShort, _
            ByVal TxPower_dBm As Double, _
            ByVal RxSensitivity_dBm As Integer, _
            ByVal C1G2IC As C1G2InventoryCommand) As AntennaConfiguration

            TxPower_dBm = mTxPowerList.FindClosestTxPower(TxPower_dBm)
            RxSensitivity_dBm = mRxSensitivityList.FindClosestRxSensitivity(RxSensitivity_dBm)

            ' Build the antenna configuration ...
            Dim AntennaConfig As New AntennaConfiguration(AntennaId)
            AntennaConfig.RFReceiver.Add( _
                New RFReceiver( _
                    mRxSensitivityList.GetRxSensitivityIndex(RxSensitivity_dBm)))
            AntennaConfig.RFTransmitter.Add( _
                New RFTransmitter(1, 1, mTxPowerList.GetTxPowerIndex(TxPower_dBm)))
            AntennaConfig.AirProtocolInventoryCommandSettings.Add(C1G2IC)

            Return AntennaConfig
        End Function

        ''' <summary>
        ''' Open-ended inventory spec: Null start and stop triggers and a Null AISpec stop trigger,
        ''' so it runs from StartROSpec until its specs are deleted. Every antenna in mAntennaConfig
        ''' is listed in the AISpec and configured; with none configured the antenna list is empty.
        ''' A report is sent after each tag (N = 1) with antenna id and peak RSSI enabled and the
        ''' other optional fields off. The spec is created Disabled, so callers add, enable and then
        ''' start it.
        ''' </summary>
        Protected Function BuildROSpec(ByVal ROSpecId As UInt32, ByVal FilterMotoTag As Boolean) As ROSpec

            Dim ROBoundarySpec As New ROBoundarySpec()
            ROBoundarySpec.ROSpecStartTrigger = _
                New ROSpecStartTrigger(ROSpecStartTriggerType.Null)
            ROBoundarySpec.ROSpecStopTrigger = _
                New ROSpecStopTrigger(ROSpecStopTriggerType.Null, 0)

            Dim AISpecStopTrigger As New AISpecStopTrigger(AISpecStopTriggerType.Null, 0)
            Dim C1G2IC As New C1G2InventoryCommand(False)

            ' Every caller in this class passes False. When True, a C1G2 filter with a fixed
            ' EPC-bank mask and the Select action is added, narrowing the inventory to tags that
            ' match that mask.
            If FilterMotoTag Then
                Dim Filter As New C1G2Filter()
                Filter.TruncateAction = C1G2TruncateAction.Unspecified
                Filter.SubParameters.Add( _
                    New C1G2TagInventoryMask( _
                        C1G2MemoryBank.EPC, 32, 16, New Byte() {&H50, &H4, &H4, &H4}))
                Filter.SubParameters.Add( _
                    New C1G2TagInventoryStateUnawareFilterAction(C1G2StateUnawareAction.Select))
                C1G2IC.SubParameters.Add(Filter)
            End If
            C1G2IC.SubParameters.Add(New C1G2RFControl(3, 0))
            C1G2IC.SubParameters.Add(New C1G2SingulationControl(0, 0, 0))

            Dim InvParamSpec As New InventoryParameterSpec(1, AirProtocols.EPCGlobal_Class1_Gen2)
            For Each Antenna As KeyValuePair(Of Integer, AntennaConfig) In Me.mAntennaConfig
                InvParamSpec.SubParameters.Add( _
                    Me.BuildAntennaConfiguration(Antenna.Key(), Antenna.Value.TxPower_dBm, Antenna.Value.RxSensitivity_dBm, C1G2IC))
            Next Antenna

            Dim AISpec1 As New AISpec()
            For Each AntennaId As Integer In mAntennaConfig.Keys()
                AISpec1.AntennaIDs.Add(AntennaId)
            Next AntennaId

            AISpec1.SubParameters.Add(AISpecStopTrigger)
            AISpec1.SubParameters.Add(InvParamSpec)

            Dim TagReportContent As New TagReportContentSelector()
            TagReportContent.EnableAccessSpecID = False
            TagReportContent.EnableAntennaID = True
            TagReportContent.EnableChannelIndex = False
            TagReportContent.EnableFirstSeenTimestamp = False
            TagReportContent.EnableInventoryParameterSpecID = False
            TagReportContent.EnableLastSeenTimestamp = False
            TagReportContent.EnablePeakRSSI = True
            TagReportContent.EnableROSpecID = False
            TagReportContent.EnableSpecIndex = False
            TagReportContent.EnableTagSeenCount = False

            Dim C1G2EPCMemSel As New C1G2EPCMemorySelector( _
                False, False)
            TagReportContent.SubParameters.Add(C1G2EPCMemSel)

            Dim ROReportSpec1 As New ROReportSpec( _
                ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
            ROReportSpec1.SubParameters.Add(TagReportContent)

            Dim ROSpec1 As New ROSpec(ROSpecId, 1, ROSpecState.Disabled)
            ROSpec1.SubParameters.Add(ROBoundarySpec)
            ROSpec1.SubParameters.Add(AISpec1)
            ROSpec1.SubParameters.Add(ROReportSpec1)
            Return ROSpec1
        End Function

        ''' <summary>
        ''' Same spec, except the AISpec stops after DurationTime_ms, e.g. 25000 ms in the TID-read
        ''' and verify phases of a write; the ROSpec itself has no stop trigger.
        ''' </summary>
        Protected Function BuildROSpec( _
            ByVal ROSpecId As UInt32, _
            ByVal DurationTime_ms As UInt32, _
            ByVal FilterMotoTag As Boolean) As ROSpec

            Dim ROBoundarySpec As ROBoundarySpec = New ROBoundarySpec
            ROBoundarySpec.ROSpecStartTrigger = _
                New ROSpecStartTrigger(ROSpecStartTriggerType.Null)
            ROBoundarySpec.ROSpecStopTrigger = _
                New ROSpecStopTrigger(ROSpecStopTriggerType.Null, 0)

            Dim AISpecStopTrigger As AISpecStopTrigger = _
                New AISpecStopTrigger(AISpecStopTriggerType.Duration, DurationTime_ms)

            Dim C1G2IC As New C1G2InventoryCommand(False)

            If FilterMotoTag Then
                Dim C1G2Filter As C1G2Filter = New C1G2Filter
                C1G2Filter.TruncateAction = C1G2TruncateAction.Unspecified

                C1G2Filter.SubParameters.Add( _
                    New C1G2TagInventoryMask( _
                        C1G2MemoryBank.EPC, 32, 16, _
                        New Byte() {&H50, &H4, &H4, &H4}))
                C1G2Filter.SubParameters.Add( _
                    New C1G2TagInventoryStateUnawareFilterAction( _
                        C1G2StateUnawareAction.Select))

                C1G2IC.SubParameters.Add(C1G2Filter)
            End If

            C1G2IC.SubParameters.Add(New C1G2RFControl(3, 0))
            C1G2IC.SubParameters.Add(New C1G2SingulationControl(0, 0, 0))

            Dim InvParamSpec As New InventoryParameterSpec(1, AirProtocols.EPCGlobal_Class1_Gen2)

            For Each Antenna As KeyValuePair(Of Integer, AntennaConfig) In Me.mAntennaConfig
                InvParamSpec.SubParameters.Add( _
                    Me.BuildAntennaConfiguration(Antenna.Key(), Antenna.Value.TxPower_dBm, Antenna.Value.RxSensitivity_dBm, C1G2IC))
            Next Antenna

            Dim AISpec1 As New AISpec()

            For Each AntennaId As Integer In mAntennaConfig.Keys
                AISpec1.AntennaIDs.Add(AntennaId)
            Next AntennaId

            AISpec1.SubParameters.Add(AISpecStopTrigger)
            AISpec1.SubParameters.Add(InvParamSpec)

            Dim TagReportContent As New TagReportContentSelector()
            TagReportContent.EnableAccessSpecID = False
            TagReportContent.EnableAntennaID = True
            TagReportContent.EnableChannelIndex = False
            TagReportContent.EnableFirstSeenTimestamp = False
            TagReportContent.EnableInventoryParameterSpecID = False
            TagReportContent.EnableLastSeenTimestamp = False
            TagReportContent.EnablePeakRSSI = True
            TagReportContent.EnableROSpecID = False
            TagReportContent.EnableSpecIndex = False
            TagReportContent.EnableTagSeenCount = False

            Dim C1G2EPCMemSel As New C1G2EPCMemorySelector( _
                False, False)
            TagReportContent.SubParameters.Add(C1G2EPCMemSel)

            Dim ROReportSpec As New ROReportSpec( _
                ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
            ROReportSpec.SubParameters.Add(TagReportContent)

            Dim ROSpec1 As New ROSpec( _
                ROSpecId, 1, ROSpecState.Disabled)

            ROSpec1.SubParameters.Add(ROBoundarySpec)
            ROSpec1.SubParameters.Add(AISpec1)
            ROSpec1.SubParameters.Add(ROReportSpec)
            Return ROSpec1
        End Function

        ''' <summary>
        ''' Duration-bounded variant used for the write phase: here the ROSpec stop trigger carries
        ''' the duration, the write request's Timeout_ms, the AISpec trigger is Null, and no tag
        ''' filter is offered.
        ''' </summary>
        Protected Function BuildROSpec(ByVal ROSpecId As UInt32, ByVal ROSpecDuration_ms As UInt32) As ROSpec
            Dim ROBoundarySpec As New ROBoundarySpec()
            ROBoundarySpec.ROSpecStartTrigger = _
                New ROSpecStartTrigger(ROSpecStartTriggerType.Null)
            ROBoundarySpec.ROSpecStopTrigger = _
                New ROSpecStopTrigger(ROSpecStopTriggerType.Duration, ROSpecDuration_ms)

            Dim AISpecStopTrigger As _
                New AISpecStopTrigger(AISpecStopTriggerType.Null, _
                    0)

            Dim C1G2IC As C1G2InventoryCommand = New C1G2InventoryCommand(False)

            C1G2IC.SubParameters.Add(New C1G2RFControl(3, 0))
            C1G2IC.SubParameters.Add(New C1G2SingulationControl(0, 0, 0))

            Dim InvParamSpec As New InventoryParameterSpec(1, AirProtocols.EPCGlobal_Class1_Gen2)
            For Each Antenna As KeyValuePair(Of Integer, AntennaConfig) In Me.mAntennaConfig
                InvParamSpec.SubParameters.Add( _
                  Me.BuildAntennaConfiguration( _
                    Antenna.Key(), Antenna.Value.TxPower_dBm, _
                    Antenna.Value.RxSensitivity_dBm, C1G2IC))
            Next Antenna

            Dim AISpec1 As New AISpec()

            For Each AntennaId As Integer In mAntennaConfig.Keys
                AISpec1.AntennaIDs.Add(AntennaId)
            Next AntennaId

            AISpec1.SubParameters.Add(AISpecStopTrigger)
            AISpec1.SubParameters.Add(InvParamSpec)

            Dim TagReportContent As New TagReportContentSelector()
            TagReportContent.EnableAccessSpecID = False
            TagReportContent.EnableAntennaID = True
            TagReportContent.EnableChannelIndex = False
            TagReportContent.EnableFirstSeenTimestamp = False
            TagReportContent.EnableInventoryParameterSpecID = False
            TagReportContent.EnableLastSeenTimestamp = False
            TagReportContent.EnablePeakRSSI = True
            TagReportContent.EnableROSpecID = False
            TagReportContent.EnableSpecIndex = False
            TagReportContent.EnableTagSeenCount = False

            Dim C1G2EPCMemSel As New C1G2EPCMemorySelector( _
                False, False)
            TagReportContent.SubParameters.Add(C1G2EPCMemSel)

            Dim ROReportSpec1 As New ROReportSpec( _
                ROReportTriggerType.Upon_N_Tags_Or_End_Of_ROSpec, 1)
            ROReportSpec1.SubParameters.Add(TagReportContent)

            Dim ROSpec1 As New ROSpec(ROSpecId, 1, ROSpecState.Disabled)
            ROSpec1.SubParameters.Add(ROBoundarySpec)
            ROSpec1.SubParameters.Add(AISpec1)
            ROSpec1.SubParameters.Add(ROReportSpec1)
            Return ROSpec1
        End Function


        ''' <summary>
        ''' AccessSpec that reads the TID bank of tags seen during ROSpecId, stopping after one
        ''' operation and reporting on completion. The read comes back in the tag report as a
        ''' C1G2ReadOpSpecResult, which HandleTagReport turns into TagActivity.SerializedTID.
        ''' </summary>
        Protected Function BuildReadTIDAccessSpec( _
            ByVal AccessSpecId As UInt32, _
            ByVal AntennaId As UInt16, _
            ByVal ROSpecId As UInt32) As AccessSpec
            Dim AccessSpecStopTrigger As _
                New AccessSpecStopTrigger(AccessSpecStopTriggerType.Operation_Count, CType(1, UInt16))

            Dim C1G2TagSpec As New C1G2TagSpec()
            C1G2TagSpec.SubParameters.Add(New C1G2TargetTag( _
                C1G2MemoryBank.TID, True, 32, 0, Nothing, 0, Nothing))

            Dim AccessCmd As New AccessCommand()
            AccessCmd.SubParameters.Add(C1G2TagSpec)
            AccessCmd.SubParameters.Add( _
                New C1G2Read(2, 0, C1G2MemoryBank.TID, 0, 0))

            Dim AccessReportSpec1 As New AccessReportSpec( _
                AccessReportTriggerType.Upon_Completion_Of_AccessSpec)

            Dim ASpec As New AccessSpec(AccessSpecId, AntennaId, AirProtocols.EPCGlobal_Class1_Gen2, _
                AccessSpecState.Disabled, ROSpecId)

            ASpec.SubParameters.Add(AccessSpecStopTrigger)
            ASpec.SubParameters.Add(AccessCmd)
            ASpec.SubParameters.Add(AccessReportSpec1)
            Return ASpec
        End Function

        ''' <summary>
        ''' Write-phase AccessSpec: targets the tag by its TID and writes the new encoding's full
        ''' word data into the EPC bank, stopping after one operation. Mask lengths follow the data:
        ''' a 12-byte TID gives 96 bits and a 12-byte mask, and a 96-bit encoding plus 16 gives 112
        ''' bits and a 14-byte mask.
        ''' </summary>
        Protected Function BuildTagWriteAccessSpec( _
            ByVal TagTIDToEncode As Byte(), _
            ByVal TagDataToWrite As _
            EPCEncoding, _
            ByVal AccessSpecId As UInt32, _
            ByVal AntennaId As UInt16, _
            ByVal ROSpecId As UInt32) As AccessSpec
            Dim AccessSpecStopTrigger As New AccessSpecStopTrigger( _
                AccessSpecStopTriggerType.Operation_Count, 1)
            Dim C1G2TagSpec As New C1G2TagSpec()
            Dim TagTIDLenInBits As UShort = TagTIDToEncode.Count * 8
            ' VB declares arrays by upper bound, hence the -1; the loop writes zeros, which is
            ' also the value new Byte elements start with.
            Dim TagTIDBytesMask(CInt((TagTIDLenInBits / 8) - 1)) As Byte
            For I As Integer = 0 To TagTIDBytesMask.Length - 1
                TagTIDBytesMask(I) = &H0
            Next

            Dim TagDataLenInBits As UShort = TagDataToWrite.NumBits + 16
            Dim TagDataBytesMask(CInt((TagDataLenInBits / 8) - 1)) As Byte
            For I As Integer = 0 To TagDataBytesMask.Length - 1
                TagDataBytesMask(I) = &H0
            Next

            C1G2TagSpec.SubParameters.Add( _
                New C1G2TargetTag( _
                    C1G2MemoryBank.TID, True, 32, TagTIDLenInBits, _
                    TagTIDBytesMask, TagTIDLenInBits, TagTIDToEncode))


            C1G2TagSpec.SubParameters.Add( _
                New C1G2TargetTag( _
                    C1G2MemoryBank.EPC, True, 32, TagDataLenInBits, _
                    TagDataBytesMask, TagDataLenInBits, DirectCast(TagDataToWrite, EPCMemory).GetFullDataAsBytes()))

            Dim AccessCmd As New AccessCommand()
            AccessCmd.SubParameters.Add(C1G2TagSpec)
            ' The word count the reader reports for this write is later compared with
            ' NumWordsToWrite in HandleWriteTagResponse.
            Dim NewEPCData As New List(Of UShort)(DirectCast(TagDataToWrite, EPCMemory).GetFullData())
            AccessCmd.SubParameters.Add( _
                New C1G2Write(2, 0, C1G2MemoryBank.EPC, 0, NewEPCData))

            Dim AccessReportSpec1 As New AccessReportSpec( _
                AccessReportTriggerType.Upon_Completion_Of_AccessSpec)

            Dim ASpec As New AccessSpec( _
                AccessSpecId, AntennaId, AirProtocols.EPCGlobal_Class1_Gen2, _
                AccessSpecState.Disabled, ROSpecId)

            ASpec.SubParameters.Add(AccessSpecStopTrigger)
            ASpec.SubParameters.Add(AccessCmd)
            ASpec.SubParameters.Add(AccessReportSpec1)
            Return ASpec
        End Function

        ''' <summary>
        ''' Variant that identifies the tag by its current EPC instead of its TID; both target-tag
        ''' entries take their bit length from TagToEncode.
        ''' </summary>
        Protected Function BuildTagWriteAccessSpec( _
            ByVal TagToEncode As EPCEncoding, _
            ByVal TagDataToWrite As EPCEncoding, _
            ByVal AccessSpecId As UInt32, _
            ByVal AntennaId As UInt16, _
            ByVal ROSpecId As UInt32) As AccessSpec
            Dim AccessSpecStopTrigger As New AccessSpecStopTrigger( _
                AccessSpecStopTriggerType.Operation_Count, 1)
            Dim C1G2TagSpec As New C1G2TagSpec()

            Dim EPCLenInBits As UShort = TagToEncode.NumBits + 16
            Dim EPCBytesMask(CInt((EPCLenInBits / 8) - 1)) As Byte
            For I As Integer = 0 To EPCBytesMask.Length - 1
                EPCBytesMask(I) = &H0
            Next

            C1G2TagSpec.SubParameters.Add( _
                New C1G2TargetTag( _
                    C1G2MemoryBank.EPC, True, 32, EPCLenInBits, _
                    EPCBytesMask, EPCLenInBits, DirectCast(TagToEncode, EPCMemory).GetFullDataAsBytes()))

            C1G2TagSpec.SubParameters.Add( _
                New C1G2TargetTag( _
                    C1G2MemoryBank.EPC, True, 32, EPCLenInBits, _
                    EPCBytesMask, EPCLenInBits, DirectCast(TagDataToWrite, EPCMemory).GetFullDataAsBytes()))

            Dim AccessCmd As New AccessCommand()
            AccessCmd.SubParameters.Add(C1G2TagSpec)
            Dim NewEPCData As New List(Of UShort)(DirectCast(TagDataToWrite, EPCMemory).GetFullData())
            AccessCmd.SubParameters.Add( _
                New C1G2Write(2, 0, C1G2MemoryBank.EPC, 0, NewEPCData))

            Dim AccessReportSpec1 As New AccessReportSpec( _
                AccessReportTriggerType.Upon_Completion_Of_AccessSpec)

            Dim ASpec As New AccessSpec( _
                AccessSpecId, AntennaId, AirProtocols.EPCGlobal_Class1_Gen2, _
                AccessSpecState.Disabled, ROSpecId)

            ASpec.SubParameters.Add(AccessSpecStopTrigger)
            ASpec.SubParameters.Add(AccessCmd)
            ASpec.SubParameters.Add(AccessReportSpec1)
            Return ASpec
        End Function

        ''' <summary>
        ''' Variant that targets the TID bank with a 16-byte mask of all ones against TagToEncode's
        ''' data, and writes the words that GetSubset takes from the new encoding's EPC data with
        ''' arguments 0 and 14.
        ''' </summary>
        Protected Function BuildTagReWriteAccessSpec( _
            ByVal TagToEncode As EPCEncoding, _
            ByVal TagDataToWrite As EPCEncoding, _
            ByVal AccessSpecId As UInt32, _
            ByVal AntennaId As UInt16, _
            ByVal ROSpecId As UInt32) As AccessSpec

            Dim AccessSpecStopTrigger As New AccessSpecStopTrigger( _
                AccessSpecStopTriggerType.Operation_Count, 1)

            Dim C1G2TagSpec As New C1G2TagSpec()
            C1G2TagSpec.SubParameters.Add( _
                New C1G2TargetTag( _
                    C1G2MemoryBank.TID, True, 32, 0, _
                    New Byte() {&HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, _
                      &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF, &HFF}, 0, _
                    DirectCast(TagToEncode, EPCMemory).GetFullDataAsBytes()))

            Dim AccessCmd As New AccessCommand()
            AccessCmd.SubParameters.Add(C1G2TagSpec)

            Dim NewEPCData As New List(Of UShort)(ArrayEx.GetSubset(Of UShort) _
                    (DirectCast(TagDataToWrite, EPCMemory).GetEPCData, 0, 14))
            AccessCmd.SubParameters.Add( _
                New C1G2Write(2, 0, C1G2MemoryBank.EPC, 0, NewEPCData))

            Dim AccessReportSpec1 As New AccessReportSpec( _
                AccessReportTriggerType.Upon_Completion_Of_AccessSpec)

            Dim ASpec As New AccessSpec( _
                AccessSpecId, AntennaId, AirProtocols.EPCGlobal_Class1_Gen2, _
                AccessSpecState.Disabled, ROSpecId)

            ASpec.SubParameters.Add(AccessSpecStopTrigger)
            ASpec.SubParameters.Add(AccessCmd)
            ASpec.SubParameters.Add(AccessReportSpec1)
            Return ASpec
        End Function

        ''' <summary>
        ''' Turns one report's tag list into TagActivity items and routes them by state. A Nothing
        ''' list is logged and dropped; in Idle the report is abandoned at its first tag, before any
        ''' event. ReadingTag and Inventory raise one RFIDTagsRead per report; in WritingTag items
        ''' also carry the TID read and write result and go to HandleWriteTagRead with the ROSpecId
        ''' of the report's last tag. Exceptions are logged here so one bad report does not fault
        ''' the worker.
        ''' </summary>
        Protected Sub HandleTagReport(ByVal TRDList As List(Of TagReportData))
            If TRDList Is Nothing Then
                AppLogger.LogMsg(LogLevel.Error, "TagReport data failed CRC check")
                Return
            End If
            Dim ROSpecId As UInt32 = 0
            Dim AntennaId As UInt16 = 0
            Dim PCBits As UInt16 = 0
            Dim EPCData() As UShort = Nothing
            Dim AccessSpecId As UInt32 = 0
            Dim RSSI As SByte = 0
            Dim ReadResult As C1G2ReadOpSpecResult = Nothing
            Dim WriteResult As C1G2WriteOpSpecResult = Nothing
            Dim TagList As New List(Of TagActivity)()

            Try
                For Each TagReportData As TagReportData In TRDList

                    ' Reset per tag so a field missing from one tag's data does not keep the
                    ' previous tag's value.
                    ROSpecId = 0
                    AntennaId = 0
                    PCBits = 0
                    EPCData = Nothing
                    AccessSpecId = 0
                    RSSI = 0
                    ReadResult = Nothing
                    WriteResult = Nothing

                    For Each Param As Parameter In TagReportData.SubParameters
                        ' Parameters are picked by type; the listed types and any unknown type are
                        ' skipped. TryCast leaves an op-spec result Nothing when the object is of
                        ' another class.
                        Select Case CType(Param.Type, ParameterType)
                            Case ParameterType.EPC_96
                                EPCData = DirectCast(Param, EPC96).EPCAsWords
                            Case ParameterType.EPCData
                                EPCData = DirectCast(Param, EPCData).EPCAsWords
                            Case ParameterType.ROSpecID
                                ROSpecId = DirectCast(Param, ROSpecID).ROSpecID
                            Case ParameterType.SpecIndex, _
                                ParameterType.InventoryParameterSpecID, _
                                ParameterType.Last_Seen_Timestamp_UTC

                            Case ParameterType.AntennaID
                                AntennaId = DirectCast(Param, AntennaID).AntennaID
                            Case ParameterType.PeakRSSI
                                RSSI = DirectCast(Param, PeakRSSI).PeakRSSI()
                            Case ParameterType.ChannelIndex, _
                                ParameterType.First_Seen_Timestamp_UTC, _
                                ParameterType.Last_Seen_Timestamp_Uptime, _
                                ParameterType.First_Seen_Timestamp_Uptime, _
                                ParameterType.TagSeenCount, _
                                ParameterType.Impinj_RFPhaseAngle

                            Case ParameterType.C1G2PC
                                PCBits = DirectCast(Param, C1G2PC).PCBits

                            Case ParameterType.AccessSpecID
                                Dim AccessSpecID_Param As AccessSpecID = TryCast(Param, AccessSpecID)
                                If Not AccessSpecID_Param Is Nothing Then
                                    AccessSpecId = AccessSpecID_Param.AccessSpecID()
                                End If
                            Case ParameterType.C1G2_OpSpec_Result
                                ReadResult = TryCast(Param, C1G2ReadOpSpecResult)
                            Case ParameterType.Write_OpSpecResult
                                WriteResult = TryCast(Param, C1G2WriteOpSpecResult)
                            Case ParameterType.C1G2XPCW_OpSpec_Result, _
                                ParameterType.C1G2Lock_OpSpecResult, _
                                ParameterType.C1G2Kill_OpSpecResult, _
                                ParameterType.BlockWrite_OpSpecResult

                            Case Else
                        End Select
                    Next Param

                    Dim Tag As EPCMemory = Nothing
                    ' A tag without an EPC parameter leaves Tag as Nothing, which is still passed
                    ' to TagActivity.
                    If Not EPCData Is Nothing Then
                        Tag = New EPCMemory(PCBits, EPCData)
                    End If

                    If Me.mCurrentState = CtrlState.Idle Then
                        Exit Sub
                    End If
                    If Me.mCurrentState = CtrlState.ReadingTag OrElse Me.mCurrentState = CtrlState.Inventory Then
                        TagList.Add(New TagActivity(Tag, AntennaId, RSSI))
                    ElseIf Me.mCurrentState = CtrlState.WritingTag Then
                        Dim ReadTID As List(Of UShort ) = Nothing
                        ' Only a successful read yields TID words; a failed or absent read leaves
                        ' ReadTID Nothing, which HandleNewTagReads reports as "TAG TID NOT READ".
                        If Not ReadResult Is Nothing AndAlso ReadResult.Result = ReadDataResult.Success Then
                            ReadTID = ReadResult.ReadData()
                        End If
                        TagList.Add(New TagActivity(Tag, AntennaId, RSSI, ROSpecId, ReadTID, WriteResult))
                    End If

                Next

                Select Case Me.mCurrentState
                    Case CtrlState.ReadingTag, CtrlState.Inventory
                        RaiseEvent RFIDTagsRead(Me, TagList)
                    Case CtrlState.WritingTag
                        HandleWriteTagRead(TagList, ROSpecId)
                    Case CtrlState.Idle, CtrlState.Initializing, CtrlState.Faulted
                        '== we do nothing

                End Select

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "LLRPControl: Error in HandleTagReport: {0}", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Advances the write state machine. More than one tag in a report fails the write.
        ''' Otherwise a report is acted on only when its ROSpecId matches the current phase, 301 in
        ''' None, 302 in Read and 303 in WriteSuccess; reports from another phase's spec, and all
        ''' reports once Verified or WriteError, change nothing.
        ''' </summary>
        Protected Sub HandleWriteTagRead(ByVal TagList As List(Of TagActivity), ByVal ROSpecId As UInt32)
            If TagList.Count() > 1 Then
                Me.mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, "TOO MANY TAGS DETECTED"))
            Else
                Select Case Me.mWriteTagReq.Status
                    Case WriteTagRequest.TagStatus.Verified
                        ' While waiting to instruct the system to kill the tag
                    Case WriteTagRequest.TagStatus.None
                        ' While waiting to instruct the write TID to the tag.  ROSpecId must match.
                        If ROSpecId = 301 Then
                            HandleNewTagReads(TagList)
                        End If
                    Case WriteTagRequest.TagStatus.Read
                        ' While waiting to instruct the write new EPC to the tag. ROSpecId must match.
                        If ROSpecId = 302 Then
                            HandleWriteTagResponse(TagList)
                        End If
                    Case WriteTagRequest.TagStatus.WriteError
                    Case WriteTagRequest.TagStatus.WriteSuccess
                        ' While waiting to verify that the tag has been updated.  ROSpecId must match.
                        If ROSpecId = 303 Then
                            HandleVerifyTagRead(TagList)
                        End If
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Phase one. Clears old specs, keeps a copy of the request as mWriteTagReq with status
        ''' None, then installs ROSpec 301 with a 25000 ms AISpec duration and TID-read AccessSpec
        ''' 301; the AccessSpec is added and enabled before the ROSpec starts, so the TID read is in
        ''' place for the first tag seen. A Nothing request returns False after the specs are
        ''' already deleted.
        ''' </summary>
        Protected Function HandleWriteTagRequest( _
            ByVal WTR As WriteTagRequest) As Boolean

            ' Delete any prior specs for the device ...
            Me.DeleteAllSpecs()
            If WTR Is Nothing Then
                Return False
            End If

            Me.mWriteTagReq = New LLRPControl.WriteTagRequest(WTR)
            Me.mWriteTagReq.Status = LLRPControl.WriteTagRequest.TagStatus.None

            Me.mROSpec = Me.BuildROSpec(301, 25000, False)
            Me.mASpec = Me.BuildReadTIDAccessSpec(301, Me.mWriteTagReq.AntennaId, Me.mROSpec.ROSpecID)
            Me.mLLRPComm.AddROSpec(Me.mROSpec)
            Dim RetVal = Me.mLLRPComm.AddAccessSpec(Me.mASpec)
            RetVal = Me.mLLRPComm.EnableAccessSpec(Me.mASpec.AccessSpecID())
            RetVal = Me.mLLRPComm.EnableROSpec(Me.mROSpec.ROSpecID())
            RetVal = Me.mLLRPComm.StartROSpec(Me.mROSpec.ROSpecID())
            Return RetVal
        End Function

        ''' <summary>
        ''' Phase two, entered on a 301 report with at most one tag. Zero tags or a missing TID
        ''' fails the write; otherwise the tag becomes ActiveTag, the status moves to Read, and
        ''' ROSpec 302 with a TID-targeted write AccessSpec replaces the old specs. The timer starts
        ''' last, so "No Tag Found" is queued after Timeout_ms unless HandleWriteTagResponse or
        ''' HandleWriteTagStop kills it first.
        ''' </summary>
        Protected Sub HandleNewTagReads( _
            ByVal TagList As List(Of TagActivity))

            If TagList.Count() = 0 Then
                Me.mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, "WRONG NUMBER OF TAGS DETECTED"))
            ElseIf TagList(0).SerializedTIDAsBytes Is Nothing Then
                ' The write is aimed at the tag's TID, so a tag whose TID read failed fails the write.
                Me.mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, "TAG TID NOT READ"))
            Else
                Me.DeleteAllSpecs()

                Me.mWriteTagReq.Status = WriteTagRequest.TagStatus.Read
                Me.mWriteTagReq.ActiveTag = TagList(0)
                Dim OldEPC As EPCEncoding = Me.mWriteTagReq.ActiveTag.EPCTag

                Me.mROSpec = Me.BuildROSpec(302, Me.mWriteTagReq.Timeout_ms)

                mAccessSpec = BuildTagWriteAccessSpec( _
                    Me.mWriteTagReq.ActiveTag.SerializedTIDAsBytes, _
                    Me.mWriteTagReq.TagDataToWrite, _
                        302, _
                        mWriteTagReq.AntennaId, _
                        mROSpec.ROSpecID)

                Me.mLLRPComm.AddROSpec(Me.mROSpec)
                Me.mLLRPComm.AddAccessSpec(mAccessSpec)
                Me.mLLRPComm.EnableAccessSpec(Me.mAccessSpec.AccessSpecID())
                Me.mLLRPComm.EnableROSpec(Me.mROSpec.ROSpecID())
                Me.mLLRPComm.StartROSpec(Me.mROSpec.ROSpecID())

                Me.mWriteTagReq.StartTimer(AddressOf HandleWriteTimeout)
            End If
        End Sub

        ''' <summary>
        ''' Phase three starts only when the write succeeded with exactly NumWordsToWrite words: the
        ''' timer is killed, specs are replaced by ROSpec 303 with a TID-read AccessSpec, and the
        ''' status becomes WriteSuccess. A success with another word count changes nothing, so the
        ''' timer later fails the write. A failure, or no result at all, sets WriteError and records
        ''' the result code when there is one, leaving the timer to report the failure. An empty
        ''' list does nothing.
        ''' </summary>
        Protected Sub HandleWriteTagResponse( _
            ByVal TagList As List(Of TagActivity))

            If TagList.Count() <> 0 Then
                Dim Tag As TagActivity = TagList(0)
                If Not Tag.WriteResult Is Nothing AndAlso Tag.WriteResult.Result() = WriteResultType.Success Then
                    If Tag.WriteResult.NumWordsWritten = Me.mWriteTagReq.NumWordsToWrite() Then
                        Me.mWriteTagReq.KillTimer()
                        ' Remove the prior ROSpec and AccessSpec ...
                        Me.DeleteAllSpecs()

                        Me.mWriteTagReq.Status = LLRPControl.WriteTagRequest.TagStatus.WriteSuccess
                        Me.mROSpec = Me.BuildROSpec(303, 25000, False)
                        Me.mAccessSpec = Me.BuildReadTIDAccessSpec(303, Me.mWriteTagReq.AntennaId, Me.mROSpec.ROSpecID)
                        Me.mLLRPComm.AddROSpec(Me.mROSpec)
                        Me.mLLRPComm.AddAccessSpec(Me.mAccessSpec)
                        Me.mLLRPComm.EnableAccessSpec(Me.mAccessSpec.AccessSpecID())
                        Me.mLLRPComm.EnableROSpec(Me.mROSpec.ROSpecID())
                        Me.mLLRPComm.StartROSpec(Me.mROSpec.ROSpecID())
                    End If

                Else
                    Me.mWriteTagReq.Status = LLRPControl.WriteTagRequest.TagStatus.WriteError
                    If Not Tag.WriteResult Is Nothing Then
                        Me.mWriteTagReq.LastError = "TAG WRITE ERROR: RESULT CODE " & Tag.WriteResult.Result.ToString()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Final check on a 303 report: the first tag's EPC must equal the encoding that was
        ''' written. A match sets Verified, so later reports are ignored, and queues TagWritten with
        ''' the read-back encoding; a mismatch queues TagWriteVerifyFailed with the EPC seen. Only
        ''' the 25000 ms AISpec bounds this phase.
        ''' </summary>
        Protected Sub HandleVerifyTagRead( _
            ByVal TagList As List(Of TagActivity))

            If TagList.Count() = 0 Then
                Me.mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, "WRONG NUMBER OF TAGS DETECTED"))
            Else
                Dim Tag As TagActivity = TagList(0)
                If DirectCast(Me.mWriteTagReq.TagDataToWrite, EPCMemory).Equals(DirectCast(Tag.EPCTag, EPCMemory)) Then
                    Me.mWriteTagReq.Status = LLRPControl.WriteTagRequest.TagStatus.Verified
                    Me.mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWritten, Tag.EPCTag))
                Else
                    Me.mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteVerifyFailed, "Tag read but is the wrong tag: " & Tag.EPCTag.ToString()))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Runs on a thread-pool thread when the write timer fires, so it only enqueues;
        ''' HandleCommand then queues WriteTagStop and raises the failure.
        ''' </summary>
        Protected Sub HandleWriteTimeout( _
            ByVal state As Object)
            Me.mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, "No Tag Found"))
        End Sub

        ''' <summary>
        ''' Timer-callback counterpart for the verify phase, likewise only queuing a command for the
        ''' worker.
        ''' </summary>
        Protected Sub HandleVerifyTimeout( _
            ByVal state As Object)
            Me.mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteVerifyFailed, "No tag Found"))
        End Sub

        ''' <summary>
        ''' Replaces all specs with open-ended ROSpec 209 and starts it; tags keep arriving until a
        ''' stop command deletes the specs.
        ''' </summary>
        Protected Function HandleReadTagStart( _
             ) As Boolean

            ' Delete any prior specs for the device ...
            Me.DeleteAllSpecs()

            Me.mROSpec = Me.BuildROSpec(209, False)
            Dim RetVal = Me.mLLRPComm.AddROSpec(Me.mROSpec)
            RetVal = Me.mLLRPComm.EnableROSpec(Me.mROSpec.ROSpecID())
            RetVal = Me.mLLRPComm.StartROSpec(Me.mROSpec.ROSpecID())
            Return RetVal
        End Function

        ''' <summary>
        ''' Same as HandleReadTagStart but the AISpec stops after the request's DurationTime_ms,
        ''' e.g. 60000 ms for ReadTag(); the state stays ReadingTag after the reader stops until a
        ''' stop command arrives.
        ''' </summary>
        Protected Function HandleReadTagRequest( _
            ByVal ReadTagReq As ReadTagRequest) As Boolean

            ' Delete any prior specs for the device ...
            Dim RetVal = Me.DeleteAllSpecs()

            ' Create a new ROSpec
            Me.mROSpec = Me.BuildROSpec(209, ReadTagReq.DurationTime_ms, False)
            RetVal = Me.mLLRPComm.AddROSpec(Me.mROSpec)
            RetVal = Me.mLLRPComm.EnableROSpec(Me.mROSpec.ROSpecID())
            RetVal = Me.mLLRPComm.StartROSpec(Me.mROSpec.ROSpecID())
            Return RetVal
        End Function

        ''' <summary>
        ''' EventWaitHandle.Set returns True when the signal was set, and that is the value
        ''' returned.
        ''' </summary>
        Protected Function HandleCancelReadTagRequest( _
            ByVal ReadTagReq As ReadTagRequest) As Boolean

            ' Delete any prior specs for the device ...
            Me.DeleteAllSpecs()
            Return Me.mReadTagStopped.Set()
        End Function

        Protected Sub HandleWriteTagStop()
            ' Delete any prior specs for the device ...
            Me.DeleteAllSpecs()
            ' A stopped write answers no more: its timer would otherwise report "No Tag Found".
            If Me.mWriteTagReq IsNot Nothing Then Me.mWriteTagReq.KillTimer()
            Me.mWriteTagStopped.Set()
        End Sub

        Protected Function HandleInventoryStop() As Boolean
            ' Delete any prior specs for the device ...
            Me.DeleteAllSpecs()
            ' Signals StopInventoryWithWait and StopReadTagWithWait only after all specs are deleted.
            Return Me.mReadTagStopped.Set()
        End Function

        ''' <summary>
        ''' Casts each capability to its concrete type by its Type code without using the result;
        ''' DirectCast throws InvalidCastException if a parameter's class does not match its Type.
        ''' </summary>
        Protected Shared Sub DebugPrintReaderCapabilities(ByVal Caps As List(Of Parameter))
            For Each Param As Parameter In Caps
                Select Case Param.Type
                    Case ParameterType.GeneralDeviceCapabilities
                        Dim DeviceCap As GeneralDeviceCapabilities = _
                            DirectCast(Param, GeneralDeviceCapabilities)
                    Case ParameterType.C1G2LLRPCapabilities
                        Dim C1G2LLRPCap As C1G2LLRPCapabilities = _
                            DirectCast(Param, C1G2LLRPCapabilities)
                    Case ParameterType.RegulatoryCapabilities
                        Dim RegCapabilities As RegulatoryCapabilities = _
                            DirectCast(Param, RegulatoryCapabilities)
                        For Each SubParam As Parameter In RegCapabilities.SubParameters
                            If SubParam.Type = ParameterType.UHFBandCapabilities Then
                                Dim UHFBandCapabilities As UHFBandCapabilities = _
                                    DirectCast(SubParam, UHFBandCapabilities)
                            End If
                        Next SubParam
                    Case Else

                End Select

            Next Param

        End Sub

        ''' <summary>
        ''' One tag sighting handed to RFIDTagsRead and to the write state machine: encoding,
        ''' antenna and RSSI, plus, in write phases, the ROSpec id, the TID words from the read op
        ''' and the write result.
        ''' </summary>
        Public Class TagActivity
            Public ROSpecId As UInt32
            Public EPCTag As EPCEncoding
            Public Antenna As Integer
            Public RSSI As SByte
            Public SerializedTID As List(Of UShort)
            Public IsWriteSuccess As Boolean = False
            Public WriteResult As C1G2WriteOpSpecResult

            Public Sub New(ByVal Tag As EPCEncoding, ByVal Ant As Integer, ByVal RSSI As SByte)
                EPCTag = EPCEncodingFactory.Create(Tag)
                Me.Antenna = Ant
                Me.RSSI = RSSI
            End Sub

            Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte)
                Me.New(EPCEncodingFactory.Create(Tag), Ant, RSSI)
            End Sub

            ''' <summary>
            ''' Copies the TID words into a new list, so later changes to the caller's list do not
            ''' show here; a Nothing list leaves SerializedTID Nothing.
            ''' </summary>
            Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte, ByVal ROSpecId As UInt32, ByVal SerializedTID As List(Of UShort))
                Me.New(Tag, Ant, RSSI)
                Me.ROSpecId = ROSpecId
                If Not SerializedTID Is Nothing Then
                    Me.SerializedTID = New List(Of UShort)()
                    Me.SerializedTID.AddRange(SerializedTID)
                End If
            End Sub

            Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte, ByVal ROSpecId As UInt32, ByVal SerializedTID As List(Of UShort), ByVal WriteResult As C1G2WriteOpSpecResult)
                Me.New(Tag, Ant, RSSI, ROSpecId, SerializedTID)
                Me.WriteResult = WriteResult
            End Sub

            ''' <summary>
            ''' Hex text of the TID words, or Nothing when there are none, as for reports taken
            ''' outside the write phases.
            ''' </summary>
            Public ReadOnly Property SerializedTIDString() As String
                Get
                    Dim RetVal As String = Nothing
                    If Not SerializedTID Is Nothing AndAlso SerializedTID.Count() <> 0 Then
                        RetVal = ArrayEx.AsString(SerializedTID.ToArray(), "X2", "")
                    End If
                    Return RetVal
                End Get
            End Property

            ''' <summary>
            ''' TID words serialized through ByteWriter, or Nothing when there are none, which
            ''' HandleNewTagReads treats as a missing TID. BuildTagWriteAccessSpec sizes its TID
            ''' match from this array, so its length sets the bit count there.
            ''' </summary>
            Public ReadOnly Property SerializedTIDAsBytes() As Byte()
                Get
                    Dim RetVal As Byte() = Nothing
                    If Not SerializedTID Is Nothing AndAlso SerializedTID.Count() <> 0 Then
                        Using Writer As New ByteWriter()
                            Writer.Write(Me.SerializedTID)
                            RetVal = Writer.Data()
                        End Using
                    End If
                    Return RetVal
                End Get
            End Property

            ''' <summary>
            ''' Never throws: a missing tag or any failure while formatting yields " EPC Tag not
            ''' defined ".
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim RetVal As String = ""
                Try
                    If Not EPCTag Is Nothing Then
                        RetVal = String.Format("EPCTag: {0} Antenna: {1} RSSI: {2}", _
                            Me.EPCTag.ToString(), Me.Antenna, Me.RSSI)
                        If Not Me.SerializedTID Is Nothing Then
                            RetVal &= " SerializedTID: " & ArrayEx.AsString(Me.SerializedTID.ToArray(), "X2", "") & " "
                        End If
                        If Not Me.WriteResult Is Nothing Then
                            RetVal &= " WriteResult: " & Me.WriteResult.Result().ToString() & " "
                        End If
                    Else
                        RetVal = " EPC Tag not defined "
                    End If
                Catch ex As Exception
                    RetVal = " EPC Tag not defined "
                End Try
                Return RetVal
            End Function

        End Class

    End Class


End Namespace
