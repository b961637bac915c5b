''' <summary>
''' Maps one row of docDocumentTaxSum, a per-document summary of taxes. It holds up to ten
''' name-and-amount pairs in fixed numbered columns, plus separate federal, local and other totals.
''' DocumentID serves as both the table key and the generic ID, and XmlValidations returns a newly
''' built rule document on each read.
''' </summary>
Public Class DocumentTaxSum
    Inherits ORM.KonnectorCatalog

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "docDocumentTaxSum"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "DocumentID"
        End Get
    End Property

    ''' <summary>
    ''' DocumentID must be a positive integer with no leading zeros, so "3" passes and "0" fails. No
    ''' rule is declared for the names or amounts.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations As XDocument
        Get
            Dim oXmlVals As New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
            oXmlVals.Add(<validations>
                             <table name="docDocumentTaxSum">
                                 <column name="DocumentID">
                                     <constraint><pattern>^[1-9][0-9]*$</pattern></constraint>
                                 </column>
                             </table>
                         </validations>)
            Return oXmlVals
        End Get
    End Property

    ''' <summary>
    ''' The generic Long ID reads and writes DocumentID, narrowing to Integer on assignment.
    ''' </summary>
    Public Overrides Property ID() As Long
        Get
            Return Me.DocumentID
        End Get
        Set(value As Long)
            Me.DocumentID = value
        End Set
    End Property

    Public Property DocumentID As Integer

    ''' <summary>
    ''' The ten slots are positional pairs, so TaxName1 labels TaxAmount1 and so on. A document with
    ''' more than ten taxes has no column left for the rest.
    ''' </summary>
    Public Property TaxName1 As String

    Public Property TaxAmount1 As Double

    Public Property TaxName2 As String

    Public Property TaxAmount2 As Double

    Public Property TaxName3 As String

    Public Property TaxAmount3 As Double

    Public Property TaxName4 As String

    Public Property TaxAmount4 As Double

    Public Property TaxName5 As String

    Public Property TaxAmount5 As Double

    Public Property TaxName6 As String

    Public Property TaxAmount6 As Double

    Public Property TaxName7 As String

    Public Property TaxAmount7 As Double

    Public Property TaxName8 As String

    Public Property TaxAmount8 As Double

    Public Property TaxName9 As String

    Public Property TaxAmount9 As Double

    Public Property TaxName10 As String

    Public Property TaxAmount10 As Double

    ''' <summary>
    ''' These three totals are stored columns and are not computed from the numbered amounts within
    ''' this class.
    ''' </summary>
    Public Property TotalFederal As Double

    Public Property TotalLocal As Double

    Public Property TotalOtro As Double

End Class
