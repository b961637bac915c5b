' Describes one serial number recorded against a document item as a KonnectorCatalog subclass,
' supplying its table name, key column name, required-column rules and an ID mapped onto the
' Integer DocumentSerialNumberID. Besides the serial number, it carries lot, expiration, PaletID,
' rack position, status and audit fields. All of these are plain auto-properties with no checks of
' their own.
Imports System.Xml.Linq
Imports ORM

Public Class DocumentSerialNumber
    Inherits KonnectorCatalog

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "DocumentSerialNumberID"
        End Get
    End Property
    ''' <summary>
    ''' XML file with the validations that the field must keep to be inserted in the database
    ''' </summary>
    ''' <returns>XML validations for database insertion</returns>
    Public Overrides ReadOnly Property XmlValidations As XDocument
        Get
            ' Each read builds a new XDocument that requires DocumentID, DocumentItemID and
            ' SerialNumber.
            Return <?xml version="1.0" encoding="utf-8"?>
                   <validations>
                       <table name="docDocumentSerialNumber">
                           <column name="DocumentID" required="true"></column>
                           <column name="DocumentItemID" required="true"></column>
                           <column name="SerialNumber" required="true"></column>
                       </table>
                   </validations>
        End Get
    End Property
    ''' <summary>
    ''' Nombre de la tabla que contiene los datos 
    ''' </summary>
    ''' <returns>nombre de la tabla</returns>
    Public Overrides ReadOnly Property TableName As String
        Get
            Return "docDocumentSerialNumber"
        End Get
    End Property

    ''' <summary>
    ''' Reading widens DocumentSerialNumberID to Long, while setting narrows it back to Integer. A
    ''' value above 2147483647 therefore raises an OverflowException.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return DocumentSerialNumberID
        End Get
        Set(value As Long)
            DocumentSerialNumberID = value
        End Set
    End Property
    Public Property DocumentSerialNumberID As Integer
    Public Property DocumentID As Integer
    ''' <summary>
    ''' Quantity is an Integer here, unlike the Double quantities in the lot and import classes, so
    ''' it cannot hold fractional amounts.
    ''' </summary>
    Public Property Quantity As Integer
    Public Property ProductID As Integer
    Public Property SerialNumber As String
    Public Property DepotID As Integer
    Public Property CancelledOn As Date
    Public Property CancelledBy As Integer
    Public Property CreatedOn As Date
    Public Property CreatedBy As Integer
    Public Property DeletedOn As Date
    Public Property DeletedBy As Integer
    Public Property DocumentItemID As Integer
    Public Property PaletID As Integer
    Public Property LotNumber As String
    ''' <summary>
    ''' StatusID is a Short, so assigning a value outside the range −32768 to 32767 from a wider
    ''' type overflows.
    ''' </summary>
    Public Property StatusID As Short
    Public Property RackPosition As String
    Public Property Comments As String
    Public Property ExpirationDate As Date
    ''' <summary>
    ''' ProductImportID is Long, matching the Long keys of DocumentProductImport, while the other
    ''' IDs in this class are Integer.
    ''' </summary>
    Public Property ProductImportID As Long
End Class
