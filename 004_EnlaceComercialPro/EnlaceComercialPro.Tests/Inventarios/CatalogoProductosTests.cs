/*
 * Tests ReglasCatalogoProductos. Validar turns a raw ProductoGuardarReq into a normalized
 * ProductoCapturado and returns null on success or an error message on failure.
 * ValidarPrecioCliente rejects a customer price of zero. LeerExistencias maps a stock JSON object
 * or returns null for an error response. The Alta helper builds a valid new-product request with
 * padded text, a thousands-separated price and text flags.
 */
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;

namespace EnlaceComercialPro.Tests.Inventarios;

public class CatalogoProductosTests
{
    private static ProductoGuardarReq Alta(string familia = "Abarrotes", string? impuesto = null) => new()
    {
        Codigo = " A-100 ", Nombre = " Harina ", Precio = "1,234.5", FamiliaId = familia,
        ClaveSat = "50181900", ClaveUnidad = "kgm", Disponible = "si", VentaNegativo = "", ImpuestoId = impuesto
    };

    [Fact]
    public void LaCapturaDeUnProductoNuevoQuedaNormalizada()
    {
        Assert.Null(ReglasCatalogoProductos.Validar(Alta(impuesto: "7"), out var p));
        // Code and name are trimmed and the unit is upper-cased to KGM. "1,234.5" becomes 1234.5,
        // "si" becomes true and an empty flag false. A new product gets id 0, and impuesto "7"
        // becomes 7.
        Assert.Equal(new ProductoCapturado(0, "A-100", "Harina", "Abarrotes", "50181900", "KGM", 1234.5m, true, false,
            ReglasCatalogoProductos.TipoProducto, 7), p);
        Assert.False(p.EsEdicion);
    }

    [Fact]
    public void LaOpcionSinFamiliaYElImpuestoVacioNoSeGuardan()
    {
        // Family "0" is stored as an empty string and impuesto "0" as null.
        Assert.Null(ReglasCatalogoProductos.Validar(Alta(familia: "0", impuesto: "0"), out var p));
        Assert.Equal("", p.Familia);
        Assert.Null(p.ImpuestoId);
    }

    [Fact]
    public void UnProductoNuevoSinCodigoSeRechaza()
    {
        var req = Alta();
        req.Codigo = "  ";
        Assert.Equal("Falta el codigo del producto", ReglasCatalogoProductos.Validar(req, out _));
    }

    [Fact]
    public void UnPrecioDeClienteEnCeroSeRechaza()
    {
        Assert.NotNull(ReglasCatalogoProductos.ValidarPrecioCliente(5, new PrecioClienteReq { CustomerId = 9, Precio = 0m }));
        Assert.Null(ReglasCatalogoProductos.ValidarPrecioCliente(5, new PrecioClienteReq { CustomerId = 9, Precio = 10m }));
    }

    [Fact]
    public void UnaRespuestaDeErrorDelBridgeNoDaExistencias()
    {
        Assert.Null(ReglasCatalogoProductos.LeerExistencias("{\"error\":\"sitio caido\"}"));
        Assert.Equal(12.5, ReglasCatalogoProductos.LeerExistencias("{\"A100\":12.5}")!["A100"]);
    }
}
