' Maps one customer record to the orgCustomer table for the ORM layer. It overrides the inherited
' KonnectorCatalog members to supply a table name, a key column name, an XML description of column
' rules, and an ID that reads and writes CustomerID. Every other member is a backing field with a
' pass-through property, so nothing in this class checks, converts or links values on its own. The
' four nullable properties are the non-string columns that have a defaultValue in that XML, so an
' unset value stays Nothing instead of 0 or False.
Imports System.Xml.Linq

Imports ORM

''' <summary>
''' The strings in TableName, PrimaryKey and XmlValidations are literals that the compiler does not
''' tie to these properties, so renaming a property or a column string means changing the other side
''' by hand.
''' </summary>
Public Class Customer
    Inherits KonnectorCatalog

    ''' <summary>
    ''' Literal table name; it is repeated as the table element's name attribute in XmlValidations,
    ''' so the two have to change together to stay consistent.
    ''' </summary>
    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "orgCustomer"
        End Get
    End Property
    ''' <summary>
    ''' Names the column whose value CustomerID holds, which is also the value ID exposes; as a
    ''' plain string it is not checked by the compiler.
    ''' </summary>
    Public Overrides ReadOnly Property PrimaryKey() As String
        Get
            Return "CustomerID"
        End Get
    End Property
    ''' <summary>
    ''' Builds a new document on every read instead of caching one. A caller may therefore change
    ''' the returned XDocument without affecting later reads, at the cost of rebuilding the tree
    ''' each time.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations() As XDocument
        Get
            ' Declares XML 1.0 with utf-8 encoding and passes Nothing for standalone, so no
            ' standalone attribute is written when the declaration is serialized.
            Dim xml As XDocument = New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
            With xml
                ' The root validations element holds one table element whose column children each
                ' carry a name. The BusinessEntityID column also has a relation child naming
                ' parent table orgBusinessEntity and parent column BusinessEntityID. Six columns
                ' carry a defaultValue attribute, all stored as text, for example CustomerTypeID
                ' as "1" and SalesUp as "true". The trailing "" content makes every element
                ' non-empty, so it serializes as an opening and closing tag pair instead of a
                ' self-closing tag. Properties such as Status or Discount get no entry here.
                .Add(New XElement("validations",
                    New XElement("table", New XAttribute("name", "orgCustomer"),
                                New XElement("column", New XAttribute("name", "BusinessEntityID"),
                                                New XElement(
                                                    "relation",
                                                    New XAttribute("name", "FK_BusinessEntityID"),
                                                    New XAttribute("parent", "orgBusinessEntity"),
                                                    New XAttribute("parent-column", "BusinessEntityID"),
                                                    ""
                                                )
                                            ),
                                New XElement("column", New XAttribute("name", "OwnedBusinessEntityID"), ""),
                                New XElement("column", New XAttribute("name", "CustomerTypeID"), New XAttribute("defaultValue", "1"), ""),
                                New XElement("column", New XAttribute("name", "CurrencyID"), New XAttribute("defaultValue", "3"), ""),
                                New XElement("column", New XAttribute("name", "TaxTypeID"), New XAttribute("defaultValue", "5"), ""),
                                New XElement("column", New XAttribute("name", "SalesUp"), New XAttribute("defaultValue", "true"), ""),
                                New XElement("column", New XAttribute("name", "MetodoPago"), New XAttribute("defaultValue", "PUE"), ""),
                                New XElement("column", New XAttribute("name", "FormaPago"), New XAttribute("defaultValue", "99"), "")
                             )
                    )
                    )
            End With
            Return xml
        End Get
    End Property

    ''' <summary>
    ''' Bridges the base class's ID to CustomerID, so both read and write the single field
    ''' _CustomerID; setting ID to 42 makes CustomerID return 42, and the reverse also holds.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return CustomerID
        End Get
        Set(value As Long)
            CustomerID = value
        End Set
    End Property


    ''' <summary>
    ''' Non-nullable Long fields like this start at 0 on a new Customer, so a stored 0 cannot be
    ''' told apart from a value that was never set.
    ''' </summary>
    Private _CustomerID As Long
    Public Property CustomerID As Long
        Get
            Return _CustomerID
        End Get
        Set(value As Long)
            _CustomerID = value
        End Set
    End Property


    Private _AltID As Long
    Public Property AltID As Long
        Get
            Return _AltID
        End Get
        Set(value As Long)
            _AltID = value
        End Set
    End Property


    Private _OwnedBusinessEntityID As Long
    Public Property OwnedBusinessEntityID As Long
        Get
            Return _OwnedBusinessEntityID
        End Get
        Set(value As Long)
            _OwnedBusinessEntityID = value
        End Set
    End Property


    Private _BusinessEntityID As Long
    Public Property BusinessEntityID As Long
        Get
            Return _BusinessEntityID
        End Get
        Set(value As Long)
            _BusinessEntityID = value
        End Set
    End Property


    Private _SalesRepContactID As Long
    Public Property SalesRepContactID As Long
        Get
            Return _SalesRepContactID
        End Get
        Set(value As Long)
            _SalesRepContactID = value
        End Set
    End Property


    ''' <summary>
    ''' Nullable, so an unassigned type stays Nothing. XmlValidations lists "1" as this column's
    ''' defaultValue, but nothing in this class copies that value into the property.
    ''' </summary>
    Private _CustomerTypeID As Long? = Nothing
    Public Property CustomerTypeID As Long?
        Get
            Return _CustomerTypeID
        End Get
        Set(value As Long?)
            _CustomerTypeID = value
        End Set
    End Property


    Private _CustomerCategory As String
    Public Property CustomerCategory As String
        Get
            Return _CustomerCategory
        End Get
        Set(value As String)
            _CustomerCategory = value
        End Set
    End Property


    Private _Status As String
    Public Property Status As String
        Get
            Return _Status
        End Get
        Set(value As String)
            _Status = value
        End Set
    End Property


    ''' <summary>
    ''' Same pattern as CustomerTypeID: the property is Nothing until assigned, and "3" is the
    ''' column's defaultValue in the XML.
    ''' </summary>
    Private _CurrencyID As Long? = Nothing
    Public Property CurrencyID As Long?
        Get
            Return _CurrencyID
        End Get
        Set(value As Long?)
            _CurrencyID = value
        End Set
    End Property


    Private _PaymentTermID As Long
    Public Property PaymentTermID As Long
        Get
            Return _PaymentTermID
        End Get
        Set(value As Long)
            _PaymentTermID = value
        End Set
    End Property


    ''' <summary>
    ''' Discount and the percentage fields are Double, so a value such as 0.1 is held as a binary
    ''' approximation; nothing here limits their range or sign.
    ''' </summary>
    Private _Discount As Double
    Public Property Discount As Double
        Get
            Return _Discount
        End Get
        Set(value As Double)
            _Discount = value
        End Set
    End Property


    Private _CreditLimit As Double
    Public Property CreditLimit As Double
        Get
            Return _CreditLimit
        End Get
        Set(value As Double)
            _CreditLimit = value
        End Set
    End Property


    Private _DeliveryTypeID As Long
    Public Property DeliveryTypeID As Long
        Get
            Return _DeliveryTypeID
        End Get
        Set(value As Long)
            _DeliveryTypeID = value
        End Set
    End Property


    Private _RetentionEarningGlobalPerc As Double
    Public Property RetentionEarningGlobalPerc As Double
        Get
            Return _RetentionEarningGlobalPerc
        End Get
        Set(value As Double)
            _RetentionEarningGlobalPerc = value
        End Set
    End Property


    Private _RetentionTaxGlobalPerc As Double
    Public Property RetentionTaxGlobalPerc As Double
        Get
            Return _RetentionTaxGlobalPerc
        End Get
        Set(value As Double)
            _RetentionTaxGlobalPerc = value
        End Set
    End Property


    Private _Comments As String
    Public Property Comments As String
        Get
            Return _Comments
        End Get
        Set(value As String)
            _Comments = value
        End Set
    End Property


    Private _UserID As Long
    Public Property UserID As Long
        Get
            Return _UserID
        End Get
        Set(value As Long)
            _UserID = value
        End Set
    End Property


    Private _CreatedBy As Long
    Public Property CreatedBy As Long
        Get
            Return _CreatedBy
        End Get
        Set(value As Long)
            _CreatedBy = value
        End Set
    End Property


    Private _DeletedBy As Long
    Public Property DeletedBy As Long
        Get
            Return _DeletedBy
        End Get
        Set(value As Long)
            _DeletedBy = value
        End Set
    End Property


    ''' <summary>
    ''' DateTime fields cannot be Nothing and start at DateTime.MinValue, so an unset date reads as
    ''' MinValue rather than as missing.
    ''' </summary>
    Private _DeletedOn As DateTime
    Public Property DeletedOn As DateTime
        Get
            Return _DeletedOn
        End Get
        Set(value As DateTime)
            _DeletedOn = value
        End Set
    End Property


    ''' <summary>
    ''' Nullable like CurrencyID; this column's defaultValue in the XML is "5".
    ''' </summary>
    Private _TaxTypeID As Long? = Nothing
    Public Property TaxTypeID As Long?
        Get
            Return _TaxTypeID
        End Get
        Set(value As Long?)
            _TaxTypeID = value
        End Set
    End Property


    Private _ActivatedOn As DateTime
    Public Property ActivatedOn As DateTime
        Get
            Return _ActivatedOn
        End Get
        Set(value As DateTime)
            _ActivatedOn = value
        End Set
    End Property


    ''' <summary>
    ''' Declared as Integer, unlike the Long ID fields, so it cannot hold values beyond Integer's
    ''' range.
    ''' </summary>
    Private _BlackListStatusID As Integer
    Public Property BlackListStatusID As Integer
        Get
            Return _BlackListStatusID
        End Get
        Set(value As Integer)
            _BlackListStatusID = value
        End Set
    End Property


    Private _BlackListReason As String
    Public Property BlackListReason As String
        Get
            Return _BlackListReason
        End Get
        Set(value As String)
            _BlackListReason = value
        End Set
    End Property


    Private _CreatedOn As DateTime
    Public Property CreatedOn As DateTime
        Get
            Return _CreatedOn
        End Get
        Set(value As DateTime)
            _CreatedOn = value
        End Set
    End Property


    Private _Reference As String
    Public Property Reference As String
        Get
            Return _Reference
        End Get
        Set(value As String)
            _Reference = value
        End Set
    End Property


    Private _ZoneID As Long
    Public Property ZoneID As Long
        Get
            Return _ZoneID
        End Get
        Set(value As Long)
            _ZoneID = value
        End Set
    End Property


    Private _EquivalenceSurcharge As Boolean
    Public Property EquivalenceSurcharge As Boolean
        Get
            Return _EquivalenceSurcharge
        End Get
        Set(value As Boolean)
            _EquivalenceSurcharge = value
        End Set
    End Property


    Private _SpecialDiscountPerc As Double
    Public Property SpecialDiscountPerc As Double
        Get
            Return _SpecialDiscountPerc
        End Get
        Set(value As Double)
            _SpecialDiscountPerc = value
        End Set
    End Property


    ''' <summary>
    ''' A plain Long with no increment logic in this class; it changes only when a caller uses the
    ''' setter.
    ''' </summary>
    Private _VersionSync As Long
    Public Property VersionSync As Long
        Get
            Return _VersionSync
        End Get
        Set(value As Long)
            _VersionSync = value
        End Set
    End Property


    Private _ValidatedOn As DateTime
    Public Property ValidatedOn As DateTime
        Get
            Return _ValidatedOn
        End Get
        Set(value As DateTime)
            _ValidatedOn = value
        End Set
    End Property


    Private _ValidatedBy As Long
    Public Property ValidatedBy As Long
        Get
            Return _ValidatedBy
        End Get
        Set(value As Long)
            _ValidatedBy = value
        End Set
    End Property


    Private _Segmento As String
    Public Property Segmento As String
        Get
            Return _Segmento
        End Get
        Set(value As String)
            _Segmento = value
        End Set
    End Property


    ''' <summary>
    ''' Boolean? has three states: True, False and Nothing. A new Customer holds Nothing here, while
    ''' the XML lists "true" as this column's defaultValue.
    ''' </summary>
    Private _SalesUp As Boolean? = Nothing
    Public Property SalesUp As Boolean?
        Get
            Return _SalesUp
        End Get
        Set(value As Boolean?)
            _SalesUp = value
        End Set
    End Property


    Private _AddendaDefinicionID As Long
    Public Property AddendaDefinicionID As Long
        Get
            Return _AddendaDefinicionID
        End Get
        Set(value As Long)
            _AddendaDefinicionID = value
        End Set
    End Property


    Private _DesglosarIEPS As Boolean
    Public Property DesglosarIEPS As Boolean
        Get
            Return _DesglosarIEPS
        End Get
        Set(value As Boolean)
            _DesglosarIEPS = value
        End Set
    End Property


    Private _PriceListID As Long
    Public Property PriceListID As Long
        Get
            Return _PriceListID
        End Get
        Set(value As Long)
            _PriceListID = value
        End Set
    End Property


    Private _ReceptorUsoCFDI As String
    Public Property ReceptorUsoCFDI As String
        Get
            Return _ReceptorUsoCFDI
        End Get
        Set(value As String)
            _ReceptorUsoCFDI = value
        End Set
    End Property


    ''' <summary>
    ''' MetodoPago and FormaPago are strings whose XML defaults are "PUE" and "99". They need no
    ''' nullable wrapper because a String field already starts as Nothing.
    ''' </summary>
    Private _MetodoPago As String
    Public Property MetodoPago As String
        Get
            Return _MetodoPago
        End Get
        Set(value As String)
            _MetodoPago = value
        End Set
    End Property


    ''' <summary>
    ''' Held as String, so a value such as "99" keeps its exact text form instead of being parsed
    ''' into a number.
    ''' </summary>
    Private _FormaPago As String
    Public Property FormaPago As String
        Get
            Return _FormaPago
        End Get
        Set(value As String)
            _FormaPago = value
        End Set
    End Property


    Private _DobleNodoXmlRep As Boolean
    Public Property DobleNodoXmlRep As Boolean
        Get
            Return _DobleNodoXmlRep
        End Get
        Set(value As Boolean)
            _DobleNodoXmlRep = value
        End Set
    End Property


    ''' <summary>
    ''' An Integer count that starts at 0 and is separate from the Double amount in CreditLimit;
    ''' nothing in this class relates the two.
    ''' </summary>
    Private _CreditLimitNumDocs As Integer
    Public Property CreditLimitNumDocs As Integer
        Get
            Return _CreditLimitNumDocs
        End Get
        Set(value As Integer)
            _CreditLimitNumDocs = value
        End Set
    End Property

End Class
