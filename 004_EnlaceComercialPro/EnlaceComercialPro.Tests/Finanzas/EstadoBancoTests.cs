/*
 * Builds small XLSX bank statements in memory with MiniExcel and checks how EstadoBancoExcel reads
 * them and how EstadoBancoReglas handles them. The rules screen the upload, map rows for saving,
 * pick the opening balance and word the result. Libro reproduces the fixed bank layout that the
 * reader depends on, so a change to that layout means changing both the reader and Libro.
 */
using EnlaceComercialPro.Modulos.Finanzas.Modelos;
using EnlaceComercialPro.Modulos.Finanzas.Servicios;
using MiniExcelLibs;
using MiniExcelLibs.Exceptions;
using Xunit;

namespace EnlaceComercialPro.Tests.Finanzas;

public class EstadoBancoTests
{
    /// <summary>
    /// Header texts written into row 9, in the column order the movement arrays below follow.
    /// </summary>
    private static readonly string[] Encabezados =
        { "Fecha", "Referencia", "Ref. Externa", "Referencia Leyenda", "Ref. Numerica", "Movimiento", "Cargo", "Abono", "Saldo", "Ordenante", "Clave de Rastreo" };

    // The bank layout: eight rows of preamble, headers in row 9, movements below.
    private static MemoryStream Libro(params object?[][] movimientos)
    {
        var filas = new List<Dictionary<string, object?>>();
        Dictionary<string, object?> Fila(object?[] valores)
        {
            var d = new Dictionary<string, object?>();
            // Every row gets all eleven keys C0..C10, padded with null, so MiniExcel writes the
            // same columns on each row.
            for (int i = 0; i < Encabezados.Length; i++) d["C" + i] = i < valores.Length ? valores[i] : null;
            return d;
        }
        // Only the first preamble row has text; the other seven are empty, so the reader must skip
        // the preamble by position.
        for (int i = 0; i < 8; i++) filas.Add(Fila(new object?[] { i == 0 ? "Estado de cuenta" : null }));
        filas.Add(Fila(Encabezados));
        foreach (var m in movimientos) filas.Add(Fila(m));
        var ms = new MemoryStream();
        // printHeader: false keeps the C0..C10 keys out of the sheet, so row 9 holds the bank's
        // own headers.
        ms.SaveAs(filas, printHeader: false, excelType: ExcelType.XLSX);
        // Rewind so Leer starts at the beginning of the workbook.
        ms.Position = 0;
        return ms;
    }

    [Fact]
    public void Leer_toma_los_movimientos_desde_la_fila_9_y_deja_fuera_los_sin_fecha()
    {
        using var libro = Libro(
            new object?[] { new DateTime(2025, 3, 3), "REF1", "EXT", "LEY", "123", "DEPOSITO SPEI", null, 1500.50m, 9500.50m, "CLIENTE SA", "RASTREO1" },
            new object?[] { null, "", "", "", "", "TOTALES", 10m, 20m, null, "", "" });

        // The TOTALES row has amounts but no date, so it is dropped and its 10 and 20 add to
        // nothing.
        var filas = EstadoBancoExcel.Leer(libro);

        var fila = Assert.Single(filas);
        Assert.Equal(new DateTime(2025, 3, 3), fila.Fecha);
        Assert.Equal("DEPOSITO SPEI", fila.Concepto);
        Assert.Equal(1500.50m, fila.Abonos);
        Assert.Null(fila.Cargos);
        Assert.Equal("RASTREO1", fila.ClaveRastreo);
        // Abonos sums credits of the kept rows only: 1500.50.
        Assert.Equal(1500.50m, EstadoBancoReglas.Abonos(filas));
    }

    [Fact]
    public void Un_importe_que_no_es_numero_se_explica_con_fila_y_columna()
    {
        using var libro = Libro(new object?[] { new DateTime(2025, 3, 3), "R", "", "", "", "PAGO", "abc", null, null, "", "" });

        // A non-numeric amount makes MiniExcel throw ExcelInvalidCastException. MensajeDe turns
        // that into a message quoting the bad value and returns null for other exception types.
        var ex = Assert.ThrowsAny<Exception>(() => EstadoBancoExcel.Leer(libro));

        var mensaje = EstadoBancoExcel.MensajeDe(ex);
        Assert.IsType<ExcelInvalidCastException>(ex);
        Assert.NotNull(mensaje);
        Assert.Contains("\"abc\"", mensaje);
        Assert.Null(EstadoBancoExcel.MensajeDe(new InvalidOperationException()));
    }

    /// <summary>
    /// RevisarArchivo returns null when the upload passes. The extension is compared without regard
    /// to case, and a length of exactly MaxBytes is allowed while one byte more is not.
    /// </summary>
    [Theory]
    [InlineData("edo.xlsx", 0L, "El archivo está vacío.")]
    [InlineData("edo.xls", 100L, EstadoBancoReglas.MensajeNoEsXlsx)]
    [InlineData("edo.XLSX", EstadoBancoReglas.MaxBytes + 1, "El archivo es demasiado grande (máximo 10 MB).")]
    [InlineData("edo.xlsx", EstadoBancoReglas.MaxBytes, null)]
    public void RevisarArchivo_filtra_vacio_extension_y_tamano(string nombre, long longitud, string? esperado)
        => Assert.Equal(esperado, EstadoBancoReglas.RevisarArchivo(nombre, longitud));

    [Fact]
    public void EsXlsx_exige_la_firma_zip()
    {
        // EsXlsx needs the four-byte ZIP local-header signature; other leading bytes or only two
        // bytes fail.
        Assert.True(EstadoBancoReglas.EsXlsx(new byte[] { 0x50, 0x4B, 3, 4, 0 }));
        Assert.False(EstadoBancoReglas.EsXlsx(new byte[] { 0xD0, 0xCF, 0x11, 0xE0 }));
        Assert.False(EstadoBancoReglas.EsXlsx(new byte[] { 0x50, 0x4B }));
    }

    [Fact]
    public void ParaGuardar_recorta_al_ancho_de_las_columnas_y_pone_cero_en_importes_vacios()
    {
        var fila = new EstadoCuentaFila { Fecha = new DateTime(2025, 1, 2), Concepto = new string('x', 250), Referencia = null! };

        // Concept is cut to 200 characters, a null reference becomes "", a null charge becomes 0
        // and the uploading user is stamped on the record.
        var m = EstadoBancoReglas.ParaGuardar(fila, "ana");

        Assert.Equal(200, m.Concepto.Length);
        Assert.Equal("", m.Referencia);
        Assert.Equal(0m, m.Cargos);
        Assert.Equal("ana", m.UsuarioCarga);
    }

    [Fact]
    public void SaldoInicial_usa_el_escrito_o_el_renglon_de_saldo_inicial()
    {
        var filas = new[] { new EstadoCuentaFila { Concepto = "Saldo inicial", Saldo = 800m } };

        // A typed opening balance of 0 means none was given, so the Saldo of the "Saldo inicial"
        // row is used; a non-zero typed value wins.
        Assert.Equal(800m, EstadoBancoReglas.SaldoInicial(0m, filas));
        Assert.Equal(5m, EstadoBancoReglas.SaldoInicial(5m, filas));
    }

    [Fact]
    public void Los_duplicados_son_los_leidos_menos_los_insertados()
    {
        // Omitted duplicates are derived as read minus inserted: 5 − 3 = 2.
        Assert.Equal("✅ Se insertaron 3 movimientos correctamente. (2 omitidos por ya existir.)", EstadoBancoReglas.MensajeExito(5, 3));
        Assert.EndsWith("Duplicados: 2", EstadoBancoReglas.Detalle("/tmp/x/edo.xlsx", 5, 3));
    }
}
