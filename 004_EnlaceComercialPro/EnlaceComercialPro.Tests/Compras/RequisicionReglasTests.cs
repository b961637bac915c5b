/*
 * Checks RequisicionReglas. It decides which requisition lines can become a purchase order, what
 * message to give when none can, and whether a line still waits for its order. Lista builds a line
 * with product, supplier, quantity and price set, and each test changes one field from that
 * baseline.
 */
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;

namespace EnlaceComercialPro.Tests.Compras;

public class RequisicionReglasTests
{
    private static RecReqLinRow Lista() => new()
        { ProductID = 7, ProveedorID = 3, CantidadCompra = 2m, PrecioCompra = 10m };

    [Fact]
    public void UnRenglonConProductoProveedorCantidadYPrecio_SePuedeComprarConOC()
    {
        Assert.True(RequisicionReglas.Convertible(Lista()));
        // A null reason means at least one line can be bought.
        Assert.Null(RequisicionReglas.MotivoSinComprables(new[] { Lista() }));
    }

    [Fact]
    public void SinProveedorOConMotivoDeExclusion_NoSeCompra_YSeDiceElMotivo()
    {
        var sinProv = Lista(); sinProv.ProveedorID = null;
        // Any exclusion reason keeps an otherwise complete line out.
        var excluido = Lista(); excluido.Motivo = "sin presentación";

        Assert.False(RequisicionReglas.Convertible(sinProv));
        Assert.False(RequisicionReglas.Convertible(excluido));
        // When no line qualifies, the general MsgSinComprables message is returned.
        Assert.Equal(RequisicionReglas.MsgSinComprables, RequisicionReglas.MotivoSinComprables(new[] { sinProv, excluido }));
    }

    [Fact]
    public void UnRenglonConOCBorrada_VuelveAQuedarPorGenerar()
    {
        var conOc = Lista(); conOc.OcDocumentId = 99;
        // A line linked to an order counts as generated unless that order is flagged as deleted.
        var borrada = Lista(); borrada.OcDocumentId = 99; borrada.OcBorrada = true;

        Assert.False(RequisicionReglas.PorGenerar(conOc));
        Assert.True(RequisicionReglas.PorGenerar(borrada));
    }
}
