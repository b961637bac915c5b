/*
 * Tests the pure rules of FacturasEdicionReglas: choosing a tax type whose rate agrees with a
 * line's rate, resolving the customer's fiscal regime, spotting a generic RFC, picking a rate,
 * naming retentions and building the rows of the tax summary.
 */
using SynoBex.Modulos.Facturacion.Servicios;

namespace EnlaceComercialPro.Tests.Facturacion;

public class FacturasEdicionReglasTests
{
    /// <summary>
    /// Rows are (Tt, TaxId, TaxType, EsRet, Tasa, Tax). Tasa is a percentage such as 16, while the
    /// calls pass fractions such as 0.16. Type 4 has two rows, and the second is a retention (EsRet
    /// 1).
    /// </summary>
    private static readonly List<(int Tt, long TaxId, int TaxType, int EsRet, decimal Tasa, string Tax)> Tipos =
    [
        (1, 10, 1, 0, 16m, "IVA 16%"),
        (2, 11, 1, 0, 0m, "IVA 0%"),
        (3, 12, 1, 0, 0m, "IVA EXENTO"),
        (4, 10, 1, 0, 16m, "IVA 16%"),
        (4, 20, 1, 1, 4m, "RET IVA"),
    ];

    [Fact]
    public void TipoImpuestoCoherente_cambia_al_tipo_cuya_tasa_coincide()
    {
        // Type 2 is 0%, but the line's rate is 0.16, so the result moves to type 1, whose rate of
        // 16 matches. Type 1 already matches and stays.
        Assert.Equal(1, FacturasEdicionReglas.TipoImpuestoCoherente(Tipos, 2, 0.16m, null, "1"));
        Assert.Equal(1, FacturasEdicionReglas.TipoImpuestoCoherente(Tipos, 1, 0.16m, null, "1"));
    }

    [Fact]
    public void TipoImpuestoCoherente_respeta_exencion_pedida()
    {
        // The requested exemption code wins over a bare 0% rate: "IVAEX16" moves type 2 to type 3
        // (IVA EXENTO), and "IVA0" moves type 3 to type 2.
        Assert.Equal(3, FacturasEdicionReglas.TipoImpuestoCoherente(Tipos, 2, 0m, "IVAEX16", "1"));
        Assert.Equal(2, FacturasEdicionReglas.TipoImpuestoCoherente(Tipos, 3, 0m, "IVA0", "1"));
    }

    [Fact]
    public void TipoImpuestoCoherente_no_mezcla_tasas_ni_retenciones()
    {
        // No type has 8%, so the call throws. The message names the line through the last
        // argument, "Partida 3".
        var ex = Assert.Throws<InvalidOperationException>(() => FacturasEdicionReglas.TipoImpuestoCoherente(Tipos, 1, 0.08m, null, "3"));
        Assert.Contains("Partida 3", ex.Message);
        // Type 4 keeps its number at 0.16, even though it also has a retention row.
        Assert.Equal(4, FacturasEdicionReglas.TipoImpuestoCoherente(Tipos, 4, 0.16m, null, "1"));
    }

    [Fact]
    public void RegimenDelCliente_y_rfc_generico()
    {
        // An empty RFC gives "616" whatever the text says. Otherwise the code after "Cod.sat:" is
        // used, and text without that marker gives null.
        Assert.Equal("616", FacturasEdicionReglas.RegimenDelCliente("", "Cod.sat: 601"));
        Assert.Equal("601", FacturasEdicionReglas.RegimenDelCliente("AAA010101AAA", "General de Ley Cod.sat: 601"));
        Assert.Null(FacturasEdicionReglas.RegimenDelCliente("AAA010101AAA", "General de Ley"));
        // The check ignores case: "xexx010101000" is treated as generic.
        Assert.True(FacturasEdicionReglas.EsRfcGenerico("xexx010101000"));
        Assert.False(FacturasEdicionReglas.EsRfcGenerico("AAA010101AAA"));
    }

    [Fact]
    public void TasaElegida_ieps_y_tasa_en_pantalla()
    {
        // The result is (rate as a fraction, IVA percentage, IEPS percentage). "ieps" with 8 gives
        // 0.08, 0 and 8.
        Assert.Equal((0.08m, 0m, 8m), FacturasEdicionReglas.TasaElegida("ieps", 8m, 0.16m));
        // With no choice made, the on-screen rate of 0.16 is used and reported as 16% IVA.
        Assert.Equal((0.16m, 16m, 0m), FacturasEdicionReglas.TasaElegida(null, null, 0.16m));
        // An on-screen value of 16, written as a percentage rather than a fraction, gives no rate.
        Assert.Equal(((decimal?)null, 0m, 0m), FacturasEdicionReglas.TasaElegida(null, null, 16m));
    }

    [Fact]
    public void TasaElegida_iva16_y_claves_de_retencion()
    {
        Assert.Equal((0.16m, 16m, 0m), FacturasEdicionReglas.TasaElegida("IVA16", null, null));
        // Retention 1 maps to code 001 and retention 2 to code 002, each keeping the name it is
        // given.
        Assert.Equal(("ISR", "001"), FacturasEdicionReglas.NombreRetencion(1, "ISR"));
        Assert.Equal(("RET IVA", "002"), FacturasEdicionReglas.NombreRetencion(2, "RET IVA"));
    }

    [Fact]
    public void RenglonesResumenImpuestos_tasas_y_luego_retenciones_por_nombre()
    {
        // Rate rows come first, followed by retentions in name order: IEPS comes before ISR even
        // though the dictionary lists ISR first. A 0% row with code "002" is named "002 TASA -
        // EXENTO".
        var filas = FacturasEdicionReglas.RenglonesResumenImpuestos(
            [(0.16m, 160m, ""), (0m, 0m, "002")],
            new Dictionary<string, decimal> { ["ISR"] = 10m, ["IEPS"] = 5m });

        Assert.Equal(
            [("002 TRASLADO - 16% TASA", 160m), ("002 TASA - EXENTO", 0m), ("IEPS", 5m), ("ISR", 10m)],
            filas);
        // With no rates and no retentions, one row is still produced.
        Assert.Single(FacturasEdicionReglas.RenglonesResumenImpuestos([], new Dictionary<string, decimal>()));
    }
}
