''' <summary>
''' Catalog row in orgProductCategoryItem that links a ProductID to a CategoryID, with
''' ProductCategoryItemID as the primary key. The ID override forwards to ProductCategoryItemID, so
''' both always hold the same value. XmlValidations builds a new XDocument on each read and names
''' the same table. ProductID and CategoryID are marked required, while ProductCategoryItemID is
''' listed without a required attribute. The table name appears in both TableName and the validation
''' document, so a rename must change both.
''' </summary>
Public Class ProductCategoryItem
    Inherits ORM.KonnectorCatalog

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "orgProductCategoryItem"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey() As String
        Get
            Return "ProductCategoryItemID"
        End Get
    End Property

    Public Overrides ReadOnly Property XmlValidations() As XDocument
        Get
            Dim validationsDocument As New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
            With validationsDocument
                .Add(New XElement(XName.Get("validations", ""),
                    New XElement(XName.Get("table", ""), New XAttribute(XName.Get("name", ""), "orgProductCategoryItem"),
                                 New XElement(XName.Get("column", ""), New XAttribute(XName.Get("name", ""), "ProductCategoryItemID")),
                                 New XElement(XName.Get("column", ""), New XAttribute(XName.Get("name", ""), "ProductID"), New XAttribute(XName.Get("required", ""), "true")),
                                 New XElement(XName.Get("column", ""), New XAttribute(XName.Get("name", ""), "CategoryID"), New XAttribute(XName.Get("required", ""), "true")))))
            End With
            Return validationsDocument
        End Get
    End Property

#Region "Properties"

    Public Overrides Property ID() As Long
        Get
            Return ProductCategoryItemID
        End Get
        Set(value As Long)
            ProductCategoryItemID = value
        End Set
    End Property
    Public Property ProductCategoryItemID() As Long
    Public Property CategoryID() As Long
    Public Property ProductID() As Long

#End Region

End Class
