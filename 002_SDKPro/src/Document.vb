''' <summary>
''' Maps one document header record onto the ORM.KonnectorCatalog base class. The base-class
''' overrides name the docDocument table, its DocumentID key and a set of column validations, and ID
''' is routed to DocumentID so generic catalog code can read and write the key. Almost every other
''' member is a field-backed property holding one column value, with no logic in its accessors.
''' DocumentItems is a separate in-memory list of lines, and UpdateTotal folds those lines into
''' SubTotal, TotalTax, TotalRetention and Total. The Asignar methods and the two default-setting
''' functions return fixed values and read no state.
''' </summary>
Public Class Document
    Inherits ORM.KonnectorCatalog

#Region "KonnectorCatalog implementation"
    ''' <summary>
    ''' Name of the table this record maps to; it matches the name attribute of the table element
    ''' built in XmlValidations.
    ''' </summary>
    Public Overrides ReadOnly Property TableName As String
        Get
            Return "docDocument"
        End Get
    End Property
    ''' <summary>
    ''' Column name of the key; it matches the DocumentID property, which the ID override reads and
    ''' writes.
    ''' </summary>
    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "DocumentID"
        End Get
    End Property
    ''' <summary>
    ''' Builds a new XDocument on every read from a VB XML literal, so each caller gets its own copy
    ''' and changes made to one returned document do not appear in the next read. Each column
    ''' element carries a relation to a parent table and column, optionally narrowed by a
    ''' parent-filter condition, or a pattern constraint, or a default value.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations As XDocument
        Get
            ' The declaration sets version 1.0 and UTF-8 encoding; the third argument, standalone,
            ' is left as Nothing.
            Dim x As New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
            ' DocumentTypeID and DocRecipientID both point at engRefCombo.ItemData but in
            ' different CboGroupName groups, so the same ItemData value can be valid for one
            ' column and not the other. OwnedBusinessEntityID uses the same parent as
            ' BusinessEntityID with the extra IsOwned=1 condition. The StatusDeliveryID pattern
            ' accepts only positive integers with no leading zero: 5 and 120 match, while 0, which
            ' is the default of the Long field, and 05 do not.
            x.Add(<validations>
                      <table name="docDocument">
                          <column name="ModuleID">
                              <relation name="FK_ModuleID" parent="engModule" parent-column="ModuleID"></relation>
                          </column>
                          <column name="DocumentTypeID">
                              <relation name="FK_DocumentTypeID" parent="engRefCombo" parent-column="ItemData"
                                        parent-filter="CboGroupName ='DocumentType'"></relation>
                          </column>
                          <column name="DocRecipientID">
                              <relation name="FK_DocRecipientID" parent="engRefCombo" parent-column="ItemData"
                                        parent-filter="CboGroupName ='DocRecipient'"></relation>
                          </column>
                          <column name="OwnedBusinessEntityID">
                              <relation name="FK_OwnedBusinessEntityID" parent="orgBusinessEntity"
                                        parent-column="BusinessEntityID" parent-filter="IsOwned=1 AND DeletedOn is null"></relation>
                          </column>
                          <column name="BusinessEntityID">
                              <relation name="FK_BusinessEntityID" parent="orgBusinessEntity"
                                        parent-column="BusinessEntityID" parent-filter="DeletedOn is null"></relation>
                          </column>
                          <column name="CurrencyID">
                              <relation name="FK_CurrencyID" parent="engRefCurrency" parent-column="CurrencyID"
                                        parent-filter="DeletedOn is null"></relation>
                          </column>
                          <column name="StatusDeliveryID">
                              <constraint>
                                  <pattern>^[1-9]\d*$</pattern>
                              </constraint>
                          </column>


                          <column name="PaymentTermID" defaultValue="1"></column>
                      </table>
                  </validations>)
            ' The returned document holds a single validations root with one table element;
            ' callers must add nothing to it expecting the change to persist across reads.
            Return x
        End Get
    End Property

    ''' <summary>
    ''' Generic key accessor required by the base class; it forwards both ways to DocumentID.
    ''' Setting either one therefore changes the other, because no separate storage exists.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return DocumentID
        End Get
        Set(value As Long)
            DocumentID = value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Backing value for DocumentID; a new instance starts at 0, the Long default, until a key is
    ''' assigned.
    ''' </summary>
    Private _DocumentID As Long
    Private _AltID As Long
    ''' <summary>
    ''' String fields in this class start as Nothing, not as an empty string, until assigned.
    ''' </summary>
    Private _AltSystem As String
    ''' <summary>
    ''' XmlValidations declares this column to reference engModule.ModuleID.
    ''' </summary>
    Private _ModuleID As Long
    Private _DocumentTypeID As Long
    Private _DocRecipientID As Long
    ''' <summary>
    ''' XmlValidations declares this to reference an orgBusinessEntity row that is owned and not
    ''' deleted. This is a stricter filter than the one declared for BusinessEntityID.
    ''' </summary>
    Private _OwnedBusinessEntityID As Long
    ''' <summary>
    ''' XmlValidations declares this to reference any orgBusinessEntity row whose DeletedOn is null,
    ''' owned or not.
    ''' </summary>
    Private _BusinessEntityID As Long
    Private _ContactID As Long
    Private _DepotID As Long
    Private _DepotIDFrom As Long
    Private _DepotIDTo As Long
    Private _FinancialEntityID As Long
    Private _FolioPrefix As String
    Private _Folio As String
    ''' <summary>
    ''' Date fields in this class hold Date.MinValue when never assigned. Nothing here turns that
    ''' value into a database null.
    ''' </summary>
    Private _DateDocument As Date
    Private _DateDocDelivery As Date
    Private _DateDelivery As Date
    Private _Title As String
    Private _ProjectID As Long
    Private _CampaignID As Long
    Private _CostCenterID As Long
    Private _TenderID As Long
    Private _VehicleID As Long
    Private _SalesRepContactID As Long
    ''' <summary>
    ''' Stored as given; UpdateTotal does not read it and applies only each item's own DiscountPerc.
    ''' </summary>
    Private _DiscountGlobalPerc As Double
    Private _DiscountKey As String
    Private _DiscountAcceptedBy As Long
    Private _LanguageID As Long
    ''' <summary>
    ''' XmlValidations declares this to reference an engRefCurrency row whose DeletedOn is null.
    ''' </summary>
    Private _CurrencyID As Long
    Private _CommercialRate As Double
    ''' <summary>
    ''' Neither Rate nor CommercialRate is read by UpdateTotal, so totals are computed from item
    ''' prices with no conversion.
    ''' </summary>
    Private _Rate As Double
    ''' <summary>
    ''' UpdateTotal adds each item's net amount onto this field: price times quantity, less that
    ''' item's discount.
    ''' </summary>
    Private _SubTotal As Double
    ''' <summary>
    ''' UpdateTotal does not write this field, so it keeps whatever value was last assigned.
    ''' </summary>
    Private _SubTotalWithDiscount As Double
    ''' <summary>
    ''' UpdateTotal overwrites this with SubTotal plus TotalTax minus TotalRetention, rounded to two
    ''' decimals.
    ''' </summary>
    Private _Total As Double
    Private _TotalTax As Double
    Private _TotalRetention As Double
    ''' <summary>
    ''' UpdateTotal computes per-item discounts but does not add them here; this field keeps its
    ''' assigned value.
    ''' </summary>
    Private _TotalDiscount As Double
    Private _TotalCost As Double
    Private _TotalLetter As String
    Private _TotalPaid As Double
    ''' <summary>
    ''' Stored independently; nothing in this class derives it from Total and TotalPaid.
    ''' </summary>
    Private _Balance As Double
    Private _StatusPaidID As Long
    Private _PrintedOn As Date
    Private _PrintedBy As Long
    Private _ValidatedOn As Date
    Private _ValidatedBy As Long
    Private _AuthorizedOn As Date
    Private _AuthorizedBy As Long
    Private _Authorized2On As Date
    Private _Authorized2By As Long
    Public Property DocumentID As Long
        Get
            Return _DocumentID
        End Get
        Set(value As Long)
            _DocumentID = value
        End Set
    End Property
    Public Property AltID As Long
        Get
            Return _AltID
        End Get
        Set(value As Long)
            _AltID = value
        End Set
    End Property
    Public Property AltSystem As String
        Get
            Return _AltSystem
        End Get
        Set(value As String)
            _AltSystem = value
        End Set
    End Property
    Public Property ModuleID As Long
        Get
            Return _ModuleID
        End Get
        Set(value As Long)
            _ModuleID = value
        End Set
    End Property
    ''' <summary>
    ''' Overridable, unlike most properties here, so a derived document type can replace both
    ''' accessors. Its XML relation ties it to the DocumentType group of engRefCombo.
    ''' </summary>
    Public Overridable Property DocumentTypeID As Long
        Get
            Return _DocumentTypeID
        End Get
        Set(value As Long)
            _DocumentTypeID = value
        End Set
    End Property
    ''' <summary>
    ''' Also Overridable; its XML relation ties it to the DocRecipient group of engRefCombo rather
    ''' than the DocumentType group.
    ''' </summary>
    Public Overridable Property DocRecipientID As Long
        Get
            Return _DocRecipientID
        End Get
        Set(value As Long)
            _DocRecipientID = value
        End Set
    End Property
    Public Property OwnedBusinessEntityID As Long
        Get
            Return _OwnedBusinessEntityID
        End Get
        Set(value As Long)
            _OwnedBusinessEntityID = value
        End Set
    End Property
    Public Property BusinessEntityID As Long
        Get
            Return _BusinessEntityID
        End Get
        Set(value As Long)
            _BusinessEntityID = value
        End Set
    End Property
    Public Property ContactID As Long
        Get
            Return _ContactID
        End Get
        Set(value As Long)
            _ContactID = value
        End Set
    End Property
    Public Property DepotID As Long
        Get
            Return _DepotID
        End Get
        Set(value As Long)
            _DepotID = value
        End Set
    End Property
    Public Property DepotIDFrom As Long
        Get
            Return _DepotIDFrom
        End Get
        Set(value As Long)
            _DepotIDFrom = value
        End Set
    End Property
    Public Property DepotIDTo As Long
        Get
            Return _DepotIDTo
        End Get
        Set(value As Long)
            _DepotIDTo = value
        End Set
    End Property
    Public Property FinancialEntityID As Long
        Get
            Return _FinancialEntityID
        End Get
        Set(value As Long)
            _FinancialEntityID = value
        End Set
    End Property
    Public Property FolioPrefix As String
        Get
            Return _FolioPrefix
        End Get
        Set(value As String)
            _FolioPrefix = value
        End Set
    End Property
    Public Property Folio As String
        Get
            Return _Folio
        End Get
        Set(value As String)
            _Folio = value
        End Set
    End Property
    Public Property DateDocument As Date
        Get
            Return _DateDocument
        End Get
        Set(value As Date)
            _DateDocument = value
        End Set
    End Property
    Public Property DateDocDelivery As Date
        Get
            Return _DateDocDelivery
        End Get
        Set(value As Date)
            _DateDocDelivery = value
        End Set
    End Property
    Public Property DateDelivery As Date
        Get
            Return _DateDelivery
        End Get
        Set(value As Date)
            _DateDelivery = value
        End Set
    End Property
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            _Title = value
        End Set
    End Property
    Public Property ProjectID As Long
        Get
            Return _ProjectID
        End Get
        Set(value As Long)
            _ProjectID = value
        End Set
    End Property
    Public Property CampaignID As Long
        Get
            Return _CampaignID
        End Get
        Set(value As Long)
            _CampaignID = value
        End Set
    End Property
    Public Property CostCenterID As Long
        Get
            Return _CostCenterID
        End Get
        Set(value As Long)
            _CostCenterID = value
        End Set
    End Property
    Public Property TenderID As Long
        Get
            Return _TenderID
        End Get
        Set(value As Long)
            _TenderID = value
        End Set
    End Property
    Public Property VehicleID As Long
        Get
            Return _VehicleID
        End Get
        Set(value As Long)
            _VehicleID = value
        End Set
    End Property
    Public Property SalesRepContactID As Long
        Get
            Return _SalesRepContactID
        End Get
        Set(value As Long)
            _SalesRepContactID = value
        End Set
    End Property
    Public Property DiscountGlobalPerc As Double
        Get
            Return _DiscountGlobalPerc
        End Get
        Set(value As Double)
            _DiscountGlobalPerc = value
        End Set
    End Property
    Public Property DiscountKey As String
        Get
            Return _DiscountKey
        End Get
        Set(value As String)
            _DiscountKey = value
        End Set
    End Property
    Public Property DiscountAcceptedBy As Long
        Get
            Return _DiscountAcceptedBy
        End Get
        Set(value As Long)
            _DiscountAcceptedBy = value
        End Set
    End Property
    Public Property LanguageID As Long
        Get
            Return _LanguageID
        End Get
        Set(value As Long)
            _LanguageID = value
        End Set
    End Property
    Public Property CurrencyID As Long
        Get
            Return _CurrencyID
        End Get
        Set(value As Long)
            _CurrencyID = value
        End Set
    End Property
    Public Property CommercialRate As Double
        Get
            Return _CommercialRate
        End Get
        Set(value As Double)
            _CommercialRate = value
        End Set
    End Property
    Public Property Rate As Double
        Get
            Return _Rate
        End Get
        Set(value As Double)
            _Rate = value
        End Set
    End Property
    Public Property SubTotal As Double
        Get
            Return _SubTotal
        End Get
        Set(value As Double)
            _SubTotal = value
        End Set
    End Property
    Public Property SubTotalWithDiscount As Double
        Get
            Return _SubTotalWithDiscount
        End Get
        Set(value As Double)
            _SubTotalWithDiscount = value
        End Set
    End Property
    Public Property Total As Double
        Get
            Return _Total
        End Get
        Set(value As Double)
            _Total = value
        End Set
    End Property
    Public Property TotalTax As Double
        Get
            Return _TotalTax
        End Get
        Set(value As Double)
            _TotalTax = value
        End Set
    End Property
    Public Property TotalRetention As Double
        Get
            Return _TotalRetention
        End Get
        Set(value As Double)
            _TotalRetention = value
        End Set
    End Property
    Public Property TotalDiscount As Double
        Get
            Return _TotalDiscount
        End Get
        Set(value As Double)
            _TotalDiscount = value
        End Set
    End Property
    Public Property TotalCost As Double
        Get
            Return _TotalCost
        End Get
        Set(value As Double)
            _TotalCost = value
        End Set
    End Property
    Public Property TotalLetter As String
        Get
            Return _TotalLetter
        End Get
        Set(value As String)
            _TotalLetter = value
        End Set
    End Property
    Public Property TotalPaid As Double
        Get
            Return _TotalPaid
        End Get
        Set(value As Double)
            _TotalPaid = value
        End Set
    End Property
    Public Property Balance As Double
        Get
            Return _Balance
        End Get
        Set(value As Double)
            _Balance = value
        End Set
    End Property
    Public Property StatusPaidID As Long
        Get
            Return _StatusPaidID
        End Get
        Set(value As Long)
            _StatusPaidID = value
        End Set
    End Property
    Public Property PrintedOn As Date
        Get
            Return _PrintedOn
        End Get
        Set(value As Date)
            _PrintedOn = value
        End Set
    End Property
    Public Property PrintedBy As Long
        Get
            Return _PrintedBy
        End Get
        Set(value As Long)
            _PrintedBy = value
        End Set
    End Property
    Public Property ValidatedOn As Date
        Get
            Return _ValidatedOn
        End Get
        Set(value As Date)
            _ValidatedOn = value
        End Set
    End Property
    Public Property ValidatedBy As Long
        Get
            Return _ValidatedBy
        End Get
        Set(value As Long)
            _ValidatedBy = value
        End Set
    End Property
    Public Property AuthorizedOn As Date
        Get
            Return _AuthorizedOn
        End Get
        Set(value As Date)
            _AuthorizedOn = value
        End Set
    End Property
    Public Property AuthorizedBy As Long
        Get
            Return _AuthorizedBy
        End Get
        Set(value As Long)
            _AuthorizedBy = value
        End Set
    End Property
    Public Property Authorized2On As Date
        Get
            Return _Authorized2On
        End Get
        Set(value As Date)
            _Authorized2On = value
        End Set
    End Property
    Public Property Authorized2By As Long
        Get
            Return _Authorized2By
        End Get
        Set(value As Long)
            _Authorized2By = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so an unset term (Nothing) is distinct from 0. XmlValidations declares 1 as this
    ''' column's default value.
    ''' </summary>
    Private _PaymentTermID As Nullable(Of Long) = Nothing
    Public Property PaymentTermID() As Nullable(Of Long)
        Get
            Return _PaymentTermID
        End Get
        Set(value As Nullable(Of Long))
            _PaymentTermID = value
        End Set
    End Property
    Private _DateLastPayment As Date
    Public Property DateLastPayment As Date
        Get
            Return _DateLastPayment
        End Get
        Set(value As Date)
            _DateLastPayment = value
        End Set
    End Property
    Private _GuideNumber As String
    Public Property GuideNumber As String
        Get
            Return _GuideNumber
        End Get
        Set(value As String)
            _GuideNumber = value
        End Set
    End Property
    Private _Legend As String
    Public Property Legend As String
        Get
            Return _Legend
        End Get
        Set(value As String)
            _Legend = value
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
    ''' <summary>
    ''' XmlValidations declares a positive-integer pattern for this column, so the starting value 0
    ''' does not satisfy it until 1 or more is assigned.
    ''' </summary>
    Private _StatusDeliveryID As Long
    Public Property StatusDeliveryID As Long
        Get
            Return _StatusDeliveryID
        End Get
        Set(value As Long)
            _StatusDeliveryID = value
        End Set
    End Property
    Private _StatusExtraID As Long
    Public Property StatusExtraID As Long
        Get
            Return _StatusExtraID
        End Get
        Set(value As Long)
            _StatusExtraID = value
        End Set
    End Property
    Private _CancelledOn As Date
    Public Property CancelledOn As Date
        Get
            Return _CancelledOn
        End Get
        Set(value As Date)
            _CancelledOn = value
        End Set
    End Property
    Private _CancelledBy As Long
    Public Property CancelledBy As Long
        Get
            Return _CancelledBy
        End Get
        Set(value As Long)
            _CancelledBy = value
        End Set
    End Property
    ''' <summary>
    ''' Integer rather than the Long used by the other ID fields, so it cannot hold values above
    ''' Integer.MaxValue.
    ''' </summary>
    Private _CancellationReasonID As Integer
    Public Property CancellationReasonID As Integer
        Get
            Return _CancellationReasonID
        End Get
        Set(value As Integer)
            _CancellationReasonID = value
        End Set
    End Property
    Private _CancellationReason As String
    Public Property CancellationReason As String
        Get
            Return _CancellationReason
        End Get
        Set(value As String)
            _CancellationReason = value
        End Set
    End Property
    Private _CreatedOn As Date
    Public Property CreatedOn As Date
        Get
            Return _CreatedOn
        End Get
        Set(value As Date)
            _CreatedOn = value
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
    ''' <summary>
    ''' Stays at Date.MinValue unless assigned. The DeletedOn is null filters in XmlValidations test
    ''' parent tables, not this column.
    ''' </summary>
    Private _DeletedOn As Date
    Public Property DeletedOn As Date
        Get
            Return _DeletedOn
        End Get
        Set(value As Date)
            _DeletedOn = value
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
    Private _SourceDocumentID As Long
    Public Property SourceDocumentID As Long
        Get
            Return _SourceDocumentID
        End Get
        Set(value As Long)
            _SourceDocumentID = value
        End Set
    End Property
    Private _DestinationDocumentID As Long
    Public Property DestinationDocumentID As Long
        Get
            Return _DestinationDocumentID
        End Get
        Set(value As Long)
            _DestinationDocumentID = value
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
    Private _CommissionBusinessEntityID As Long
    Public Property CommissionBusinessEntityID As Long
        Get
            Return _CommissionBusinessEntityID
        End Get
        Set(value As Long)
            _CommissionBusinessEntityID = value
        End Set
    End Property
    Private _DeliverToAddressID As Long
    Public Property DeliverToAddressID As Long
        Get
            Return _DeliverToAddressID
        End Get
        Set(value As Long)
            _DeliverToAddressID = value
        End Set
    End Property
    ''' <summary>
    ''' Explicitly initialized to False, which is also the Boolean default.
    ''' </summary>
    Private _Globalized As Boolean = False
    Public Property Globalized As Boolean
        Get
            Return _Globalized
        End Get
        Set(value As Boolean)
            _Globalized = value
        End Set
    End Property
    Private _DescriptionJustifyOrigin As String
    Public Property DescriptionJustifyOrigin As String
        Get
            Return _DescriptionJustifyOrigin
        End Get
        Set(value As String)
            _DescriptionJustifyOrigin = value
        End Set
    End Property
    Private _PersonEntityID As Long
    Public Property PersonEntityID As Long
        Get
            Return _PersonEntityID
        End Get
        Set(value As Long)
            _PersonEntityID = value
        End Set
    End Property
    Private _InterestPerc As Double
    Public Property InterestPerc As Double
        Get
            Return _InterestPerc
        End Get
        Set(value As Double)
            _InterestPerc = value
        End Set
    End Property
    Private _FinancialCoef As Integer
    Public Property FinancialCoef As Integer
        Get
            Return _FinancialCoef
        End Get
        Set(value As Integer)
            _FinancialCoef = value
        End Set
    End Property
    Private _FinancialInterestPerc As Double
    Public Property FinancialInterestPerc As Double
        Get
            Return _FinancialInterestPerc
        End Get
        Set(value As Double)
            _FinancialInterestPerc = value
        End Set
    End Property
    Private _FinancialInterestPeriod As Integer
    Public Property FinancialInterestPeriod As Integer
        Get
            Return _FinancialInterestPeriod
        End Get
        Set(value As Integer)
            _FinancialInterestPeriod = value
        End Set
    End Property
    Private _FinancialInterestPeriodQuantity As Integer
    Public Property FinancialInterestPeriodQuantity As Integer
        Get
            Return _FinancialInterestPeriodQuantity
        End Get
        Set(value As Integer)
            _FinancialInterestPeriodQuantity = value
        End Set
    End Property
    Private _LoanReference As String
    Public Property LoanReference As String
        Get
            Return _LoanReference
        End Get
        Set(value As String)
            _LoanReference = value
        End Set
    End Property
    Private _PaymentConditionID As Long
    Public Property PaymentConditionID As Long
        Get
            Return _PaymentConditionID
        End Get
        Set(value As Long)
            _PaymentConditionID = value
        End Set
    End Property
    Private _DocumentPaymentAgendaID As Long
    Public Property DocumentPaymentAgendaID As Long
        Get
            Return _DocumentPaymentAgendaID
        End Get
        Set(value As Long)
            _DocumentPaymentAgendaID = value
        End Set
    End Property
    Private _MustBeSynchronized As Boolean
    Public Property MustBeSynchronized As Boolean
        Get
            Return _MustBeSynchronized
        End Get
        Set(value As Boolean)
            _MustBeSynchronized = value
        End Set
    End Property
    Private _DateFrom As Date
    Public Property DateFrom As Date
        Get
            Return _DateFrom
        End Get
        Set(value As Date)
            _DateFrom = value
        End Set
    End Property
    Private _DateTo As Date
    Public Property DateTo As Date
        Get
            Return _DateTo
        End Get
        Set(value As Date)
            _DateTo = value
        End Set
    End Property
    Private _ChkCustom1 As Boolean
    Public Property ChkCustom1 As Boolean
        Get
            Return _ChkCustom1
        End Get
        Set(value As Boolean)
            _ChkCustom1 = value
        End Set
    End Property
    Private _IVASobreIEPS As Boolean
    Public Property IVASobreIEPS As Boolean
        Get
            Return _IVASobreIEPS
        End Get
        Set(value As Boolean)
            _IVASobreIEPS = value
        End Set
    End Property
    Private _CustomCbo As String
    Public Property CustomCbo As String
        Get
            Return _CustomCbo
        End Get
        Set(value As String)
            _CustomCbo = value
        End Set
    End Property
    Private _Custom1 As String
    Public Property Custom1 As String
        Get
            Return _Custom1
        End Get
        Set(value As String)
            _Custom1 = value
        End Set
    End Property
    Private _Custom2 As String
    Public Property Custom2 As String
        Get
            Return _Custom2
        End Get
        Set(value As String)
            _Custom2 = value
        End Set
    End Property
    Private _Custom3 As String
    Public Property Custom3 As String
        Get
            Return _Custom3
        End Get
        Set(value As String)
            _Custom3 = value
        End Set
    End Property
    Private _Custom4 As String
    Public Property Custom4 As String
        Get
            Return _Custom4
        End Get
        Set(value As String)
            _Custom4 = value
        End Set
    End Property
    Private _DateCost As Date
    Public Property DateCost As Date
        Get
            Return _DateCost
        End Get
        Set(value As Date)
            _DateCost = value
        End Set
    End Property
    Private _ExportID As Long
    Public Property ExportID As Long
        Get
            Return _ExportID
        End Get
        Set(value As Long)
            _ExportID = value
        End Set
    End Property

#Region "No database Fields"
    ''' <summary>
    ''' Created together with the instance, so UpdateTotal can loop over a new document without a
    ''' null check. The setter accepts Nothing, after which the For Each in UpdateTotal throws a
    ''' NullReferenceException.
    ''' </summary>
    Private _DocumentItems As New List(Of DocumentItem)
    ''' <summary>
    ''' The setter stores the caller's list reference rather than a copy, so later changes to that
    ''' list are seen by UpdateTotal.
    ''' </summary>
    Public Property DocumentItems As List(Of DocumentItem)
        Get
            Return _DocumentItems
        End Get
        Set(value As List(Of DocumentItem))
            _DocumentItems = value
        End Set
    End Property


    ''' <summary>
    ''' Adds no checks of its own and returns the base class result unchanged.
    ''' </summary>
    Public Function IsValidData() As Boolean
        Return MyBase.IsValidData
    End Function

    ''' <summary>
    ''' Actualiza los totales del documento en base a los elementos del documento
    ''' </summary>
    Public Sub UpdateTotal()
        ' Sums are added onto the current values of SubTotal, TotalTax and TotalRetention, and
        ' nothing in this method clears them first. Starting from zero gives the sums of the items
        ' alone; an empty list leaves all three unchanged and only recomputes Total.
        For Each _DocumentItem In DocumentItems
            ' Gross line amount. DiscountPerc, TaxPerc and RetentionPerc are used as fractions, so
            ' 0.16 means 16 percent.
            Dim _Mount As Decimal = (_DocumentItem.UnitPrice * _DocumentItem.Quantity)
            ' Repeats the gross product instead of reusing _Mount, with the same result. Example:
            ' UnitPrice 100, Quantity 2 and DiscountPerc 0.1 give 200 gross and a discount of 20.
            Dim _DiscountValue As Decimal = ((_DocumentItem.UnitPrice * _DocumentItem.Quantity) * _DocumentItem.DiscountPerc)
            ' Tax is charged on the amount after discount. With the example and TaxPerc 0.16: (200
            ' - 20) * 0.16 = 28.8.
            Dim _Tax As Decimal = ((_Mount - _DiscountValue) * _DocumentItem.TaxPerc)
            ' Retention uses the same discounted base. With RetentionPerc 0.04: (200 - 20) * 0.04
            ' = 7.2.
            Dim _Retention As Decimal = ((_Mount - _DiscountValue) * _DocumentItem.RetentionPerc)

            ' Each Decimal is widened to Double when added to the Double properties, so the
            ' running sums carry Double precision. In the example SubTotal grows by 180.
            SubTotal += (_Mount - _DiscountValue)
            TotalTax += _Tax
            TotalRetention += _Retention
        Next

        ' Math.Round with two digits rounds a midpoint to the even neighbour. Example: 180 + 28.8
        ' - 7.2 = 201.6. Total is overwritten rather than added to, but it is built from the
        ' accumulated fields above.
        Total = Math.Round(SubTotal + TotalTax - TotalRetention, 2)
    End Sub

#End Region
#Region "Asignadores de Valores para cada campo de la BD"
    ''' <summary>
    ''' Returns 0 as the default depot identifier and reads no fields.
    ''' </summary>
    Public Function AsignarIDAlmacen() As Long
        Return 0
    End Function
    ''' <summary>
    ''' Returns an empty folio series; FolioPrefix and Folio are left untouched.
    ''' </summary>
    Public Function AsignarSerieFolio() As String
        Return String.Empty
    End Function
    ''' <summary>
    ''' Returns 0 as the default sales representative identifier; SalesRepContactID is not assigned
    ''' here.
    ''' </summary>
    Public Function AsignarIDSalesRep() As Long
        Return 0
    End Function
    ''' <summary>
    ''' Asigna el identificador predeterminado para el campo PaymentTermID 
    ''' </summary>
    Public Function AsignarIDCondicionPago() As Long
        ' Returns a plain Long 0. PaymentTermID is Nullable and has a declared XML default of 1,
        ' so the caller decides how this value is stored.
        Return 0
    End Function
    ''' <summary>
    ''' Asigna el identificador predeterminado para el campo SATPaymentWay 
    ''' </summary>
    Public Function AsignarFormaPago() As String
        ' Returns an empty string and assigns no field of this class.
        Return ""
    End Function
    ''' <summary>
    ''' Asigna el identificador predeterminado para el campo SATPaymentMethod 
    ''' </summary>
    Public Function AsignarMetodoPago() As String
        ' Returns an empty string and assigns no field of this class.
        Return ""
    End Function
    ''' <summary>
    ''' Asigna el identificador predeterminado para el campo SATCfdiUse 
    ''' </summary>
    Public Function AsignarUsoCFDI() As String
        ' Returns an empty string and assigns no field of this class.
        Return ""
    End Function
    Public Function AsignarTipoCambio() As Double
        ' Returns 0. Rate and CommercialRate are not set here, and UpdateTotal reads neither.
        Return 0
    End Function
#End Region
#Region "Establece los valores predeterminados de los campos en la BD"

    Public Function AsignarValoresPredeterminados() As Boolean
        ' Returns True without assigning any field, so a caller checking the result always
        ' proceeds.
        Return True
    End Function

#End Region
#Region "Asigna los valores mínimos requeridos del VO para crear el registro en la BD"

    Public Function AsignarValoresMinimos() As Boolean
        ' Returns True without checking or assigning any field; required values are not verified
        ' here.
        Return True
    End Function

#End Region
End Class
