' Maps a supplier record onto the orgSupplier table for the ORM catalog base class, with
' SupplierID as its key. The ID override reads and writes SupplierID, so the base class can handle
' the key without knowing its name. XmlValidations returns a column rule that gives Comments an
' empty default. The remaining properties are plain auto-properties that hold one supplier row.
Imports System.Xml.Linq
Public Class Supplier
    Inherits ORM.KonnectorCatalog

    Public Sub New()

    End Sub
    Public Overrides ReadOnly Property TableName As String
        Get
            Return "orgSupplier"
        End Get
    End Property
    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "SupplierID"
        End Get
    End Property
    ''' <summary>
    ''' A new document is built on each read, so a caller that changes the returned document does
    ''' not affect later reads. It holds one table element named orgSupplier with a single column
    ''' rule setting an empty defaultValue for Comments.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations As XDocument
        Get
            Dim xml As New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
            xml.Add(New XElement("validations", New XElement("table", New XAttribute("name", "orgSupplier"),
                 New XElement("column", New XAttribute("name", "Comments"), New XAttribute("defaultValue", ""), "")
                 )))
            Return xml
        End Get
    End Property
    ''' <summary>
    ''' ID has no storage of its own, so it always equals SupplierID; setting either one changes
    ''' both.
    ''' </summary>
    Public Overrides Property ID() As Long
        Get
            Return SupplierID
        End Get
        Set(ByVal value As Long)
            SupplierID = value
        End Set
    End Property

    ''' <summary>
    ''' Properties left unset keep their type defaults: 0 for Long and Double, False for Boolean,
    ''' Nothing for String and DateTime.MinValue for dates.
    ''' </summary>
    Public Property SupplierID As Long
    Public Property AltID As Long
    Public Property OwnedBusinessEntityID As Long
    Public Property BusinessEntityID As Long
    Public Property SupplierCategory As String
    Public Property CurrencyID As Long
    Public Property PaymentTermID As Long
    Public Property Discount As Double
    Public Property CreditLimit As Double
    Public Property DeliveryTypeID As Long
    Public Property RetentionEarningGlobalPerc As Double
    Public Property RetentionTaxGlobalPerc As Double
    Public Property Comments As String
    Public Property UserID As Long
    Public Property Segmento As String
    Public Property PvdFactoraje As Boolean
    Public Property DobleNodoXMLRep As Boolean
    Public Property CreatedBy As Long
    Public Property CreatedOn As DateTime
    Public Property DeletedBy As Long
    Public Property DeletedOn As DateTime
    Public Property TaxTypeID As Long

End Class
