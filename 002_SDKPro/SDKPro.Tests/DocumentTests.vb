Public Class DocumentTests

    <Fact>
    Public Sub UpdateTotalDiscountsThenTaxesAndRetains()
        Dim venta As New Venta()
        venta.DocumentItems.Add(New DocumentItem With {.UnitPrice = 100, .Quantity = 2, .DiscountPerc = 0.1, .TaxPerc = 0.16, .RetentionPerc = 0.04})
        venta.DocumentItems.Add(New DocumentItem With {.UnitPrice = 10, .Quantity = 1, .TaxPerc = 0.16})

        venta.UpdateTotal()

        Assert.Equal(190, venta.SubTotal, 6)
        Assert.Equal(30.4, venta.TotalTax, 6)
        Assert.Equal(7.2, venta.TotalRetention, 6)
        Assert.Equal(213.2, venta.Total, 6)
        Assert.Equal(2, venta.DocumentTypeID)
    End Sub

    <Fact>
    Public Sub ADocumentSubclassKeepsItsTypeAndRecipient()
        Dim orden As New OrdenCompra With {.DocumentTypeID = 1, .DocRecipientID = 1}

        Assert.Equal(40, orden.DocumentTypeID)
        Assert.Equal(2, orden.DocRecipientID)
    End Sub

End Class
