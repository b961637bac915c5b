' Holds one line of a document as a flat set of auto-implemented properties, one per stored value,
' with no logic or checks of its own. DocumentItemID identifies the line, and DocumentID links it
' to the document it belongs to. The other part of this partial class maps these values to a table
' and validation rules through the ORM.KonnectorCatalog base class. Every property keeps its
' type's default until set, so an unset Date reads as DateTime.MinValue and an unset String as
' Nothing.
Partial Public Class DocumentItem
	Inherits ORM.KonnectorCatalog

    Public Property DocumentItemID As Long
    Public Property DocumentID As Long
    Public Property [Date] As DateTime
    Public Property Quantity As Double
    Public Property ProductID As Long
    Public Property Description As String
    Public Property DiscountPerc As Double
    Public Property TaxTypeID As Integer
    Public Property TaxPerc As Double
    Public Property RetentionPerc As Double
    Public Property UnitPrice As Double
    Public Property Total As Double
    Public Property MustBeDelivered As Boolean
    Public Property CostPrice As Double
    Public Property Rack As String
    Public Property Position As String
    Public Property Level As String
    Public Property LineNumber As Integer
    Public Property DeletedOn As Date
    Public Property DeletedBy As Long
    Public Property DeliverDocumentItemID As Long
    Public Property ApplyGlobalDiscount As Boolean
    Public Property DescriptionJustifyOrigin As String
    Public Property ProductKey As String
    Public Property ProductSupplierKey As String
    Public Property CostCenterID As Long
    Public Property SupplierBusinessEntityID As Long
    Public Property ExpenseTypeID As Long
    Public Property DateItem As Date
    Public Property RetentionTypeID As Long
    Public Property BeginDate As Date
    Public Property EndDate As Date
    Public Property RealBeginDate As Date
    Public Property RealEndDate As Date
    Public Property StatusID As Long
    Public Property ContactEmployeeID As Long
    Public Property AssistantEmployeeID As Long
    Public Property WorkAreaID As Long
    Public Property ColorMixDocumentID As Long
    Public Property IsConsigned As Boolean
    Public Property ExpirationDate As Date
    Public Property RecoveringDate As Date
    Public Property Comments As String
    Public Property DeductiblePerc As Double
    Public Property IsBusinessOperation As Boolean
    Public Property Refund As Double
    Public Property CATEGORIA As String
    Public Property Promocion As Long
    Public Property CurrencyID As Long
    Public Property DepotID As Long
    Public Property SerialNumberTo As String
    Public Property SerialNumber As String
    Public Property EmployeeContactID As Long
    Public Property Lot As String
    Public Property QuotationData As String
    Public Property AltID As Long
    Public Property SynchronizedOn As DateTime
    Public Property EAN13Code As String
    Public Property QuantityInventory As Double
    Public Property CorporateAmount As Double
    Public Property ExtraCommission As Double
    Public Property PayrollTypeID As Integer
    Public Property Exento As Double
    Public Property Gravado As Double
    Public Property Unit As String
    Public Property IEPSPerc As Double
    Public Property FinancialEntityID As Long
    Public Property Sector As Integer
    Public Property ProductImportID As Long
    Public Property SourceDocumentID As Long
    Public Property MatrixKey1 As String
    Public Property MatrixKey2 As String
    Public Property CantidadGarantia As Double
    Public Property Addenda1 As String
    Public Property Addenda2 As String
    Public Property Addenda3 As String
    Public Property Addenda4 As String
    Public Property Addenda5 As String
    Public Property Addenda6 As String
    Public Property CuentaPredial As String
    Public Property NumSeries As String
    Public Property NumLotes As String
    Public Property IEPSAmount As Double
    Public Property IVABase As Double
    Public Property IEPSNoDesglosado As Double
    Public Property CoefUnit As Double
    Public Property ClaveUnidad As String
    Public Property Pedimento As String
    Public Property SourceDocumentItemID As Long
    Public Property NumPedimentos As String
    Public Property ObjetoImpuesto As String

End Class
