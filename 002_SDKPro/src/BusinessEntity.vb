' Maps the orgBusinessEntity table onto KonnectorCatalog. TableName and PrimaryKey name the table
' and its key column, ID forwards to BusinessEntityID, and XmlValidations supplies default values
' for four columns. The remaining auto-properties hold the entity's fields.
Imports ORM

Public Class BusinessEntity
    Inherits KonnectorCatalog

    ''' <summary>
    ''' Empty parameterless constructor: all state comes from the property initializers or type
    ''' defaults.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "orgBusinessEntity"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "BusinessEntityID"
        End Get
    End Property

    Public Overrides ReadOnly Property XmlValidations As Xml.Linq.XDocument
        Get
            ' Each read builds a new XDocument from the XML literal. The table name attribute
            ' repeats the TableName value. Defaults are 1, 412 and 3 for the three nullable ID
            ' properties, and a single space (not an empty string) for PathLogo.
            Return <?xml version="1.0" encoding="utf-8"?>
                   <validations>
                       <table name="orgBusinessEntity">
                           <column name="BusinessEntityTypeID" defaultValue="1"></column>
                           <column name="CountryID" defaultValue="412"></column>
                           <column name="LanguageID" defaultValue="3"></column>
                           <column name="PathLogo" defaultValue=" "></column>
                       </table>
                   </validations>
        End Get
    End Property

    ''' <summary>
    ''' Exposes the key under the base class's generic ID, and setting ID writes BusinessEntityID,
    ''' so the two always match.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return BusinessEntityID
        End Get
        Set(value As Long)
            BusinessEntityID = value
        End Set
    End Property

    Public Property BusinessEntityID As Long
    Public Property AltID As Long
    ''' <summary>
    ''' Nullable with an explicit Nothing initializer, like CountryID and LanguageID, so an
    ''' unassigned value stays distinct from zero; these are the columns given defaults in
    ''' XmlValidations.
    ''' </summary>
    Public Property BusinessEntityTypeID As Integer? = Nothing
    Public Property BusinessEntityCompanyTypeID As Long
    Public Property CorporateBusinessEntityID As Long
    Public Property ContactID As Long
    Public Property OfficialName As String
    Public Property CommercialName As String
    Public Property CompanyTypeName As String
    Public Property CategoryTypeID As Long
    Public Property CountryID As Integer? = Nothing
    Public Property LanguageID As Integer? = Nothing
    Public Property Picture As String
    Public Property PathLogo As String
    Public Property StatusExtraID As Integer
    Public Property Comments As String
    Public Property IsCorporate As Boolean
    Public Property IsOwned As Boolean
    Public Property CreatedOn As Date
    Public Property CreatedBy As Long
    Public Property DeletedOn As Date
    Public Property DeletedBy As Long
    Public Property UserID As Long
    Public Property AltIDBACl As Long
    Public Property AltIDBASup As Long
    Public Property RegionID As Long
    Public Property Custom1 As String
    Public Property Custom2 As String
    Public Property Custom3 As String
    Public Property Custom4 As String
    Public Property Custom5 As String
    Public Property VersionSync As Long
    Public Property XMLImportDocumentTypeID As Integer
    Public Property XMLImportUseProductKey As Integer
    Public Property BusinessEntityKey As String
    Public Property NumRegIdTrib As String
    Public Property ContribuyenteIEPS As Boolean
    Public Property ContactedWhere As String
    Public Property PublicoEnGeneral As Boolean
    Public Property AplicaIVA8 As Boolean
End Class
