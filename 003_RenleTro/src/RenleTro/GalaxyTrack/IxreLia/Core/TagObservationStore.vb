' Keeps a queue of tag observations in a SQL Server Compact database file under the application
' base path, so that queued observations outlive a restart. Open creates the file and table if
' they are missing, opens the connection and reloads the row count. Add inserts a row, Next reads
' the oldest row by Timestamp without deleting it, and Remove deletes a row by its IdentKey, so a
' consumer calls Next and then Remove with the key it got back. The nested connection manager runs
' all the SQL, while the outer class tracks the count and whether the store is configured. Each
' assignment to the count property sets or resets a ManualResetEvent that consumers can wait on.
Imports System.Data.SqlServerCe
Imports System.Threading
Imports RenleTro.Data
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Logger
Imports System.IO


Namespace RenleTro.GalaxyTrack.IxreLia.Core
Friend NotInheritable Class TagObservationStore

#Region " Constants "

    ''' <summary>
    ''' Only a file name; the constructor joins it to the application base path to get the full
    ''' database path.
    ''' </summary>
    Private Const DBFileName As String = "TagObservationStorePriveNor.sdf"
    ''' <summary>
    ''' AddTagObservation inserts nine values by position, so the order of the first nine columns
    ''' here must match that INSERT. IdentKey is an identity column filled by the engine, which lets
    ''' the INSERT leave it out; it is the key that Next returns and Remove deletes by.
    ''' </summary>
    Private Const TagObservationLogSchema As String = "CREATE TABLE TagObservationLog ( Timestamp datetime NOT NULL, TagId nvarchar(60) NOT NULL, StationName nvarchar(20) NOT NULL, ReaderId int NOT NULL, Antenna int NOT NULL, ObsType" & _
                " nvarchar(20) NOT NULL, ErrorCode int NULL, Code1 nvarchar(30) NULL, DeviceSerialNumber nvarchar(50) NULL, IdentKey int IDENTITY(1,1) PRIMARY KEY )"

#End Region

#Region " Ctor "

    ''' <summary>
    ''' Only prepares paths and state and does no file or database work; Open must be called before
    ''' the store is used.
    ''' </summary>
    Public Sub New(ByVal appBasePath As String)
        Me.m_store_is_configured = False
        Me.m_ConnectionManager = New TagObservationStoreSqlCeConnectionManager
        ' The event starts unsignaled to match the starting count of zero.
        Me.m_store_has_observations = New ManualResetEvent(False)
        ' Written to the backing field directly, so the event setter is not run here; the event
        ' was just created reset, so this makes no difference.
        Me._obs_count = 0
        ' This shared list is replaced on every construction, and the nested manager reads it when
        ' it creates tables, so the latest instance's list is the one all instances see.
        TagObservationStore.m_SortedTableSchema = New SortedList(Of String, String)
        TagObservationStore.m_SortedTableSchema.Add("TagObservationLog", TagObservationStore.TagObservationLogSchema)

        Me.m_DatabasePath = Path.Combine(appBasePath, TagObservationStore.DBFileName)
        ' The path is quoted so that folders with spaces work, e.g. base path C:\My App gives
        ' DataSource="C:\My App\TagObservationStorePriveNor.sdf".
        Me.m_ConnectionString = "DataSource=""" & Me.m_DatabasePath & """;Password="""""
    End Sub

#End Region

    Public ReadOnly Property Size() As Integer
        Get
            ' Can be -1 when Open failed to open the database.
            Return Me.m_obs_count
        End Get
    End Property

    ''' <summary>True when nothing is left in the store (or it could not be opened).</summary>
    Public ReadOnly Property AllObsStored() As Boolean
        Get
            ' Also true for the -1 "not open" value, so a failed store reads as empty.
            Return Me.m_obs_count <= 0
        End Get
    End Property

    ''' <summary>
    ''' Return true if the store could not be opened
    ''' </summary>
    Public ReadOnly Property IsClosed() As Boolean
        Get
            ' -1 is set only by Open when the connection did not open.
            Return Me.m_obs_count = -1
        End Get
    End Property

    ''' <summary>
    ''' Returns a WaitHandle that is signaled while the store holds observations and reset when it holds none.
    ''' </summary>
    Public ReadOnly Property HasObservationsEvent() As WaitHandle
        Get
            ' Because it is a manual reset event, it stays signaled until the count falls to zero
            ' or below, so a waiting consumer keeps waking until it has drained the store.
            Return Me.m_store_has_observations
        End Get
    End Property

    ''' <summary>
    ''' Opens the store and makes it ready for addition and removal of Tag observations
    ''' </summary>
    Public Sub Open()
        ' The result of CreateDBFile is not checked; the IsOpen test after OpenDatabase decides
        ' what happens next.
        If Not Me.m_ConnectionManager.CheckDbFile(Me.m_DatabasePath) Then
            Me.m_ConnectionManager.CreateDBFile(Me.m_DatabasePath, Me.m_ConnectionString)
        End If

        Me.m_ConnectionManager.OpenDatabase(Me.m_ConnectionString)

        If Me.m_ConnectionManager.IsOpen Then
            ' Tables are checked once per open; Close clears the flag so the next Open checks them
            ' again.
            If Not Me.m_store_is_configured Then
                Me.m_store_is_configured = Me.m_ConnectionManager.EnsureCollectTableExistAndPrepared()
            End If

            ' The count is reloaded from the table, so rows left from an earlier run count at once
            ' and signal the event.
            Me.m_obs_count = Me.m_ConnectionManager.GetSize
        Else
            ' Going through the property setter, -1 also resets the event, so nobody waits on a
            ' store that is not open.
            Me.m_obs_count = -1
        End If
    End Sub

    ''' <summary>
    ''' Closes a store, making it not ready for reading or adding Tag observations
    ''' </summary>
    Public Sub Close()
        ' The count is left as it was, so Size still reports the last value after Close.
        Me.m_ConnectionManager.CloseDatabase()
        Me.m_store_is_configured = False

    End Sub


    ''' <summary>
    ''' Adds a tagobservation to the store
    ''' </summary>
    ''' <param name="tobs">TagObservation</param>
    ''' <remarks>store and count are updated</remarks>
    Public Sub Add(ByVal tobs As TagObservation)
        ' A single confirmed insert raises the count by one without running a COUNT query.
        If Me.m_ConnectionManager.AddTagObservation(tobs) Then
            Me.m_obs_count += 1
        Else
            AppLogger.LogMsg(LogLevel.Error, "Failed to add tag observation {0}.", tobs)
            ' After a failure the count is read again from the database instead of being guessed.
            Me.m_obs_count = Me.m_ConnectionManager.GetSize
        End If
    End Sub

    ''' <summary>
    ''' Returns the next available observation if any is present
    ''' </summary>
    ''' <param name="tagObs">TagObservation to set to the next value</param>
    ''' <returns>True if a value is set, false otherwise</returns>
    Public Function [Next](ByRef tagObs As TagObservation) As Boolean
        ' Nothing is deleted here, so repeated calls return the same oldest row until Remove is
        ' called with its IdentKey.
        Return Me.m_ConnectionManager.TagObservationNext(tagObs)
    End Function

    ''' <summary>
    ''' Removes the tagObservation with the specified id if any
    ''' </summary>
    ''' <param name="tagObsId">Id of tagobservation to be removed</param>
    Public Sub Remove(ByVal tagObsId As Long)
        ' The count drops only when exactly one row was deleted; a key that is already gone takes
        ' the resync branch.
        If Me.m_ConnectionManager.TagObservationRemove(tagObsId) Then
            Me.m_obs_count -= 1
        Else
            AppLogger.LogMsg(LogLevel.Error, "Failed to remove tag observation {0}.", tagObsId)
            Me.m_obs_count = Me.m_ConnectionManager.GetSize
        End If
    End Sub

#Region " Implementation "

    Private m_DatabasePath As String ' store the full path to look for the db when we start
    Private m_ConnectionString As String ' the connection string needed to access the database
    Private m_store_is_configured As Boolean ' when we have been able to configure the store with success

    ' Count of Tag Observations in the store; setting it signals or resets the event below
    Private Property m_obs_count() As Integer
        Get
            ' Read by Size, AllObsStored and IsClosed.
            Return Me._obs_count
        End Get
        Set(ByVal value As Integer)
            Me._obs_count = value
            ' E.g. a count of 1, then Remove succeeds: the count becomes 0 and the event is reset;
            ' a later Add makes it 1 and sets the event again.
            If (Me._obs_count > 0) Then
                Me.m_store_has_observations.Set()
            Else
                Me.m_store_has_observations.Reset()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Written directly only in the constructor; every other change goes through m_obs_count.
    ''' </summary>
    Private _obs_count As Integer
    ' Manual Reset Event that is set when the store has observations in it, reset when it has none
    Private m_store_has_observations As ManualResetEvent

    ' table schemas sql command text statements...
    Private Shared m_SortedTableSchema As SortedList(Of String, String)

    ''' <summary>
    ''' Builds on the base class's query helpers to do the store's SQL work on one open connection.
    ''' </summary>
    Private NotInheritable Class TagObservationStoreSqlCeConnectionManager
        Inherits SqlCeConnectionManager

        ''' <summary>
        ''' Determines if Specified database file exists
        ''' </summary>
        ''' <param name="dbFileName">Database file name</param>
        ''' <returns>True if so, false otherwise</returns>
        Public Function CheckDbFile(ByVal dbFileName As String) As Boolean
            ' Callers pass the full database path, not just the file name.
            Return File.Exists(dbFileName)
        End Function

        ''' <summary>
        ''' Returns the list of tables present in the database
        ''' </summary>
        Public Shadows Function GetTables(ByRef tables As List(Of String)) As Boolean
            ' The list is replaced before the query runs, so after an exception it may hold part
            ' of the names while False is returned.
            tables = Nothing

            Dim success As Boolean

            Try
                tables = New List(Of String)

                ' The information_schema.tables view lists the user tables of the database.
                Using reader As IDataReader = Me.ExecuteQuery("select table_name from information_schema.tables")

                    While reader.Read()
                        tables.Add(SqlConnectionManager.GetStringValue(reader("TABLE_NAME"), ""))
                    End While
                End Using

                success = True

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "Exception getting tables: {0}", ex)

                Return False

            End Try

            Return success
        End Function

        ''' <summary>
        ''' Returns the list of columns present in the specified table
        ''' </summary>
        Public Shadows Function GetColumns(ByVal tableName As String, ByRef Columns As List(Of String)) As Boolean
            Columns = Nothing

            Dim success As Boolean

            Try
                Columns = New List(Of String)

                ' The table name is turned into a SQL literal by AsValueString before it is placed
                ' in the WHERE clause.
                Using reader As IDataReader = Me.ExecuteQuery(String.Format("select column_name from information_schema.columns where table_name={0}", SqlConnectionManager.AsValueString(tableName, -1, True)))

                    While reader.Read()
                        Columns.Add(SqlConnectionManager.GetStringValue(reader("COLUMN_NAME"), "", True))
                    End While
                End Using

                success = True

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "Exception getting tables: {0}", ex)

                Return False

            End Try

            Return success
        End Function

        ' Creates the tables of the current definitions that are missing from the database
        Public Function EnsureCollectTableExistAndPrepared() As Boolean
            ' Stays True when the connection is not open, because then no tables are checked at
            ' all.
            Dim success As Boolean = True
            Dim tables As List(Of String) = Nothing

            If Me.IsOpen Then

                If Me.GetTables(tables) Then
                    ' Only tables that are missing are created; a table that exists is left alone
                    ' even if its columns differ from the schema text.
                    For Each tabledef As KeyValuePair(Of String, String) In TagObservationStore.m_SortedTableSchema
                        If Not tables.Contains(tabledef.Key) Then
                            AppLogger.LogMsg(LogLevel.Info, "Creating new table: {0}", tabledef.Key)

                            Try
                                Me.ExecuteNonQuery(tabledef.Value)

                                AppLogger.LogMsg(LogLevel.Info, "Table Created: {0}", tabledef.Key)

                            Catch ex As Exception
                                AppLogger.LogMsg(LogLevel.Error, "Error creating new table: {0}", ex)

                                ' The loop goes on to the remaining tables, but the result as a
                                ' whole becomes False.
                                success = False

                            End Try
                        End If
                    Next
                Else
                    success = False
                End If
                Return success


            End If

            Return success
        End Function

        ' create the specified database file
        Public Function CreateDBFile(ByVal dbFileName As String, ByVal connectionString As String) As Boolean
            Try

                Dim ceng As SqlCeEngine
                ' The folder is created first so that the engine can write the new file there.
                Dim dbDir As String = Path.GetDirectoryName(dbFileName)
                If Not Directory.Exists(dbDir) Then
                    Directory.CreateDirectory(dbDir)
                End If

                ceng = New SqlCeEngine(connectionString)
                ' This creates the empty .sdf file that the connection string points to.
                ceng.CreateDatabase()

                ' Reopen database using the new SQLCE connection object...
                Dim sqlceconnection As SqlCeConnection
                ' A separate connection used only to create the schema and then closed; it is not
                ' the connection the manager keeps open.
                sqlceconnection = New SqlCeConnection(connectionString)

                sqlceconnection.Open()

                ' The result is not used; Open's EnsureCollectTableExistAndPrepared creates any
                ' table that is still missing.
                Me.CreateSchema(sqlceconnection)

                sqlceconnection.Close()

                Return True

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "Exception creating new db file: {0}", ex)

                Return False

            End Try
        End Function

        Private Function CreateSchema(ByVal connection As SqlCeConnection) As Boolean

            Try

                ' Create the required tables
                For Each schema_cmd As String In TagObservationStore.m_SortedTableSchema.Values
                    ' Each statement has its own handler, so a failed table is logged and the loop
                    ' moves on; CreateSchema still returns True in that case.
                    Try
                        Dim command As SqlCeCommand = connection.CreateCommand
                        command.CommandText = schema_cmd
                        command.ExecuteNonQuery()

                    Catch ex As Exception
                        AppLogger.LogMsg(LogLevel.Error, "Fail to complete database creation {0}", ex)
                    End Try

                Next

                Return True

            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "Fail to complete database creation {0}", ex)
                Return False


            End Try

        End Function

        Public Function GetSize() As Integer
            ' Counts every row in the table, which is the number of observations not yet removed.
            Return Me.ExecuteSingleIntegerQuery("SELECT COUNT(*) FROM TagObservationLog")
        End Function

        Public Function AddTagObservation(ByVal tagObs As TagObservation) As Boolean
            Dim success As Boolean = True
            Dim sqlText As String

            Try
                ' The values follow the schema's column order, and EPCData goes into the TagId
                ' column; AsValueString turns each value into a SQL literal.
                sqlText = String.Format("INSERT INTO TagObservationLog VALUES ({0},{1},{2},{3},{4},{5},{6},{7},{8})", _
                                        AsValueString(tagObs.Timestamp), _
                                        AsValueString(tagObs.EPCData), _
                                        AsValueString(tagObs.StationName), _
                                        AsValueString(tagObs.ReaderId), _
                                        AsValueString(tagObs.Antenna), _
                                        AsValueString(tagObs.ObsTypeAsString), _
                                        AsValueString(tagObs.ErrorCode), _
                                        AsValueString(tagObs.Code1), _
                                        AsValueString(tagObs.DeviceSerialNumber))

                ' Counts as success only if exactly one row was inserted.
                success = (Me.ExecuteNonQuery(sqlText) = 1)
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "Error storing Tag Observation: {0}", ex.Message)
                Return False
            End Try

            Return success
        End Function

        Public Shadows Function TagObservationNext(ByRef tagObs As TagObservation) As Boolean
            Dim success As Boolean

            Try
                ' TOP 1 with ascending Timestamp picks the oldest row; the query does not say
                ' which row wins when two rows share a timestamp.
                Dim reader As SqlCeDataReader = Me.ExecuteQuery("select top 1 * from TagObservationLog order by Timestamp asc")

                ' When there is no reader, success stays False.
                If Not (reader Is Nothing) Then
                    Try
                        If reader.Read Then
                            tagObs = New TagObservation()
                            ' The identity value is copied so the caller can pass it to Remove.
                            tagObs.IdentKey = reader("IdentKey")
                            tagObs.Timestamp = SqlCeConnectionManager.GetDateValue(reader("Timestamp"), DateTime.MinValue)
                            Dim epc_data As String = SqlCeConnectionManager.GetStringValue(reader("TagId"), Nothing)
                            ' The TryParse result is not checked, so a row whose TagId text does
                            ' not parse is still returned with success True.
                            EPCEncodingFactory.TryParse(epc_data, tagObs.TagId)

                            tagObs.StationName = SqlCeConnectionManager.GetStringValue(reader("StationName"), "")
                            tagObs.ReaderId = SqlCeConnectionManager.GetIntegerValue(reader("ReaderId"), -1)
                            tagObs.Antenna = SqlCeConnectionManager.GetIntegerValue(reader("Antenna"), -1)
                            tagObs.SetObsType(SqlCeConnectionManager.GetStringValue(reader("ObsType"), ""))

                            ' A NULL ErrorCode column reads back as -1.
                            tagObs.ErrorCode = SqlCeConnectionManager.GetIntegerValue(reader("ErrorCode"), -1)
                            tagObs.Code1 = SqlCeConnectionManager.GetStringValue(reader("Code1"), "")
                            tagObs.DeviceSerialNumber = SqlCeConnectionManager.GetStringValue(reader("DeviceSerialNumber"), "")
                            success = True
                        End If

                    Catch ex As Exception
                        AppLogger.LogMsg(LogLevel.Error, "Error retrieving tag observation: {0}", ex)
                        Return False
                    Finally
                        ' Runs on every path, including the early Return False, so the reader is
                        ' always closed.
                        reader.Close()
                    End Try
                End If
            Catch ex As Exception
                ' Failures outside the reader, such as the query itself, are logged and success
                ' stays False.
                AppLogger.LogMsg(LogLevel.Error, "Error retrieving tag observation: {0}", ex)
            End Try

            Return success
        End Function

        Public Function TagObservationRemove(ByVal tagObsIdentityKey As Long) As Boolean
            Dim success As Boolean = True

            Try
                Dim sqlText As String
                sqlText = String.Format("DELETE FROM TagObservationLog WHERE IdentKey={0}", AsValueString(tagObsIdentityKey))

                ' Deleting zero rows, for example a key that is already gone, gives False, and
                ' Remove then reloads the count.
                success = (Me.ExecuteNonQuery(sqlText) = 1)
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "Error removing tag observation: {0}", ex)
                Return False
            End Try

            Return success
        End Function

    End Class

    ''' <summary>
    ''' Manages Access to the database used for storing Tag observations
    ''' </summary>
    Private m_ConnectionManager As TagObservationStoreSqlCeConnectionManager


#End Region
End Class
End Namespace
