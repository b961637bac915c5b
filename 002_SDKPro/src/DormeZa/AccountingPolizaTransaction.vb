' Maps one row of AccPolizaTransaccion for the KonnectorCatalog base, which gets the table name,
' key column and ID through the overrides, while the columns are exposed as auto-properties.
' PolizaID uses the same column name as AccountingPoliza's primary key.
Imports SDKPro
Imports ORM

Namespace Global.DormeZa
Public Class AccountingPolizaTransaction
    Inherits KonnectorCatalog

#Region " Class Implementation "

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "AccPolizaTransaccion"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "PolizaTransaccionID"
        End Get
    End Property

    Public Overrides ReadOnly Property XmlValidations As Xml.Linq.XDocument
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes PolizaTransaccionID, so the base class's ID and the key column named by
    ''' PrimaryKey always hold the same value.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return PolizaTransaccionID
        End Get
        Set(value As Long)
            PolizaTransaccionID = value
        End Set
    End Property

#End Region

    Public Property PolizaTransaccionID As Long
    Public Property PolizaID As Long
    Public Property NumCta As String
    Public Property NombreCta As String
    Public Property Concepto As String
    ''' <summary>
    ''' The amounts are plain Double properties with no initializer, so an amount that is never
    ''' assigned reads as 0.
    ''' </summary>
    Public Property DebeME As Double
    Public Property HaberME As Double
    Public Property Debe As Double
    Public Property Haber As Double
    Public Property Moneda As String
    Public Property TipCamb As Double
    Public Property NumCtaAlias As String
    Public Property AccountingCatalogID As Long
    Public Property SegmentoNegocio As String
    Public Property CostCenterID As Long
    Public Property AreaID As Long
    Public Property DepartmentID As Long
    Public Property Referencia As String
    Public Property Diario As Long
End Class
End Namespace
