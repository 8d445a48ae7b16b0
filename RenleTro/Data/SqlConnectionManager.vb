Imports System.Globalization
Imports System.Data.SqlServerCe

Namespace Data

    ''' <summary>Shared helpers for reading column values and writing SQL literals.</summary>
    Public Class SqlConnectionManager

        ''' <summary>
        ''' Nothing and DBNull both give defaultValue, any other value goes through CStr, and
        ''' surrounding white space is removed only when trim is True.
        ''' </summary>
        Public Shared Function GetStringValue(ByVal value As Object, ByVal defaultValue As String, Optional ByVal trim As Boolean = False) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return defaultValue
            Return If(trim, CStr(value).Trim(), CStr(value))
        End Function

        Public Shared Function GetIntegerValue(ByVal value As Object, ByVal defaultValue As Integer) As Integer
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return defaultValue
            ' The invariant culture makes a string "42" give 42 on any device. A Double 2.5 rounds
            ' to even and gives 2, and a non-numeric string throws.
            Return Convert.ToInt32(value, CultureInfo.InvariantCulture)
        End Function

        Public Shared Function GetDateValue(ByVal value As Object, ByVal defaultValue As Date) As Date
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return defaultValue
            ' A string date is parsed by invariant culture rules, not the device's.
            Return Convert.ToDateTime(value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>A quoted string literal (NULL for Nothing), cut to maxLength unless it is negative.</summary>
        Public Shared Function AsValueString(ByVal value As String, Optional ByVal maxLength As Integer = -1, Optional ByVal quote As Boolean = True) As String
            If value Is Nothing Then Return "NULL"
            ' Truncation comes before quote doubling, so maxLength counts unescaped characters:
            ' "O'Brien" with maxLength 3 becomes 'O''B'. With quote False the text comes back
            ' without doubled quotes.
            If maxLength >= 0 AndAlso value.Length > maxLength Then value = value.Substring(0, maxLength)
            Return If(quote, "'" & value.Replace("'", "''") & "'", value)
        End Function

        Public Shared Function AsValueString(ByVal value As Date) As String
            ' Milliseconds are kept, and the separators never depend on the device culture.
            Return "'" & value.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & "'"
        End Function

        Public Shared Function AsValueString(ByVal value As Long) As String
            ' Invariant formatting gives a plain minus sign and no group separators.
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

        Public Shared Function AsValueString(ByVal value As Integer) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

    End Class

    ''' <summary>Holds one SQL Server Compact connection and runs SQL text on it.</summary>
    Public Class SqlCeConnectionManager : Inherits SqlConnectionManager
        Protected mSqlConnection As SqlCeConnection

        Public ReadOnly Property IsOpen() As Boolean
            Get
                ' This is False both before any open and after a failed open, since the failure
                ' path sets the connection to Nothing.
                Return mSqlConnection IsNot Nothing AndAlso mSqlConnection.State = ConnectionState.Open
            End Get
        End Property

        ''' <summary>Opens the database; a failure (such as a missing file) is logged and leaves IsOpen False.</summary>
        Public Sub OpenDatabase(ByVal connectionString As String)
            ' Any earlier connection is disposed first, so at most one is held.
            CloseDatabase()
            Try
                mSqlConnection = New SqlCeConnection(connectionString)
                mSqlConnection.Open()
            Catch ex As Exception
                Logger.AppLogger.LogMsg(Logger.LogLevel.Error, "Cannot open database: {0}", ex.Message)
                ' The half-built connection is disposed here, so IsOpen reads False after a
                ' failure.
                CloseDatabase()
            End Try
        End Sub

        Public Sub CloseDatabase()
            ' A second call returns here, so closing twice does nothing more.
            If mSqlConnection Is Nothing Then Return
            mSqlConnection.Dispose()
            mSqlConnection = Nothing
        End Sub

        Private Function NewCommand(ByVal sql As String) As SqlCeCommand
            ' This needs an opened connection, because with none mSqlConnection is Nothing and
            ' this throws NullReferenceException.
            Dim cmd As SqlCeCommand = mSqlConnection.CreateCommand()
            cmd.CommandText = sql
            Return cmd
        End Function

        ''' <summary>
        ''' The caller owns the returned reader and closes it.
        ''' </summary>
        Public Function ExecuteQuery(ByVal sql As String) As SqlCeDataReader
            Return NewCommand(sql).ExecuteReader()
        End Function

        Public Function ExecuteNonQuery(ByVal sql As String) As Integer
            Return NewCommand(sql).ExecuteNonQuery()
        End Function

        Public Function ExecuteSingleIntegerQuery(ByVal sql As String) As Integer
            ' An empty result gives Nothing, which converts to 0, while a NULL column gives
            ' DBNull, which throws InvalidCastException.
            Return Convert.ToInt32(NewCommand(sql).ExecuteScalar(), CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
