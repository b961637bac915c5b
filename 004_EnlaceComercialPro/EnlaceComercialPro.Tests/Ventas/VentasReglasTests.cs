/*
 * Covers pure sales rules: tiered customer pricing, the mobile salesperson's order detail and
 * validation, RFC validation, reading a purchase order from a JSON reply, and the price-list view
 * choice. None of these tests needs a database or controller; each feeds literal values and checks
 * the exact figure or message returned.
 */
using System.Text.Json.Nodes;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Modulos.Ventas.Servicios;
using EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Tests.Ventas;

public class PedidoPrecioClienteTests
{
    /// <summary>
    /// Builds tiered price info in mode 1, where each range's "precio" acts as a discount
    /// percentage and "hasta" as the top quantity it covers.
    /// </summary>
    private static Dictionary<string, object?> Escalonado(decimal lista, decimal listaEfectiva, params (decimal hasta, decimal pct)[] rangos) => new()
    {
        ["modo"] = 1,
        ["lista"] = lista,
        ["listaEfectiva"] = listaEfectiva,
        ["rangos"] = rangos.Select(r => (IDictionary<string, object?>)new Dictionary<string, object?> { ["hasta"] = r.hasta, ["precio"] = r.pct }).ToList(),
    };

    [Fact]
    public void LaCantidadEligeElPrimerRangoQueLaCubre()
    {
        // Quantity 20 skips the range up to 10 and lands in the one up to 50, so 10% comes off the
        // effective list 200, giving 180.
        var (precio, _) = PedidoPrecioCliente.Calcular(Escalonado(250, 200, (10, 5), (50, 10)), 20);
        Assert.Equal(180m, precio);
    }

    [Fact]
    public void SobreTodosLosRangosAplicaElUltimoYSinListaEfectivaUsaLaLista()
    {
        // 500 is past every range, so the last one's 10% applies, and with listaEfectiva 0 it is
        // taken from lista 100, giving 90.
        var (precio, _) = PedidoPrecioCliente.Calcular(Escalonado(100, 0, (10, 5), (50, 10)), 500);
        Assert.Equal(90m, precio);
    }

    [Fact]
    public void SinModoEscalonadoElPrecioEsLaListaYElDescuentoSeAcota()
    {
        var info = new Dictionary<string, object?> { ["lista"] = "99.5", ["pctDesc"] = 150m };
        // Without a mode the string "99.5" is parsed as the price, and a 150% discount is held to
        // 100.
        Assert.Equal((99.5m, 100m), PedidoPrecioCliente.Calcular(info, 3));
        Assert.Equal((0m, 0m), PedidoPrecioCliente.Calcular(null, 3));
    }
}

public class ReglasMovilVendedorTests
{
    [Fact]
    public void ElDetalleGuardadoSeReleeConSusTotales()
    {
        var items = new JsonArray
        {
            ReglasMovilVendedor.PartidaJson("A1", "Tornillo", 2, 10.005m, null, 0.16m),
            ReglasMovilVendedor.PartidaJson("B2", "Tuerca", 1, 50m, "urgente", 0m),
        };
        var json = ReglasMovilVendedor.DetalleJson(items, "OC-77");

        var t = ReglasMovilVendedor.Totales(json);
        // Subtotal 2 × 10.005 + 50 = 70.01; the second figure is 20.01 × 0.16 = 3.2016 rounded to
        // 3.20, and 2 is the line count.
        Assert.Equal(new TotalesPedidoMovil(70.01m, 3.20m, 2), t);
        var partidas = ReglasMovilVendedor.Partidas(json, out var oc);
        Assert.Equal("OC-77", oc);
        Assert.Equal(2, partidas.Count);
    }

    [Fact]
    public void ElDetalleCorruptoDaTotalesEnCero()
        => Assert.Equal(new TotalesPedidoMovil(0, 0, 0), ReglasMovilVendedor.Totales("{no es json"));

    [Fact]
    public void AgruparSumaPorProductoYMarcaInvalidaUnaLineaNegativa()
    {
        var g = ReglasMovilVendedor.Agrupar(new[]
        {
            new MovilPartidaReq { ProductoId = 5, Cantidad = 3, Comentario = "a" },
            new MovilPartidaReq { ProductoId = 5, Cantidad = -1, Comentario = " " },
            new MovilPartidaReq { ProductoId = 7, Cantidad = 1, Comentario = "b" },
        });
        // Product 5's quantities 3 and -1 add up to 2, but the negative line marks the group
        // invalid, and the blank comment gives way to "a".
        Assert.Equal(new PartidaAgrupada(5, 2, false, "a"), g[0]);
        Assert.True(g[1].Valida);
    }

    [Fact]
    public void ElPedidoSinPartidasSeRechazaAntesQueLaClave()
    {
        Assert.Equal("400:Faltan partidas.", ReglasMovilVendedor.ValidarPartidasYClave(new MovilPedidoReq { ClaveIdempotencia = "x" }, out _));
        var req = new MovilPedidoReq { ClaveIdempotencia = " corta ", Partidas = new() { new MovilPartidaReq { ProductoId = 1, Cantidad = 1 } } };
        // The key is trimmed and handed back through out even when it is rejected.
        Assert.Equal("400:Falta clave idempotente.", ReglasMovilVendedor.ValidarPartidasYClave(req, out var clave));
        Assert.Equal("corta", clave);
    }

    [Fact]
    public void EscLikeEscapaPrimeroLosCorchetes()
        => Assert.Equal("[[]a[%]b[_]", ReglasMovilVendedor.EscLike("[a%b_"));
}

public class RfcValidatorTests
{
    [Fact]
    public void UnRfcConSuHomoclaveEsValido()
    {
        // Spaces and dashes are dropped and letters uppercased; 12 characters make a Persona
        // Moral.
        var r = RfcValidator.Validar(" abc-010101-9a6 ");
        Assert.True(r.EsValido);
        Assert.Equal("Persona Moral", r.TipoPersona);
        Assert.True("GOMA850315HX9".EsValido().EsValido);
    }

    [Theory]
    [InlineData("ABC0101019A4", "homoclave")]
    [InlineData("ABC0113019A3", "mes 13")]
    [InlineData("ABC01", "12 (moral) o 13")]
    public void LosRechazosDicenPorQue(string rfc, string motivo)
    {
        var r = RfcValidator.Validar(rfc);
        Assert.False(r.EsValido);
        Assert.Contains(motivo, r.Mensaje);
    }

    [Fact]
    public void ElGenericoPasaSinRevisarFecha()
        => Assert.True(RfcValidator.Validar("xaxx-010101-000").EsGenerico);
}

public class OrdenCompraIaTests
{
    [Fact]
    public void LaLecturaDeIaCuadraYSoloGuardaRfcsValidos()
    {
        const string raw = """
            Aquí está: {"numeroOC":"4500123","fechaTexto":"2026-03-02","rfcs":["ABC-010101-9A6","ABC0101019A4"],
            "subtotal":150,"iva":24,"total":174,
            "lineas":[{"descripcion":"Tornillo","cantidad":3,"precio":33.3333,"importe":100},
                      {"descripcion":"Tuerca","importe":50},{"cantidad":2}]} fin
            """;
        // The JSON sits between prose, so the parser has to find the object inside the surrounding
        // text.
        var oc = OrdenCompraPdfParser.DesdeJsonIa(raw)!;
        Assert.Equal("4500123", oc.NumeroOC);
        Assert.Equal(new DateTime(2026, 3, 2), oc.Fecha);
        // Of the two RFCs only the one whose homoclave passes is kept, written without dashes.
        Assert.Equal(new[] { "ABC0101019A6" }, oc.Rfcs);
        // The third line, with only a quantity, is dropped; 3 × 33.3333 is close enough to 100 for
        // the first line to count as matching.
        Assert.Equal(2, oc.Lineas.Count);
        Assert.True(oc.Lineas[0].Cuadra);
        Assert.Equal(50m, oc.Lineas[1].PrecioUnitario);
    }

    [Fact]
    public void SinLineasOJsonRotoNoHayLectura()
    {
        Assert.Null(OrdenCompraPdfParser.DesdeJsonIa("""{"numeroOC":"1"}"""));
        Assert.Null(OrdenCompraPdfParser.DesdeJsonIa("""{"lineas":[ }"""));
        Assert.Null(OrdenCompraPdfParser.DesdeJsonIa("sin json"));
    }
}

public class ReglasListaPreciosTests
{
    [Fact]
    public void UnRolAdminEnMinusculasVeElPanelAdmin()
        => Assert.Equal(ReglasListaPrecios.VistaAdmin, ReglasListaPrecios.Vista("ventasadmin"));
}
