' Data classes for the createDocument request: one describes a business entity and the other a
' document header. They only hold values and have no methods or checks. Unset properties keep
' their type defaults: Nothing for strings, zero for numbers and False for Boolean.
Namespace Models.Pro
#Region "ADD createDocument"
	''' <summary>
	''' Business entity fields, including a numeric credit limit and an email; the BusinessEntityKey
	''' property name also appears on Document.
	''' </summary>
	Public Class BusinessEntity
		''' <returns>String</returns>
		Public Property BusinessEntityKey As String
		''' <returns>String</returns>
		Public Property OfficialName As String
		''' <returns>String</returns>
		Public Property OfficialNumber As String
		''' <returns>Double</returns>
		Public Property CreditLimit As Double
		''' <returns>String</returns>
		Public Property CompanyTypeName As String
		''' <returns>Boolean</returns>
		Public Property PublicoEnGeneral As Boolean
		''' <returns>String</returns>
		Public Property BusinessEntityEmail As String
		''' <returns>String</returns>
		Public Property AddressFiscalZipCode As String
	End Class
	''' <summary>
	''' Folio is stored as a Double, with its prefix kept separately in FolioPrefix; DateDocument
	''' stays Date.MinValue if never set.
	''' </summary>
	Public Class Document
		''' <returns>Int64</returns>
		Public Property AltID As Long
		''' <returns>String</returns>
		Public Property AltSystem As String
		''' <returns>Int64</returns>
		Public Property ModuleID As Long
		''' <returns>String</returns>
		Public Property Comments As String
		''' <returns>String</returns>
		Public Property BusinessEntityKey As String
		''' <returns>Int64</returns>
		Public Property BusinessEntityID As Long
		''' <returns>Int32</returns>
		Public Property CurrencyID As Integer
		''' <returns>Double</returns>
		Public Property Rate As Double
		''' <returns>Int64</returns>
		Public Property DepotID As Long
		''' <returns>String</returns>
		Public Property FolioPrefix As String
		''' <returns>Double</returns>
		Public Property Folio As Double
		''' <returns>Date</returns>
		Public Property DateDocument As Date
		''' <returns>String</returns>
		Public Property Title As String
	End Class
#End Region
End Namespace
