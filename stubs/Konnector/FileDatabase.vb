' Part of the Konnector stand-in. The Access engine (a database file) has no Jet/ACE provider off
' Windows: there the file named by Data Source is opened with Mono's SQLite provider, and the
' Access SQL is written in SQLite's terms: "SELECT TOP n" as "LIMIT n", the Access functions of
' AccessFunctions as SQLite expressions, and a text literal compared with = or <> as Jet's = compares,
' ignoring trailing spaces (SQLite's RTRIM collation).
Imports System.Data.Common
Imports System.Text.RegularExpressions

Namespace ORM.Connections

    Public Module FileDatabase
        ' An Access function, keyed by its name, or by its name and its first argument, as a SQLite
        ' expression of its arguments {0}, {1}...; a call with another count of arguments is left as it is.
        Private ReadOnly AccessFunctions As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"Val", "CAST({0} AS REAL)"},
            {"CLng", "CAST(ROUND({0}) AS INTEGER)"},
            {"IsNull", "({0} IS NULL)"},
            {"Now", "datetime('now','localtime')"},
            {"DateDiff 'd'", "CAST(julianday(date({2})) - julianday(date({1})) AS INTEGER)"}}
        Private ReadOnly LiteralAt As New Regex("\G'(?:[^']|'')*'")
        Private ReadOnly CallAt As New Regex("\G(?<![\w.\[])(\w+)\s*\(")

        Public ReadOnly Property OnWindows As Boolean
            Get
                Return Environment.OSVersion.Platform = PlatformID.Win32NT
            End Get
        End Property

        Public Function Connect(connectionString As String) As DbConnection
            Dim builder As New DbConnectionStringBuilder() With {.ConnectionString = connectionString}
            Dim sqlite = Type.GetType("Mono.Data.Sqlite.SqliteConnection, Mono.Data.Sqlite, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756", True)
            Return CType(Activator.CreateInstance(sqlite, "Data Source=" & CStr(builder("Data Source")) & ";FailIfMissing=True"), DbConnection)
        End Function

        Public Function Dialect(connection As IDbConnection, sql As String) As String
            If Not connection.GetType().Name.Equals("SqliteConnection") Then Return sql
            sql = AccessSql(sql)
            Dim top = Regex.Match(sql, "^\s*select\s+top\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If Not top.Success Then Return sql
            Return "SELECT " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
        End Function

        Private Function AccessSql(sql As String) As String
            Dim out As New Text.StringBuilder()
            Dim i = 0
            While i < sql.Length
                Dim literal = LiteralAt.Match(sql, i)
                Dim fn = CallAt.Match(sql, i)
                Dim [end] As Integer
                Dim rewritten = If(fn.Success, AccessCall(fn.Groups(1).Value, Arguments(sql, i + fn.Length, [end])), Nothing)
                If literal.Success Then
                    Dim compared = Regex.IsMatch(out.ToString(), "(=|<>)\s*$")
                    out.Append(literal.Value).Append(If(compared, " COLLATE RTRIM", ""))
                    i += literal.Length
                ElseIf rewritten IsNot Nothing Then
                    out.Append(rewritten)
                    i = [end]
                Else
                    out.Append(sql(i))
                    i += 1
                End If
            End While
            Return out.ToString()
        End Function

        ' The call of an Access function as its SQLite expression; Nothing for any other call.
        Private Function AccessCall(name As String, args As List(Of String)) As String
            Dim template As String = Nothing
            If args Is Nothing OrElse Not (AccessFunctions.TryGetValue(name & " " & args.FirstOrDefault()?.Trim(), template) OrElse
                                           AccessFunctions.TryGetValue(name, template)) Then Return Nothing
            Dim count = Regex.Matches(template, "\{(\d)\}").Cast(Of Match).Select(Function(m) CInt(m.Groups(1).Value) + 1).DefaultIfEmpty(0).Max()
            If count <> args.Count Then Return Nothing
            Return String.Format(template, args.Select(Function(a) AccessSql(a)).ToArray())
        End Function

        ' The arguments of the call whose "(" ends before start, split at its own commas (none for an
        ' empty call), with end after its ")"; Nothing when the ")" is missing.
        Private Function Arguments(sql As String, start As Integer, ByRef [end] As Integer) As List(Of String)
            Dim args As New List(Of String)
            Dim depth = 0, from = start, i = start
            While i < sql.Length
                Dim literal = LiteralAt.Match(sql, i)
                If literal.Success Then
                    i += literal.Length
                    Continue While
                End If
                If sql(i) = "("c Then depth += 1
                If sql(i) = ")"c AndAlso depth > 0 Then
                    depth -= 1
                ElseIf (sql(i) = ","c OrElse sql(i) = ")"c) AndAlso depth = 0 Then
                    args.Add(sql.Substring(from, i - from))
                    from = i + 1
                    If sql(i) = ")"c Then
                        [end] = i + 1
                        Return If(args.Count = 1 AndAlso args(0).Trim() = "", New List(Of String), args)
                    End If
                End If
                i += 1
            End While
            Return Nothing
        End Function
    End Module

End Namespace
