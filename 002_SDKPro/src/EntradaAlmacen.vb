''' <summary>
''' Document subclass fixed to type 16 and recipient 3 that also supplies its own validation rules
''' as an XML document, plus a private ValidData that returns True.
''' </summary>
Public Class EntradaAlmacen
    Inherits Document


    Public Overrides Property DocumentTypeID As Long
        Get
            Return 16
        End Get
        Set(value As Long)
        End Set
    End Property

    Public Overrides Property DocRecipientID As Long
        Get
            Return 3
        End Get
        Set(value As Long)
        End Set
    End Property

    ''' <summary>
    ''' Each read evaluates the XML literal and returns a new XDocument. Under table docDocument,
    ''' each column names a relation to a parent table and column, optionally narrowed by
    ''' parent-filter; DocumentTypeID and DocRecipientID both point at engRefCombo.ItemData, told
    ''' apart only by their CboGroupName filter.
    ''' </summary>
    Public Overrides ReadOnly Property XmlValidations As XDocument
        Get
            ' MustBeSynchronized carries defaultValue true and no relation, and the cascade block
            ' lists docDocumentItem rows linked by DocumentID as children of docDocument.
            Return <?xml version="1.0" encoding="utf-8"?>
                   <validations>
                       <table name="docDocument">
                           <column name="ModuleID">
                               <relation name="FK_ModuleID" parent="engModule" parent-column="ModuleID"></relation>
                           </column>
                           <column name="DocumentTypeID">
                               <relation name="FK_DocumentTypeID" parent="engRefCombo" parent-column="ItemData" parent-filter="CboGroupName ='DocumentType'"></relation>
                           </column>
                           <column name="DocRecipientID">
                               <relation name="FK_DocRecipientID" parent="engRefCombo" parent-column="ItemData" parent-filter="CboGroupName ='DocRecipient'"></relation>
                           </column>
                           <column name="OwnedBusinessEntityID">
                               <relation name="FK_OwnedBusinessEntityID" parent="orgBusinessEntity" parent-column="BusinessEntityID" parent-filter="IsOwned=1 AND DeletedOn is null"></relation>
                           </column>
                           <column name="CurrencyID">
                               <relation name="FK_CurrencyID" parent="engRefCurrency" parent-column="CurrencyID" parent-filter="DeletedOn is null"></relation>
                           </column>
                           <column name="MustBeSynchronized" defaultValue="true"></column>
                           <cascade>
                               <child table-name="docDocumentItem" column-name="DocumentID"></child>
                           </cascade>
                       </table>
                   </validations>
        End Get
    End Property

    ''' <summary>
    ''' Private and parameterless; it performs no checks and returns True for any state.
    ''' </summary>
    Private Function ValidData() As Boolean

        Return True

    End Function

End Class
