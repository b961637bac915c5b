' Maps one row of the OrgIdentificationKey table onto an object derived from KonnectorCatalog,
' overriding its table name, primary-key column, key accessor and XML validation rules. Each
' column has a private backing field with a plain pass-through property, so no setter checks or
' converts values. The only column rules are the ones in XmlValidations. ID is an alias for
' IdentificationKeyID, so code that knows only the base type can read and set the key.
Imports ORM
Imports System.Xml.Linq
Public Class OrgIdentificationKey
    Inherits KonnectorCatalog
    ''' <summary>
    ''' Must match the name attribute of the table element in XmlValidations; change both together.
    ''' </summary>
    Public Overrides ReadOnly Property TableName As String
        Get
            Return "OrgIdentificationKey"
        End Get
    End Property
    ''' <summary>
    ''' Names the column that ID and IdentificationKeyID stand for; renaming one without the others
    ''' splits the key mapping.
    ''' </summary>
    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "IdentificationKeyID"
        End Get
    End Property
    Public Overrides ReadOnly Property XmlValidations As XDocument
        Get
            ' A new document is built on every read, so a caller that edits the returned tree does
            ' not change later results.
            Dim _XDoc As XDocument = New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
            With _XDoc
                ' The tree is validations, then one table element, then column elements.
                ' BusinessEntityID is tied by FK_BusinessEntityID to
                ' orgBusinessEntity.BusinessEntityID. IdentificationTypeID defaults to "1" and
                ' IdentificationName to "R.F.C". IdentificationValue is required. Columns not
                ' listed here, such as ContactID, carry no rule. Each trailing "" gives an element
                ' empty text content, so it serializes with separate open and close tags rather
                ' than as self-closing.
                .Add(New XElement(XName.Get("validations", ""),
                    New XElement(XName.Get("table", ""), New XAttribute(XName.Get("name", ""), "OrgIdentificationKey"),
                        New XElement(XName.Get("column", ""), New XAttribute(XName.Get("name", ""), "BusinessEntityID"),
                            New XElement(XName.Get("relation", ""),
                                            New XAttribute(XName.Get("name", ""), "FK_BusinessEntityID"),
                                            New XAttribute(XName.Get("parent", ""), "orgBusinessEntity"),
                                            New XAttribute(XName.Get("parent-column", ""), "BusinessEntityID"),
                                            "")
                                         ),
                        New XElement(XName.Get("column", ""), New XAttribute(XName.Get("name", ""), "IdentificationTypeID"), New XAttribute(XName.Get("defaultValue", ""), "1"), ""),
                        New XElement(XName.Get("column", ""), New XAttribute(XName.Get("name", ""), "IdentificationName"), New XAttribute(XName.Get("defaultValue", ""), "R.F.C"), ""),
                        New XElement(XName.Get("column", ""), New XAttribute(XName.Get("name", ""), "IdentificationValue"), New XAttribute(XName.Get("required", ""), "true"), "")
                    )
                 )
                )
            End With
            Return _XDoc
        End Get
    End Property
    'Implementación física del objeto con los datos de la tabla
    Private _IdentificationKeyID As Long
    Private _BusinessEntityID As Long
    Private _ContactID As Long
    ''' <summary>
    ''' Nullable, so an unset type stays Nothing rather than 0. The default of 1 exists only as text
    ''' in XmlValidations.
    ''' </summary>
    Private _IdentificationTypeID As Short? = Nothing
    Private _IdentificationName As String
    Private _IdentificationValue As String
    Private _IsMainIdentification As Boolean
    Private _CreatedOn As DateTime
    Private _CreatedBy As Long
    ''' <summary>
    ''' DateTime is not nullable here, so a row never deleted or set still reads DateTime.MinValue,
    ''' not Nothing.
    ''' </summary>
    Private _DeletedOn As DateTime
    Private _DeletedBy As Long
    'Propiedades de la tabla en la base de datos
    Public Overrides Property ID As Long
        Get
            ' Goes through the IdentificationKeyID property rather than its field, so both names
            ' always share one stored value.
            Return IdentificationKeyID
        End Get
        Set(value As Long)
            IdentificationKeyID = value
        End Set
    End Property
    Public Property IdentificationKeyID As Long
        Get
            Return _IdentificationKeyID
        End Get
        Set(value As Long)
            _IdentificationKeyID = value
        End Set
    End Property
    Public Property BusinessEntityID As Long
        Get
            Return _BusinessEntityID
        End Get
        Set(value As Long)
            _BusinessEntityID = value
        End Set
    End Property
    Public Property ContactID As Long
        Get
            Return _ContactID
        End Get
        Set(value As Long)
            _ContactID = value
        End Set
    End Property
    Public Property IdentificationTypeID As Short?
        Get
            Return _IdentificationTypeID
        End Get
        Set(value As Short?)
            _IdentificationTypeID = value
        End Set
    End Property
    Public Property IdentificationName As String
        Get
            Return _IdentificationName
        End Get
        Set(value As String)
            _IdentificationName = value
        End Set
    End Property
    Public Property IdentificationValue As String
        Get
            Return _IdentificationValue
        End Get
        Set(value As String)
            _IdentificationValue = value
        End Set
    End Property
    Public Property IsMainIdentification As Boolean
        Get
            Return _IsMainIdentification
        End Get
        Set(value As Boolean)
            _IsMainIdentification = value
        End Set
    End Property
    Public Property CreatedOn As DateTime
        Get
            Return _CreatedOn
        End Get
        Set(value As DateTime)
            _CreatedOn = value
        End Set
    End Property
    Public Property CreatedBy As Long
        Get
            Return _CreatedBy
        End Get
        Set(value As Long)
            _CreatedBy = value
        End Set
    End Property
    Public Property DeletedOn As DateTime
        Get
            Return _DeletedOn
        End Get
        Set(value As DateTime)
            _DeletedOn = value
        End Set
    End Property
    Public Property DeletedBy As Long
        Get
            Return _DeletedBy
        End Get
        Set(value As Long)
            _DeletedBy = value
        End Set
    End Property
    ''' <summary>
    ''' Declared apart from the column fields above and named in no validation rule.
    ''' </summary>
    Private _UserID As Long
    Public Property UserID As Long
        Get
            Return _UserID
        End Get
        Set(value As Long)
            _UserID = value
        End Set
    End Property
End Class
