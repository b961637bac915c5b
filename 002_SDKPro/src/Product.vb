''' <summary>
''' Maps one row of the orgProduct table to a typed object and gives the ORM base class the table
''' name, the key column and an XML set of column rules. The ID override reads and writes ProductID,
''' so code using the base type and code using ProductID share one value. XmlValidations describes
''' one foreign key, one length limit and five default values. The five defaulted columns are
''' exactly the five properties declared as nullable Boolean, so each can stay unset instead of
''' reading False. All other properties are plain auto-properties holding column values.
''' </summary>
Public Class Product
    Inherits ORM.KonnectorCatalog

    ''' <summary>
    ''' Table name given to the base class; it must agree with the name attribute of the table
    ''' element in XmlValidations, which repeats it as a separate literal.
    ''' </summary>
    Public Overrides ReadOnly Property TableName As String
        Get
            Return "orgProduct"
        End Get
    End Property

    ''' <summary>
    ''' Column name of the key; the ID property below reads and writes the matching ProductID
    ''' property.
    ''' </summary>
    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "ProductID"
        End Get
    End Property

    ''' <summary>
    ''' Built anew on every read, so each caller gets its own XDocument, and changing one copy does
    ''' not affect later reads.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations As Xml.Linq.XDocument
        Get
            Dim xDoc = New Xml.Linq.XDocument(New Xml.Linq.XDeclaration("1.0", "utf-8", Nothing))
            ' Rules: ProductTypeID must match an ItemData value of engRefCombo rows where
            ' CboGroupName is 'ProductType'. ProductName is limited to 255 characters. Five
            ' columns get a defaultValue of "true". The relation element holds an empty string as
            ' its content.
            xDoc.Add(New Xml.Linq.XElement("validations",
                                       New Xml.Linq.XElement("table", New Xml.Linq.XAttribute("name", "orgProduct"),
                                                            New Xml.Linq.XElement("column", New Xml.Linq.XAttribute("name", "ProductTypeID"),
                                                                                 New Xml.Linq.XElement("relation", New Xml.Linq.XAttribute("name", "FK_ProductTypeID"), New Xml.Linq.XAttribute("parent", "engRefCombo"), New Xml.Linq.XAttribute("parent-column", "ItemData"), New Xml.Linq.XAttribute("parent-filter", "CboGroupName='ProductType'"), "")),
                                                            New Xml.Linq.XElement("column", New Xml.Linq.XAttribute("name", "ProductName"),
                                                                                 New Xml.Linq.XElement("constraint", New Xml.Linq.XElement("stringLength", "255"))),
                                                            New Xml.Linq.XElement("column", New Xml.Linq.XAttribute("name", "AvailableForSale"), New Xml.Linq.XAttribute("defaultValue", "true")),
                                                            New Xml.Linq.XElement("column", New Xml.Linq.XAttribute("name", "NewProduct"), New Xml.Linq.XAttribute("defaultValue", "true")),
                                                            New Xml.Linq.XElement("column", New Xml.Linq.XAttribute("name", "ApplyGlobalDiscount"), New Xml.Linq.XAttribute("defaultValue", "true")),
                                                            New Xml.Linq.XElement("column", New Xml.Linq.XAttribute("name", "MustBeSynchronized"), New Xml.Linq.XAttribute("defaultValue", "true")),
                                                            New Xml.Linq.XElement("column", New Xml.Linq.XAttribute("name", "SalesUp"), New Xml.Linq.XAttribute("defaultValue", "true"))
                                                            )))
            Return xDoc
        End Get
    End Property

    ''' <summary>
    ''' Override of the base key. Setting ID sets ProductID and the reverse, because there is no
    ''' separate backing value.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return ProductID
        End Get
        Set(value As Long)
            ProductID = value
        End Set
    End Property

    ''' <summary>
    ''' Long defaults to 0, so a new Product has ProductID 0 until one is assigned.
    ''' </summary>
    Public Property ProductID As Long
    Public Property AltID As Long
    Public Property ProductIDServer As Long
    ''' <summary>
    ''' Checked by the FK_ProductTypeID relation in XmlValidations against engRefCombo items of the
    ''' ProductType group.
    ''' </summary>
    Public Property ProductTypeID As Long
    Public Property ProductKey As String
    Public Property Category1 As String
    Public Property Category2 As String
    Public Property Category3 As String
    Public Property Category4 As String
    ''' <summary>
    ''' The validations cap this at 255 characters; nothing in this class checks that limit when the
    ''' property is assigned.
    ''' </summary>
    Public Property ProductName As String
    Public Property ProductDescription As String
    Public Property Waranty As String
    Public Property ProductVolume As Double
    ''' <summary>
    ''' Nullable, so Nothing (not set) differs from False. This property, NewProduct,
    ''' ApplyGlobalDiscount, MustBeSynchronized and SalesUp are the columns that get a defaultValue
    ''' of "true" in XmlValidations.
    ''' </summary>
    Public Property AvailableForSale As Boolean? = Nothing
    Public Property NewProduct As Boolean? = Nothing
    Public Property CanSaleNegative As Boolean
    Public Property SaleProductOnInternet As Boolean
    Public Property ProductIsService As Boolean
    Public Property ProductIsDemo As Boolean
    Public Property ProductIsMatrix As Boolean
    Public Property UploadImageToInternet As Boolean
    Public Property ApplyGlobalDiscount As Boolean? = Nothing
    ''' <summary>
    ''' DateTime is a value type, so an unset date here and in the other DateTime properties reads
    ''' DateTime.MinValue, not Nothing.
    ''' </summary>
    Public Property DiscontinuedOn As DateTime
    Public Property MainProductPicture As String
    Public Property BarCode As String
    Public Property Unit As String
    Public Property UnitSale As String
    Public Property UnitBuy As String
    Public Property BuyingUnits As Long
    Public Property QtyMinimum As Double
    Public Property CostPrice As Double
    Public Property SalePriceTypeID As Long
    Public Property PriceList As Double
    Public Property PricePromo As Double
    Public Property PricePromoValidFrom As DateTime
    Public Property PricePromoValidUntil As DateTime
    Public Property PromoTypeID As Long
    Public Property CommissionPerc As Double
    Public Property TimeDuration As Long
    Public Property CurrencyID As Long
    Public Property TaxTypeID As Long
    Public Property TaxPerc As Double
    Public Property CustomTaxPerc As Double
    Public Property CustomFee As Double
    Public Property RetentionTypeID As Long
    Public Property RetentionPerc As Double
    Public Property SupplierDiscount As Double
    Public Property SupplierExtraCosts As Double
    Public Property MatrixCriteria1 As Long
    Public Property MatrixCriteria2 As Long
    Public Property MatrixParentProductID As Long
    Public Property WeeksToDeliver As Double
    Public Property SortNumber As Long
    Public Property AccountingNumber As Long
    Public Property UserID As Long
    Public Property DeletedOn As DateTime
    Public Property DeletedBy As Long
    Public Property CreatedBy As Long
    Public Property CreatedOn As DateTime
    Public Property AllowDelete As Boolean
    Public Property WarantyQuantity As Long
    Public Property WarantyPeriodID As Long
    Public Property QtyMax As Double
    Public Property CountryID As Long
    Public Property ExpirationMonthTime As Long
    Public Property ResIDProductName As Long
    Public Property ProductCategoryID As Long
    Public Property VersionSync As Long
    Public Property GTIN As String
    Public Property ZoneID As Long
    Public Property Waste As Double
    Public Property ProductBuy As Boolean
    Public Property ProductSale As Boolean
    Public Property ApplyCustomerDiscount As Boolean
    Public Property ProductShortName As String
    Public Property RackName As String
    Public Property ProductPresentation As String
    Public Property SKUCode As String
    Public Property DiscountPerLineNotAllowed As Boolean
    Public Property URL As String
    Public Property ReorderEveryXDays As Integer
    Public Property Custom1 As String
    Public Property Custom2 As String
    Public Property QtyPerBox As Long
    Public Property BoxesPerPallet As Long
    Public Property UseSerialNumber As Boolean
    Public Property UseLot As Boolean
    ''' <summary>
    ''' Starts as Nothing, like AvailableForSale, and matches a defaultValue of "true" in
    ''' XmlValidations.
    ''' </summary>
    Public Property MustBeSynchronized As Boolean? = Nothing
    Public Property UseProductImport As Boolean
    Public Property MatrixID1 As Long
    Public Property MatrixID2 As Long
    Public Property SegmentoCAT1 As String
    Public Property SegmentoCAT2 As String
    Public Property SegmentoPROD As String
    ''' <summary>
    ''' Also nullable and defaulted to "true" in XmlValidations; it reads Nothing until assigned.
    ''' </summary>
    Public Property SalesUp As Boolean? = Nothing
    Public Property Cuota As Double
    Public Property CuotaIVAsIEPS As Boolean
    Public Property ClaveProdServ As String
    Public Property ClaveUnidad As String
    Public Property UnitFiscal As String
    Public Property Packaging As Long
    Public Property DesglosarPartesEnXML As Boolean
    Public Property FiscalCostingMethodID As Long
    Public Property ComercialCostingMethodID As Long
    Public Property UseShipping As Boolean
    ''' <summary>
    ''' Weight and the three dimensions are plain Double values; this class applies no unit or range
    ''' checks to them.
    ''' </summary>
    Public Property ProductWeight As Double
    Public Property ProductWidth As Double
    Public Property ProductHeight As Double
    Public Property ProductLength As Double
End Class
