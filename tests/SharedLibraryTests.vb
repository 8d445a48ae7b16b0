Imports System.IO
Imports System.Data.SqlServerCe
Imports RenleTro.Data
Imports RenleTro.Logger
Imports RenleTro.Threading

' The maker's shared library: the queue and thread base the controllers run on, the logger, and
' SqlCeConnectionManager over the SQL Server Compact stand-in (SQL CE dialect run by SQLite).
Public Class SharedLibraryTests

    Private Class Worker : Inherits ThreadManager
        Public IgnoreShutdownMs As Integer
        Protected Overrides Sub ThreadMain()
            Threading.Thread.Sleep(IgnoreShutdownMs)
            ShutdownEvent.WaitOne()
        End Sub
    End Class

    Private Class Db : Inherits SqlCeConnectionManager
        Public Function Command(ByVal sql As String) As SqlCeCommand
            Command = mSqlConnection.CreateCommand()
            Command.CommandText = sql
        End Function
    End Class

    Private Shared Function NewDatabase() As Db
        Dim conn As String = "DataSource=""" & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".sdf") & """;Password="""""
        Using eng As New SqlCeEngine(conn)
            eng.CreateDatabase()
        End Using
        Dim db As New Db()
        db.OpenDatabase(conn)
        Return db
    End Function

    <Fact>
    Public Sub UnboundedQueueNeverRefusesWhileBoundedQueueDoes()
        Dim llrp As New BlockingQueue(Of Integer)(CBool(0))
        For i As Integer = 1 To 20000
            llrp.Enqueue(i, CBool(0))
        Next
        Assert.False(llrp.IsFull())
        Assert.True(llrp.WaitDequeue.WaitOne(0))

        Dim q As New BlockingQueue(Of Integer)(2)
        Assert.True(q.TryEnqueue(1))
        Assert.True(q.TryEnqueue(2))
        Assert.True(q.IsFull())
        Assert.False(q.TryEnqueue(3))
        Assert.Equal({1, 2}, {q.Dequeue(), q.Dequeue()})
        ' Emptied: the handle a controller thread waits on is no longer set.
        Assert.False(q.WaitDequeue.WaitOne(0))
    End Sub

    <Fact>
    Public Sub ShutdownWithWaitTellsWhetherTheThreadEndedInTime()
        Dim slow As New Worker() With {.IgnoreShutdownMs = 1000}
        slow.Start()
        Assert.False(slow.ShutdownWithWait(50))
        Dim quick As New Worker()
        quick.Start()
        Assert.True(quick.ShutdownWithWait(2000))
    End Sub

    <Fact>
    Public Sub FileLoggerTakesTheLevelsItAdmitsAndUnconditionalMessages()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        AppLogger.Add(New FileLogger(LogLevel.Warning, dir, "test.log"))
        AppLogger.LogMsg(LogLevel.Info, "not admitted")
        AppLogger.LogMsg(LogLevel.ErrorLevel, "admitted {0}", 7)
        AppLogger.LogMsgUncond(LogLevel.Debug, "owned by '{0}'")
        Dim text As String = File.ReadAllText(Path.Combine(dir, "test.log"))
        Assert.DoesNotContain("not admitted", text)
        Assert.Contains("admitted 7", text)
        Assert.Contains("owned by '{0}'", text)
    End Sub

    <Fact>
    Public Sub MissingDatabaseFileIsNotOpenedNorCreated()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".sdf")
        Dim db As New Db()
        db.OpenDatabase("Data Source=" & path & ";")
        Assert.False(db.IsOpen)
        Assert.False(File.Exists(path))
    End Sub

    <Fact>
    Public Sub SqlCeDialectRunsOnSqlite()
        Dim db As Db = NewDatabase()
        Assert.True(db.IsOpen)
        db.ExecuteNonQuery("CREATE TABLE TagObservationLog ( Timestamp datetime NOT NULL, TagId nvarchar(60) NOT NULL, IdentKey int IDENTITY(1,1) PRIMARY KEY )")
        For Each d As Date In {#1/3/2020#, #1/1/2020#, #1/2/2020#}
            Assert.Equal(1, db.ExecuteNonQuery(String.Format("INSERT INTO TagObservationLog VALUES ({0},{1})", _
                SqlConnectionManager.AsValueString(d), SqlConnectionManager.AsValueString("tag'" & d.Day))))
        Next
        Assert.Equal(3, db.ExecuteSingleIntegerQuery("SELECT COUNT(*) FROM TagObservationLog"))
        Dim r As IDataReader = db.ExecuteQuery("select top 1 * from TagObservationLog order by Timestamp asc")
        Assert.True(r.Read())
        Assert.Equal(2L, r("IdentKey"))
        Assert.Equal("tag'1", SqlCeConnectionManager.GetStringValue(r("TagId"), Nothing))
        Assert.False(r.Read())

        r = db.ExecuteQuery("select table_name from information_schema.tables")
        Dim tables As New List(Of String)
        While r.Read()
            tables.Add(SqlConnectionManager.GetStringValue(r("TABLE_NAME"), ""))
        End While
        Assert.Equal({"TagObservationLog"}, tables)

        r = db.ExecuteQuery(String.Format("select column_name from information_schema.columns where table_name={0}", _
            SqlConnectionManager.AsValueString("TagObservationLog", -1, True)))
        Dim columns As New List(Of String)
        While r.Read()
            columns.Add(SqlConnectionManager.GetStringValue(r("COLUMN_NAME"), "", True))
        End While
        Assert.Equal({"Timestamp", "TagId", "IdentKey"}, columns)
        db.CloseDatabase()
    End Sub

    <Fact>
    Public Sub ParametersCarryNullsAndDatesThatCompare()
        Dim db As Db = NewDatabase()
        db.ExecuteNonQuery("CREATE TABLE Obs (Identkey int IDENTITY PRIMARY KEY, ScanTimestamp datetime NOT NULL, SentTimestamp datetime NULL)")
        For Each d As Date In {#3/1/2020 10:00:00 AM#, #3/2/2020 10:00:00 AM#}
            Dim c As SqlCeCommand = db.Command("INSERT INTO Obs (ScanTimestamp, SentTimestamp) VALUES (@Scan, @Sent)")
            c.Parameters.AddWithValue("@Scan", d)
            c.Parameters.AddWithValue("@Sent", DBNull.Value)
            Assert.Equal(1, c.ExecuteNonQuery())
        Next
        Dim r As SqlCeDataReader = db.Command("SELECT Identkey, ScanTimestamp FROM Obs WHERE SentTimestamp IS NULL").ExecuteReader()
        Assert.True(r.Read())
        Assert.Equal(1, SqlCeConnectionManager.GetIntegerValue(r("identkey"), 0))
        Assert.Equal(#3/1/2020 10:00:00 AM#, SqlCeConnectionManager.GetDateValue(r("ScanTimestamp"), Date.MinValue))

        Dim purge As SqlCeCommand = db.Command("DELETE FROM Obs WHERE ScanTimestamp < @PurgeDate")
        purge.Parameters.AddWithValue("@PurgeDate", #3/2/2020#)
        Assert.Equal(1, purge.ExecuteNonQuery())
        db.CloseDatabase()
    End Sub

    <Fact>
    Public Sub FormValidatorChecksEachControlAsItsTextChanges()
        Dim v As New RenleTro.Windows.Forms.FormValidator()
        Dim power As New Windows.Forms.TextBox(), host As New Windows.Forms.TextBox(), barcode As New Windows.Forms.TextBox()
        v.AddDouble(power, 30, 1000, 0, 0, False, False)
        v.AddIPAddress(host, "192.168.1.20")
        v.AddCustomRegEx(barcode, "", "Must be 25-digit address value", True)
        Assert.Equal("30", power.Text)
        Assert.True(v.IsControlValid(power) AndAlso v.IsControlValid(host))
        ' A required field starts empty, so the form is not valid until something is typed.
        Assert.False(v.AllControlsAreValid())

        Dim seen As New List(Of String)
        AddHandler v.ControlValidated, Sub(c, ok) seen.Add(c.Text & "=" & ok.ToString())
        barcode.Text = "1234"
        power.Text = "1001"
        host.Text = "192.168.1"
        Assert.Equal({"1234=True", "1001=False", "192.168.1=False"}, seen)
        power.Text = "1000"
        host.Text = "10.0.0.1"
        Assert.True(v.AllControlsAreValid())
    End Sub

End Class
