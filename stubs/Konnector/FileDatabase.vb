' Part of the Konnector stand-in. The Access engine (a database file) has no Jet/ACE provider off
' Windows: there the file named by Data Source is opened with Mono's SQLite provider, and the
' T-SQL/Access "SELECT TOP n" is written as SQLite's "LIMIT n".
Imports System.Data.Common
Imports System.Text.RegularExpressions

Namespace ORM.Connections

    Public Module FileDatabase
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
            Dim top = Regex.Match(sql, "^\s*select\s+top\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If Not top.Success Then Return sql
            Return "SELECT " & sql.Substring(top.Length) & " LIMIT " & top.Groups(1).Value
        End Function
    End Module

End Namespace
