/*
 * Tests the product import from a spreadsheet in two stages. Leer writes dictionaries to an
 * in-memory workbook with MiniExcel and reads it back through ImportExcelLector.LeerAsync. The
 * reader maps alias headers such as sku, producto and precio onto ImportRow fields, parses the
 * numbers and records in CamposConValor which fields carried a value. The resulting rows then go
 * to ImportExcelReglas.ValidarFila, which returns null or an error message, and to
 * ProductoImportActualizacion.Calcular, which uses CamposConValor to decide which stored fields
 * change.
 */
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using EnlaceComercialPro.Services;
using MiniExcelLibs;

namespace EnlaceComercialPro.Tests.Inventarios;

public class ImportacionProductosTests
{
    /// <summary>
    /// Builds a tax catalog with two IVA entries, id 1 at 16% and id 2 at 8%, with id 1 as the
    /// default; ValidarFila and Calcular match a row's IVA text against these names.
    /// </summary>
    private static ImpuestosEmpresa Impuestos()
    {
        var imp = new ImpuestosEmpresa();
        imp.Tipos.Add((1, "I.V.A. (16.000000%)", 16m));
        imp.Tipos.Add((2, "I.V.A. (8.000000%)", 8m));
        imp.DefaultId = 1;
        return imp;
    }

    private static async Task<List<ImportRow>> Leer(params Dictionary<string, object>[] filas)
    {
        var ms = new MemoryStream();
        ms.SaveAs(filas.ToList());
        // Rewinds after SaveAs; otherwise the reader would start at the end of the stream and find
        // no rows.
        ms.Position = 0;
        var (leidas, _, _) = await ImportExcelLector.LeerAsync(ms);
        return leidas;
    }

    [Fact]
    public async Task LaHojaSeLeePorSusAliasYSoloCuentaLoPoblado()
    {
        var filas = await Leer(
            new() { ["sku"] = "A-1", ["producto"] = "Tornillo", ["precio"] = "$1,234.50", ["costo"] = "", ["es_servicio"] = "no" },
            new() { ["sku"] = "S-9", ["producto"] = "Instalación", ["precio"] = 100, ["costo"] = 40, ["es_servicio"] = "sí" });

        Assert.Equal(2, filas.Count);
        var a = filas[0];
        Assert.Equal("A-1", a.ProductKey);
        Assert.Equal("Tornillo", a.ProductName);
        // "$1,234.50" becomes 1234.50, so the currency sign is dropped and the comma is read as a
        // thousands separator.
        Assert.Equal(1234.50m, a.PriceList);
        Assert.Contains("PriceList", a.CamposConValor!);
        // The empty costo cell does not count as populated, and the sku is not listed even though
        // it has a value.
        Assert.DoesNotContain("CostPrice", a.CamposConValor!);
        Assert.DoesNotContain("ProductKey", a.CamposConValor!);
        // "sí" in es_servicio gives product type 4, the type that
        // ValidarFila_AplicaLasReglasDelCatalogo treats as combo or service.
        Assert.Equal(4, filas[1].ProductTypeID);
        Assert.Contains("ProductTypeID", filas[1].CamposConValor!);
    }

    [Fact]
    public async Task UnNumeroIlegibleQuedaComoErrorDeLecturaDeSuFila()
    {
        var filas = await Leer(new Dictionary<string, object> { ["sku"] = "A-1", ["producto"] = "Tornillo", ["precio"] = "doce" });

        // "doce" cannot be parsed, so the row keeps an ErrorLectura, and ValidarFila returns that
        // same text as the row's result.
        Assert.False(string.IsNullOrEmpty(filas[0].ErrorLectura));
        Assert.Equal(filas[0].ErrorLectura,
            ImportExcelReglas.ValidarFila(filas[0], new() { "31161500" }, new(), Impuestos(), new Dictionary<string, long>()));
    }

    [Fact]
    public async Task LaComaDecimalDeUnPrecioSeLeeComoPunto()
    {
        var filas = await Leer(new Dictionary<string, object> { ["sku"] = "A-1", ["producto"] = "Tornillo", ["precio"] = "1,5" });
        // Unlike "$1,234.50", the value "1,5" has one comma and one digit after it, and it is read
        // as 1.5, not 15.
        Assert.Equal(1.5m, filas[0].PriceList);
    }

    [Fact]
    public void UnPrecioMayorA999NoSeRechaza()
    {
        var fila = new ImportRow { ProductKey = "A-1", ProductName = "Taladro", ClaveProdServ = "31161500", ProductTypeID = 1, PriceList = 1500, CostPrice = 1200, IVA = "" };
        // A null result means the row is valid, so a list price of 1500 with a cost of 1200
        // passes.
        Assert.Null(ImportExcelReglas.ValidarFila(fila, new() { "31161500" }, new() { "H87" }, Impuestos(), new Dictionary<string, long>()));
    }

    [Fact]
    public void ValidarFila_AplicaLasReglasDelCatalogo()
    {
        // Builds a row that passes every rule, with a blank IVA allowed. Each case below changes a
        // single field, so the message it returns belongs to that field.
        ImportRow Fila() => new()
        {
            ProductKey = "A-1", ProductName = "Tornillo", ClaveProdServ = "31161500", ProductTypeID = 1,
            PriceList = 10, CostPrice = 5, IVA = "",
        };
        var cps = new HashSet<string> { "31161500" };
        var cu = new HashSet<string> { "H87" };
        // The currency lookup ignores case. A Divisa is valid only if it is a key in this
        // dictionary.
        var monedas = new Dictionary<string, long>(StringComparer.OrdinalIgnoreCase) { ["MXN"] = 1 };

        Assert.Null(ImportExcelReglas.ValidarFila(Fila(), cps, cu, Impuestos(), monedas));

        var sinIva = Fila(); sinIva.IVA = "ISR 10";
        Assert.Equal("IVA 'ISR 10' no es un impuesto configurado", ImportExcelReglas.ValidarFila(sinIva, cps, cu, Impuestos(), monedas));

        // A product of type 4 with UseLot set is refused.
        var servicioConLote = Fila(); servicioConLote.ProductTypeID = 4; servicioConLote.UseLot = true;
        Assert.Equal("Lote o serie en un producto tipo combo o servicio", ImportExcelReglas.ValidarFila(servicioConLote, cps, cu, Impuestos(), monedas));

        var satDesconocida = Fila(); satDesconocida.ClaveProdServ = "99999999";
        Assert.StartsWith("Clave SAT producto/servicio '99999999'", ImportExcelReglas.ValidarFila(satDesconocida, cps, cu, Impuestos(), monedas));

        var divisa = Fila(); divisa.Divisa = "EUR";
        Assert.Equal("Divisa 'EUR' no está registrada en el catálogo de monedas", ImportExcelReglas.ValidarFila(divisa, cps, cu, Impuestos(), monedas));
    }

    [Fact]
    public void LaActualizacionSoloCambiaLosCamposPoblados_YResuelveElIva()
    {
        var actual = new ProductoImportActual
        {
            ProductID = 7, ProductKey = "A-1", ProductName = "Tornillo", Unit = "Pieza", ProductTypeID = 1,
            PriceList = 10, CostPrice = 5, TaxTypeID = 1,
        };
        var excel = new ImportRow
        {
            ProductKey = "A-1", ProductName = "Tornillo 1/4", PriceList = 10, CostPrice = 99, IVA = "I.V.A. (8.000000%)",
            CamposConValor = new() { "ProductName", "PriceList", "IVA" },
        };

        // Calcular compares the sheet row with the stored product, looking only at the fields
        // named in CamposConValor.
        var r = ProductoImportActualizacion.Calcular(excel, actual, Impuestos(), new Dictionary<string, long>());

        // PriceList is populated but equals the stored 10, so it is not a change. CostPrice
        // differs (99 against 5) but is not populated, so it is ignored.
        Assert.Equal(new[] { "ProductName", "IVA" }, r.Cambios.Select(c => c.Campo));
        Assert.Equal("Tornillo 1/4", r.Set["ProductName"]);
        Assert.False(r.Set.ContainsKey("PriceList"));
        Assert.False(r.Set.ContainsKey("CostPrice"));
        // The IVA text for the 8% entry resolves to TaxTypeID 2 and to Iva 8 as a double.
        Assert.Equal(2L, r.Set["TaxTypeID"]);
        Assert.Equal(8d, r.Set["Iva"]);
        // The merged product keeps the stored cost of 5 because the sheet's 99 was not populated.
        Assert.Equal(5m, r.Combinado.CostPrice);
    }
}
