' Maps the orgCategory table onto KonnectorCatalog, naming CategoryID as the key, forwarding ID to
' it and marking CategoryName as required through XmlValidations.
Imports ORM

Public Class Category
    Inherits KonnectorCatalog

    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "orgCategory"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "CategoryID"
        End Get
    End Property

    Public Overrides ReadOnly Property XmlValidations As Xml.Linq.XDocument
        Get
            ' Each read builds a new XDocument. The only rule is required="true" on CategoryName,
            ' and no column gets a default value.
            Return <?xml version="1.0" encoding="utf-8"?>
                   <validations>
                       <table name="orgCategory">
                           <column name="CategoryName" required="true"/>
                       </table>
                   </validations>
        End Get
    End Property

    ''' <summary>
    ''' Reading or writing ID goes straight to CategoryID, so the generic key and the named property
    ''' always hold the same value.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return CategoryID
        End Get
        Set(value As Long)
            CategoryID = value
        End Set
    End Property

    Public Property CategoryID As Long
    Public Property CategoryName As String
    Public Property CategoryKey As String
    Public Property CreatedOn As DateTime
    Public Property CreatedBy As Long
    Public Property DeletedOn As DateTime
    Public Property DeletedBy As Long
    Public Property UserID As Long
    Public Property AltID As Long
End Class
