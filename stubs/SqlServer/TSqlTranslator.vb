' Part of the SQL Server stand-in (stands in for SQL Server, which can't be had here): splits T-SQL
' into tokens and turns the few T-SQL forms that CabineTRACK's SQL uses into SQLite's. Nothing more:
' [names], N'text', dbo., TOP (n) -> LIMIT, CONVERT(type, x) -> CAST, text + 'literal' -> ||,
' GETDATE() and friends, ISNULL, LEN, SCOPE_IDENTITY()/@@IDENTITY, (MAX) sizes, IDENTITY(1,1) columns.

Friend Enum TokKind
    Word    ' identifier or keyword
    Quoted  ' [name] or "name"; Text holds the name
    Str     ' 'text' or N'text'; Text holds the text
    Num
    Var     ' @name; Text holds the name in lower case
    SysVar  ' @@name; Text holds the name in upper case
    Op
End Enum

Friend Class Tok
    Public Kind As TokKind
    Public Text As String

    Public Sub New(kind As TokKind, text As String)
        Me.Kind = kind
        Me.Text = text
    End Sub

    Public Function IsWord(ParamArray words() As String) As Boolean
        If Kind <> TokKind.Word Then Return False
        For Each w In words
            If String.Equals(w, Text, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Public Function IsOp(op As String) As Boolean
        Return Kind = TokKind.Op AndAlso Text = op
    End Function

    Public Function Upper() As String
        Return If(Kind = TokKind.Word, Text.ToUpperInvariant(), "")
    End Function
End Class

''' <summary>An error as SQL Server reports it (number, class); it reaches the client as an ERROR token.</summary>
Friend Class TSqlError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public ReadOnly Severity As Byte

    Public Sub New(number As Integer, severity As Byte, message As String)
        MyBase.New(message)
        Me.Number = number
        Me.Severity = severity
    End Sub
End Class

Friend Module TSqlTranslator

    Private ReadOnly TypeNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "bigint", "int", "smallint", "tinyint", "bit", "float", "real", "decimal", "numeric", "money",
        "smallmoney", "datetime", "datetime2", "smalldatetime", "date", "time", "char", "nchar", "varchar",
        "nvarchar", "text", "ntext", "binary", "varbinary", "image", "uniqueidentifier"}

    Private ReadOnly Scanner As New RegularExpressions.Regex(
        "\s+|--[^\n]*|/\*[\s\S]*?(?:\*/|$)|(?<str>[Nn]?'(?:[^']|'')*')|(?<quoted>\[(?:[^\]]|\]\])*\]|""(?:[^""]|"""")*"")|" &
        "(?<sys>@@\w+)|(?<var>@[\w#$@]+)|(?<num>(?:\d+\.?\d*|\.\d+)(?:[eE][-+]?\d+)?)|(?<word>[\p{L}_#][\w#$]*)|(?<op><=|>=|<>|!=|\|\||.)")

    Public Function Tokenize(sql As String) As List(Of Tok)
        Dim toks As New List(Of Tok)
        For Each m As RegularExpressions.Match In Scanner.Matches(sql)
            Dim v = m.Value
            If m.Groups("str").Success Then
                v = v.Substring(v.IndexOf("'"c) + 1)
                toks.Add(New Tok(TokKind.Str, v.Substring(0, v.Length - 1).Replace("''", "'")))
            ElseIf m.Groups("quoted").Success Then
                toks.Add(New Tok(TokKind.Quoted, v.Substring(1, v.Length - 2).Replace(If(v(0) = "["c, "]]", """"""), If(v(0) = "["c, "]", """"))))
            ElseIf m.Groups("sys").Success Then
                toks.Add(New Tok(TokKind.SysVar, v.Substring(2).ToUpperInvariant()))
            ElseIf m.Groups("var").Success Then
                toks.Add(New Tok(TokKind.Var, v.Substring(1).ToLowerInvariant()))
            ElseIf m.Groups("num").Success Then
                toks.Add(New Tok(TokKind.Num, v))
            ElseIf m.Groups("word").Success Then
                toks.Add(New Tok(TokKind.Word, v))
            ElseIf m.Groups("op").Success Then
                If v = "'" OrElse v = "[" OrElse v = """" Then Throw New TSqlError(105, 15, "Unclosed quotation mark after the character string '" & sql.Substring(m.Index + 1) & "'.")
                toks.Add(New Tok(TokKind.Op, v))
            End If ' white space and comments
        Next
        Return toks
    End Function

    ''' <summary>
    ''' SQLite's text for one T-SQL statement. sysVar gives the SQLite text for an @@name (the caller
    ''' knows @@ROWCOUNT and @@TRANCOUNT); @name variables stay as SQLite parameters.
    ''' </summary>
    Public Function ToSqlite(source As List(Of Tok), sysVar As Func(Of String, String)) As String
        Dim t = RewriteColumns(source)
        Dim o As New List(Of String)
        Dim depth = 0
        Dim limits As New Dictionary(Of Integer, String)   ' paren depth -> LIMIT of the SELECT TOP at that depth
        Dim i = 0
        While i < t.Count
            Dim k = t(i)
            Dim prev = If(i > 0, t(i - 1), Nothing)
            Dim nxt = If(i + 1 < t.Count, t(i + 1), Nothing)
            If k.Kind = TokKind.Op Then
                If k.Text = "(" Then
                    ' (MAX) after a type name: SQLite takes a type without a size
                    If nxt IsNot Nothing AndAlso nxt.IsWord("MAX") AndAlso i + 2 < t.Count AndAlso t(i + 2).IsOp(")") Then
                        i += 3
                        Continue While
                    End If
                    depth += 1
                    o.Add("(")
                ElseIf k.Text = ")" Then
                    If limits.ContainsKey(depth) Then o.Add("LIMIT " & limits(depth)) : limits.Remove(depth)
                    depth -= 1
                    o.Add(")")
                ElseIf k.Text = "+" AndAlso ((prev IsNot Nothing AndAlso prev.Kind = TokKind.Str) OrElse (nxt IsNot Nothing AndAlso nxt.Kind = TokKind.Str)) Then
                    o.Add("||")
                Else
                    o.Add(k.Text)
                End If
            ElseIf k.Kind = TokKind.Str Then
                o.Add("'" & k.Text.Replace("'", "''") & "'")
            ElseIf k.Kind = TokKind.Var Then
                o.Add(ParamName(k.Text))
            ElseIf k.Kind = TokKind.SysVar Then
                o.Add(If(k.Text = "IDENTITY", "last_insert_rowid()", sysVar(k.Text)))
            ElseIf k.Kind = TokKind.Num Then
                o.Add(k.Text)
            ElseIf k.Kind <> TokKind.Str AndAlso String.Equals(k.Text, "dbo", StringComparison.OrdinalIgnoreCase) AndAlso nxt IsNot Nothing AndAlso nxt.IsOp(".") Then
                i += 2
                Continue While
            ElseIf k.Kind = TokKind.Quoted Then
                ' a bracketed type after a column name or AS stays a bare type name
                If TypeNames.Contains(k.Text) AndAlso prev IsNot Nothing AndAlso (prev.Kind = TokKind.Quoted OrElse prev.Kind = TokKind.Word) Then
                    o.Add(k.Text)
                Else
                    o.Add("""" & k.Text.Replace("""", """""") & """")
                End If
            ElseIf k.IsWord("TOP") AndAlso prev IsNot Nothing AndAlso prev.IsWord("SELECT", "DISTINCT", "ALL") Then
                Dim e = If(nxt IsNot Nothing AndAlso nxt.IsOp("("), MatchParen(t, i + 1), i + 1)
                limits(depth) = ToSqlite(t.GetRange(i + 1, e - i), sysVar)
                i = e + 1
                Continue While
            ElseIf k.IsWord("CONVERT") AndAlso nxt IsNot Nothing AndAlso nxt.IsOp("(") Then
                ' CONVERT(type, expr [, style]) -> CAST(expr AS affinity)
                Dim e = MatchParen(t, i + 1)
                Dim args = SplitTopLevel(t.GetRange(i + 2, e - i - 2))
                If args.Count < 2 Then Throw New TSqlError(102, 15, "Incorrect syntax near 'CONVERT'.")
                o.Add("CAST(" & ToSqlite(args(1), sysVar) & " AS " & Affinity(args(0)(0).Text) & ")")
                i = e + 1
                Continue While
            ElseIf k.IsWord("GETDATE", "SYSDATETIME", "CURRENT_TIMESTAMP", "GETUTCDATE", "SYSUTCDATETIME") Then
                o.Add("(strftime('%Y-%m-%d %H:%M:%f','now'" & If(k.Text.ToUpperInvariant().Contains("UTC"), "", ",'localtime'") & "))") ' in ( ) also as a DEFAULT
                If nxt IsNot Nothing AndAlso nxt.IsOp("(") Then i += 2 ' the empty ()
            ElseIf k.IsWord("SCOPE_IDENTITY") Then
                o.Add("last_insert_rowid")
            ElseIf k.IsWord("ISNULL") Then
                o.Add("IFNULL")
            ElseIf k.IsWord("LEN") Then
                o.Add("LENGTH")
            ElseIf k.Kind = TokKind.Word AndAlso (k.Text.Contains("#") OrElse k.Text.Contains("$")) Then
                o.Add("""" & k.Text & """")
            Else
                o.Add(k.Text)
            End If
            i += 1
        End While
        If limits.ContainsKey(0) Then o.Add("LIMIT " & limits(0))
        Dim sb As New StringBuilder
        For j = 0 To o.Count - 1
            If j > 0 AndAlso o(j - 1) <> "(" AndAlso o(j - 1) <> "." AndAlso o(j) <> ")" AndAlso o(j) <> "," AndAlso o(j) <> "." Then sb.Append(" ")
            sb.Append(o(j))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>The SQLite parameter for a T-SQL variable: SQLite takes only letters, digits and _ in it (T-SQL also #, $, @).</summary>
    Public Function ParamName(variable As String) As String
        Return "@" & RegularExpressions.Regex.Replace(variable, "[^a-z0-9_]", Function(m) "_" & AscW(m.Value(0)).ToString("X") & "_")
    End Function

    ''' <summary>Index of the ")" that closes the "(" at index open.</summary>
    Public Function MatchParen(t As List(Of Tok), open As Integer) As Integer
        Dim depth = 0
        For i = open To t.Count - 1
            If t(i).IsOp("(") Then depth += 1
            If t(i).IsOp(")") Then depth -= 1
            If depth = 0 Then Return i
        Next
        Throw New TSqlError(102, 15, "Incorrect syntax near '('.")
    End Function

    ''' <summary>Splits at the commas outside parentheses.</summary>
    Public Function SplitTopLevel(t As List(Of Tok)) As List(Of List(Of Tok))
        Dim parts As New List(Of List(Of Tok)) From {New List(Of Tok)}
        Dim depth = 0
        For Each k In t
            If k.IsOp("(") Then depth += 1
            If k.IsOp(")") Then depth -= 1
            If depth = 0 AndAlso k.IsOp(",") Then
                parts.Add(New List(Of Tok))
            Else
                parts(parts.Count - 1).Add(k)
            End If
        Next
        Return parts
    End Function

    Private Function Affinity(typeName As String) As String
        Select Case typeName.ToLowerInvariant()
            Case "bigint", "int", "smallint", "tinyint", "bit" : Return "INTEGER"
            Case "float", "real" : Return "REAL"
            Case "decimal", "numeric", "money", "smallmoney" : Return "NUMERIC"
            Case Else : Return "TEXT"
        End Select
    End Function

    ' In CREATE TABLE, "<name> <type> IDENTITY[(seed, step)] [NOT NULL] [PRIMARY KEY [CLUSTERED]]" becomes
    ' "<name> INTEGER PRIMARY KEY AUTOINCREMENT [NOT NULL]", SQLite's form of a counting key, and a
    ' char/varchar column gets COLLATE RTRIM.
    Private Function RewriteColumns(t As List(Of Tok)) As List(Of Tok)
        If t.Count < 3 OrElse Not t(0).IsWord("CREATE") OrElse Not t(1).IsWord("TABLE") Then Return t
        Dim open = t.FindIndex(Function(k) k.IsOp("("))
        If open < 0 Then Return t
        Dim close = MatchParen(t, open)
        Dim defs = SplitTopLevel(t.GetRange(open + 1, close - open - 1))
        Dim result As New List(Of Tok)(t.GetRange(0, open + 1))
        For d = 0 To defs.Count - 1
            Dim def = defs(d)
            Dim at = def.FindIndex(Function(k) k.IsWord("IDENTITY"))
            If at > 0 Then
                Dim rest = at + 1
                If rest < def.Count AndAlso def(rest).IsOp("(") Then rest = MatchParen(def, rest) + 1
                Dim newDef As New List(Of Tok) From {def(0)}
                For Each w In {"INTEGER", "PRIMARY", "KEY", "AUTOINCREMENT"}
                    newDef.Add(New Tok(TokKind.Word, w))
                Next
                newDef.AddRange(def.Skip(rest).Where(Function(k) Not k.IsWord("PRIMARY", "KEY", "CLUSTERED", "NONCLUSTERED")))
                def = newDef
            End If
            ' A text column compares as SQL Server compares it, trailing blanks aside.
            If def.Count > 1 AndAlso def(1).Kind <> TokKind.Str AndAlso {"char", "nchar", "varchar", "nvarchar"}.Contains(def(1).Text.ToLowerInvariant()) Then
                Dim after = If(def.Count > 2 AndAlso def(2).IsOp("("), MatchParen(def, 2) + 1, 2)
                def.InsertRange(after, {New Tok(TokKind.Word, "COLLATE"), New Tok(TokKind.Word, "RTRIM")})
            End If
            If d > 0 Then result.Add(New Tok(TokKind.Op, ","))
            result.AddRange(def)
        Next
        result.AddRange(t.Skip(close))
        Return result
    End Function

End Module
