' Part of the SQL Server stand-in (stands in for SQL Server, which can't be had here): runs one T-SQL
' batch of a client connection on that connection's SQLite database. It handles the batch-level forms
' itself (SET NOCOUNT, other SET options, DECLARE, SET @v =, SELECT @v =, IF [NOT] EXISTS / IF ... ELSE,
' BEGIN ... END, BEGIN TRAN / COMMIT / ROLLBACK, RETURN n) and hands every other statement, translated
' by TSqlTranslator, to SQLite.

Friend Enum ColKind
    Int
    BigInt
    Bit
    Float
    DecimalNum
    DateTime
    Text
    Binary
End Enum

Friend Class ColumnInfo
    Public Name As String
    Public Kind As ColKind
    Public Precision As Byte = 38
    Public Scale As Byte
    Public Max As Boolean   ' nvarchar(max)/varbinary(max)
End Class

Friend Class ResultSet
    Public Columns As New List(Of ColumnInfo)
    Public Rows As New List(Of Object())
End Class

''' <summary>The end of one statement: its row count (-1: none to tell) and SQL Server's command code.</summary>
Friend Class StatementDone
    Public Count As Long
    Public CurCmd As Integer
End Class

''' <summary>A transaction began (8), committed (9) or rolled back (10): an ENVCHANGE for the client.</summary>
Friend Class TranChange
    Public Kind As Byte
    Public Id As Long
End Class

''' <summary>What a batch produced, in order, and how it ended.</summary>
Friend Class Outcome
    Public Items As New List(Of Object)
    Public ReturnStatus As Integer
    Public [Error] As TSqlError
End Class

''' <summary>The SQLite side of one client connection.</summary>
Friend Class SqlSession
    Implements IDisposable

    Public ReadOnly Db As SqliteConnection
    Public NoCount As Boolean
    Public TranCount As Integer
    Public TranId As Long
    Private Vars As Dictionary(Of String, Object)
    Private Result As Outcome
    Private Returned As Boolean
    Private RowCount As Long

    Public Sub New(file As String)
        ' WAL lets the other connections read while one writes; every open sets the journal mode.
        Db = New SqliteConnection("Data Source=" & file & ";Version=3;Default Timeout=30;Journal Mode=WAL")
        Db.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If TranCount > 0 Then Exec("ROLLBACK")
        Catch ex As SqliteException
        End Try
        Db.Dispose()
    End Sub

    Private Sub Exec(sql As String)
        Using cmd = Db.CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A pooled connection taken again (the RESETCONNECTION bit): back to a fresh session.</summary>
    Public Sub Reset(keepTransaction As Boolean)
        ' Only NOCOUNT and the transaction are reset here; SQL Server's reset of a pooled
        ' connection also drops the connection's temporary tables and restores its other SET
        ' options.
        NoCount = False
        If Not keepTransaction AndAlso TranCount > 0 Then Exec("ROLLBACK") : TranCount = 0
    End Sub

    Public Sub BeginTran(o As Outcome)
        TranCount += 1
        If TranCount > 1 Then Return ' nested: only the outermost one counts, as in SQL Server
        ' BEGIN IMMEDIATE takes SQLite's write lock on the file at once, so no other connection
        ' can write until COMMIT or ROLLBACK; SQL Server's BEGIN TRANSACTION locks nothing by
        ' itself, only what the later statements touch.
        Exec("BEGIN IMMEDIATE")
        TranId += 1
        o.Items.Add(New TranChange With {.Kind = 8, .Id = TranId})
    End Sub

    Public Sub CommitTran(o As Outcome)
        If TranCount = 0 Then Throw New TSqlError(3902, 16, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        TranCount -= 1
        If TranCount > 0 Then Return
        Exec("COMMIT")
        o.Items.Add(New TranChange With {.Kind = 9, .Id = TranId})
    End Sub

    Public Sub RollbackTran(o As Outcome)
        If TranCount = 0 Then Throw New TSqlError(3903, 16, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        Exec("ROLLBACK")
        TranCount = 0
        o.Items.Add(New TranChange With {.Kind = 10, .Id = TranId})
    End Sub

    ''' <summary>Runs a batch; variables holds the RPC's parameters (lower-case names without @) and
    ''' gets the values of output parameters back.</summary>
    Public Function Run(sql As String, variables As Dictionary(Of String, Object)) As Outcome
        Vars = variables
        Result = New Outcome
        Returned = False
        ' Any error ends the whole batch here, and the outcome keeps only what ran before it; in
        ' SQL Server many errors, such as a constraint violation, end just the failing statement
        ' and the batch goes on.
        Try
            Dim p As New Parser(TSqlTranslator.Tokenize(sql))
            RunList(p.ParseList(False))
        Catch ex As TSqlError
            Result.Error = ex
        Catch ex As SqliteException
            Result.Error = MapError(ex)
        End Try
        Return Result
    End Function

    Private Shared Function MapError(ex As SqliteException) As TSqlError
        Dim lines = ex.Message.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim msg = lines(lines.Length - 1).Trim()
        If msg.Contains("syntax error") Then Return New TSqlError(102, 15, "Incorrect syntax: " & msg)
        If msg.StartsWith("no such table") Then Return New TSqlError(208, 16, "Invalid object name: " & msg)
        If msg.StartsWith("no such column") Then Return New TSqlError(207, 16, "Invalid column name: " & msg)
        If msg.Contains("UNIQUE constraint") Then Return New TSqlError(2627, 14, "Violation of UNIQUE KEY constraint: " & msg)
        If msg.Contains("NOT NULL constraint") Then Return New TSqlError(515, 16, "Cannot insert the value NULL: " & msg)
        If msg.Contains("already exists") Then Return New TSqlError(2714, 16, "There is already an object of that name: " & msg)
        ' Any other SQLite error is reported as number 50000, which SQL Server uses for messages
        ' raised with RAISERROR text, not for its own engine errors.
        Return New TSqlError(50000, 16, msg)
    End Function

    Private Sub RunList(list As List(Of Statement))
        For Each s In list
            If Returned Then Return
            If s.Block IsNot Nothing Then
                RunList(s.Block)
            ElseIf s.Condition IsNot Nothing Then
                If CLng(If(Eval(s.Condition, "CASE WHEN ", " THEN 1 ELSE 0 END"), 0L)) = 1 Then
                    RunList(New List(Of Statement) From {s.ThenPart})
                ElseIf s.ElsePart IsNot Nothing Then
                    RunList(New List(Of Statement) From {s.ElsePart})
                End If
            Else
                RunSimple(s.Tokens)
            End If
        Next
    End Sub

    Private Sub RunSimple(t As List(Of Tok))
        Dim rest = t.Skip(1).ToList()
        Select Case t(0).Upper()
            Case "SET"
                If rest.Count > 2 AndAlso rest(0).Kind = TokKind.Var AndAlso rest(1).IsOp("=") Then
                    SetVar(rest(0).Text, Eval(rest.Skip(2).ToList()))
                ElseIf rest.Count > 1 AndAlso rest(0).IsWord("NOCOUNT") Then
                    NoCount = rest(1).IsWord("ON")
                End If ' other SET options mean nothing to SQLite
                Return
            Case "DECLARE"
                For Each d In TSqlTranslator.SplitTopLevel(rest)
                    If d.Count = 0 OrElse d(0).Kind <> TokKind.Var Then Throw New TSqlError(102, 15, "Incorrect syntax near 'DECLARE'.")
                    Dim eq = d.FindIndex(Function(k) k.IsOp("="))
                    ' A second DECLARE of the same name just overwrites the value here, and the
                    ' declared type is dropped, so the variable holds SQLite's value as it is; SQL
                    ' Server rejects a redeclared name and converts the value to the declared
                    ' type.
                    Vars(d(0).Text) = If(eq > 0, Eval(d.Skip(eq + 1).ToList()), Nothing)
                Next
                Return
            Case "RETURN"
                Result.ReturnStatus = If(rest.Count > 0, CInt(If(Eval(rest), 0L)), 0)
                Returned = True
                Return
            Case "BEGIN"
                BeginTran(Result)
                Return
            Case "COMMIT"
                CommitTran(Result)
                Return
            Case "ROLLBACK"
                RollbackTran(Result)
                Return
            Case "SELECT"
                If rest.Count > 1 AndAlso rest(0).Kind = TokKind.Var AndAlso rest(1).IsOp("=") Then
                    SelectAssign(rest)
                    Return
                End If
        End Select
        Dim rs = Query(TSqlTranslator.ToSqlite(t, AddressOf SysVar), t, t(0).Upper())
        If rs IsNot Nothing Then Result.Items.Add(rs)
    End Sub

    ' SELECT @a = x, @b = y [FROM ...]: the variables get the values of the last row.
    Private Sub SelectAssign(rest As List(Of Tok))
        Dim fromAt = rest.Count
        Dim depth = 0
        For i = 0 To rest.Count - 1
            If rest(i).IsOp("(") Then depth += 1
            If rest(i).IsOp(")") Then depth -= 1
            If depth = 0 AndAlso rest(i).IsWord("FROM") Then fromAt = i : Exit For
        Next
        Dim names As New List(Of String)
        Dim q As New List(Of Tok) From {New Tok(TokKind.Word, "SELECT")}
        For Each item In TSqlTranslator.SplitTopLevel(rest.Take(fromAt).ToList())
            If item.Count < 3 OrElse item(0).Kind <> TokKind.Var OrElse Not item(1).IsOp("=") Then
                Throw New TSqlError(141, 15, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.")
            End If
            names.Add(item(0).Text)
            If names.Count > 1 Then q.Add(New Tok(TokKind.Op, ","))
            q.AddRange(item.Skip(2))
        Next
        q.AddRange(rest.Skip(fromAt))
        Dim rs = Query(TSqlTranslator.ToSqlite(q, AddressOf SysVar), q, "SELECT", keep:=False)
        For Each row In rs.Rows
            For c = 0 To names.Count - 1
                SetVar(names(c), row(c))
            Next
        Next
    End Sub

    Private Sub SetVar(name As String, value As Object)
        If Not Vars.ContainsKey(name) Then Throw New TSqlError(137, 15, "Must declare the scalar variable ""@" & name & """.")
        Vars(name) = value
    End Sub

    Private Function SysVar(name As String) As String
        Select Case name
            Case "ROWCOUNT" : Return RowCount.ToString(CultureInfo.InvariantCulture)
            Case "TRANCOUNT" : Return TranCount.ToString(CultureInfo.InvariantCulture)
            ' @@ERROR is always 0 here; in SQL Server it holds the last statement's error number,
            ' though here any error ends the batch before a later statement could read it.
            Case "ERROR" : Return "0"
            Case Else : Throw New TSqlError(137, 15, "Must declare the scalar variable ""@@" & name & """.")
        End Select
    End Function

    ''' <summary>The value of a T-SQL expression (Nothing for NULL), worked out by SQLite.</summary>
    Private Function Eval(expr As List(Of Tok), Optional before As String = "", Optional after As String = "") As Object
        Dim sql = "SELECT " & before & TSqlTranslator.ToSqlite(expr, AddressOf SysVar) & after
        Dim rs = Query(sql, expr, "SELECT", keep:=False)
        Return If(rs.Rows.Count > 0, rs.Rows(0)(0), Nothing)
    End Function

    ''' <summary>
    ''' Runs one SQLite statement with the variables it names. Gives its result set (or Nothing when it
    ''' returns no rows) and adds the statement's end to the outcome when keep is set.
    ''' </summary>
    Private Function Query(sql As String, source As List(Of Tok), verb As String, Optional keep As Boolean = True) As ResultSet
        Using cmd = Db.CreateCommand()
            cmd.CommandText = sql
            For Each name In source.Where(Function(k) k.Kind = TokKind.Var).Select(Function(k) k.Text).Distinct()
                If Not Vars.ContainsKey(name) Then Throw New TSqlError(137, 15, "Must declare the scalar variable ""@" & name & """.")
                cmd.Parameters.Add(New SqliteParameter(TSqlTranslator.ParamName(name), ToSqliteValue(Vars(name))))
            Next
            Using r = cmd.ExecuteReader()
                Dim rs As ResultSet = Nothing
                If r.FieldCount > 0 Then
                    rs = New ResultSet
                    Dim declared(r.FieldCount - 1) As String
                    For c = 0 To r.FieldCount - 1
                        rs.Columns.Add(New ColumnInfo With {.Name = r.GetName(c)})
                        declared(c) = If(r.GetDataTypeName(c), "")
                    Next
                    While r.Read()
                        Dim row(r.FieldCount - 1) As Object
                        For c = 0 To r.FieldCount - 1
                            row(c) = ReadValue(r, c)
                        Next
                        rs.Rows.Add(row)
                    End While
                    For c = 0 To rs.Columns.Count - 1
                        TypeColumn(rs, c, declared(c))
                    Next
                End If
                Dim cmdCode = 0
                Select Case verb
                    Case "SELECT" : cmdCode = &HC1
                    Case "INSERT" : cmdCode = &HC3
                    Case "DELETE" : cmdCode = &HC4
                    Case "UPDATE" : cmdCode = &HC5
                End Select
                Dim count As Long = If(rs IsNot Nothing, rs.Rows.Count, If(cmdCode <> 0, r.RecordsAffected, -1))
                If count >= 0 Then RowCount = count
                If keep Then Result.Items.Add(New StatementDone With {.Count = If(NoCount, -1, count), .CurCmd = cmdCode})
                Return rs
            End Using
        End Using
    End Function

    Private Shared Function ReadValue(r As SqliteDataReader, c As Integer) As Object
        If r.IsDBNull(c) Then Return Nothing
        Try
            Return r.GetValue(c)
        Catch ex As Exception   ' a value that does not fit its declared type (a text in a datetime column)
            Try
                Return r.GetString(c)
            Catch ex2 As Exception
                Return Nothing
            End Try
        End Try
    End Function

    Public Shared Function ToSqliteValue(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        If TypeOf v Is Decimal Then
            Dim d = CDec(v)
            If d = Decimal.Truncate(d) AndAlso Math.Abs(d) < Long.MaxValue Then Return CLng(d)
            Return CDbl(d)
        End If
        Return v
    End Function

    ' Gives a column the SQL Server type its declared SQLite type names (else what its values are) and
    ' turns the values into that type; a column whose values don't fit becomes text.
    Private Shared Sub TypeColumn(rs As ResultSet, c As Integer, declared As String)
        Dim col = rs.Columns(c)
        Dim d = declared.ToUpperInvariant().Replace("[", "").Replace("]", "").Replace("""", "")
        Dim values = rs.Rows.Select(Function(row) row(c)).Where(Function(v) v IsNot Nothing).ToList()
        If d = "" Then
            If values.Count = 0 OrElse values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer) Then
                col.Kind = ColKind.Int
            ElseIf values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Double) Then
                col.Kind = ColKind.Float
            ElseIf values.All(Function(v) TypeOf v Is String AndAlso RegularExpressions.Regex.IsMatch(CStr(v), "^\d{4}-\d\d-\d\d \d\d:\d\d:\d\d(\.\d+)?$")) Then
                col.Kind = ColKind.DateTime
            ElseIf values.All(Function(v) TypeOf v Is Byte()) Then
                col.Kind = ColKind.Binary
            Else
                col.Kind = ColKind.Text
            End If
        ElseIf d.Contains("BIGINT") Then
            col.Kind = ColKind.BigInt
        ElseIf d.Contains("INT") Then
            col.Kind = ColKind.Int
        ElseIf d.StartsWith("BIT") Then
            col.Kind = ColKind.Bit
        ElseIf d.Contains("DEC") OrElse d.Contains("NUMERIC") OrElse d.Contains("MONEY") Then
            col.Kind = ColKind.DecimalNum
            Dim m = RegularExpressions.Regex.Match(d, "\(\s*(\d+)\s*(?:,\s*(\d+)\s*)?\)")
            col.Precision = CByte(If(m.Success, Math.Min(38, CInt(m.Groups(1).Value)), If(d.Contains("MONEY"), 19, 18)))
            ' Scale is capped at 20 here, while SQL Server allows any scale up to the precision,
            ' which is at most 38.
            col.Scale = CByte(If(m.Success AndAlso m.Groups(2).Success, Math.Min(20, CInt(m.Groups(2).Value)), If(d.Contains("MONEY"), 4, 0)))
        ElseIf d.Contains("REAL") OrElse d.Contains("FLOA") OrElse d.Contains("DOUB") Then
            col.Kind = ColKind.Float
        ElseIf d.Contains("DATE") OrElse d.Contains("TIME") Then
            col.Kind = ColKind.DateTime
        ElseIf d.Contains("BLOB") OrElse d.Contains("BINARY") OrElse d.Contains("IMAGE") Then
            col.Kind = ColKind.Binary
        Else
            col.Kind = ColKind.Text
        End If
        If col.Kind = ColKind.Int AndAlso values.Any(Function(v) (TypeOf v Is Long OrElse TypeOf v Is Integer) AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue)) Then
            col.Kind = ColKind.BigInt
        End If
        Try
            For Each row In rs.Rows
                row(c) = ConvertTo(col.Kind, row(c), col.Scale)
            Next
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            col.Kind = ColKind.Text
            For Each row In rs.Rows
                row(c) = ConvertTo(ColKind.Text, row(c), 0)
            Next
        End Try
        If col.Kind = ColKind.Text Then col.Max = values.Any(Function(v) CStr(ConvertTo(ColKind.Text, v, 0)).Length > 4000)
        If col.Kind = ColKind.Binary Then col.Max = values.Any(Function(v) CType(v, Byte()).Length > 8000)
    End Sub

    ''' <summary>A value as the .NET type that goes with kind (Nothing stays Nothing).</summary>
    Public Shared Function ConvertTo(kind As ColKind, v As Object, scale As Integer) As Object
        If v Is Nothing Then Return Nothing
        Dim inv = CultureInfo.InvariantCulture
        Select Case kind
            Case ColKind.Int : Return Convert.ToInt32(v, inv)
            Case ColKind.BigInt : Return Convert.ToInt64(v, inv)
            Case ColKind.Bit : Return If(TypeOf v Is String, CStr(v) = "1" OrElse CStr(v).ToLowerInvariant() = "true", Convert.ToInt64(v, inv) <> 0)
            Case ColKind.Float : Return Convert.ToDouble(v, inv)
            Case ColKind.DecimalNum
                Dim dec = Math.Round(Convert.ToDecimal(v, inv), scale)
                Dim check = dec * CDec(Math.Pow(10, scale)) ' throws OverflowException when it can't be sent
                Return dec
            Case ColKind.DateTime : Return If(TypeOf v Is Date, v, Date.Parse(CStr(v), inv))
            Case ColKind.Binary : Return If(TypeOf v Is Byte(), v, Encoding.UTF8.GetBytes(Convert.ToString(v, inv)))
            Case Else
                If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", inv)
                If TypeOf v Is Double Then Return CDbl(v).ToString("R", inv)
                If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
                Return Convert.ToString(v, inv)
        End Select
    End Function

End Class

''' <summary>One statement of a batch: plain tokens, an IF, or a BEGIN ... END block.</summary>
Friend Class Statement
    Public Tokens As List(Of Tok)
    Public Condition As List(Of Tok)
    Public ThenPart As Statement
    Public ElsePart As Statement
    Public Block As List(Of Statement)
End Class

''' <summary>Cuts a batch into statements: at ";" and where a statement keyword starts the next one.</summary>
Friend Class Parser
    Private ReadOnly T As List(Of Tok)
    Private P As Integer

    Public Sub New(tokens As List(Of Tok))
        T = tokens
    End Sub

    Public Function ParseList(inBlock As Boolean) As List(Of Statement)
        Dim list As New List(Of Statement)
        Do
            While P < T.Count AndAlso T(P).IsOp(";")
                P += 1
            End While
            If P >= T.Count Then
                If inBlock Then Throw New TSqlError(102, 15, "Incorrect syntax: BEGIN without END.")
                Return list
            End If
            If T(P).IsWord("END") Then
                If Not inBlock Then Throw New TSqlError(156, 15, "Incorrect syntax near the keyword 'END'.")
                P += 1
                Return list
            End If
            list.Add(ParseOne())
        Loop
    End Function

    Private Function ParseOne() As Statement
        If P >= T.Count Then Throw New TSqlError(102, 15, "Incorrect syntax near the end of the batch.")
        Dim s As New Statement
        If T(P).IsWord("IF") Then
            P += 1
            s.Condition = ReadStatement(True)
            s.ThenPart = ParseOne()
            While P < T.Count AndAlso T(P).IsOp(";")
                P += 1
            End While
            If P < T.Count AndAlso T(P).IsWord("ELSE") Then
                P += 1
                s.ElsePart = ParseOne()
            End If
        ElseIf T(P).IsWord("BEGIN") AndAlso Not (P + 1 < T.Count AndAlso T(P + 1).IsWord("TRAN", "TRANSACTION")) Then
            P += 1
            s.Block = ParseList(True)
        Else
            s.Tokens = ReadStatement(False)
        End If
        If s.Condition IsNot Nothing AndAlso s.Condition.Count = 0 Then Throw New TSqlError(102, 15, "Incorrect syntax near the keyword 'IF'.")
        Return s
    End Function

    ' The tokens up to the end of this statement (or of an IF's condition).
    Private Function ReadStatement(condition As Boolean) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim first = If(condition, "IF", T(P).Upper())
        Dim depth = 0, caseDepth = 0
        Dim seenSelect = False, seenSet = False
        While P < T.Count
            Dim k = T(P)
            If depth = 0 AndAlso (r.Count > 0 OrElse condition) Then
                If k.IsOp(";") Then Exit While
                If k.Kind = TokKind.Word AndAlso StartsStatement(k, If(r.Count > 0, r(r.Count - 1), Nothing), first, caseDepth, seenSelect, seenSet) Then Exit While
            End If
            If k.IsOp("(") Then depth += 1
            If k.IsOp(")") Then depth -= 1
            If k.IsWord("CASE") Then caseDepth += 1
            If k.IsWord("END") AndAlso caseDepth > 0 Then caseDepth -= 1
            If depth = 0 AndAlso k.IsWord("SELECT", "VALUES") AndAlso r.Count > 0 Then seenSelect = True
            If depth = 0 AndAlso k.IsWord("SET") Then seenSet = True
            r.Add(k)
            P += 1
        End While
        Return r
    End Function

    Private Shared Function StartsStatement(k As Tok, prev As Tok, first As String, caseDepth As Integer, seenSelect As Boolean, seenSet As Boolean) As Boolean
        Dim prevWord = If(prev IsNot Nothing, prev.Upper(), "")
        Select Case k.Upper()
            Case "SELECT"
                If prevWord = "UNION" OrElse prevWord = "ALL" OrElse prevWord = "EXCEPT" OrElse prevWord = "INTERSECT" Then Return False
                Return Not ((first = "INSERT" OrElse first = "CREATE" OrElse first = "ALTER" OrElse first = "WITH") AndAlso Not seenSelect)
            Case "SET"
                Return Not (first = "UPDATE" AndAlso Not seenSet) AndAlso prevWord <> "DELETE" AndAlso prevWord <> "UPDATE"
            Case "DELETE", "UPDATE"
                Return prevWord <> "ON"
            Case "IF"
                Return Not {"TABLE", "INDEX", "VIEW", "PROCEDURE", "PROC", "TRIGGER", "FUNCTION"}.Contains(prevWord)
            Case "DROP"
                Return first <> "ALTER"
            Case "ELSE", "END"
                Return caseDepth = 0
            ' WHILE starts a statement but is not run as a loop: RunSimple hands it on like any
            ' other statement, and a BEGIN ... END block after it runs at most once, unlike SQL
            ' Server, which repeats the body while the condition holds.
            Case "INSERT", "CREATE", "ALTER", "RETURN", "DECLARE", "COMMIT", "ROLLBACK", "BEGIN", "WHILE", "TRUNCATE", "EXEC", "EXECUTE", "PRINT", "USE"
                Return True
        End Select
        Return False
    End Function

End Class
