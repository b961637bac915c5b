' Stand-in for the vendor's Konnector ORM catalog base (ORM.KonnectorCatalog), which no registry
' serves. A catalog is one row of TableName keyed by PrimaryKey; IsValidData applies the rules
' of XmlValidations (required, pattern, relation, defaultValue) and Delete follows <cascade>.
Imports System.Reflection
Imports System.Text.RegularExpressions

Namespace ORM

    Public MustInherit Class KonnectorCatalog

        Private _errors As New List(Of String)

        Public MustOverride ReadOnly Property TableName As String
        Public MustOverride ReadOnly Property PrimaryKey As String
        Public MustOverride ReadOnly Property XmlValidations As XDocument
        Public MustOverride Property ID As Long

        Public Property ManualBindPrimaryKey As Boolean

        Friend Property Session As Konnector

        Public ReadOnly Property IsValid As Boolean
            Get
                Return _errors.Count = 0
            End Get
        End Property

        Public ReadOnly Property ExceptionValidation As Exception
            Get
                Return New Exception(String.Join(Environment.NewLine, _errors)) With {.Source = TableName}
            End Get
        End Property

        Public Function IsValidData() As Boolean
            _errors = New List(Of String)
            Dim rules = XmlValidations
            If rules Is Nothing Then Return True
            For Each column In rules.Descendants("column")
                Dim name = column.Attribute("name")?.Value
                Dim prop = ColumnProperty(name)
                If prop Is Nothing Then Continue For
                Dim value = prop.GetValue(Me)
                Dim defaultValue = column.Attribute("defaultValue")?.Value
                If defaultValue IsNot Nothing AndAlso IsEmpty(value) Then
                    value = Konnector.ToPropertyValue(defaultValue, prop.PropertyType)
                    prop.SetValue(Me, value)
                End If
                If column.Attribute("required")?.Value = "true" AndAlso IsEmpty(value) Then
                    _errors.Add(String.Format("El campo {0} es obligatorio.", name))
                    Continue For
                End If
                For Each pattern In column.Descendants("pattern")
                    If value IsNot Nothing AndAlso Not (TypeOf value Is String AndAlso CStr(value) = "") AndAlso
                       Not Regex.IsMatch(Convert.ToString(value, Globalization.CultureInfo.InvariantCulture), pattern.Value) Then
                        _errors.Add(String.Format("El valor '{0}' del campo {1} no es válido.", value, name))
                    End If
                Next
                For Each relation In column.Elements("relation")
                    If IsEmpty(value) OrElse Session Is Nothing Then Continue For
                    Dim filter = relation.Attribute("parent-filter")?.Value
                    Dim sql = String.Format("SELECT COUNT(*) FROM {0} WHERE {1} = @p0", relation.Attribute("parent").Value, relation.Attribute("parent-column").Value)
                    If Not String.IsNullOrEmpty(filter) Then sql &= " AND (" & filter & ")"
                    If Convert.ToInt64(Session.ExecuteScalar(sql, value)) = 0 Then
                        _errors.Add(String.Format("El valor '{0}' del campo {1} no existe en {2}.", value, name, relation.Attribute("parent").Value))
                    End If
                Next
            Next
            Return _errors.Count = 0
        End Function

        Public Function Insert() As Boolean
            Dim values = RowValues()
            If Not ManualBindPrimaryKey Then values.Remove(PrimaryKey)
            Dim newId = Session.InsertRow(TableName, values)
            If Not ManualBindPrimaryKey Then ColumnProperty(PrimaryKey)?.SetValue(Me, Konnector.ToPropertyValue(newId, ColumnProperty(PrimaryKey).PropertyType))
            Return True
        End Function

        Public Function Update() As Boolean
            Dim values = RowValues()
            Dim key = values(PrimaryKey)
            values.Remove(PrimaryKey)
            Dim names = values.Keys.ToList()
            Dim sql = String.Format("UPDATE {0} SET {1} WHERE [{2}] = @p{3}", TableName,
                                    String.Join(",", names.Select(Function(n, i) "[" & n & "]=@p" & i)), PrimaryKey, names.Count)
            Dim args = names.Select(Function(n) values(n)).ToList()
            args.Add(key)
            Return Session.ExecuteNonQuery(sql, args.ToArray()) > 0
        End Function

        Public Function Delete() As Boolean
            Dim key = ColumnProperty(PrimaryKey).GetValue(Me)
            Dim rules = XmlValidations
            If rules IsNot Nothing Then
                For Each child In rules.Descendants("child")
                    Session.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE [{1}] = @p0", child.Attribute("table-name").Value, child.Attribute("column-name").Value), key)
                Next
            End If
            Return Session.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE [{1}] = @p0", TableName, PrimaryKey), key) > 0
        End Function

        Private Function ColumnProperty(name As String) As PropertyInfo
            If String.IsNullOrEmpty(name) Then Return Nothing
            Return Properties().
                FirstOrDefault(Function(p) String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase) AndAlso p.CanRead AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0)
        End Function

        Private Function RowValues() As Dictionary(Of String, Object)
            Dim columns = Session.Columns(TableName)
            Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each prop In Properties()
                If Not columns.Contains(prop.Name) OrElse Not prop.CanRead OrElse prop.GetIndexParameters().Length > 0 OrElse values.ContainsKey(prop.Name) Then Continue For
                Dim value = prop.GetValue(Me)
                If TypeOf value Is DateTime AndAlso CDate(value) = DateTime.MinValue Then value = Nothing
                values(prop.Name) = value
            Next
            Return values
        End Function

        ' Most derived first, so a property that a subclass shadows (Overloads) gives the value.
        Private Function Properties() As IEnumerable(Of PropertyInfo)
            Return Me.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance).
                OrderByDescending(Function(p) Depth(p.DeclaringType))
        End Function

        Private Shared Function Depth(type As Type) As Integer
            Dim n = 0
            While type IsNot Nothing
                n += 1
                type = type.BaseType
            End While
            Return n
        End Function

        Private Shared Function IsEmpty(value As Object) As Boolean
            If value Is Nothing Then Return True
            If TypeOf value Is String Then Return String.IsNullOrWhiteSpace(CStr(value))
            If TypeOf value Is DateTime Then Return CDate(value) = DateTime.MinValue
            If TypeOf value Is Boolean Then Return False
            If value.GetType().IsPrimitive OrElse TypeOf value Is Decimal Then Return Convert.ToDecimal(value) = 0
            Return False
        End Function

    End Class

End Namespace
