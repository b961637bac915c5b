' Maps a business entity's main details (official number, phone and web data, main contact, and
' fiscal and delivery addresses) to the orgBusinessEntityMainInfo table keyed by BusinessEntityID,
' on top of KonnectorCatalog. The constructor turns on ManualBindPrimaryKey, and the ID setter
' discards its value, so the key can only be given through BusinessEntityID. The only declared
' validation is a pattern on OfficialNumber.
Imports System.Xml.Linq
Imports ORM
Public Class orgBusinessEntityMainInfo
    Inherits KonnectorCatalog

#Region "Properties"
    Public Overrides ReadOnly Property TableName As String
        Get
            Return "orgBusinessEntityMainInfo"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "BusinessEntityID"
        End Get
    End Property

    Public Overrides ReadOnly Property XmlValidations As XDocument
        Get
            ' The pattern takes 3 or 4 uppercase letters (Ñ and one escaped character also
            ' allowed), then 2 digits, a month 01–12, a day 01–31, two uppercase letters or
            ' digits, and a final digit or A. For example, ABCD850715XY3 fits, but ABCD851315XY3
            ' does not, because 13 is not a valid month.
            Return <?xml version="1.0" encoding="utf-8"?>
                   <validations>
                       <table name="orgBusinessEntityMainInfo">
                           <column name="OfficialNumber">
                               <constraint>
                                   <pattern>[A-ZÑ\x26]{3,4}[0-9]{2}(0[1-9]|1[012])(0[1-9]|[12][0-9]|3[01])[A-Z0-9]{2}[0-9A]</pattern>
                               </constraint>
                           </column>
                       </table>
                   </validations>
        End Get
    End Property

#End Region

#Region "Generic Code"
    Public Sub New()
        ' Set on every construction, before any caller can use the instance.
        Me.ManualBindPrimaryKey = True
    End Sub

    ''' <summary>
    ''' The empty setter ignores its value, so after ID = 5 the key is still whatever
    ''' BusinessEntityID holds. Callers must assign BusinessEntityID directly.
    ''' </summary>
    Public Overrides Property ID() As Long
        Get
            Return Me.BusinessEntityID
        End Get
        Set(ByVal value As Long)
        End Set
    End Property

#End Region

#Region "Columns in ERP TEnant"

    Public Property BusinessEntityID As Long

    Public Property OfficialNumber As String

    Public Property BusinessEntityPhone As String
    Public Property BusinessEntityFax As String
    Public Property BusinessEntityEmail As String
    Public Property BusinessEntityWebPage As String

    Public Property MainContactName As String
    Public Property MainContactPhone As String
    Public Property MainContactEmail As String

    ''' <summary>
    ''' The fiscal address group carries separate code columns for country, state, city and
    ''' municipality alongside their names.
    ''' </summary>
    Public Property AddressFiscalDetailID As Long
    Public Property AddressFiscalName As String
    Public Property AddressFiscalCountryName As String
    Public Property AddressFiscalStateProvince As String
    Public Property AddressFiscalCity As String
    Public Property AddressFiscalZipCode As String
    Public Property AddressFiscalMunicipality As String
    Public Property AddressFiscalStreet As String
    Public Property AddressFiscalExtNumber As String
    Public Property AddressFiscalIntNumber As String
    Public Property AddressFiscalComments As String
    Public Property AddressFiscalCountryCode As String
    Public Property AddressFiscalStateProvinceCode As String
    Public Property AddressFiscalCityCode As String
    Public Property AddressFiscalMunicipalityCode As String

    ''' <summary>
    ''' The delivery address group matches the fiscal one except that it has none of the code
    ''' columns.
    ''' </summary>
    Public Property AddressDeliveryDetailID As Long
    Public Property AddressDeliveryName As String
    Public Property AddressDeliveryCountryName As String
    Public Property AddressDeliveryStateProvince As String
    Public Property AddressDeliveryCity As String
    Public Property AddressDeliveryZipCode As String
    Public Property AddressDeliveryMunicipality As String
    Public Property AddressDeliveryStreet As String
    Public Property AddressDeliveryExtNumber As String
    Public Property AddressDeliveryIntNumber As String
    Public Property AddressDeliveryComments As String

#End Region

End Class
