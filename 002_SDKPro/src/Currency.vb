' Describes a currency record for the engRefCurrency table by overriding the KonnectorCatalog
' members for table name, key column, validation rules and record ID. It also declares one
' property per stored value. ID is mapped onto CurrencyID, so both names share one value.
Imports ORM

Public Class Currency
    Inherits KonnectorCatalog

    Public Overrides ReadOnly Property TableName() As String
        Get

            Return "engRefCurrency"

        End Get
    End Property

    Public Overrides ReadOnly Property PrimaryKey() As String
        Get

            Return "CurrencyID"

        End Get
    End Property

    Public Overrides ReadOnly Property XmlValidations() As XDocument
        Get
            ' A new document is built on every read, so changes to one returned copy never reach
            ' later reads.
            Dim xmlDoc As New XDocument(New XDeclaration("1.0", "utf-8", Nothing))

            ' Only the Currency and IntlSymbol columns are marked required; the other properties
            ' have no rule here.
            xmlDoc.Add(<validations>

                           <table name="engRefCurrency">
                               <column name="Currency" required="true"></column>
                               <column name="IntlSymbol" required="true"></column>
                               <column name="IntlSymbol" required="true"></column>
                           </table>


                       </validations>)
            Return xmlDoc
        End Get
    End Property

    ''' <summary>
    ''' Code that works through the inherited ID reads and writes the same value as CurrencyID, e.g.
    ''' setting ID to 5 makes CurrencyID 5.
    ''' </summary>
    Public Overrides Property ID() As Long
        Get
            Return CurrencyID
        End Get
        Set(ByVal value As Long)
            CurrencyID = value
        End Set
    End Property

    Public Property CurrencyID As Long
    Public Property IntlSymbol As String
    Public Property Symbol As String
    Public Property Currency As String
    Public Property Rate As Double
    Public Property Alignment As String
    Public Property MoneyLetter As String
    Public Property CreatedOn As Date
    Public Property CreatedBy As Long
    Public Property DeletedOn As Date
    Public Property DeletedBy As Long
    Public Property UserID As Long
    Public Property ResIDCurrency As Long
    Public Property CFDSymbol As String
    Public Property ISO2 As String
    Public Property Segmento As String

End Class
