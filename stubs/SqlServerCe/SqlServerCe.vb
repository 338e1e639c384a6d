' Stand-in for SQL Server Compact (System.Data.SqlServerCe): the engine, connection, command, parameter,
' reader and transaction classes that CabineTRACK's parts call, each handing on to SQLite through
' Mono.Data.Sqlite. A database is one SQLite file at the connection string's Data Source; command
' text goes through TSql.ToSqlite first.
Imports System.Collections
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeEngine
        Implements IDisposable

        Private ReadOnly mConnectionString As String

        Public Sub New(ConnectionString As String)
            mConnectionString = ConnectionString
        End Sub

        ''' <summary>Creates the empty database file; throws if it exists, as SQL Server Compact does.</summary>
        Public Sub CreateDatabase()
            Dim FilePath As String = SqlCeConnection.FilePath(mConnectionString)
            ' An existing file ends in an IOException here, whereas SQL Server Compact throws a
            ' SqlCeException; the file made is an empty SQLite database rather than a Compact one.
            If File.Exists(FilePath) Then Throw New IOException("The database file already exists: " & FilePath)
            SqliteConnection.CreateFile(FilePath)
        End Sub

        ''' <summary>Nothing to release: the engine keeps no file open.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SqlCeConnection
        Inherits DbConnection

        Friend ReadOnly Inner As New SqliteConnection()
        Private mConnectionString As String

        Public Sub New()
        End Sub

        Public Sub New(ConnectionString As String)
            Me.ConnectionString = ConnectionString
        End Sub

        Friend Shared Function FilePath(ConnectionString As String) As String
            Dim Builder As New DbConnectionStringBuilder() With {.ConnectionString = ConnectionString}
            Return CStr(Builder("Data Source"))
        End Function

        ''' <summary>Opening a missing file fails, as in SQL Server Compact (SqlCeEngine creates it).</summary>
        Public Overrides Property ConnectionString As String
            Get
                Return mConnectionString
            End Get
            Set(value As String)
                mConnectionString = value
                ' Only Data Source reaches SQLite, so keys such as Password or Max Database Size
                ' are dropped, while SQL Server Compact applies them.
                Inner.ConnectionString = "Data Source=" & FilePath(value) & ";FailIfMissing=True"
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String = ""
        Public Overrides ReadOnly Property DataSource As String
            Get
                Return FilePath(mConnectionString)
            End Get
        End Property
        Public Overrides ReadOnly Property ServerVersion As String = "4.0"
        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Public Overrides Sub Open()
            Inner.Open()
        End Sub

        Public Overrides Sub Close()
            Inner.Close()
        End Sub

        Public Shadows Function CreateCommand() As SqlCeCommand
            Return New SqlCeCommand() With {.Connection = Me}
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return CreateCommand()
        End Function

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            ' The isolationLevel argument is ignored and the transaction runs at SQLite's own
            ' level, while SQL Server Compact begins it at the level asked for.
            Return New SqlCeTransaction(Me, Inner.BeginTransaction())
        End Function
    End Class

    Public Class SqlCeTransaction
        Inherits DbTransaction

        Private ReadOnly mConnection As SqlCeConnection
        Friend ReadOnly Inner As SqliteTransaction

        Friend Sub New(Connection As SqlCeConnection, Inner As SqliteTransaction)
            mConnection = Connection
            Me.Inner = Inner
        End Sub

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return mConnection
            End Get
        End Property
        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return Inner.IsolationLevel
            End Get
        End Property

        Public Overrides Sub Commit()
            Inner.Commit()
        End Sub

        Public Overrides Sub Rollback()
            Inner.Rollback()
        End Sub
    End Class

    Public Class SqlCeCommand
        Inherits DbCommand

        Private ReadOnly mParameters As New SqlCeParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(CommandText As String, Connection As SqlCeConnection)
            Me.CommandText = CommandText
            Me.Connection = Connection
        End Sub

        Public Overrides Property CommandText As String
        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean
        Public Overrides Property UpdatedRowSource As UpdateRowSource
        Public Shadows Property Connection As SqlCeConnection
        Public Shadows Property Transaction As SqlCeTransaction

        Public Shadows ReadOnly Property Parameters As SqlCeParameterCollection
            Get
                Return mParameters
            End Get
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return Connection
            End Get
            Set(value As DbConnection)
                Connection = CType(value, SqlCeConnection)
            End Set
        End Property
        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return Transaction
            End Get
            Set(value As DbTransaction)
                Transaction = CType(value, SqlCeTransaction)
            End Set
        End Property
        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return mParameters
            End Get
        End Property

        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Sub Prepare()
        End Sub

        Protected Overrides Function CreateDbParameter() As DbParameter
            Return New SqlCeParameter()
        End Function

        ''' <summary>The SQLite command for this one: translated text, same parameters and transaction.</summary>
        Private Function ToSqlite() As SqliteCommand
            ' CommandType is never consulted, so a TableDirect command runs its CommandText as
            ' SQL, while SQL Server Compact opens the named table. A command with no Connection
            ' fails here with a NullReferenceException rather than the InvalidOperationException
            ' SQL Server Compact gives.
            Dim Cmd As New SqliteCommand(TSql.ToSqlite(CommandText), Connection.Inner) With {.CommandTimeout = CommandTimeout}
            If Transaction IsNot Nothing Then Cmd.Transaction = Transaction.Inner
            For Each Param As DbParameter In mParameters
                Cmd.Parameters.Add(New SqliteParameter(Param.ParameterName, Param.Value))   ' its type follows the value
            Next
            Return Cmd
        End Function

        Public Shadows Function ExecuteReader() As SqlCeDataReader
            Return New SqlCeDataReader(ToSqlite().ExecuteReader())
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Return New SqlCeDataReader(ToSqlite().ExecuteReader(behavior))
        End Function

        Public Overrides Function ExecuteNonQuery() As Integer
            Using Cmd As SqliteCommand = ToSqlite()
                Return Cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Overrides Function ExecuteScalar() As Object
            Using Cmd As SqliteCommand = ToSqlite()
                Return Cmd.ExecuteScalar()
            End Using
        End Function
    End Class

    Public Class SqlCeParameter
        Inherits DbParameter

        Public Sub New()
        End Sub

        Public Sub New(ParameterName As String, Value As Object)
            Me.ParameterName = ParameterName
            Me.Value = Value
        End Sub

        Public Overrides Property DbType As DbType = DbType.String
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property ParameterName As String
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumn As String
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object

        Public Overrides Sub ResetDbType()
            DbType = DbType.String
        End Sub
    End Class

    Public Class SqlCeParameterCollection
        Inherits DbParameterCollection

        Private ReadOnly mItems As New List(Of DbParameter)

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return mItems.Count
            End Get
        End Property
        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return mItems
            End Get
        End Property

        Public Overrides Function Add(value As Object) As Integer
            mItems.Add(CType(value, DbParameter))
            Return mItems.Count - 1
        End Function
        Public Overrides Sub AddRange(values As Array)
            For Each Item As Object In values
                Add(Item)
            Next
        End Sub
        Public Overrides Sub Clear()
            mItems.Clear()
        End Sub
        Public Overrides Function Contains(value As Object) As Boolean
            Return mItems.Contains(TryCast(value, DbParameter))
        End Function
        Public Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function
        Public Overrides Sub CopyTo(array As Array, index As Integer)
            CType(mItems, ICollection).CopyTo(array, index)
        End Sub
        Public Overrides Function GetEnumerator() As IEnumerator
            Return mItems.GetEnumerator()
        End Function
        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return mItems(index)
        End Function
        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            Return mItems(IndexOf(parameterName))
        End Function
        Public Overrides Function IndexOf(value As Object) As Integer
            Return mItems.IndexOf(TryCast(value, DbParameter))
        End Function
        Public Overrides Function IndexOf(parameterName As String) As Integer
            Return mItems.FindIndex(Function(p) String.Equals(p.ParameterName, parameterName, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Overrides Sub Insert(index As Integer, value As Object)
            mItems.Insert(index, CType(value, DbParameter))
        End Sub
        Public Overrides Sub Remove(value As Object)
            mItems.Remove(CType(value, DbParameter))
        End Sub
        Public Overrides Sub RemoveAt(index As Integer)
            mItems.RemoveAt(index)
        End Sub
        Public Overrides Sub RemoveAt(parameterName As String)
            mItems.RemoveAt(IndexOf(parameterName))
        End Sub
        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            mItems(index) = value
        End Sub
        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            mItems(IndexOf(parameterName)) = value
        End Sub
    End Class

    Public Class SqlCeDataReader
        Inherits DbDataReader

        Private ReadOnly Inner As SqliteDataReader

        Friend Sub New(Inner As SqliteDataReader)
            Me.Inner = Inner
        End Sub

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return Inner.Depth
            End Get
        End Property
        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return Inner.FieldCount
            End Get
        End Property
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return Inner.HasRows
            End Get
        End Property
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return Inner.IsClosed
            End Get
        End Property
        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return Inner.RecordsAffected
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return Inner(ordinal)
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return Inner(name)
            End Get
        End Property

        Public Overrides Sub Close()
            Inner.Close()
        End Sub
        Public Overrides Function Read() As Boolean
            Return Inner.Read()
        End Function
        Public Overrides Function NextResult() As Boolean
            Return Inner.NextResult()
        End Function
        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return Inner.GetBoolean(ordinal)
        End Function
        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return Inner.GetByte(ordinal)
        End Function
        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Return Inner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return Inner.GetChar(ordinal)
        End Function
        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Return Inner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return Inner.GetDataTypeName(ordinal)
        End Function
        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return Inner.GetDateTime(ordinal)
        End Function
        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return Inner.GetDecimal(ordinal)
        End Function
        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return Inner.GetDouble(ordinal)
        End Function
        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function
        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Return Inner.GetFieldType(ordinal)
        End Function
        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return Inner.GetFloat(ordinal)
        End Function
        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return Inner.GetGuid(ordinal)
        End Function
        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return Inner.GetInt16(ordinal)
        End Function
        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return Inner.GetInt32(ordinal)
        End Function
        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return Inner.GetInt64(ordinal)
        End Function
        Public Overrides Function GetName(ordinal As Integer) As String
            Return Inner.GetName(ordinal)
        End Function
        Public Overrides Function GetOrdinal(name As String) As Integer
            Return Inner.GetOrdinal(name)
        End Function
        Public Overrides Function GetString(ordinal As Integer) As String
            Return Inner.GetString(ordinal)
        End Function
        Public Overrides Function GetValue(ordinal As Integer) As Object
            Return Inner.GetValue(ordinal)
        End Function
        Public Overrides Function GetValues(values() As Object) As Integer
            Return Inner.GetValues(values)
        End Function
        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return Inner.IsDBNull(ordinal)
        End Function
    End Class

End Namespace
