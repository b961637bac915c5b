' Describes an imported product line tied to a document, item and depot as a KonnectorCatalog
' subclass. It names its table and key column, lists required columns, and exposes ID as the Long
' DocumentProductImportID. Unlike the lot and serial number classes, every key and reference field
' here is Long, so ID passes values straight through with no narrowing.
Imports System.Xml.Linq
Imports ORM

Public Class DocumentProductImport
    Inherits KonnectorCatalog

    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "DocumentProductImportID"
        End Get
    End Property
    ''' <summary>
    ''' XML file with the validations that the field must keep to be inserted in the database
    ''' </summary>
    ''' <returns>XML validations for database insertion</returns>
    Public Overrides ReadOnly Property XmlValidations As XDocument
        Get
            ' Each read builds a new XDocument from the literal, so a caller can edit the result
            ' without changing later reads. It marks DocumentID, DocumentItemID, ProductID and
            ' DepotID as required.
            Return <?xml version="1.0" encoding="utf-8"?>
                   <validations>
                       <table name="docDocumentSerialNumber">
                           <column name="DocumentID" required="true"></column>
                           <column name="DocumentItemID" required="true"></column>
                           <column name="ProductID" required="true"></column>
                           <column name="DepotID" required="true"></column>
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
            Return "docDocumentProductImport"
        End Get
    End Property

    ''' <summary>
    ''' Both accessors pass the value through unchanged because the backing key is itself Long.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return DocumentProductImportID
        End Get
        Set(value As Long)
            DocumentProductImportID = value
        End Set
    End Property
    Property DocumentProductImportID As Long
    Property DocumentID As Long
    Property DocumentItemID As Long
    Property ProductID As Long
    Property DepotID As Long
    Property ProductImportID As Long
    ''' <summary>
    ''' Quantity is expressed in Unit and QuantityBaseUnit in BaseUnit. The class stores both
    ''' figures and does no conversion between them.
    ''' </summary>
    Property Quantity As [Double]
    Property Unit As String
    Property QuantityBaseUnit As [Double]
    Property BaseUnit As String
    ''' <summary>
    ''' When unset, Date fields hold Date.MinValue and Long fields hold zero.
    ''' </summary>
    Property DeletedOn As Date
    Property DeletedBy As Long
    Property CreatedOn As Date
    Property CreatedBy As Long

End Class
