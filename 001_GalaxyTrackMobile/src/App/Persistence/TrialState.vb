' Tracks trial counters for scan, day and bonus credits, together with an install date and a
' last-used date, and stores them in the CryptoLicenseBase store as a fixed 28-byte record.
' Property reads and writes first load through EnsureLoaded, and every setter saves the whole
' record at once. RefreshCredits tops credits up and raises pending flags, and ApplyPendingCharges
' then takes those top-ups back and clears the flags. IsValidated caches the result of
' IsClockValid, and when that result is True, Load overwrites the loaded counters with
' ApplyDefaults.
Namespace App.Persistence
    Friend NotInheritable Class TrialState

        Private _scanCredits As Integer
        Private _dayCredits As Integer
        Private _bonusCredits As Integer
        Friend _store As CryptoLicenseBase
        ''' <summary>
        ''' Set by RefreshCredits when it adds credits, and cleared by ApplyPendingCharges when it
        ''' takes them back.
        ''' </summary>
        Friend _scanReset As Boolean
        Friend _dayReset As Boolean

        Private _loaded As Boolean
        ''' <summary>
        ''' Used when the store holds no data: Load then saves this construction time as the install
        ''' date.
        ''' </summary>
        Private _installDate As Date = Date.Now
        Private _lastUsedDate As Date = MinDate
        ''' <summary>
        ''' 0 means not yet computed; IsValidated stores 114 when IsClockValid returned True and 104
        ''' otherwise.
        ''' </summary>
        Friend _validationState As Integer = 0
        Public Sub New(ByVal store As CryptoLicenseBase)
            Me._store = store
        End Sub

        ''' <summary>
        ''' Built from three embedded integers passed as year, month and day; Reset uses it as the
        ''' last-used date.
        ''' </summary>
        Private Shared MinDate As Date = New Date(EmbeddedData.ReadInt(16512), EmbeddedData.ReadInt(16516), EmbeddedData.ReadInt(16520))

        Private Sub EnsureLoaded()
            If (Not _loaded) Then
                ' If Load throws, _loaded stays False, so the next property access tries again.
                Load()
                _loaded = True
            End If
        End Sub

        Friend ReadOnly Property InstallDate() As Date
            Get
                EnsureLoaded()
                Return _installDate
            End Get
        End Property

        Friend ReadOnly Property LastUsedDate() As Date
            Get
                EnsureLoaded()
                Return _lastUsedDate
            End Get
        End Property

        Friend Property ScanCredits() As Integer
            Get
                EnsureLoaded()
                Return _scanCredits
            End Get
            Set(ByVal value As Integer)
                EnsureLoaded()
                _scanCredits = value
                ' Each setter writes the whole 28-byte record; Save always returns True, so the
                ' result is ignored.
                Dim saved As Boolean = Save()
            End Set
        End Property

        Friend Property DayCredits() As Integer
            Get
                EnsureLoaded()
                Return _dayCredits
            End Get
            Set(ByVal value As Integer)
                EnsureLoaded()
                _dayCredits = value
                Dim saved As Boolean = Save()
            End Set
        End Property

        Friend Property DaysSinceInstall() As Integer
            Get
                EnsureLoaded()
                Dim elapsed As TimeSpan
                Dim days As Integer
                ' Counts whole calendar days between dates: installed 30 days ago gives 30 - 180 =
                ' -150, and a future install date or one more than 180 days ago gives -180.
                elapsed = Date.Now.Date - InstallDate.Date
                days = 0
                If (elapsed.Days < 0) OrElse (elapsed.Days > 180) Then
                    days = -180
                Else
                    days = elapsed.Days - 180
                End If
                Return days
            End Get
            Set(ByVal value As Integer)
                EnsureLoaded()
                ' Not the inverse of the getter: setting 10 moves the install date back 10 days,
                ' and the getter then returns 10 - 180 = -170.
                _installDate = Date.Now.AddDays(-value)
                Dim saved As Boolean = Save()
            End Set
        End Property

        Friend Property BonusCredits() As Integer
            Get
                EnsureLoaded()
                Return _bonusCredits
            End Get
            Set(ByVal value As Integer)
                EnsureLoaded()
                _bonusCredits = value
                Dim saved As Boolean = Save()
            End Set
        End Property

        ''' <summary>
        ''' Unlike ApplyDefaults, this zeroes scan and day credits, dates the install at now, resets
        ''' the last-used date and saves.
        ''' </summary>
        Public Sub Reset()
            _installDate = Date.Now
            _lastUsedDate = MinDate
            _scanCredits = 0
            _dayCredits = 0
            _bonusCredits = 3
            Dim saved As Boolean = Save()
        End Sub

        Friend Function Save() As Boolean
            Dim bytes As Byte() = ToBytes()
            If (bytes IsNot Nothing) Then
                _store.SaveTrialData(bytes)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Changes only memory; it neither saves nor touches the last-used date.
        ''' </summary>
        Private Sub ApplyDefaults()
            _dayCredits = 5
            _scanCredits = 100
            _bonusCredits = 3
            _installDate = MinDate
        End Sub

        Friend Sub Load()
            _loaded = False
            Dim data As Byte() = Nothing
            Try
                data = _store.LoadTrialData()
            Catch
                ' Defaults are put in place before the exception is rethrown, so a failed read
                ' leaves known values in the fields.
                ApplyDefaults()
                Throw
            End Try
            If (data IsNot Nothing) Then
                FromBytes(data)
            Else
                ' With no stored record, the current field values are saved: install date at
                ' construction time, last used MinDate and zero credits.
                Dim saved As Boolean = Save()
            End If
            If (IsValidated) Then
                ' Overwrites what was just loaded, in memory only; this method does not save the
                ' defaults.
                ApplyDefaults()
            End If
        End Sub

        Friend Sub ApplyPendingCharges()
            If (_scanReset) Then
                _scanReset = False
                ' Undoes RefreshCredits: 90 scan credits topped up to 110 go back to 90.
                _scanCredits -= 20
                ' The last-used date moves to a day before installation, so the next
                ' RefreshCredits sees a different day and can top up again.
                _lastUsedDate = _installDate.AddDays(-1.0R)
            End If
            If (_dayReset) Then
                _dayReset = False
                _dayCredits -= 1
            End If
            Dim saved As Boolean = Save()
        End Sub

        Friend Sub RefreshCredits()
            If (IsValidated) Then
                Return
            End If
            Dim now As DateTime = DateTime.Now
            ' Day credits go up by one on every call while below 5, not once per calendar day.
            If (_dayCredits < 5) Then
                _dayCredits += 1
                _dayReset = True
            End If
            If (now.Date <> _lastUsedDate.Date) Then
                ' The check happens before the top-up, so 95 becomes 115; the cap of 100 is not
                ' enforced.
                If (_scanCredits < 100) Then
                    _scanReset = True
                    _scanCredits += 20
                End If
                _lastUsedDate = now
            End If
            Dim saved As Boolean = Save()
        End Sub

        Friend ReadOnly Property IsValidated() As Boolean
            Get
                ' Computed once per instance, so later changes to the dates or to the store's
                ' ClockCheckEnabled do not change the result.
                If (_validationState = 0) Then
                    _validationState = If(IsClockValid(), 114, 104)
                End If
                Return (_validationState = 114)
            End Get
        End Property

        ''' <summary>
        ''' Returns True when the store's clock check is off, or when either stored date lies after
        ''' the current time.
        ''' </summary>
        Friend Function IsClockValid() As Boolean
            EnsureLoaded()
            If (Not _store.ClockCheckEnabled) Then
                Return True
            End If
            Dim now As DateTime = DateTime.Now
            If (_installDate > now) OrElse (_lastUsedDate > now) Then
                Return True
            End If
            Return False
        End Function

        Private Function ToBytes() As Byte()
            ' Layout: install date and last-used date as 8-byte file times at offsets 0 and 8,
            ' then scan, day and bonus credits as 4-byte integers at 16, 20 and 24.
            Dim buffer As Byte() = New Byte(27) {}
            Dim offset As Integer = 0
            ' ToFileTime converts local time to a UTC file time, and FromFileTime converts it back
            ' to local time.
            Dim bytes As Byte() = BitConverter.GetBytes(_installDate.ToFileTime())
            bytes.CopyTo(buffer, offset)
            offset += 8
            bytes = BitConverter.GetBytes(_lastUsedDate.ToFileTime())
            bytes.CopyTo(buffer, offset)
            offset += 8
            bytes = BitConverter.GetBytes(_scanCredits)
            bytes.CopyTo(buffer, offset)
            offset += 4
            bytes = BitConverter.GetBytes(_dayCredits)
            bytes.CopyTo(buffer, offset)
            offset += 4
            bytes = BitConverter.GetBytes(_bonusCredits)
            bytes.CopyTo(buffer, offset)
            offset += 4
            Return buffer
        End Function

        Private Sub FromBytes(ByVal data() As Byte)
            Dim offset As Integer = 0
            ' Needs at least 28 bytes, or BitConverter throws; any bytes after offset 28 are
            ' ignored.
            Dim fileTime As Int64 = BitConverter.ToInt64(data, offset)
            _installDate = DateTime.FromFileTime(fileTime)
            offset += 8
            fileTime = BitConverter.ToInt64(data, offset)
            _lastUsedDate = DateTime.FromFileTime(fileTime)
            offset += 8
            _scanCredits = BitConverter.ToInt32(data, offset)
            offset += 4
            _dayCredits = BitConverter.ToInt32(data, offset)
            offset += 4
            _bonusCredits = BitConverter.ToInt32(data, offset)
            offset += 4
        End Sub

    End Class
End Namespace
