' Stands in for the LLRP link to the fixed RFID reader (a device): LLRPComm talks to a simulated
' reader in this process. Its tags come from the tag field file, path from GALAXYTRACK_TAGFIELD
' (default tagfield.txt in the working folder), one tag a line, fields separated by blanks or tabs:
'   PC+EPC hex    TID hex    antenna    peak RSSI    relative distance
' Lines starting with '#' or with fewer than 5 fields are skipped. A tag's EPC bank is its PC word
' and EPC words (word 0 = PC), as long as the hex given. A started ROSpec reads the field once and
' reports the tags seen on its antennas, one TagReportData each, in one RO_ACCESS_REPORT (empty
' when no tag is seen); an enabled AccessSpec bound to
' it runs on the first tag that matches its target tags, and a write is saved to the file.
Imports System.IO

Namespace RenleTro.RFID.EPCglobal.LLRP

    Public Class LLRPComm
        Public Delegate Sub OnRoAccessReportReceivedDelegate(ByVal sender As LLRPComm, ByVal ROAccessReport As RO_ACCESS_REPORT)
        Public Delegate Sub OnReaderEventNotificationDelegate(ByVal sender As LLRPComm, ByVal ReaderEventNtfData As ReaderEventNotificationData)
        Public Delegate Sub OnKeepAliveDelegate(ByVal sender As LLRPComm)
        Public Event OnRoAccessReportReceived As OnRoAccessReportReceivedDelegate
        ''' <summary>
        ''' Neither OnReaderEventNotification nor OnKeepAlive is raised anywhere in this stub, so
        ''' their handlers never run, whereas a real LLRP link delivers reader event notifications
        ''' and keepalives from the reader.
        ''' </summary>
        Public Event OnReaderEventNotification As OnReaderEventNotificationDelegate
        Public Event OnKeepAlive As OnKeepAliveDelegate

        Private mConnected As Boolean
        Private mROSpecs As New List(Of ROSpec)
        Private mAccessSpecs As New List(Of AccessSpec)
        Private mOpsLeft As New Dictionary(Of UInt32, Integer)

        Public Function IsConnected() As Boolean
            Return mConnected
        End Function

        ''' <summary>
        ''' ConnectAndWait ignores Host and always succeeds, so connecting never fails here, whereas
        ''' a real LLRP connection fails when no reader answers at that host.
        ''' </summary>
        Public Function ConnectAndWait(ByVal Host As String) As Boolean
            mConnected = True
            Return True
        End Function

        Public Function ConnectSerialAndWait(ByVal PortName As String, ByVal BaudRate As Integer) As Boolean
            Return ConnectAndWait(PortName)
        End Function

        Public Sub Disconnect()
            mConnected = False
        End Sub

        Public Function GetSupportedVersion(ByVal CurrentVersion As UInt16, ByVal SupportedVersion As UInt16) As Boolean
            Return mConnected
        End Function

        Public Function ResetToFactoryDefaults() As Boolean
            DeleteROSpec(0)
            DeleteAccessSpec(0)
            Return mConnected
        End Function

        Public Function EnableEventsAndReports() As Boolean
            Return mConnected
        End Function

        ''' <summary>
        ''' GetReaderConfig ignores RequestedData and the antenna and GPI/GPO port numbers and
        ''' always returns a single Identification with a fixed reader ID; a real reader returns the
        ''' parameters the request names.
        ''' </summary>
        Public Function GetReaderConfig(ByVal RequestedData As GetReaderConfigRequestedData, ByRef Params As List(Of Parameter), _
                                        ByVal AntennaID As UShort, ByVal GPIPortNum As UShort, ByVal GPOPortNum As UShort) As Boolean
            If Not mConnected Then Return False
            Dim Id As New Identification With {.IDType = IdentificationType.MAC_EUI64}
            Id.ReaderID.AddRange(New Byte() {0, &H23, &H68, &HFF, &HFE, 0, 0, 1})
            Params = New List(Of Parameter) From {Id}
            Return True
        End Function

        Public Function GetReaderCapabilities(ByVal RequestedData As GetReaderCapabilitiesRequestedData, ByRef Caps As List(Of Parameter)) As Boolean
            If Not mConnected Then Return False
            ' An XR480-like reader: 4 antennas, sensitivities -80..-38 dBm, power 10.00..30.00 dBm.
            Dim Gen As New GeneralDeviceCapabilities With {.DeviceManufacturerName = 231, .ModelName = 301, _
                .ReaderFirmwareVersion = "simulated", .MaxNumberOfAntennaSupported = 4}
            For I As UShort = 1 To 4
                Gen.SubParameters.Add(New ReceiveSensitivityTableEntry With {.Index = I, .ReceiveSensitivityValue = (I - 1) * 14})
            Next
            Dim Band As New UHFBandCapabilities()
            For I As UShort = 1 To 81
                Band.SubParameters.Add(New TransmitPowerLevelTableEntry With {.Index = I, .TransmitPowerValue = 975 + I * 25})
            Next
            Dim Reg As New RegulatoryCapabilities()
            Reg.SubParameters.Add(Band)
            Caps = New List(Of Parameter) From {Gen, New C1G2LLRPCapabilities(), Reg}
            Return True
        End Function

        ''' <summary>
        ''' Only SET_READER_CONFIG is answered, and none of its settings or ResetToFactoryDefault is
        ''' applied; the reply's status is left at its default of M_Success, whereas a real reader
        ''' applies the configuration. Every other message type is refused with
        ''' M_UnsupportedMessage.
        ''' </summary>
        Public Function SendMessage(Of T As Message)(ByVal Msg As Message, ByRef Response As T, ByRef ErrorMsg As ERROR_MESSAGE) As Boolean
            If Not mConnected Then Return False
            If TypeOf Msg Is SET_READER_CONFIG Then
                Response = TryCast(CObj(New SET_READER_CONFIG_RESPONSE()), T)
                Return True
            End If
            ErrorMsg = New ERROR_MESSAGE()
            ErrorMsg.LLRPStatus.StatusCode = StatusCode.M_UnsupportedMessage
            ErrorMsg.LLRPStatus.ErrorDescription = Msg.GetType().Name & " is not supported"
            Return False
        End Function

        Public Function AddROSpec(ByVal Spec As ROSpec) As Boolean
            If Not mConnected OrElse FindROSpec(Spec.ROSpecID) IsNot Nothing Then Return False
            mROSpecs.Add(Spec)
            Return True
        End Function

        Public Function EnableROSpec(ByVal ROSpecID As UInt32) As Boolean
            Dim Spec = FindROSpec(ROSpecID)
            If Spec Is Nothing Then Return False
            If Spec.CurrentState = ROSpecState.Disabled Then Spec.CurrentState = ROSpecState.Inactive
            Return True
        End Function

        ''' <summary>
        ''' StartROSpec runs one inventory pass synchronously and raises OnRoAccessReportReceived on
        ''' the calling thread before it returns, ignoring stop-trigger durations; a real reader
        ''' keeps the ROSpec running under its stop trigger and sends reports asynchronously over
        ''' the link.
        ''' </summary>
        Public Function StartROSpec(ByVal ROSpecID As UInt32) As Boolean
            Dim Spec = FindROSpec(ROSpecID)
            If Spec Is Nothing OrElse Spec.CurrentState = ROSpecState.Disabled Then Return False
            Spec.CurrentState = ROSpecState.Active
            RunInventory(Spec)
            Return True
        End Function

        Public Function DeleteROSpec(ByVal ROSpecID As UInt32) As Boolean
            ' Id 0 stops and deletes every ROSpec.
            Dim N = mROSpecs.RemoveAll(Function(S) ROSpecID = 0 OrElse S.ROSpecID = ROSpecID)
            Return mConnected AndAlso (ROSpecID = 0 OrElse N > 0)
        End Function

        Public Function AddAccessSpec(ByVal Spec As AccessSpec) As Boolean
            If Not mConnected OrElse mAccessSpecs.Exists(Function(A) A.AccessSpecID = Spec.AccessSpecID) Then Return False
            mAccessSpecs.Add(Spec)
            Return True
        End Function

        Public Function EnableAccessSpec(ByVal AccessSpecID As UInt32) As Boolean
            Dim Spec = mAccessSpecs.Find(Function(A) A.AccessSpecID = AccessSpecID)
            If Spec Is Nothing Then Return False
            Spec.CurrentState = AccessSpecState.Active
            Dim StopTrigger = Spec.SubParameters.OfType(Of AccessSpecStopTrigger)().FirstOrDefault()
            mOpsLeft(AccessSpecID) = If(StopTrigger Is Nothing OrElse StopTrigger.TriggerType <> AccessSpecStopTriggerType.Operation_Count, 0, StopTrigger.OperationCountValue)
            Return True
        End Function

        Public Function DeleteAccessSpec(ByVal AccessSpecID As UInt32) As Boolean
            ' Id 0 deletes every AccessSpec, with its pending operations.
            Dim N = mAccessSpecs.RemoveAll(Function(A) AccessSpecID = 0 OrElse A.AccessSpecID = AccessSpecID)
            Return mConnected AndAlso (AccessSpecID = 0 OrElse N > 0)
        End Function

        Private Function FindROSpec(ByVal ROSpecID As UInt32) As ROSpec
            Return mROSpecs.Find(Function(S) S.ROSpecID = ROSpecID)
        End Function

        Private Sub RunInventory(ByVal Spec As ROSpec)
            Dim Antennas = Spec.SubParameters.OfType(Of AISpec)().SelectMany(Function(A) A.AntennaIDs).ToList()
            Dim Field As New TagField()
            Dim Report As New RO_ACCESS_REPORT()
            For Each Tag As FieldTag In Field.Tags
                If Not Antennas.Contains(Tag.Antenna) Then Continue For
                Dim EPC = Tag.Bank.Skip(1).Take(Tag.Bank(0) >> 11).ToArray()
                Dim TRD As New TagReportData()
                TRD.SubParameters.Add(If(EPC.Length = 6, DirectCast(New EPC96 With {.EPCAsWords = EPC}, Parameter), New EPCData With {.EPCAsWords = EPC}))
                TRD.SubParameters.Add(New C1G2PC With {.PCBits = Tag.Bank(0)})
                TRD.SubParameters.Add(New AntennaID With {.AntennaID = Tag.Antenna})
                TRD.SubParameters.Add(New PeakRSSI With {.PeakRSSI = Tag.RSSI})
                TRD.SubParameters.Add(New ROSpecID With {.ROSpecID = Spec.ROSpecID})
                Dim Access = mAccessSpecs.Find(Function(A) A.CurrentState = AccessSpecState.Active AndAlso _
                    (A.ROSpecID = 0 OrElse A.ROSpecID = Spec.ROSpecID) AndAlso (A.AntennaID = 0 OrElse A.AntennaID = Tag.Antenna) AndAlso _
                    A.SubParameters.OfType(Of AccessCommand).First().SubParameters.OfType(Of C1G2TagSpec).First() _
                        .SubParameters.OfType(Of C1G2TargetTag).All(Function(T) Matches(T, Tag)))
                If Access IsNot Nothing Then RunAccess(Access, Tag, Field, TRD)
                Report.TagReportData.Add(TRD)
            Next
            RaiseEvent OnRoAccessReportReceived(Me, Report)
        End Sub

        Private Sub RunAccess(ByVal Access As AccessSpec, ByVal Tag As FieldTag, ByVal Field As TagField, ByVal TRD As TagReportData)
            TRD.SubParameters.Add(New AccessSpecID With {.AccessSpecID = Access.AccessSpecID})
            For Each Op As Parameter In Access.SubParameters.OfType(Of AccessCommand).First().SubParameters
                If TypeOf Op Is C1G2Read Then
                    Dim Rd = DirectCast(Op, C1G2Read)
                    Dim Bank = Tag.BankOf(Rd.MB)
                    Dim Count As Integer = If(Rd.WordCount = 0, Bank.Count - Rd.WordPointer, Rd.WordCount)
                    Dim Result As New C1G2ReadOpSpecResult With {.OpSpecID = Rd.OpSpecID}
                    If Count < 0 OrElse Rd.WordPointer + Count > Bank.Count Then
                        Result.Result = ReadDataResult.Memory_Overrun_Error
                    Else
                        Result.ReadData.AddRange(Bank.Skip(Rd.WordPointer).Take(Count))
                    End If
                    TRD.SubParameters.Add(Result)
                ElseIf TypeOf Op Is C1G2Write Then
                    Dim Wr = DirectCast(Op, C1G2Write)
                    Dim Result As New C1G2WriteOpSpecResult With {.OpSpecID = Wr.OpSpecID, .Result = WriteResultType.Memory_Overrun_Error}
                    If Wr.MB = C1G2MemoryBank.EPC AndAlso Wr.WordPointer + Wr.WriteData.Count <= Tag.Bank.Count Then
                        For I As Integer = 0 To Wr.WriteData.Count - 1
                            Tag.Bank(Wr.WordPointer + I) = Wr.WriteData(I)
                        Next
                        Field.Save(Tag)
                        Result.Result = WriteResultType.Success
                        Result.NumWordsWritten = Wr.WriteData.Count
                    End If
                    TRD.SubParameters.Add(Result)
                End If
            Next
            ' Operation_Count retires the AccessSpec after that many runs.
            If mOpsLeft(Access.AccessSpecID) > 0 Then
                mOpsLeft(Access.AccessSpecID) -= 1
                If mOpsLeft(Access.AccessSpecID) = 0 Then mAccessSpecs.Remove(Access)
            End If
        End Sub

        ' Gen2 select matching: the masked bits from Pointer must equal TagData's, or differ when Match is False.
        Private Shared Function Matches(ByVal Target As C1G2TargetTag, ByVal Tag As FieldTag) As Boolean
            Dim Bank = Tag.BankOf(Target.MB)
            For I As Integer = 0 To Target.MaskBitCount - 1
                If (Target.TagMask(I \ 8) >> (7 - I Mod 8) And 1) = 0 Then Continue For
                Dim Bit As Integer = Target.Pointer + I
                If Bit >= Bank.Count * 16 OrElse (Bank(Bit \ 16) >> (15 - Bit Mod 16) And 1) <> (Target.TagData(I \ 8) >> (7 - I Mod 8) And 1) Then
                    Return Not Target.Match
                End If
            Next
            Return Target.Match
        End Function
    End Class

    Friend Class FieldTag
        Public Line As Integer, Fields As String(), Bank As List(Of UShort), TID As List(Of UShort)
        Public Antenna As UShort, RSSI As SByte
        Public Function BankOf(ByVal MB As C1G2MemoryBank) As List(Of UShort)
            Return If(MB = C1G2MemoryBank.EPC, Bank, If(MB = C1G2MemoryBank.TID, TID, New List(Of UShort)))
        End Function
    End Class

    Friend Class TagField
        Public Path As String = Environment.GetEnvironmentVariable("GALAXYTRACK_TAGFIELD")
        Public Lines As New List(Of String), Tags As New List(Of FieldTag)

        Public Sub New()
            If String.IsNullOrEmpty(Path) Then Path = "tagfield.txt"
            If File.Exists(Path) Then Lines.AddRange(File.ReadAllLines(Path))
            For I As Integer = 0 To Lines.Count - 1
                Dim F = Lines(I).Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
                If F.Length < 5 OrElse F(0).StartsWith("#") Then Continue For
                Tags.Add(New FieldTag With {.Line = I, .Fields = F, .Bank = Words(F(0)), .TID = Words(F(1)), _
                    .Antenna = CUShort(F(2)), .RSSI = CSByte(F(3))})
            Next
        End Sub

        Private Shared Function Words(ByVal Hex As String) As List(Of UShort)
            Return Enumerable.Range(0, Hex.Length \ 4).Select(Function(I) Convert.ToUInt16(Hex.Substring(I * 4, 4), 16)).ToList()
        End Function

        Public Sub Save(ByVal Tag As FieldTag)
            Tag.Fields(0) = String.Concat(Tag.Bank.Select(Function(W) W.ToString("X4")))
            Lines(Tag.Line) = String.Join(" ", Tag.Fields)
            File.WriteAllLines(Path, Lines)
        End Sub
    End Class

End Namespace
