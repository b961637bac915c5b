' Maps the document line onto the docDocumentItem table by overriding the base class's table name,
' key name, validation rules and generic ID. ID reads and writes DocumentItemID, so the key set
' through either one is the same value. XmlValidations builds a fresh XML description of required
' columns and foreign key relations on every read.
Imports System.Xml.Linq


Partial Public Class DocumentItem
	Inherits ORM.KonnectorCatalog


	''' <summary>
	''' Must match the name in the table element of XmlValidations, or the two would describe
	''' different tables.
	''' </summary>
	Public Overrides ReadOnly Property TableName As String
		Get
			Return "docDocumentItem"
		End Get
	End Property

	''' <summary>
	''' Names the key column, which matches the DocumentItemID property that ID wraps.
	''' </summary>
	Public Overrides ReadOnly Property PrimaryKey As String
		Get
			Return "DocumentItemID"
		End Get
	End Property


	Public Overrides ReadOnly Property XmlValidations As XDocument
        Get
            ' A new document is built on each get, so a caller that edits the returned XML does
            ' not change what later reads return.
            Dim xDoc = New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
            ' DocumentID and DateItem are required, and so is Description. ProductID has a
            ' relation to orgProduct but no required attribute, so it may be empty. The ProductKey
            ' rule sits inside an XComment, so it is inert text, not a rule. The trailing ""
            ' content makes those elements serialize with separate start and end tags, while
            ' DateItem is self-closing.
            xDoc.Add(
                New XElement("validations", _
                             New XElement("table", _
                                          New XAttribute("name", "docDocumentItem"), _
                                          New XElement("column", _
                                                       New XAttribute("name", "DocumentID"), _
                                                       New XAttribute("required", "true"), _
                                                       New XElement("relation", _
                                                                    New XAttribute("name", "FK_docDocumentItem_DocumentID"), _
                                                                    New XAttribute("parent", "docDocument"), _
                                                                    New XAttribute("parent-column", "DocumentID"), _
                                                                      "")), _
                                          New XElement("column", _
                                                       New XAttribute("name", "ProductID"), _
                                                       New XElement("relation", _
                                                                    New XAttribute("name", "FK_docDocumentItem_ProductID"), _
                                                                    New XAttribute("parent", "orgProduct"), _
                                                                    New XAttribute("parent-column", "ProductID"), _
                                                                      "")), _
                                          New XElement("column", _
                                                       New XAttribute("name", "Description"), _
                                                       New XAttribute("required", "true"), _
                                                       ""), _
                                          New XComment(vbNewLine & _
                           "                           <column name=""ProductKey"" required=""true""></column>" & vbNewLine & _
                           "                           "), _
                                          New XElement("column", _
                                                       New XAttribute("name", "DateItem"), _
                                                       New XAttribute("required", "true"))
                                          )))
            Return xDoc
        End Get
    End Property

    ''' <summary>
    ''' Wraps DocumentItemID, so setting ID to 42 makes DocumentItemID read 42, and the reverse also
    ''' holds.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return DocumentItemID
        End Get
        Set(value As Long)
            DocumentItemID = value
        End Set
    End Property
End Class
