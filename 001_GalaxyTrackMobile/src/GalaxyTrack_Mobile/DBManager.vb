' Keeps inventory observations in a local SQL Server Compact database file and manages that file's
' whole life. It creates the file and its tables on first use, inserts scanned observations, reads
' the ones not yet sent, stamps them as sent, and purges old rows. Each data method first calls
' EnsureOpen. EnsureOpen retries opening the base-class connection, and after repeated failures it
' backs up and deletes the file and builds a fresh empty database. Data methods report trouble
' through a Boolean result and the log, while the connection itself (mSqlConnection, IsOpen,
' OpenDatabase) belongs to the base class.
Imports System.Data.SqlServerCe
Imports System.IO

Imports RenleTro.Data
Imports RenleTro.Logger
Imports RenleTro.GalaxyTrack.IxreLia.Core
Imports App.Persistence

Namespace GalaxyTrack_Mobile
    Public Class DBManager
        Inherits SqlCeConnectionManager

        Private Const kDbFilename As String = "GalaxyTrackInventory.sdf"
        ''' <summary>
        ''' Resolved to a full path once, when the type is first used, and shared by every instance
        ''' and by CreateDatabase callers.
        ''' </summary>
        Friend Shared DataDirectory As String = _
            Path.GetFullPath(Path.Combine( _
                PathHolder.AppPaths.PersistentAppDataDirectory, _
                My.Resources.DatabaseSubdir))

        Private mDbFilepath As String
        Private mDbConnectionString As String
        Private Const kMaxOpenAttempts As Integer = 5
        ''' <summary>
        ''' Counts consecutive failed open attempts inside EnsureOpen; it is reset to 0 both on a
        ''' successful open and after the database is re-created.
        ''' </summary>
        Private mOpenAttempts As Integer

#Region " Constructor and Destructors "

        ''' <summary>
        ''' Runs before the first instance is built, so the instance constructor can combine paths
        ''' under a directory that already exists.
        ''' </summary>
        Shared Sub New()
            If Not Directory.Exists(DataDirectory) Then
                Directory.CreateDirectory(DataDirectory)
            End If

        End Sub

        Public Sub New()
            mOpenAttempts = 0
            mDbFilepath = Path.Combine(DataDirectory, kDbFilename)
            mDbConnectionString = "Data Source=" & mDbFilepath & ";"

            ' Only a missing file triggers creation; an existing but unreadable file is kept until
            ' EnsureOpen's recovery path replaces it.
            If Not File.Exists(mDbFilepath) Then
                ' create the database and tables if we did not find it:
                CreateDatabase(mDbFilepath, mDbConnectionString)
            End If
        End Sub

#End Region

#Region " CRUD Methods "

        Public Sub Open()
            MyBase.OpenDatabase(mDbConnectionString)
        End Sub

        Public Sub Close()
            MyBase.CloseDatabase()
        End Sub

#Region " Insert "

        Public Function InsertInventoryObservation(ByVal InvObs As InventoryObservation) As Boolean

            Dim retval As Boolean = False

            If Not EnsureOpen() Then
                Return retval
            End If

            Try
                Using cmdInsert As SqlCeCommand = Me.mSqlConnection.CreateCommand()
                    cmdInsert.CommandText = _
                        "INSERT INTO InventoryObservation " & _
                        "   (InventoryId, SerialNumber, Location, Quantity, ModelNumber, " & _
                        "       ScanTimestamp, SentTimestamp) " & _
                        "   VALUES (@InventoryId ,@SerialNumber ,@Location, " & _
                        "       @Quantity, @ModelNumber, @ScanTimestamp, @SentTimestamp)"

                    cmdInsert.Parameters.AddWithValue( _
                        "@InventoryId", InvObs.InventoryId)

                    cmdInsert.Parameters.AddWithValue( _
                        "@SerialNumber", InvObs.SerialNumber)

                    cmdInsert.Parameters.AddWithValue( _
                        "@Location", InvObs.Location)

                    cmdInsert.Parameters.AddWithValue( _
                        "@Quantity", InvObs.Quantity)

                    ' ModelNumber is always stored as NULL whatever the observation holds, and a
                    ' NULL SentTimestamp is what marks the row as unsent for
                    ' GetUnpostedObservations.
                    cmdInsert.Parameters.AddWithValue("@ModelNumber", DBNull.Value)

                    cmdInsert.Parameters.AddWithValue( _
                        "@ScanTimestamp", InvObs.ScanTimestamp)

                    cmdInsert.Parameters.AddWithValue( _
                        "@SentTimestamp", DBNull.Value)

                    ' Success means exactly one row was inserted.
                    retval = (cmdInsert.ExecuteNonQuery() = 1)
                End Using
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "Exception Inserting InventoryObservation:'{0}'", ex.Message)
            End Try

            Return retval
        End Function

#End Region

#Region " Update "

        Public Function UpdateSentTime(ByVal IdentKey As Integer) As Boolean
            Dim retval As Boolean = False

            If Not EnsureOpen() Then
                Return retval
            End If

            ' The sent time is the device's local clock at the moment of the update.
            Dim d As DateTime = DateTime.Now

            Try
                Using cmdUpdateSentTime As SqlCeCommand = Me.mSqlConnection.CreateCommand()
                    cmdUpdateSentTime.CommandText = "UPDATE InventoryObservation " & _
                        "   SET SentTimestamp = @SentTimestamp" & _
                        "   WHERE Identkey = @Identkey"
                    cmdUpdateSentTime.Parameters.AddWithValue( _
                        "@SentTimestamp", d)
                    cmdUpdateSentTime.Parameters.AddWithValue("@Identkey", IdentKey)
                    ' A key that matches no row affects 0 rows and yields False, as does any count
                    ' other than 1.
                    retval = (cmdUpdateSentTime.ExecuteNonQuery() = 1)
                End Using
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, _
                    "Exception Updating SentTimestamp on InventoryObservation:'{0}'", ex.Message)
            End Try
            Return retval
        End Function

#End Region

#Region " Select "

        Public Function GetUnpostedObservations(ByRef UnpostedObservations As Queue(Of InventoryObservation)) As Boolean
            ' The caller's queue is replaced before anything else, so on an open failure the
            ' caller gets an empty queue and False.
            UnpostedObservations = New Queue(Of InventoryObservation)

            If Not EnsureOpen() Then
                Return False
            End If

            Dim nextObs As InventoryObservation

            Try
                Using cmdSelect As SqlCeCommand = Me.mSqlConnection.CreateCommand()
                    cmdSelect.CommandText = "SELECT  Identkey, InventoryId, SerialNumber, Location, " & _
                        "   Quantity, ModelNumber, ScanTimestamp " & _
                        "   From InventoryObservation " & _
                        "   WHERE SentTimestamp IS NULL"
                    Using reader As SqlCeDataReader = cmdSelect.ExecuteReader()
                        Do While reader.Read()
                            nextObs = New InventoryObservation()
                            With nextObs
                                ' Each column read passes a fallback value (0, "" or
                                ' Date.MinValue) to the base-class conversion helpers.
                                .Identkey = GetIntegerValue(reader("Identkey"), 0)
                                .InventoryId = GetStringValue(reader("InventoryId"), "")
                                .SerialNumber = GetStringValue(reader("SerialNumber"), "")
                                .Location = GetStringValue(reader("Location"), "")
                                .Quantity = GetIntegerValue(reader("quantity"), 0)
                                .ModelNumber = GetStringValue(reader("ModelNumber"), "")
                                .ScanTimestamp = GetDateValue(reader("ScanTimestamp"), Date.MinValue)
                            End With
                            UnpostedObservations.Enqueue(nextObs)
                        Loop
                    End Using
                End Using
                Return True
            Catch ex As Exception
                ' After logging, control reaches End Function and the Boolean default False is
                ' returned; the queue keeps whatever rows were read before the exception.
                AppLogger.LogMsg(LogLevel.Error, "Exception Selecting UnpostedObservation:'{0}'", ex.Message)
            End Try

        End Function

#End Region

#Region " Purge "

        ''' <summary>
        ''' Deletes by scan time alone, strictly before PurgeDate, whether or not the rows were
        ''' sent; NumRecsPurged is left untouched when the open or the delete fails.
        ''' </summary>
        Public Function PurgeObservations(ByVal PurgeDate As DateTime, _
                ByRef NumRecsPurged As Integer) As Boolean

            Dim retval As Boolean = False

            If Not EnsureOpen() Then
                Return retval
            End If

            Try
                Using cmdPurge As SqlCeCommand = Me.mSqlConnection.CreateCommand()
                    cmdPurge.CommandText = "DELETE FROM InventoryObservation WHERE " & _
                        "   ScanTimestamp < @PurgeDate"
                    cmdPurge.Parameters.AddWithValue("@PurgeDate", PurgeDate)
                    NumRecsPurged = cmdPurge.ExecuteNonQuery()
                    retval = True
                End Using
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, _
                    "Exception Deleting from InventoryObservation:'{0}'", ex.Message)
                retval = False
            End Try

            Return retval
        End Function

#End Region

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Recursive retry: starting from 0 on a closed connection, each pass adds one and calls
        ''' Open, so Open is tried four times (counter 1 to 4) and on the fifth pass (counter 5
        ''' &gt;= 5) recovery runs instead. Recursion depth is therefore bounded by
        ''' kMaxOpenAttempts.
        ''' </summary>
        Private Function EnsureOpen() As Boolean
            Dim retval As Boolean = False
            If (Me.IsOpen) Then
                mOpenAttempts = 0
                retval = True
            Else
                mOpenAttempts += 1
                If (mOpenAttempts >= kMaxOpenAttempts) Then
                    ' If I keep failing to open, my file has probably gotten
                    ' corrupted.  Back it up, delete the original, and re-create
                    Close()
                    BackupDatabase()
                    CreateDatabase(mDbFilepath, mDbConnectionString)
                    mOpenAttempts = 0
                    ' Returns False even if re-creation succeeded, so the operation that triggered
                    ' recovery fails and a later call opens the new file.
                    Return False
                Else
                    Open()
                    Return EnsureOpen()
                End If
            End If
            Return retval
        End Function

        Private Function BackupDatabase() As Boolean

            ' Name is the date plus seconds since midnight padded to five digits; at 13:45:10 that
            ' is 49510, giving "<yyyyMMdd>_49510.sdf" beside the original.
            Const kFmtString As String = "{0}_{1}.sdf"
            Dim backupFileName As String
            backupFileName = String.Format(kFmtString, _
                DateTime.Now.ToString("yyyyMMdd"), _
                DateTime.Now.TimeOfDay.TotalSeconds.ToString("00000"))
            AppLogger.LogMsgUncond(LogLevel.Warning, _
                "Backing up current database to '{0}'.", backupFileName)
            Try
                Dim backupFilepath As String = Path.Combine( _
                    Path.GetDirectoryName(mDbFilepath), backupFileName)
                If (File.Exists(mDbFilepath)) Then
                    ' Overwrite is allowed, so a second backup within the same second replaces the
                    ' first.
                    File.Copy(mDbFilepath, backupFilepath, True)
                End If
                ' The original is removed even when no copy was made; File.Delete does not throw
                ' for a missing file, so that case still counts as success.
                File.Delete(mDbFilepath)
                AppLogger.LogMsgUncond(LogLevel.Warning, _
                    "Copied current database to '{0}'.", backupFileName)
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, _
                    "Exception backing up database: ""{0}""", ex.Message)
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Shared, so it can be used without an instance; it is destructive, because any existing
        ''' file at DataSource is deleted first.
        ''' </summary>
        Public Shared Function CreateDatabase(ByVal DataSource As String, _
                ByVal ConnectionString As String) As Boolean
            Try
                ' Be sure our db-directory exists on the current platform:
                Dim dir As String = Path.GetDirectoryName(DataSource)
                If Not Directory.Exists(dir) Then
                    Directory.CreateDirectory(dir)
                End If

                If File.Exists(DataSource) Then
                    ' SqlCeEngine.CreateDatabase fails if the file already exists, so the old file
                    ' must be gone before the engine runs.
                    File.Delete(DataSource)
                End If

                ' Create the database:
                Using eng As New SqlCeEngine(ConnectionString)
                    eng.CreateDatabase()
                End Using

                ' Create the tables:
                Using conn As New SqlCeConnection(ConnectionString)
                    conn.Open()
                    Using cmdCreateTable As SqlCeCommand = conn.CreateCommand()
                        ' The whole table schema comes from a resource string and runs as one
                        ' command on a separate short-lived connection, not the base-class one.
                        cmdCreateTable.CommandText = My.Resources.CreateTableSchema
                        cmdCreateTable.ExecuteNonQuery()
                        conn.Close()
                        ' Returning inside the Using blocks still disposes the command and
                        ' connection; on any exception the error is logged and False is returned
                        ' instead.
                        Return True
                    End Using
                End Using

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, My.Resources.err_db_creation, ex)
            End Try
            Return False
        End Function

#End Region

    End Class
End Namespace
