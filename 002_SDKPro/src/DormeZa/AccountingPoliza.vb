' Describes one row of the accPoliza table for the KonnectorCatalog base, which gets the table
' name, key column and ID through the overrides below. The remaining auto-properties hold the
' row's columns. ID passes through to PolizaID, so setting either one changes both.
Imports SDKPro
Imports ORM

Namespace Global.DormeZa
Public Class AccountingPoliza
    Inherits KonnectorCatalog

#Region " Class Implementation "

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "accPoliza"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "PolizaID"
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing, so this type supplies no XML validation document.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations As Xml.Linq.XDocument
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Forwards to PolizaID instead of keeping its own field, so the base class's generic ID and
    ''' the value of the PrimaryKey column are always the same number.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return PolizaID
        End Get
        Set(value As Long)
            PolizaID = value
        End Set
    End Property

#End Region

    Public Property PolizaID As Long
    Public Property Reference As String
    Public Property Tipo As Integer
    Public Property Num As Long
    ''' <summary>
    ''' Date columns are nullable, so an unset date stays Nothing rather than Date.MinValue. Long
    ''' columns such as DeletedBy have no unset state and default to 0.
    ''' </summary>
    Public Property Fecha As Date?
    Public Property Concepto As String
    Public Property OwnedBusinessEntityID As Long
    Public Property EntityName As String
    Public Property Ejercicio As Integer
    Public Property Periodo As Integer
    Public Property PolizaCancelacion As Boolean
    Public Property Diario As Long
    Public Property CreatedOn As Date?
    Public Property CreatedBy As Long
    Public Property DeletedOn As Date?
    Public Property DeletedBy As Long
    Public Property ClosedOn As Date?
    Public Property ClosedBy As Long
    Public Property SynchronizedOn As Date?
    Public Property SynchronizedBy As Long
    Public Property AccountingCloseID As Long
    Public Property CurrencyID As Integer
    Public Property Rate As Double
    Public Property UserID As Long
    Public Property PolizaDefinitionID As Long
    Public Property InversionPolizaID As Long
    Public Property PolizaManual As Boolean
    Public Property DocumentID As Long
    Public Property FinancialOperationID As Long
    Public Property CloudAccountingID As String
End Class
End Namespace
