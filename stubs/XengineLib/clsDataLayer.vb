' Stand-in for the data layer of the desktop ERP's COM server XengineLib: DB.ini sections and
' the connection of the session (1 = Access file, 2 = SQL Server). Off Windows the Access file is
' opened as Konnector's stand-in does (ORM.Connections.FileDatabase).
Imports System.Data.Common
Imports System.IO

Namespace XengineLib

    Public Class clsDataLayer
        Public Property IniFile As String
        Public Property DBSection As String
        Public Property FullConnectionString As String
        Public Property DBEngine As Integer
        Public Property DataSource As String
        Public Property InitialCatalog As String
        Public Property cn As DbConnection

        Public Function GetIni(key As String) As String
            Dim lines = If(File.Exists(IniFile), File.ReadAllLines(IniFile).ToList(), New List(Of String))
            Dim start = lines.FindIndex(Function(l) l.Trim().Equals("[" & DBSection & "]", StringComparison.OrdinalIgnoreCase))
            If start < 0 Then Return ""
            For i = start + 1 To lines.Count - 1
                If lines(i).TrimStart().StartsWith("[") Then Exit For
                Dim parts = lines(i).Split(New Char() {"="c}, 2)
                If parts.Length = 2 AndAlso parts(0).Trim().Equals(key, StringComparison.OrdinalIgnoreCase) Then Return parts(1).Trim()
            Next
            Return ""
        End Function

        Public Sub WriteIni(key As String, value As Object)
            Dim lines = If(File.Exists(IniFile), File.ReadAllLines(IniFile).ToList(), New List(Of String))
            Dim start = lines.FindIndex(Function(l) l.Trim().Equals("[" & DBSection & "]", StringComparison.OrdinalIgnoreCase))
            If start < 0 Then
                lines.Add("[" & DBSection & "]")
                start = lines.Count - 1
            End If
            Dim at = start + 1
            While at < lines.Count AndAlso Not lines(at).TrimStart().StartsWith("[")
                If lines(at).Split("="c)(0).Trim().Equals(key, StringComparison.OrdinalIgnoreCase) Then
                    lines(at) = key & "=" & CStr(value)
                    File.WriteAllLines(IniFile, lines)
                    Return
                End If
                at += 1
            End While
            lines.Insert(at, key & "=" & CStr(value))
            File.WriteAllLines(IniFile, lines)
        End Sub

        Public Sub CreateConnection(connectionString As String)
            Dim builder As New DbConnectionStringBuilder() With {.ConnectionString = connectionString}
            Dim provider = If(builder.ContainsKey("Provider"), CStr(builder("Provider")), "")
            If provider.IndexOf("OLEDB", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso provider.IndexOf("SQL", StringComparison.OrdinalIgnoreCase) < 0 Then
                DBEngine = 1
                DataSource = CStr(builder("Data Source"))
                InitialCatalog = ""
                cn = If(ORM.Connections.FileDatabase.OnWindows, New OleDb.OleDbConnection(connectionString), ORM.Connections.FileDatabase.Connect(connectionString))
            Else
                DBEngine = 2
                builder.Remove("Provider")
                Dim sql As New SqlClient.SqlConnectionStringBuilder(builder.ConnectionString)
                DataSource = sql.DataSource
                InitialCatalog = sql.InitialCatalog
                cn = New SqlClient.SqlConnection(sql.ConnectionString)
            End If
            FullConnectionString = connectionString
        End Sub

        Public Sub CreateConnectionAccess(path As String, password As String)
            CreateConnection(String.Format("Provider=Microsoft.Jet.OLEDB.4.0;Data Source={0};Jet OLEDB:Database Password={1}", path, password))
        End Sub

        Public Sub CreateConnectionMSSQL(server As String, catalog As String, user As String, password As String)
            CreateConnection(New SqlClient.SqlConnectionStringBuilder() With {.DataSource = server, .InitialCatalog = catalog, .UserID = user, .Password = password}.ConnectionString)
        End Sub

        Public Function ExecuteNonQuery(sql As String, ParamArray values() As Object) As Integer
            Return CInt(Run(sql, values, Function(cmd) cmd.ExecuteNonQuery()))
        End Function

        Public Function dlookup(field As String, table As String, where As String) As Object
            Return Scalar(String.Format("SELECT {0} FROM {1} WHERE {2}", field, table, where))
        End Function

        Friend Function Scalar(sql As String, ParamArray values() As Object) As Object
            Return Run(sql, values, Function(cmd) cmd.ExecuteScalar())
        End Function

        Public Sub DisposeConnection()
            If cn IsNot Nothing Then cn.Dispose()
            cn = Nothing
        End Sub

        Private Function Run(sql As String, values() As Object, action As Func(Of DbCommand, Object)) As Object
            If cn Is Nothing Then Throw New InvalidOperationException("No hay conexión creada.")
            Dim wasOpen = cn.State = ConnectionState.Open
            If Not wasOpen Then cn.Open()
            Try
                Using cmd = cn.CreateCommand()
                    cmd.CommandText = ORM.Connections.FileDatabase.Dialect(cn, sql)
                    For i = 0 To values.Length - 1
                        Dim p = cmd.CreateParameter()
                        p.ParameterName = "@p" & i
                        p.Value = If(values(i), DBNull.Value)
                        cmd.Parameters.Add(p)
                    Next
                    Return action(cmd)
                End Using
            Finally
                If Not wasOpen Then cn.Close()
            End Try
        End Function
    End Class

End Namespace
