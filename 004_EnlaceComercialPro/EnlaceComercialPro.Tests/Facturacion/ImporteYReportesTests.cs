/*
 * Tests NumeroALetrasHelper, which writes amounts in Spanish words with the cents as NN/100 and a
 * currency suffix, and ReglasReportesComercial, which builds gap-free monthly series and bounds
 * report parameters.
 */
using EnlaceComercialPro.Modulos.Facturacion.Modelos;
using EnlaceComercialPro.Modulos.Facturacion.Servicios;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Tests.Facturacion;

public class ImporteYReportesTests
{
    [Fact]
    public void Importe_con_letra()
    {
        Assert.Equal("MIL DOSCIENTOS TREINTA Y CUATRO PESOS 56/100 M.N.", NumeroALetrasHelper.ConvertirPesos(1234.56m));
        // 0.999 rounds to 1.00 and is written in the singular, "UN PESO".
        Assert.Equal("UN PESO 00/100 M.N.", NumeroALetrasHelper.ConvertirPesos(0.999m));
        // 21 before MIL is shortened to VEINTIÚN, and 100 on its own is CIEN.
        Assert.Equal("VEINTIÚN MIL CIEN PESOS 00/100 M.N.", NumeroALetrasHelper.ConvertirPesos(21100m));
        Assert.Equal("DOS MILLONES QUINIENTOS MIL PESOS 00/100 M.N.", NumeroALetrasHelper.ConvertirPesos(2_500_000m));
        // The currency code is read regardless of case, and an empty code falls back to pesos.
        Assert.Equal("UN DÓLAR USA 00/100 USD", NumeroALetrasHelper.ConvertirMoneda(1m, "usd"));
        Assert.Equal("CERO PESOS 10/100 M.N.", NumeroALetrasHelper.ConvertirMoneda(0.10m, ""));
    }

    [Fact]
    public void Reportes_serie_mensual_sin_huecos()
    {
        var filas = new[] { new FacturadoMesDto { PeriodYear = "2026", PeriodMonth = "202602", Total = 10m } };

        // Meses(1) gives 12 here. Ending at March 2026, the series runs from 202504 to 202603, and
        // the only supplied month, 202602, lands at index 10 while the other months are zero.
        var serie = ReglasReportesComercial.MesesCompletos(filas, ReglasReportesComercial.Meses(1), new DateTime(2026, 3, 15));

        Assert.Equal(12, serie.Count);
        Assert.Equal("202504", serie[0].PeriodMonth);
        Assert.Equal(10m, serie[10].Total);
        Assert.Equal("202603", serie[11].PeriodMonth);
    }

    [Fact]
    public void Reportes_filas_de_la_consulta_mensual_llegan_a_su_mes()
    {
        var tabla = new System.Data.DataTable();
        tabla.Columns.Add("Anio", typeof(int));
        tabla.Columns.Add("Mes", typeof(int));
        tabla.Columns.Add("Total", typeof(decimal));
        tabla.Columns.Add("CantDocs", typeof(int));
        tabla.Rows.Add(2026, 1, 5m, 1);
        tabla.Rows.Add(2026, 3, 7m, 2);
        // Dapper maps the Anio and Mes columns of a query-shaped row into FacturadoMesDto, so
        // PeriodMonth is filled without being set by hand.
        var filas = Dapper.SqlMapper.Parse<FacturadoMesDto>(tabla.CreateDataReader()).ToList();

        // January and March have data. February is missing and is filled in with a total of 0.
        var serie = ReglasReportesComercial.MesesCompletos(filas, 3, new DateTime(2026, 3, 1));

        Assert.Equal(["202601", "202602", "202603"], serie.Select(m => m.PeriodMonth));
        Assert.Equal([5m, 0m, 7m], serie.Select(m => m.Total));
    }

    [Fact]
    public void Reportes_acotan_parametros()
    {
        // Meses(9) is capped at 60 and null defaults to 12. The year 1800 is rejected as null.
        Assert.Equal(60, ReglasReportesComercial.Meses(9));
        Assert.Equal(12, ReglasReportesComercial.Meses(null));
        Assert.Null(ReglasReportesComercial.Anio(1800));
        // A maximum below the minimum is raised to the minimum. A negative minimum becomes 0, and
        // a null maximum stays null.
        Assert.Equal((30, 30), ReglasReportesComercial.RangoLimbo(30, 10));
        Assert.Equal((0, (int?)null), ReglasReportesComercial.RangoLimbo(-5, null));
    }
}
