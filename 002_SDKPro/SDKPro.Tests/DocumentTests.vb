''' <summary>
''' Checks Document behaviour in two ways: in-memory tests of totals and of the fixed type and
''' recipient of subclasses, and database tests that seed module parameters before calling
''' CrearDocumento. CrearDocumento reads the document type and recipient from the seeded
''' vwLBSDocumentMainParameters row rather than from the Document passed in. The CFDIAnexo20
''' parameter must parse as a number.
''' </summary>
Public Class DocumentTests

    <Fact>
    Public Sub UpdateTotalDiscountsThenTaxesAndRetains()
        Dim venta As New Venta()
        ' Item 1 is 2 x 100 = 200 less 10% = 180, and item 2 is 10, so SubTotal is 190. Tax is 16%
        ' of 190 = 30.4, retention is 4% of 180 = 7.2, and Total is 190 + 30.4 - 7.2 = 213.2.
        venta.DocumentItems.Add(New DocumentItem With {.UnitPrice = 100, .Quantity = 2, .DiscountPerc = 0.1, .TaxPerc = 0.16, .RetentionPerc = 0.04})
        venta.DocumentItems.Add(New DocumentItem With {.UnitPrice = 10, .Quantity = 1, .TaxPerc = 0.16})

        venta.UpdateTotal()

        ' The third argument compares to six decimal places.
        Assert.Equal(190, venta.SubTotal, 6)
        Assert.Equal(30.4, venta.TotalTax, 6)
        Assert.Equal(7.2, venta.TotalRetention, 6)
        Assert.Equal(213.2, venta.Total, 6)
        Assert.Equal(2, venta.DocumentTypeID)
    End Sub

    <Fact>
    Public Sub TwoDocumentsInARowOfAModuleWithMandatoryFoliosGetConsecutiveFolios()
        Using db As New CompanyDatabase(), sdk As New clsMain(db.ConnectionString)
            ' FolioMandatory 1 turns on folio generation, depot 0 uses the module folio row
            ' starting at 1, and CFDIAnexo20 4.0 adds a DocumentCFD.
            db.Db.ExecuteNonQuery("INSERT INTO engModule VALUES (201); INSERT INTO engRefCurrency (CurrencyID) VALUES (1);
                INSERT INTO engRefCombo (CboGroupName, ItemData) VALUES ('DocumentType', 2), ('DocRecipient', 1);
                INSERT INTO vwLBSDocumentMainParameters VALUES (201, 2, 1, 0); INSERT INTO engModuleParameter VALUES (201, 'FolioMandatory', '1');
                INSERT INTO engDocumentFolio (OwnedBusinessEntityID, ModuleID, DepotID, DocNumberFrom) VALUES (1, 201, 0, 1);
                INSERT INTO engParameter VALUES ('CFDIAnexo20', '4.0')")
            Dim folios As New List(Of String)
            ' Each call commits on its own, so the second call takes the folio after the first.
            For Each n In {1, 2}
                Dim id As Long
                Assert.True(sdk.CrearDocumento(New Models.Pro.Document With {.ModuleID = 201, .BusinessEntityID = 1}, id))
                folios.Add(CStr(db.Scalar("SELECT Folio FROM docDocument WHERE DocumentID = " & id)))
            Next

            Assert.Equal({"1", "2"}, folios)
        End Using
    End Sub

    <Fact>
    Public Sub ALeaseReceiptIsStoredAsALeaseReceipt()
        Using db As New CompanyDatabase(), sdk As New clsMain(db.ConnectionString)
            ' No FolioMandatory row is seeded for module 213, so no folio is generated. The stored
            ' type 13 comes from the module row.
            db.Db.ExecuteNonQuery("INSERT INTO engModule VALUES (213); INSERT INTO engRefCurrency (CurrencyID) VALUES (1);
                INSERT INTO engRefCombo (CboGroupName, ItemData) VALUES ('DocumentType', 13), ('DocRecipient', 1);
                INSERT INTO vwLBSDocumentMainParameters VALUES (213, 13, 1, 0); INSERT INTO engParameter VALUES ('CFDIAnexo20', '4.0')")
            Dim id As Long

            Assert.True(sdk.CrearDocumento(New Models.Pro.Document With {.ModuleID = 213, .BusinessEntityID = 1}, id))
            Assert.Equal(13L, CLng(db.Scalar("SELECT DocumentTypeID FROM docDocument WHERE DocumentID = " & id)))
        End Using
    End Sub

    <Fact>
    Public Sub ADocumentSubclassKeepsItsTypeAndRecipient()
        ' The values set here are ignored, because OrdenCompra keeps type 40 and recipient 2.
        Dim orden As New OrdenCompra With {.DocumentTypeID = 1, .DocRecipientID = 1}

        Assert.Equal(40, orden.DocumentTypeID)
        Assert.Equal(2, orden.DocRecipientID)
    End Sub

    <Fact>
    Public Sub AQuoteAndASalesReturnReadThroughADocumentGiveTheirTypeAndRecipient()
        Dim cotizacion As Document = New Cotizacion()
        Dim devolucion As Document = New DevolucionVenta()

        Assert.Equal({1L, 1L, 4L, 1L}, {cotizacion.DocumentTypeID, cotizacion.DocRecipientID, devolucion.DocumentTypeID, devolucion.DocRecipientID})
    End Sub

End Class
