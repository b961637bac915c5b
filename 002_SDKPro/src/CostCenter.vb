' Maps the orgCostCenter table onto KonnectorCatalog, with CostCenterID as the primary key and ID
' forwarding to it; it declares no validation rules.
Imports ORM

Public Class CostCenter
    Inherits KonnectorCatalog

    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "orgCostCenter"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "CostCenterID"
        End Get
    End Property

    Public Overrides ReadOnly Property XmlValidations As Xml.Linq.XDocument
        Get
            ' Returns Nothing rather than an empty document, so no column rules or defaults are
            ' supplied for this table.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Get and Set both delegate to CostCenterID, so there is no separate backing value.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return CostCenterID
        End Get
        Set(value As Long)
            CostCenterID = value
        End Set
    End Property

    Public Property CostCenterID As Long
    Public Property AltID As Long
    Public Property OwnedBusinessEntityID As Long
    Public Property CostCenterName As String
    Public Property UserID As Long
    Public Property CreatedOn As DateTime
    Public Property CreatedBy As Long
    Public Property DeletedOn As DateTime
    Public Property DeletedBy As Long
    Public Property Segmento As String
End Class
