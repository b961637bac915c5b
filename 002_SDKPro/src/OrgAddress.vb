' Maps an address row onto the catalog base class by supplying its table name, key column and an
' XML validation document. The validation document declares that BusinessEntityID refers to the
' BusinessEntityID column of orgBusinessEntity. The overridden ID reads and writes AddressID, so
' the base class and callers share one identifier. The remaining members are plain
' auto-properties.
Imports System.Xml.Linq

Public Class OrgAddress
    Inherits ORM.KonnectorCatalog

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "OrgAddress"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "AddressID"
        End Get
    End Property

    ''' <summary>
    ''' The document is rebuilt on every read, so edits to a returned copy never reach the next
    ''' caller.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations As XDocument
        Get
            ' create XML document
            Dim xmlDoc As XDocument = New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
            Dim xmlValidationsElement As XElement = New XElement("validations")

            Dim xmlTable As XElement = New XElement("table")
            xmlTable.Add(New XAttribute("name", "OrgAddress"))

            Dim xmlColumn As XElement

            ' This is the only column given a rule, and the rule is a relation rather than a
            ' pattern constraint.
            xmlColumn = New XElement("column")
            xmlColumn.Add(New XAttribute("name", "BusinessEntityID"))
            Dim xmlRelation As XElement = New XElement("relation")
            xmlRelation.Add(New XAttribute("name", "FK_BusinessEntityID"))
            xmlRelation.Add(New XAttribute("parent", "orgBusinessEntity"))
            xmlRelation.Add(New XAttribute("parent-column", "BusinessEntityID"))
            ' Adding empty text makes the relation element non-empty, so it serializes with an
            ' explicit end tag instead of a self-closing one.
            xmlRelation.Add("")
            xmlColumn.Add(xmlRelation)
            xmlTable.Add(xmlColumn)


            xmlValidationsElement.Add(xmlTable)
            xmlDoc.Add(xmlValidationsElement)
            Return xmlDoc
        End Get
    End Property

    ''' <summary>
    ''' Routes the base class's generic ID to AddressID, so setting either property changes the same
    ''' stored value.
    ''' </summary>
    Public Overrides Property ID() As Long
        Get
            Return AddressID
        End Get
        Set(value As Long)
            AddressID = value
        End Set
    End Property

    Public Property AddressID() As Long
    Public Property AltID() As Long
    Public Property BusinessEntityID() As Long
    Public Property ContactID() As Long
    Public Property AddressDetailID() As Long
    Public Property AddressTypeID() As Integer
    Public Property AddressName() As String

    Public Property IsMainAddress() As Boolean

    ''' <summary>
    ''' If they are never set, DeletedOn keeps Date's default value and DeletedBy keeps 0.
    ''' </summary>
    Public Property DeletedOn() As Date
    Public Property DeletedBy() As Long
End Class
