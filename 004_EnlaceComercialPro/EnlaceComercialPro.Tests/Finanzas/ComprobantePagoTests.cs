/*
 * Checks the helpers that read a bank payment receipt from PDF text, using literal strings only,
 * so no file or database is involved. Raw extracted text is first normalized by Limpiar, and the
 * amount, field and date helpers then work on that cleaned text. ImportesACasar orders candidate
 * amounts for matching with the captured amount first. FechaPagoRegla decides which date wins and
 * refuses days after today.
 */
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using Xunit;

namespace EnlaceComercialPro.Tests.Finanzas;

public class ComprobantePagoTests
{
    [Fact]
    public void Importes_del_texto_del_pdf_sin_comas_ni_repetidos()
    {
        // Newlines, tabs and runs of spaces each collapse to a single space; nothing else changes,
        // so thousands commas and currency signs are still present.
        var texto = ComprobantePagoPdf.Limpiar("Importe:\n  $ 12,500.00\tComisión $0.50  Total $12,500.00");

        Assert.Equal("Importe: $ 12,500.00 Comisión $0.50 Total $12,500.00", texto);
        // Importes parses 12,500.00 as 12500.00 and keeps each value once in order of first
        // appearance, so the repeated total adds nothing.
        Assert.Equal(new List<decimal> { 12500.00m, 0.50m }, ComprobantePagoPdf.Importes(texto));
    }

    [Fact]
    public void El_monto_capturado_se_prueba_primero()
    {
        // The captured amount goes first: 99 is not in the list so it is prepended, 20 already is
        // so it moves to the front without a copy, and 0 means no captured amount, leaving the
        // list unchanged.
        Assert.Equal(new List<decimal> { 99m, 10m, 20m }, ComprobantePagoPdf.ImportesACasar(new List<decimal> { 10m, 20m }, 99m));
        Assert.Equal(new List<decimal> { 20m, 10m }, ComprobantePagoPdf.ImportesACasar(new List<decimal> { 10m, 20m }, 20m));
        Assert.Equal(new List<decimal> { 10m }, ComprobantePagoPdf.ImportesACasar(new List<decimal> { 10m }, 0m));
    }

    [Fact]
    public void EsPdf_revisa_el_encabezado()
    {
        Assert.True(ComprobantePagoPdf.EsPdf("%PDF-1.7"u8));
        Assert.False(ComprobantePagoPdf.EsPdf("%PDF"u8));
        Assert.False(ComprobantePagoPdf.EsPdf("PK\u0003\u0004x"u8));
    }

    [Fact]
    public void Extraer_lee_cuenta_concepto_y_fecha()
    {
        // Space-separated digit groups are joined into one account number, and the concept ends
        // where the next label (Monto) begins.
        var d = ComprobantePagoPdf.Extraer("Cuenta CLABE/Tarjeta 1234 5678 9012 Concepto PAGO FACTURA 55 Monto $10.00 Fecha 03/02/2025");

        Assert.Equal("123456789012", d.Cuenta);
        Assert.Equal("PAGO FACTURA 55", d.Concepto);
        Assert.Equal("03/02/2025", d.FechaPago);
        // Blank text returns the shared Vacio instance itself, which is why reference equality is
        // asserted.
        Assert.Same(DatosComprobantePago.Vacio, ComprobantePagoPdf.Extraer("  "));
    }

    [Fact]
    public void Extraer_lee_rfc_clave_de_rastreo_y_cuenta_de_cuatro_grupos()
    {
        var d = ComprobantePagoPdf.Extraer("Cuenta CLABE/Tarjeta 1234 5678 9012 3456 Clave de rastreo: MBAN01002503050012 RFC: ABC010203XY1");

        Assert.Equal("1234567890123456", d.Cuenta);
        Assert.Equal("MBAN01002503050012", d.Rastreo);
        Assert.Equal("ABC010203XY1", d.Rfc);
    }

    [Fact]
    public void La_fecha_del_pdf_con_anio_de_cuatro_cifras()
    {
        // A day without a leading zero is accepted.
        Assert.Equal(new DateTime(2025, 3, 5), FechaPagoRegla.Interpretar(null, "Fecha del pago: 5/03/2025"));
    }

    [Fact]
    public void La_fecha_escrita_gana_a_la_del_pdf_y_no_puede_ser_futura()
    {
        // A two-digit year is read as being in the 2000s.
        var delPdf = FechaPagoRegla.Interpretar(null, "Fecha del pago: 5/03/25");
        Assert.Equal(new DateTime(2025, 3, 5), delPdf);
        Assert.Null(FechaPagoRegla.Interpretar(null, "sin fecha"));
        // A typed value takes precedence: when it is present but unparseable the result is null
        // even though the PDF text holds a valid date.
        Assert.Null(FechaPagoRegla.Interpretar("no es fecha", "Fecha del pago: 5/03/25"));

        var hoy = new DateTime(2025, 3, 5, 8, 0, 0);
        // EsFutura compares calendar days only: 23:00 on the same day as "hoy" is not future, the
        // next day is.
        Assert.False(FechaPagoRegla.EsFutura(new DateTime(2025, 3, 5, 23, 0, 0), hoy));
        Assert.True(FechaPagoRegla.EsFutura(new DateTime(2025, 3, 6), hoy));
    }
}
