' Describes a postal address detail row for the catalog base class: the table is orgAddressDetail,
' keyed by AddressDetailID, with an XML validation document attached. That document holds a single
' constraint, a regular-expression pattern on ZipCode. No other column is given a rule. ID is
' routed to AddressDetailID, so assigning either one changes both. The remaining members are plain
' auto-properties for address parts, codes, audit fields and custom slots.
Imports System.Xml.Linq

Public Class orgAddressDetail
    Inherits ORM.KonnectorCatalog

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "orgAddressDetail"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "AddressDetailID"
        End Get
    End Property

    ''' <summary>
    ''' The document is built anew on each access, with a fixed validations &gt; table &gt; column
    ''' &gt; constraint &gt; pattern nesting.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations As XDocument
        Get

            ' create XML document
            Dim xmlDoc As XDocument = New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
            Dim xmlValidationsElement As XElement = New XElement("validations")

            Dim xmlTable As XElement = New XElement("table")
            xmlTable.Add(New XAttribute("name", "orgAddressDetail"))

            Dim xmlColumn As XElement

            xmlColumn = New XElement("column")
            xmlColumn.Add(New XAttribute("name", "ZipCode"))

            ' The constraint element only wraps the pattern, adding one nesting level between the
            ' column and its rule.
            Dim xmlConstraint As XElement = New XElement("constraint")

            Dim xmlPattern As XElement = New XElement("pattern")
            ' The pattern requires one or more digits and nothing else. "28001" and "00100" match,
            ' while "28 001", "A1" and an empty string do not.
            xmlPattern.Add("^[0-9]\d*$")
            xmlConstraint.Add(xmlPattern)

            xmlColumn.Add(xmlConstraint)

            xmlTable.Add(xmlColumn)
            xmlValidationsElement.Add(xmlTable)

            xmlDoc.Add(xmlValidationsElement)

            Return xmlDoc
        End Get
    End Property

    Public Overrides Property ID() As Long
        Get
            Return AddressDetailID
        End Get
        Set(value As Long)
            AddressDetailID = value
        End Set
    End Property

    Public Property AddressDetailID As Long

    ' postal adress local components
    Public Property CountryID As Long
    Public Property StateProvince As String
    Public Property City As String

    ''' <summary>
    ''' Stored as a string, ZipCode keeps leading zeros that a numeric type would drop; the pattern
    ''' above is its only declared check.
    ''' </summary>
    Public Property ZipCode As String
    Public Property Municipality As String
    Public Property Street As String
    Public Property ExtNumber As String
    Public Property IntNumber As String
    Public Property Region As String
    Public Property GLN As String

    Public Property Comments As String

    ''' <summary>
    ''' Unset audit dates keep Date's default value, and unset user IDs stay 0.
    ''' </summary>
    Public Property CreatedOn As Date
    Public Property CreatedBy As Long
    Public Property DeletedOn As Date
    Public Property DeletedBy As Long

    Public Property UserID As Long
    Public Property AltID As Long
    Public Property ProvinceCode As String
    Public Property Sigla As String
    Public Property Escalera As String
    Public Property Piso As String
    Public Property Puerta As String
    Public Property Letra As String
    Public Property Custom1 As String
    Public Property Custom2 As String
    Public Property Custom3 As String
    Public Property Custom4 As String
    Public Property StreetType As Long

    ''' <summary>
    ''' None of these code fields has a validation rule in the document above, so any string is
    ''' accepted.
    ''' </summary>
    Public Property CountryCode As String
    Public Property StateProvinceCode As String
    Public Property CityCode As String
    Public Property MunicipalityCode As String

    Public Property IsFiscalAddress As Boolean
End Class
