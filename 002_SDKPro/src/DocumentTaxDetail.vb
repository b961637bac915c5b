' Maps one row of docDocumentTaxDetail, a single tax line tied to a document and one of its items.
' Each row carries the tax type and item IDs, the amount, base and percentage, and flags for
' retention and for VAT charged over IEPS. The row is keyed by its own DocumentTaxDetailID, and
' XmlValidations supplies the column rules checked against it.
Imports System.Xml.Linq

Public Class DocumentTaxDetail
    Inherits ORM.KonnectorCatalog


    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "docDocumentTaxDetail"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey() As String
        Get
            Return "DocumentTaxDetailID"
        End Get
    End Property

    ''' <summary>
    ''' Only the four reference columns are constrained, each to a positive integer without leading
    ''' zeros; "7" passes but "0" or "07" fail. DocumentTaxDetailID, the amounts, the flags and the
    ''' names carry no rule here.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations() As XDocument
        Get
            Dim oXmlVals As New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
            oXmlVals.Add(<validations>
                             <table name="docDocumentTaxDetail">
                                 <column name="DocumentID">
                                     <constraint><pattern>^[1-9][0-9]*$</pattern></constraint>
                                 </column>
                                 <column name="DocumentItemID">
                                     <constraint><pattern>^[1-9][0-9]*$</pattern></constraint>
                                 </column>
                                 <column name="TaxTypeID">
                                     <constraint><pattern>^[1-9][0-9]*$</pattern></constraint>
                                 </column>
                                 <column name="TaxItemID">
                                     <constraint><pattern>^[1-9][0-9]*$</pattern></constraint>
                                 </column>
                             </table>
                         </validations>)
            Return oXmlVals
        End Get
    End Property

    ''' <summary>
    ''' Unlike DocumentTax, the generic ID here is the detail row's own key rather than DocumentID,
    ''' so several rows can share one document.
    ''' </summary>
    Public Overrides Property ID() As Long
        Get
            Return Me.DocumentTaxDetailID
        End Get
        Set(value As Long)
            Me.DocumentTaxDetailID = value
        End Set
    End Property

    Public Property DocumentTaxDetailID As Integer

    Public Property DocumentID As Integer

    Public Property DocumentItemID As Integer

    Public Property TaxTypeID As Integer

    Public Property TaxItemID As Integer

    Public Property Amount As Double

    Public Property Retention As Boolean

    Public Property IVASobreIEPS As Boolean

    ''' <summary>
    ''' Short rather than Integer, so this column holds a narrower range than the other IDs.
    ''' </summary>
    Public Property RegionalTaxID As Short

    ''' <summary>
    ''' These two name columns are plain strings with no validation rule.
    ''' </summary>
    Public Property TaxName As String

    Public Property TaxTypeName As String

    Public Property TaxBase As Double

    Public Property TaxPerc As Double

End Class
