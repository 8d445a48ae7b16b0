' Stand-in for System.Data.SqlServerCe (SQL Server Compact): the members the program calls,
' handed on to SQLite through Mono.Data.Sqlite. The SQL CE dialect that the program's SQL uses
' (TOP n, IDENTITY columns and INSERTs that leave them out, information_schema.tables/columns)
' is translated before it runs.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Friend Module SqlCeDialect
        ''' <summary>The database file named by a SQL CE connection string ("Data Source" or "DataSource").</summary>
        Public Function DataSource(ByVal connectionString As String) As String
            Dim b As New DbConnectionStringBuilder() With {.ConnectionString = connectionString}
            Dim v As Object = Nothing
            If Not b.TryGetValue("Data Source", v) Then b.TryGetValue("DataSource", v)
            Return CStr(v)
        End Function

        Public Function ToSqlite(ByVal sql As String, ByVal conn As SqliteConnection) As String
            Const opt As RegexOptions = RegexOptions.IgnoreCase
            ' SQL CE leaves the IDENTITY column out of an INSERT without a column list; SQLite wants
            ' the other columns named.
            Dim ins As Match = Regex.Match(sql, "^\s*insert\s+into\s+(\w+)\s+values\b", opt)
            If ins.Success Then
                Dim cols As New List(Of String)
                Using c As New SqliteCommand("SELECT name FROM pragma_table_info(@t) WHERE NOT (pk = 1 AND upper(type) = 'INTEGER')", conn)
                    c.Parameters.AddWithValue("@t", ins.Groups(1).Value)
                    Using r As SqliteDataReader = c.ExecuteReader()
                        While r.Read()
                            cols.Add(r.GetString(0))
                        End While
                    End Using
                End Using
                sql = "INSERT INTO " & ins.Groups(1).Value & " (" & String.Join(",", cols) & ") VALUES" & sql.Substring(ins.Length)
            End If
            Dim top As Match = Regex.Match(sql, "^\s*select\s+top\s*\(?\s*(\d+)\s*\)?\s", opt)
            If top.Success Then sql = "SELECT " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
            ' SQL CE starts an IDENTITY(seed, increment) column at the seed and steps by the
            ' increment; SQLite's AUTOINCREMENT ignores the pair, so ids here start at 1 and rise
            ' by 1.
            sql = Regex.Replace(sql, "\b(int|integer|bigint)\s+identity\s*(\(\s*\d+\s*,\s*\d+\s*\))?\s*(not\s+null\s+)?primary\s+key", "INTEGER PRIMARY KEY AUTOINCREMENT", opt)
            sql = Regex.Replace(sql, "\binformation_schema\.tables\b", "(SELECT name AS table_name FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite%')", opt)
            Return Regex.Replace(sql, "\binformation_schema\.columns\b", "(SELECT m.name AS table_name, p.name AS column_name FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type='table')", opt)
        End Function
    End Module

    ''' <summary>
    ''' Carries only a message, without the Errors collection and NativeError of the SQL CE
    ''' exception.
    ''' </summary>
    Public Class SqlCeException : Inherits DbException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class SqlCeEngine : Implements IDisposable
        Private ReadOnly mPath As String

        Public Sub New(ByVal connectionString As String)
            mPath = DataSource(connectionString)
        End Sub

        ''' <summary>Makes a new, empty database file; fails when the file exists, as SQL CE does.</summary>
        Public Sub CreateDatabase()
            If File.Exists(mPath) Then Throw New SqlCeException("The database file already exists: " & mPath)
            SqliteConnection.CreateFile(mPath)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SqlCeConnection : Implements IDisposable
        Private ReadOnly mPath As String
        Friend ReadOnly Inner As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            mPath = DataSource(connectionString)
            Inner = New SqliteConnection("Data Source=" & mPath & ";Version=3")
        End Sub

        Public ReadOnly Property State() As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        ''' <summary>Unlike SQLite, SQL CE never creates a missing file on Open.</summary>
        Public Sub Open()
            If Not File.Exists(mPath) Then Throw New SqlCeException("The database file cannot be found: " & mPath)
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Function CreateCommand() As SqlCeCommand
            Return New SqlCeCommand(Me)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class SqlCeParameter
        Public ParameterName As String
        Public Value As Object
    End Class

    ''' <summary>
    ''' Derives from List rather than DbParameterCollection as the SQL CE collection does, so it
    ''' cannot be passed where a DbParameterCollection is expected.
    ''' </summary>
    Public Class SqlCeParameterCollection : Inherits List(Of SqlCeParameter)
        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As SqlCeParameter
            Dim p As New SqlCeParameter() With {.ParameterName = parameterName, .Value = value}
            Add(p)
            Return p
        End Function
    End Class

    Public Class SqlCeCommand : Implements IDisposable
        Private ReadOnly mConnection As SqlCeConnection
        Public CommandText As String
        Public ReadOnly Parameters As New SqlCeParameterCollection()

        ''' <summary>
        ''' Unlike SqlCeCommand in SQL CE, which has public constructors and a settable Connection,
        ''' a command here can only be made by SqlCeConnection.CreateCommand and stays tied to that
        ''' connection.
        ''' </summary>
        Friend Sub New(ByVal connection As SqlCeConnection)
            mConnection = connection
        End Sub

        Private Function Prepare() As SqliteCommand
            Dim cmd As New SqliteCommand(ToSqlite(CommandText, mConnection.Inner), mConnection.Inner)
            For Each p As SqlCeParameter In Parameters
                cmd.Parameters.AddWithValue(p.ParameterName, p.Value)
            Next
            Return cmd
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = Prepare()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using cmd As SqliteCommand = Prepare()
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>The rows are read at once, so no statement stays open on the connection.</summary>
        Public Function ExecuteReader() As SqlCeDataReader
            Dim table As New DataTable()
            Using cmd As SqliteCommand = Prepare(), r As SqliteDataReader = cmd.ExecuteReader()
                For i As Integer = 0 To r.FieldCount - 1
                    ' Every column is typed Object, so GetFieldType gives Object for each column,
                    ' where the SQL CE reader gives the column's own type; each value keeps
                    ' whatever type SQLite returned.
                    table.Columns.Add(r.GetName(i), GetType(Object))
                Next
                Dim values(r.FieldCount - 1) As Object
                While r.Read()
                    r.GetValues(values)
                    table.Rows.Add(values)
                End While
            End Using
            Return New SqlCeDataReader(table)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Reads rows already fetched; each IDataReader member hands on to a DataTableReader.</summary>
    Public Class SqlCeDataReader : Implements IDataReader
        Private ReadOnly r As DataTableReader

        Friend Sub New(ByVal table As DataTable)
            r = table.CreateDataReader()
        End Sub

        Public Function Read() As Boolean Implements IDataReader.Read
            Return r.Read()
        End Function
        Default Public ReadOnly Property Item(ByVal name As String) As Object Implements IDataRecord.Item
            Get
                Return r(name)
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal i As Integer) As Object Implements IDataRecord.Item
            Get
                Return r(i)
            End Get
        End Property
        Public Sub Close() Implements IDataReader.Close
            r.Close()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            r.Dispose()
        End Sub
        Public ReadOnly Property Depth As Integer Implements IDataReader.Depth
            Get
                Return r.Depth
            End Get
        End Property
        Public ReadOnly Property IsClosed As Boolean Implements IDataReader.IsClosed
            Get
                Return r.IsClosed
            End Get
        End Property
        Public ReadOnly Property RecordsAffected As Integer Implements IDataReader.RecordsAffected
            Get
                Return r.RecordsAffected
            End Get
        End Property
        Public ReadOnly Property FieldCount As Integer Implements IDataRecord.FieldCount
            Get
                Return r.FieldCount
            End Get
        End Property
        Public Function GetSchemaTable() As DataTable Implements IDataReader.GetSchemaTable
            Return r.GetSchemaTable()
        End Function
        Public Function NextResult() As Boolean Implements IDataReader.NextResult
            Return r.NextResult()
        End Function
        Public Function GetBoolean(ByVal i As Integer) As Boolean Implements IDataRecord.GetBoolean
            Return r.GetBoolean(i)
        End Function
        Public Function GetByte(ByVal i As Integer) As Byte Implements IDataRecord.GetByte
            Return r.GetByte(i)
        End Function
        Public Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer() As Byte, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetBytes
            Return r.GetBytes(i, fieldOffset, buffer, bufferoffset, length)
        End Function
        Public Function GetChar(ByVal i As Integer) As Char Implements IDataRecord.GetChar
            Return r.GetChar(i)
        End Function
        Public Function GetChars(ByVal i As Integer, ByVal fieldoffset As Long, ByVal buffer() As Char, ByVal bufferoffset As Integer, ByVal length As Integer) As Long Implements IDataRecord.GetChars
            Return r.GetChars(i, fieldoffset, buffer, bufferoffset, length)
        End Function
        Public Function GetData(ByVal i As Integer) As IDataReader Implements IDataRecord.GetData
            Return r.GetData(i)
        End Function
        Public Function GetDataTypeName(ByVal i As Integer) As String Implements IDataRecord.GetDataTypeName
            Return r.GetDataTypeName(i)
        End Function
        Public Function GetDateTime(ByVal i As Integer) As Date Implements IDataRecord.GetDateTime
            Return r.GetDateTime(i)
        End Function
        Public Function GetDecimal(ByVal i As Integer) As Decimal Implements IDataRecord.GetDecimal
            Return r.GetDecimal(i)
        End Function
        Public Function GetDouble(ByVal i As Integer) As Double Implements IDataRecord.GetDouble
            Return r.GetDouble(i)
        End Function
        Public Function GetFieldType(ByVal i As Integer) As Type Implements IDataRecord.GetFieldType
            Return r.GetFieldType(i)
        End Function
        Public Function GetFloat(ByVal i As Integer) As Single Implements IDataRecord.GetFloat
            Return r.GetFloat(i)
        End Function
        Public Function GetGuid(ByVal i As Integer) As Guid Implements IDataRecord.GetGuid
            Return r.GetGuid(i)
        End Function
        Public Function GetInt16(ByVal i As Integer) As Short Implements IDataRecord.GetInt16
            Return r.GetInt16(i)
        End Function
        Public Function GetInt32(ByVal i As Integer) As Integer Implements IDataRecord.GetInt32
            Return r.GetInt32(i)
        End Function
        Public Function GetInt64(ByVal i As Integer) As Long Implements IDataRecord.GetInt64
            Return r.GetInt64(i)
        End Function
        Public Function GetName(ByVal i As Integer) As String Implements IDataRecord.GetName
            Return r.GetName(i)
        End Function
        Public Function GetOrdinal(ByVal name As String) As Integer Implements IDataRecord.GetOrdinal
            Return r.GetOrdinal(name)
        End Function
        Public Function GetString(ByVal i As Integer) As String Implements IDataRecord.GetString
            Return r.GetString(i)
        End Function
        Public Function GetValue(ByVal i As Integer) As Object Implements IDataRecord.GetValue
            Return r.GetValue(i)
        End Function
        Public Function GetValues(ByVal values() As Object) As Integer Implements IDataRecord.GetValues
            Return r.GetValues(values)
        End Function
        Public Function IsDBNull(ByVal i As Integer) As Boolean Implements IDataRecord.IsDBNull
            Return r.IsDBNull(i)
        End Function
    End Class

End Namespace
