''' <summary>
''' Maps one row of the docDocumentTax table, holding a document's tax figures as separate Double
''' columns, and declares DocumentID as both its key and its generic ID. Validation rules are
''' rebuilt as a fresh XML document on each read of XmlValidations.
''' </summary>
Public Class DocumentTax
    Inherits ORM.KonnectorCatalog

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "docDocumentTax"
        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "DocumentID"
        End Get
    End Property

    ''' <summary>
    ''' The pattern accepts only a positive integer written without leading zeros: "12" passes,
    ''' while "0", "012" and "-5" fail. No rule is declared for the tax amount columns.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations As XDocument
        Get
            Dim oXmlVals As New XDocument(New XDeclaration("1.0", "utf-8", Nothing))
            oXmlVals.Add(<validations>
                             <table name="docDocumentTax">
                                 <column name="DocumentID">
                                     <constraint><pattern>^[1-9][0-9]*$</pattern></constraint>
                                 </column>
                             </table>
                         </validations>)
            Return oXmlVals
        End Get
    End Property

    ''' <summary>
    ''' The generic Long ID reads and writes DocumentID, so it is narrowed to Integer on the way in.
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

    Public Property IVA_T As Double

    Public Property IVA_R As Double

    Public Property ISR_R As Double

    Public Property IEPS_T As Double

    Public Property IEPS_R As Double

    Public Property Otro As Double

    Public Property Local_T As Double

    Public Property Local_R As Double

End Class
