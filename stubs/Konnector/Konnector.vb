' Stand-in for the vendor's Konnector ORM session (ORM.Konnector), which no registry serves.
' It maps rows to catalog objects by column name over plain ADO.NET, with one open connection
' and transaction between BeginTransaction and Commit/RollBackTransaction.
Imports System.Reflection
Imports ORM.Connections

Namespace ORM

    Public Class KonnectorInfo
        Public _Iconnection As IConnection
    End Class

    Public Class Konnector

        Private ReadOnly _connection As IConnection
        Private _open As IDbConnection
        Private _transaction As IDbTransaction

        Public Sub New(connection As IConnection)
            _connection = connection
            MyInfo = New KonnectorInfo With {._Iconnection = connection}
        End Sub

        Public ReadOnly Property MyInfo As KonnectorInfo

        Public Function Create(Of T As {KonnectorCatalog, New})() As T
            Dim item As New T()
            item.Session = Me
            Return item
        End Function

        Public Function GetCatalogList(Of T As {KonnectorCatalog, New})(where As String) As List(Of T)
            Dim table As String = New T().TableName
            Dim sql As String = "SELECT * FROM " & table
            If Not String.IsNullOrWhiteSpace(where) Then
                sql &= If(where.TrimStart().StartsWith("order by", StringComparison.OrdinalIgnoreCase), " ", " WHERE ") & where
            End If
            Dim list = GetRecordSet(Of T)(sql)
            For Each item In list
                item.Session = Me
            Next
            Return list
        End Function

        Public Function GetCatalogItem(Of T As {KonnectorCatalog, New})(where As String) As T
            Return GetCatalogList(Of T)(where).FirstOrDefault()
        End Function

        Public Function GetRecordSet(Of T As New)(sql As String) As List(Of T)
            Dim list As New List(Of T)
            Dim props = GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance).
                Where(Function(p) p.CanWrite AndAlso p.GetIndexParameters().Length = 0).
                GroupBy(Function(p) p.Name, StringComparer.OrdinalIgnoreCase).
                ToDictionary(Function(g) g.Key, Function(g) g.First(), StringComparer.OrdinalIgnoreCase)
            For Each row As DataRow In GetDataTable(sql).Rows
                Dim item As New T()
                For Each col As DataColumn In row.Table.Columns
                    Dim prop As PropertyInfo = Nothing
                    If props.TryGetValue(col.ColumnName, prop) Then prop.SetValue(item, ToPropertyValue(row(col), prop.PropertyType))
                Next
                list.Add(item)
            Next
            Return list
        End Function

        Public Function GetDataTable(sql As String, ParamArray values() As Object) As DataTable
            Dim table As New DataTable()
            Run(Sub(cmd)
                    Using reader = cmd.ExecuteReader()
                        table.Load(reader)
                    End Using
                End Sub, sql, values)
            Return table
        End Function

        Public Function ExecuteNonQuery(sql As String, ParamArray values() As Object) As Integer
            Dim count As Integer
            Run(Sub(cmd) count = cmd.ExecuteNonQuery(), sql, values)
            Return count
        End Function

        Public Function ExecuteScalar(sql As String, ParamArray values() As Object) As Object
            Dim value As Object = Nothing
            Run(Sub(cmd) value = cmd.ExecuteScalar(), sql, values)
            Return value
        End Function

        Public Function LookUp(fieldName As String, tableName As String, where As String) As Object
            Dim table = GetDataTable(String.Format("SELECT {0} FROM {1} WHERE {2}", fieldName, tableName, where))
            If table.Rows.Count = 0 OrElse IsDBNull(table.Rows(0)(0)) Then Return Nothing
            Return table.Rows(0)(0)
        End Function

        Public Function LookUpValue(fieldName As String, tableName As String, where As String) As Double
            Dim value = LookUp(fieldName, tableName, where)
            Return If(value Is Nothing, 0, Convert.ToDouble(value))
        End Function

        Public Sub BeginTransaction()
            If _transaction IsNot Nothing Then Throw New InvalidOperationException("Ya hay una transacción abierta.")
            _open = _connection.Open()
            _transaction = _open.BeginTransaction()
        End Sub

        Public Sub CommitTransaction()
            If _transaction Is Nothing Then Return
            _transaction.Commit()
            CloseTransaction()
        End Sub

        Public Sub RollBackTransaction()
            If _transaction Is Nothing Then Return
            _transaction.Rollback()
            CloseTransaction()
        End Sub

        Private Sub CloseTransaction()
            _transaction.Dispose()
            _transaction = Nothing
            _open.Dispose()
            _open = Nothing
        End Sub

        Friend Function InsertRow(table As String, values As Dictionary(Of String, Object)) As Long
            Dim names = values.Keys.ToList()
            Dim sql = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", table, String.Join(",", names.Select(Function(n) "[" & n & "]")),
                                    String.Join(",", names.Select(Function(n, i) "@p" & i)))
            Dim id As Long
            Run(Sub(cmd)
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                    cmd.CommandText = _connection.IdentityQuery
                    Dim value = cmd.ExecuteScalar()
                    If value IsNot Nothing AndAlso Not IsDBNull(value) Then id = Convert.ToInt64(value)
                End Sub, sql, names.Select(Function(n) values(n)).ToArray())
            Return id
        End Function

        Friend Function Columns(table As String) As HashSet(Of String)
            Dim schema = GetDataTable("SELECT * FROM " & table & " WHERE 1=0")
            Return New HashSet(Of String)(schema.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName), StringComparer.OrdinalIgnoreCase)
        End Function

        Private Sub Run(action As Action(Of IDbCommand), sql As String, values() As Object)
            Dim cn As IDbConnection = If(_open, _connection.Open())
            Try
                Using cmd = cn.CreateCommand()
                    cmd.CommandText = FileDatabase.Dialect(cn, sql)
                    cmd.Transaction = _transaction
                    For i = 0 To If(values Is Nothing, 0, values.Length) - 1
                        Dim p = cmd.CreateParameter()
                        p.ParameterName = "@p" & i
                        p.Value = If(values(i), DBNull.Value)
                        cmd.Parameters.Add(p)
                    Next
                    action(cmd)
                End Using
            Finally
                If _open Is Nothing Then cn.Dispose()
            End Try
        End Sub

        Friend Shared Function ToPropertyValue(value As Object, type As Type) As Object
            Dim target = If(Nullable.GetUnderlyingType(type), type)
            If value Is Nothing OrElse IsDBNull(value) Then
                Return If(type.IsValueType AndAlso Nullable.GetUnderlyingType(type) Is Nothing, Activator.CreateInstance(type), Nothing)
            End If
            If target.IsInstanceOfType(value) Then Return value
            If target Is GetType(Boolean) AndAlso TypeOf value Is String Then Return CBool(value)
            If target Is GetType(DateTime) AndAlso TypeOf value Is String Then Return DateTime.Parse(CStr(value), Globalization.CultureInfo.InvariantCulture)
            If target.IsEnum Then Return [Enum].ToObject(target, value)
            Return Convert.ChangeType(value, target, Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
