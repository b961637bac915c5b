' Describes one row of the orgProductKardex table for the KonnectorCatalog base. The overridden
' members supply the table name, the key column StockTransactionID and the XML validation rules,
' and the auto-properties hold the column values. ID exposes the Integer key through the
' Long-typed member that the base class declares.
Imports ORM

Public Class ProductKardex
    Inherits KonnectorCatalog

    Public Overrides ReadOnly Property TableName As String
        Get
            Return "orgProductKardex"
        End Get
    End Property
    Public Overrides ReadOnly Property PrimaryKey As String
        Get
            Return "StockTransactionID"
        End Get

    End Property

    ''' <summary>
    ''' A new document is built from the XML literal on every read. Each of the four column entries
    ''' names a foreign-key relation to a parent table and column. The Quantity pattern rule sits
    ''' inside an XML comment, so it is left out of the returned document and no quantity format is
    ''' declared.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations() As Xml.Linq.XDocument

        Get
            Dim oResult = <?xml version="1.0" encoding="utf-8"?>
                  <validations>
                      <table name="orgProductKardex">
                          <column name="DepotID">
                              <relation name="FK_DepotID" parent="orgDepot" parent-column="DepotID"></relation>
                          </column>
                          <column name="ProductID">
                              <relation name="FK_ProductID" parent="orgProduct" parent-column="ProductID"></relation>
                          </column>
                          <column name="DocumentID">
                              <relation name="FK_DocumentID" parent="docDocument" parent-column="DocumentID"></relation>
                          </column>
                          <column name="DocumentItemID">
                              <relation name="FK_DocumentItemID" parent="docDocumentItem" parent-column="DocumentItemID"></relation>
                          </column>
                          <!--
                           <column name="Quantity">
                               <constraint>
                                   <pattern>^[1-9]+[0-9]*$</pattern>
                               </constraint>
                           </column>
                           -->
                      </table>
                  </validations>

            Return oResult
        End Get

    End Property

    ''' <summary>
    ''' The key is stored as an Integer, so the setter narrows the value with CInt. For example,
    ''' 3000000000 is larger than Integer.MaxValue and raises OverflowException. The getter widens
    ''' the value without loss.
    ''' </summary>
    Public Overrides Property ID As Long
        Get
            Return Me.StockTransactionID
        End Get
        Set(value As Long)
            Me.StockTransactionID = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' Has the same name as the PrimaryKey string, so the key column and this property match.
    ''' </summary>
    Public Property StockTransactionID As Integer
    Public Property DateTransaction As DateTime
    Public Property DepotID As Integer
    Public Property ProductID As Integer
    Public Property DocumentID As Integer
    Public Property DocumentItemID As Integer
    Public Property Quantity As Double
    Public Property QuantityToBeDelivered As Double
    Public Property AmountPrice As Double
    Public Property Cancelled As Boolean

    ' Información dle lote de importación
    Public Property ProductImportID As Integer
    Public Property DepotValue As Double
    Public Property DepotValueAverage As Double
    Public Property QuantityImport As Double

End Class
