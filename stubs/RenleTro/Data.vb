' Stand-in for the maker's RenleTro.Data library: the SQL Server, SQL Server Compact and ODBC helpers and
' the table copy that 002 and 006 call, written from their callers.
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Globalization
Imports RenleTro.Logger

Namespace RenleTro.Data

    ''' <summary>Value readers and SQL literal/parameter builders for SQL Server.</summary>
    Public Class SqlConnectionManager

        ''' <summary>Value as text (trimmed if Trim); DefaultValue for NULL.</summary>
        Public Shared Function GetStringValue(Value As Object, DefaultValue As String, Optional Trim As Boolean = False) As String
            If Value Is Nothing OrElse Convert.IsDBNull(Value) Then Return DefaultValue
            Dim Text As String = Convert.ToString(Value, CultureInfo.InvariantCulture)
            Return If(Trim, Text.Trim(), Text)
        End Function

        ''' <summary>Value (a number or numeric text) as Integer; DefaultValue for NULL or text that is no number.</summary>
        Public Shared Function GetIntegerValue(Value As Object, DefaultValue As Integer) As Integer
            If Value Is Nothing OrElse Convert.IsDBNull(Value) Then Return DefaultValue
            Try
                Return Convert.ToInt32(Value, CultureInfo.InvariantCulture)
            Catch ex As FormatException
                Return DefaultValue
            End Try
        End Function

        Public Shared Function GetDoubleValue(Value As Object, DefaultValue As Double) As Double
            If Value Is Nothing OrElse Convert.IsDBNull(Value) Then Return DefaultValue
            Try
                Return Convert.ToDouble(Value, CultureInfo.InvariantCulture)
            Catch ex As FormatException
                Return DefaultValue
            End Try
        End Function

        Public Shared Function GetDateValue(Value As Object, DefaultValue As Date) As Date
            If Value Is Nothing OrElse Convert.IsDBNull(Value) Then Return DefaultValue
            Return Convert.ToDateTime(Value, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Value cut to MaxLength; Nothing gives DBNull when Nullable, else "".</summary>
        Friend Shared Function Limit(Value As String, MaxLength As Integer, Nullable As Boolean) As Object
            If Value Is Nothing Then Return If(Nullable, CObj(DBNull.Value), "")
            Return If(Value.Length > MaxLength, Value.Substring(0, MaxLength), Value)
        End Function

        ''' <summary>An nvarchar(Size) parameter holding Value (see Limit).</summary>
        Public Shared Function AsSqlParameter(Name As String, Value As String, Size As Integer, Nullable As Boolean) As SqlParameter
            Return New SqlParameter(Name, SqlDbType.NVarChar, Size) With {.Value = Limit(Value, Size, Nullable), .IsNullable = Nullable}
        End Function

        ''' <summary>The SQL literal N'...' of Value cut to MaxLength; NULL (when Nullable) or '' for Nothing.</summary>
        Public Shared Function AsValueString(Value As String, MaxLength As Integer, Nullable As Boolean) As String
            Dim v As Object = Limit(Value, MaxLength, Nullable)
            If Convert.IsDBNull(v) Then Return "NULL"
            Return "N'" & CStr(v).Replace("'", "''") & "'"
        End Function
    End Class

    ''' <summary>
    ''' One SQL Server Compact database connection and the statement helpers the stores' managers call
    ''' (they inherit this class).
    ''' </summary>
    Public Class SqlCeConnectionManager
        Private mConnection As SqlCeConnection

        ''' <summary>Opens the database; a failure is logged and leaves IsOpen False.</summary>
        Public Sub OpenDatabase(ConnectionString As String)
            CloseDatabase()
            Try
                mConnection = New SqlCeConnection(ConnectionString)
                mConnection.Open()
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "Unable to open database {0}: {1}", ConnectionString, ex.Message)
            End Try
        End Sub

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return mConnection IsNot Nothing AndAlso mConnection.State = ConnectionState.Open
            End Get
        End Property

        Public Sub CloseDatabase()
            If mConnection IsNot Nothing Then mConnection.Close()
            mConnection = Nothing
        End Sub

        Private Function Command(Sql As String) As SqlCeCommand
            Return New SqlCeCommand(Sql, mConnection)
        End Function

        Public Function ExecuteQuery(Sql As String) As SqlCeDataReader
            Return Command(Sql).ExecuteReader()
        End Function

        ''' <summary>The number of rows affected.</summary>
        Public Function ExecuteNonQuery(Sql As String) As Integer
            Return Command(Sql).ExecuteNonQuery()
        End Function

        ''' <summary>The first column of the first row as Integer; 0 when there is none or the query fails.</summary>
        Public Function ExecuteSingleIntegerQuery(Sql As String) As Integer
            Try
                Return SqlConnectionManager.GetIntegerValue(Command(Sql).ExecuteScalar(), 0)
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "Query failed: {0}: {1}", Sql, ex.Message)
                Return 0
            End Try
        End Function

        Public Function ExecuteCountQuery(Sql As String) As Integer
            Return ExecuteSingleIntegerQuery(Sql)
        End Function

        ''' <summary>The SQL literal '...' of Value cut to MaxLength; NULL (when Nullable) or '' for Nothing.</summary>
        Public Shared Function AsValueString(Value As String, MaxLength As Integer, Nullable As Boolean) As String
            Dim v As Object = SqlConnectionManager.Limit(Value, MaxLength, Nullable)
            If Convert.IsDBNull(v) Then Return "NULL"
            Return "'" & CStr(v).Replace("'", "''") & "'"
        End Function

        Public Shared Function AsValueString(Value As Integer) As String
            Return Value.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The ISO 8601 literal of Value; NULL for Nothing (Date.MinValue) when Nullable.</summary>
        Public Shared Function AsValueString(Value As Date, SqlTypeName As String, Nullable As Boolean) As String
            If Nullable AndAlso Value = Date.MinValue Then Return "NULL"
            Return "'" & Value.ToString("yyyy-MM-ddTHH:mm:ss.fff", CultureInfo.InvariantCulture) & "'"
        End Function

        Public Shared Function AsValueString(Value As Date, SqlType As SqlDbType, Nullable As Boolean) As String
            Return AsValueString(Value, SqlType.ToString(), Nullable)
        End Function

        Public Shared Function GetStringValue(Value As Object, DefaultValue As String, Optional Trim As Boolean = False) As String
            Return SqlConnectionManager.GetStringValue(Value, DefaultValue, Trim)
        End Function

        Public Shared Function GetIntegerValue(Value As Object, DefaultValue As Integer) As Integer
            Return SqlConnectionManager.GetIntegerValue(Value, DefaultValue)
        End Function

        Public Shared Function GetDateValue(Value As Object, DefaultValue As Date) As Date
            Return SqlConnectionManager.GetDateValue(Value, DefaultValue)
        End Function

        ''' <summary>A string parameter holding Value (see SqlConnectionManager.Limit).</summary>
        Public Shared Function AsSqlParameter(Name As String, Value As String, Size As Integer, Nullable As Boolean) As SqlCeParameter
            Return New SqlCeParameter(Name, SqlConnectionManager.Limit(Value, Size, Nullable)) With {.Size = Size, .IsNullable = Nullable}
        End Function
    End Class

    ''' <summary>One ODBC connection, reopened on demand.</summary>
    Public Class ODBCConnectionManager
        Private mConnection As OdbcConnection

        Public Function ISConnected() As Boolean
            Return mConnection IsNot Nothing AndAlso mConnection.State = ConnectionState.Open
        End Function

        ''' <summary>Closes the connection and opens a new one on ConnectionString; a failure is logged.</summary>
        Public Sub ReOpenConn(ConnectionString As String)
            Try
                If mConnection IsNot Nothing Then mConnection.Close()
                mConnection = New OdbcConnection(ConnectionString)
                mConnection.Open()
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "Unable to open the ODBC connection: {0}", ex.Message)
            End Try
        End Sub
    End Class

    Public Class Misc

        ''' <summary>ConnectionString with its connect timeout set to Seconds.</summary>
        Public Shared Function SetSqlConnectTimeout(ConnectionString As String, Seconds As Integer) As String
            Return New SqlConnectionStringBuilder(ConnectionString) With {.ConnectTimeout = Seconds}.ConnectionString
        End Function

        Public Shared Function CopyTable(Source As IDbConnection, SelectSql As String, Destination As IDbConnection, DestinationTable As String) As Boolean
            Return BulkCopyTable(Source, SelectSql, Destination, DestinationTable, 30, 0)
        End Function

        ''' <summary>
        ''' Replaces the rows of DestinationTable with the rows SelectSql gives on Source, matching columns
        ''' by name, in one transaction on Destination. Connections are opened if closed and closed again.
        ''' False (logged) on failure. BatchSize is not needed by this replacement.
        ''' </summary>
        Public Shared Function BulkCopyTable(Source As IDbConnection, SelectSql As String, Destination As IDbConnection, DestinationTable As String, TimeoutSeconds As Integer, BatchSize As Integer) As Boolean
            Dim OpenedSource As Boolean = Source.State = ConnectionState.Closed
            Dim OpenedDestination As Boolean = Destination.State = ConnectionState.Closed
            Dim Transaction As IDbTransaction = Nothing
            Try
                If OpenedSource Then Source.Open()
                If OpenedDestination Then Destination.Open()
                Dim Query As IDbCommand = Source.CreateCommand()
                Query.CommandText = SelectSql
                Query.CommandTimeout = TimeoutSeconds
                Using Reader As IDataReader = Query.ExecuteReader()
                    Transaction = Destination.BeginTransaction()
                    Dim Delete As IDbCommand = Destination.CreateCommand()
                    Delete.Transaction = Transaction
                    Delete.CommandText = "DELETE FROM [" & DestinationTable & "]"
                    Delete.ExecuteNonQuery()
                    Dim Insert As IDbCommand = Destination.CreateCommand()
                    Insert.Transaction = Transaction
                    Dim Names As New List(Of String)
                    For i As Integer = 0 To Reader.FieldCount - 1
                        Names.Add("[" & Reader.GetName(i) & "]")
                        Dim Param As IDbDataParameter = Insert.CreateParameter()
                        Param.ParameterName = "@p" & i
                        Insert.Parameters.Add(Param)
                    Next
                    Insert.CommandText = String.Format("INSERT INTO [{0}] ({1}) VALUES (@p{2})", DestinationTable, String.Join(",", Names), String.Join(",@p", Enumerable.Range(0, Names.Count)))
                    Do While Reader.Read()
                        For i As Integer = 0 To Reader.FieldCount - 1
                            CType(Insert.Parameters(i), IDataParameter).Value = Reader.GetValue(i)
                        Next
                        Insert.ExecuteNonQuery()
                    Loop
                    Transaction.Commit()
                End Using
                Return True
            Catch ex As Exception
                If Transaction IsNot Nothing Then Transaction.Rollback()
                AppLogger.LogMsg(LogLevel.Error, "Copy into table {0} failed: {1}", DestinationTable, ex.Message)
                Return False
            Finally
                If OpenedSource Then Source.Close()
                If OpenedDestination Then Destination.Close()
            End Try
        End Function

    End Class

End Namespace
