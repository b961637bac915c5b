/*
 * Tests the accounting-policy rules: PolizaVentaReglas picks the default sales definition and a
 * standard amount for each source and condition, PolizaConcepto fills and trims the concept text,
 * and PolizaCobroReglas builds balanced collection movements from partidas and a payment, or
 * returns an error.
 */
using EnlaceComercialPro.Modulos.Facturacion.Servicios;
using static EnlaceComercialPro.Modulos.Facturacion.Servicios.PolizaCobroReglas;

namespace EnlaceComercialPro.Tests.Facturacion;

public class PolizasTests
{
    [Fact]
    public void PolizaVenta_elige_la_definicion_por_omision()
    {
        // Candidate definitions given as id, name, and an optional field and value.
        var vivas = new[]
        {
            new PolizaVentaReglas.Definicion(40, "VENTAS MOSTRADOR", null, null),
            new PolizaVentaReglas.Definicion(12, "Ventas crédito", null, null),
            new PolizaVentaReglas.Definicion(5, "COMPRAS", null, null),
        };

        // Of sales counter, credit sales and purchases, the choice here is 12, "Ventas crédito".
        Assert.Equal(12, PolizaVentaReglas.DefinicionVentaPorOmision(vivas));
        // Adding a definition named "LA ESTADISTICA" makes the result VentaIbc instead.
        Assert.Equal(PolizaVentaReglas.VentaIbc, PolizaVentaReglas.DefinicionVentaPorOmision(
            vivas.Append(new PolizaVentaReglas.Definicion(31, "LA ESTADISTICA", null, null))));
        // A definition named "Venta" whose desc_estatus is "CANCELADO CON NOTA" does not change
        // the choice from 12.
        Assert.Equal(12, PolizaVentaReglas.DefinicionVentaPorOmision(
            vivas.Append(new PolizaVentaReglas.Definicion(31, "Venta", "desc_estatus", "CANCELADO CON NOTA"))));
        // With only a purchases definition, no default exists and the result is null.
        Assert.Null(PolizaVentaReglas.DefinicionVentaPorOmision([new PolizaVentaReglas.Definicion(5, "COMPRAS", null, null)]));
    }

    [Fact]
    public void PolizaVenta_importe_estandar_por_fuente_y_condicion()
    {
        // The six values are 1000, 160, 200, 5, 80 and 50. The results below are sums or single
        // values from these.
        var t = new PolizaVentaReglas.Impuestos(1000m, 160m, 200m, 5m, 80m, 50m);

        // The condition is trimmed and read without regard to case. With these values, 1080 is
        // 1000 + 80, 205 is 200 + 5, 50 is the last value, and source 19 gives 85, which is 80 +
        // 5.
        Assert.Equal(1080m, PolizaVentaReglas.ImporteEstandar(3, " iva_gravado ", t));
        Assert.Equal(205m, PolizaVentaReglas.ImporteEstandar(3, "IVA_0", t));
        Assert.Equal(50m, PolizaVentaReglas.ImporteEstandar(3, "EXENTO", t));
        Assert.Equal(85m, PolizaVentaReglas.ImporteEstandar(19, "", t));
        // Source 3 with no condition, and source 8 with IVA_0, have no standard amount.
        Assert.Null(PolizaVentaReglas.ImporteEstandar(3, "", t));
        Assert.Null(PolizaVentaReglas.ImporteEstandar(8, "IVA_0", t));
        // Entries that are empty, null or "OTRA" still count as standard, while "venta efectivo"
        // does not.
        Assert.True(PolizaVentaReglas.EsDefinicionEstandar(["", null, "OTRA"]));
        Assert.False(PolizaVentaReglas.EsDefinicionEstandar(["venta efectivo"]));
    }

    [Fact]
    public void PolizaConcepto_llena_la_plantilla_y_corta_a_255()
    {
        // With a null template, a default layout gives "Factura No.A123 (ID45) - Cliente".
        Assert.Equal("Factura No.A123 (ID45) - Cliente",
            PolizaConcepto.Armar(null, "Factura", "A", "123", 45, "Cliente"));
        // A 300-character template is cut to Maximo.
        Assert.Equal(PolizaConcepto.Maximo, PolizaConcepto.Armar(new string('x', 300), "", "", "", 1, "").Length);
    }

    /// <summary>
    /// Payment 9 of 100 into BANAMEX, covering two invoices with 60.004 and 40 paid and IVA of
    /// 8.004 and 5.004. The extra decimals show the rounding in the results.
    /// </summary>
    private static readonly Cobro DosFacturas = new(9, 100m, "BANAMEX", "Cliente", "ref",
        [new FacturaPagada(1, "A", "1", "Factura", "Cliente", 60.004m, 8.004m),
         new FacturaPagada(2, "A", "2", "Factura", "Cliente", 40m, 5.004m)]);

    [Fact]
    public void PolizaCobro_arma_cargo_y_abonos_cuadrados()
    {
        // Partida 1 is a charge (-1) of the total. Partida 2 is a credit (1) for each invoice.
        // Partidas 3 and 4 are credits for IVA and the exchange difference.
        var partidas = new[]
        {
            new Partida(1, -1, "1102", FuenteTotal, false, false, "[TipoDocumento] [Recipiente]"),
            new Partida(2, 1, "1105", FuentePagadoFactura, false, false, "[Serie][Folio]"),
            new Partida(3, 1, "2110", FuenteIva, false, true, ""),
            new Partida(4, 1, "7000", FuenteCambiaria, false, true, ""),
        };

        var (movs, error) = Armar(partidas, DosFacturas);

        Assert.Null(error);
        // Four movements: one charge, one credit per invoice, and a single movement from partidas
        // 3 and 4 together.
        Assert.Equal(4, movs.Count);
        Assert.Equal(100m, movs[0].Debe);
        Assert.Equal("Factura BANAMEX", movs[0].Concepto);
        // 60.004 is rounded to 60.
        Assert.Equal([60m, 40m], movs.Where(m => m.Orden == 2).Select(m => m.Haber));
        // The "[Serie][Folio]" template gives "A2" for the second invoice.
        Assert.Equal("A2", movs[2].Concepto);
        // 13.00 is 8.004 + 5.004 rounded to two places.
        Assert.Equal(13.00m, movs[3].Haber);
    }

    [Fact]
    public void PolizaCobro_rechaza_anticipo_fuente_desconocida_y_sin_facturas()
    {
        var total = new[] { new Partida(1, -1, "1102", FuenteTotal, false, false, "") };

        // A total above the sum paid (100.01 against 100) is refused with an error that mentions
        // an advance. Source 99 and movement type 0 are refused, and a payment with no invoices
        // gives an error.
        Assert.Contains("anticipo", Armar(total, DosFacturas with { Total = 100.01m }).Error);
        Assert.Contains("fuente", Armar([new Partida(1, 1, "1", 99, false, false, "")], DosFacturas).Error);
        Assert.Contains("tipo de movimiento", Armar([new Partida(1, 0, "1", FuenteTotal, false, false, "")], DosFacturas).Error);
        Assert.NotNull(Armar(total, DosFacturas with { Facturas = [] }).Error);
    }

    [Fact]
    public void PolizaCobro_parsea_cuenta_con_alias()
    {
        // Quotes and spaces are stripped and the alias is upper-cased. A trailing "|" with nothing
        // after it gives a null alias.
        Assert.Equal(("1102", "BANCO"), ParsearCuenta(" '1102' | banco "));
        Assert.Equal(("1102", (string?)null), ParsearCuenta("1102|"));
    }
}
