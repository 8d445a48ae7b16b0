' Holds the in-memory data for one tag inventory. A LocationInventory carries a generated id, the
' current location and a TagList of TagLocation records sorted by string key. Each TagLocation
' records the time it was created, and the shorter constructor supplies a default quantity.
Namespace GalaxyTrack_Mobile
    Public Class LocationInventory
        Public InventoryId As String
        Public CurrentLocation As String
        ''' <summary>
        ''' Kept sorted by the default string comparer; Add throws on a key that is already present.
        ''' </summary>
        Public TagList As New SortedList(Of String, TagLocation)

        Sub New()
            ' Day of year padded to three digits, then the year, then seconds since midnight; day
            ' 32 at 3630.6 seconds gives "032-", the year, then "-3631", and Math.Round sends an
            ' exact .5 to the even number.
            InventoryId = String.Format("{0}-{1}-{2}", Now.DayOfYear.ToString("000"), Now.Year.ToString, Math.Round(Now.TimeOfDay.TotalSeconds).ToString)
        End Sub

        Public ReadOnly Property CanProcessSpaTags() As Boolean
            Get
                ' True only when a location is set, the opposite of CanProcessLocation.
                Return Not String.IsNullOrEmpty(CurrentLocation)
            End Get
        End Property

        Public ReadOnly Property CanProcessLocation() As Boolean
            Get
                Return String.IsNullOrEmpty(CurrentLocation)
            End Get
        End Property
    End Class

    Public Class TagLocation
        Public Location As String
        Public SerialNumber As String
        Public ScanTimeStamp As DateTime
        Public Quantity As Integer
        Public TagAct As LLRPControl.TagActivity
        ''' <summary>
        ''' Every new instance starts from the same embedded integer until the field is changed.
        ''' </summary>
        Public ListIndex As Integer = App.Persistence.EmbeddedData.ReadInt(5136)

        Public Sub New(ByVal Location As String, ByVal SerialNumber As String, ByVal TagAct As LLRPControl.TagActivity)
            ' Supplies the embedded integer EmbeddedData.ReadInt(5132) as the quantity.
            Me.New(Location, SerialNumber, TagAct, App.Persistence.EmbeddedData.ReadInt(5132))
        End Sub

        Public Sub New(ByVal Location As String, ByVal SerialNumber As String, ByVal TagAct As LLRPControl.TagActivity, ByVal Quantity As Integer)
            Me.Location = Location
            Me.SerialNumber = SerialNumber
            Me.TagAct = TagAct
            ' The timestamp is the time the object was created, not a time passed in by the
            ' caller.
            ScanTimeStamp = Now
            Me.Quantity = Quantity
        End Sub
    End Class
End Namespace
