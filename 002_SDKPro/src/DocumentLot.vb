' Describes one lot entry for a document item as a KonnectorCatalog subclass, supplying its table
' name, key column name, required-column rules and a Long ID that reads and writes the Integer
' DocumentLotID. The other auto-properties hold the row's values and do no checks of their own;
' when unset, Date fields stay at Date.MinValue, numbers at zero and strings at Nothing.
Imports System.Xml.Linq
Imports ORM

Public Class DocumentLot
    Inherits KonnectorCatalog
        Public Overrides ReadOnly Property PrimaryKey As String
            Get
                Return "DocumentLotID"
            End Get
        End Property
        ''' <summary>
        ''' Each read builds a fresh XDocument from the literal, marking DocumentID, DocumentItemID
        ''' and Lot as required.
        ''' </summary>
        Public Overrides ReadOnly Property XmlValidations As XDocument
            Get
                Return <?xml version="1.0" encoding="utf-8"?>
                       <validations>
                           <table name="docDocumentSerialNumber">
                               <column name="DocumentID" required="true"></column>
                               <column name="DocumentItemID" required="true"></column>
                               <column name="Lot" required="true"></column>
                           </table>
                       </validations>
            End Get
        End Property

        Public Overrides ReadOnly Property TableName As String
            Get
                Return "docDocumentLot"
            End Get
        End Property

        ''' <summary>
        ''' Long view of DocumentLotID, the column that PrimaryKey names; reading widens the Integer
        ''' without loss.
        ''' </summary>
        Public Overrides Property ID As Long
            Get
                Return DocumentLotID
            End Get
            Set(value As Long)
                ' This assignment narrows Long to Integer, so a value such as 3000000000, above
                ' Integer.MaxValue (2147483647), raises an OverflowException.
                DocumentLotID = value
            End Set
        End Property
        Property DocumentLotID As Integer
        Property DocumentID As Integer
        Property Quantity As Double
        Property ProductID As Integer
        Property Lot As String
        Property ExpirationDate As Date
        Property DepotID As Integer
        Property CreatedOn As Date
        Property CreatedBy As Integer
        Property CancelledOn As Date
        Property CancelledBy As Integer
        Property DeletedOn As Date
        Property DeletedBy As Integer
        Property DocumentItemID As Integer
        Property Unit As String
        Property BaseUnit As String
        Property QuantityBaseUnit As [Double]
        Property ProductImportID As Long
    End Class
