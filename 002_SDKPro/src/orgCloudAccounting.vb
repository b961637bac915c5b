''' <summary>
''' Maps rows of table orgCloudAccounting keyed by CloudAccountingID through the KonnectorCatalog
''' base, holding a business entity's ID and refresh tokens with their expiry values, plus company
''' identifiers and an active flag.
''' </summary>
Public Class orgCloudAccounting
    Inherits ORM.KonnectorCatalog

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "orgCloudAccounting"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "CloudAccountingID"
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing, so unlike EventLog this catalog supplies no validation document.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations As XDocument
        Get

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Aliases CloudAccountingID, the PrimaryKey column, so generic ID reads and writes go to that
    ''' property.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return CloudAccountingID
        End Get
        Set(value As Long)
            CloudAccountingID = value
        End Set
    End Property


    Public Property CloudAccountingID As Long
    Public Property BusinessEntityID As Long
    Public Property IdToken As String
    Public Property IdTokenExpiresIn As Long
    Public Property RefreshToken As String
    Public Property RefreshTokenExpiresIn As Long
    Public Property CreatedOn As Date
    Public Property InstanceId As String
    Public Property CompanyId As String
    Public Property CompanyName As String
    Public Property CompanyRFC As String
    Public Property IsActive As Boolean

End Class
