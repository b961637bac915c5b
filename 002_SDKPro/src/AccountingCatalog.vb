''' <summary>
''' Maps one row of engrefAccountingCatalog, the local chart of accounts. ID reads and writes
''' AccountingCatalogID.
''' </summary>
Public Class AccountingCatalog
    Inherits KonnectorCatalog

    ''' <summary>
    ''' The table and key-column names are fixed strings, so each instance of this class maps to the
    ''' same table and key.
    ''' </summary>
    Public Overrides ReadOnly Property TableName As String
        Get
            Return "engrefAccountingCatalog"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "AccountingCatalogID"
        End Get
    End Property

    ''' <summary>
    ''' No XML validation document is supplied for this catalog; the property returns Nothing on
    ''' every read.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations As Xml.Linq.XDocument
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' ID is an alias with no storage of its own: reading or setting it reads or sets
    ''' AccountingCatalogID, so the two always hold the same value.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return AccountingCatalogID
        End Get
        Set(value As Long)
            AccountingCatalogID = value
        End Set
    End Property

    Public Property AccountingCatalogID As Long
    Public Property AccountName As String
    Public Property AccountNumber As String
    Public Property AliasAccountNumber As String
    Public Property FullAccountNumber As String
    Public Property AccountTypeID As Integer
    Public Property CtaMayorID As Integer
    Public Property Level As Integer
    Public Property ParentAccountingCatalogID As Long
    Public Property CloudAccountingID As String
    Public Property CloudAccountingParentID As String
    Public Property CountryID As Long
    Public Property MonedaExtranjera As Boolean
    Public Property OwnedBusinessEntityID As Long
End Class
