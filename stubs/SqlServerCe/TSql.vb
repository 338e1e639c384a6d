' Stand-in for SQL Server's dialect on SQLite: turns the few T-SQL forms that CabineTRACK's SQL uses into
' SQLite's. Kept in one file so that another stand-in (SQL Server) can share it.
Imports System.Text
Imports System.Text.RegularExpressions

Namespace System.Data.SqlServerCe

    Public Module TSql

        Private ReadOnly Tables As String = "(SELECT name AS TABLE_NAME, 'TABLE' AS TABLE_TYPE FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%')"
        Private ReadOnly Columns As String = "(SELECT m.name AS TABLE_NAME, p.name AS COLUMN_NAME FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table')"

        ''' <summary>
        ''' SQLite text for T-SQL Text: SELECT TOP n (at the start) becomes LIMIT n; outside string literals
        ''' INFORMATION_SCHEMA.TABLES/COLUMNS become views of sqlite_master, CONVERT([type], x) becomes
        ''' CAST(x AS type), "int IDENTITY(1,1) PRIMARY KEY" becomes INTEGER PRIMARY KEY AUTOINCREMENT,
        ''' bracketed type names lose their brackets, N'..' loses its N and "+ '..'" becomes "|| '..'";
        ''' in CREATE TABLE a char/varchar column gets COLLATE RTRIM.
        ''' </summary>
        Public Function ToSqlite(Text As String) As String
            Dim Limit As String = Nothing
            Dim Top As Match = Regex.Match(Text, "^\s*SELECT\s+TOP\s*\(?\s*(\d+)\s*\)?\s", RegexOptions.IgnoreCase)
            If Top.Success Then
                Limit = Top.Groups(1).Value
                Text = "SELECT " & Text.Substring(Top.Length)
            End If
            Dim Result As New StringBuilder
            Dim Pos As Integer = 0
            Do While Pos < Text.Length
                Dim Quote As Integer = Text.IndexOf("'"c, Pos)
                If Quote < 0 Then Quote = Text.Length
                Dim Part As String = Outside(Text.Substring(Pos, Quote - Pos))
                If Quote < Text.Length Then
                    Part = Regex.Replace(Part, "(^|\W)N$", "$1")
                    Part = Regex.Replace(Part, "\+(\s*)$", "||$1")
                End If
                Result.Append(Part)
                If Quote = Text.Length Then Exit Do
                Dim Close As Integer = Quote + 1   ' a literal ends at a quote that is not doubled
                Do While Close < Text.Length AndAlso (Text(Close) <> "'"c OrElse (Close + 1 < Text.Length AndAlso Text(Close + 1) = "'"c))
                    Close += If(Text(Close) = "'"c, 2, 1)
                Loop
                Close = Math.Min(Close, Text.Length - 1)
                Result.Append(Text, Quote, Close - Quote + 1)
                Pos = Close + 1
            Loop
            Dim Sql As String = Result.ToString()
            If Limit IsNot Nothing Then Sql = Sql.TrimEnd().TrimEnd(";"c) & " LIMIT " & Limit
            ' A text column compares as SQL Server Compact compares it, trailing blanks aside.
            If Regex.IsMatch(Sql, "^\s*CREATE\s+TABLE\b", RegexOptions.IgnoreCase) Then Sql = Regex.Replace(Sql, "\b(n?char|n?varchar)\s*\(\s*\d+\s*\)", "$0 COLLATE RTRIM", RegexOptions.IgnoreCase)
            Return Sql
        End Function

        Private Function Outside(Part As String) As String
            Part = Regex.Replace(Part, "\bINFORMATION_SCHEMA\.TABLES\b", Tables, RegexOptions.IgnoreCase)
            Part = Regex.Replace(Part, "\bINFORMATION_SCHEMA\.COLUMNS\b", Columns, RegexOptions.IgnoreCase)
            Part = Regex.Replace(Part, "\bCONVERT\s*\(\s*\[?(\w+)\]?\s*,\s*([^()]+?)\s*\)", "CAST($2 AS $1)", RegexOptions.IgnoreCase)
            Part = Regex.Replace(Part, "\b\w+\s+IDENTITY\s*\(\s*\d+\s*,\s*\d+\s*\)\s*PRIMARY\s+KEY", "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
            Return Regex.Replace(Part, "\[(n?char|n?varchar|numeric|decimal|datetime|int|bigint)\]", "$1", RegexOptions.IgnoreCase)
        End Function

    End Module

End Namespace
