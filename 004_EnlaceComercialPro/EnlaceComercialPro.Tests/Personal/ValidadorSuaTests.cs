/*
 * Builds an IMSS emission workbook in memory with MiniExcel and a one-page SUA PDF with PdfPig. It
 * then checks how EmisionImssParser reads the workbook and how ValidadorSuaService compares the
 * workbook with the PDFs. The workbook has two sheets: a title sheet with the employer
 * registration and monthly period, and an EMA sheet with a header row and two rows for the same
 * NSS. Those two rows drive the per-NSS accumulation that the first test pins down. The validation
 * tests check the same workbook against a PDF with no worker lines and against bytes that are not
 * a PDF.
 */
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.Extensions.Logging.Abstractions;
using MiniExcelLibs;
using UglyToad.PdfPig.Content;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;

namespace EnlaceComercialPro.Tests.Personal;

public class ValidadorSuaTests
{
    private static readonly string[] EncabezadosEma =
    {
        "NSS", "NOMBRE", "DIAS", "SALARIO DIARIO", "CUOTA FIJA", "EXCEDENTE G.M.", "EXCEDENTE O.",
        "PREST. DINERO PATRONAL", "PREST. DINERO OBRERO", "GTOS. MED. PVDO PATRONAL", "GTOS. MED. PVDO OBRERO",
        "RIESGO TRAB.", "INVALIDEZ PATRONAL", "INVALIDEZ OBRERO", "G.P.S.", "TOTAL",
    };

    /// <summary>
    /// Keys each cell C0, C1, … by its position, so every row dictionary keeps its column order;
    /// for example Fila("A","B") gives C0="A", C1="B", and with printHeader off MiniExcel writes
    /// only these values.
    /// </summary>
    private static Dictionary<string, object> Fila(params object[] celdas) =>
        celdas.Select((c, i) => (c, i)).ToDictionary(x => "C" + x.i, x => x.c);

    private static MemoryStream Emision()
    {
        var titulo = new List<Dictionary<string, object>> { Fila("REGISTRO PATRONAL", "Y5412345106"), Fila("PERIODO MENSUAL", "03/2026") };
        // The two EMA rows share one NSS but differ in name case and spacing and in days, salary
        // and total, so the parser test expects them merged into one entry.
        var ema = new List<Dictionary<string, object>>
        {
            Fila(EncabezadosEma),
            Fila("12345678903", "perez  lopez juan", 15, 300, 10, 1, 1, 1, 1, 1, 1, 5, 2, 2, 3, 250),
            Fila("12345678903", "PEREZ LOPEZ JUAN", 16, 320, 10, 1, 1, 1, 1, 1, 1, 5, 2, 2, 3, 260),
        };
        var ms = new MemoryStream();
        // Each dictionary key becomes a sheet name, so the emission title data and the EMA rows
        // land on separately named sheets.
        ms.SaveAs(new Dictionary<string, object> { ["EMISIÓN IMSS"] = titulo, ["Ema Consulta"] = ema }, printHeader: false);
        // Rewinds after writing; otherwise the parser would start reading at the end of the stream
        // and find nothing.
        ms.Position = 0;
        return ms;
    }

    [Fact]
    public void Emision_ema_se_lee_por_hoja_y_acumula_por_nss()
    {
        var e = EmisionImssParser.Parse(Emision(), "emision.xlsx");

        Assert.Equal("Y5412345106", e.RegistroPatronal);
        Assert.Equal("03/2026", e.PeriodoMensual);
        // Assert.Single fails unless both rows were folded into one NSS entry.
        var t = Assert.Single(e.Ema).Value;
        // The expected name is the upper-case, single-spaced form, which the second row already
        // has.
        Assert.Equal("PEREZ LOPEZ JUAN", t.Nombre);
        // Days and total are sums (15+16=31, 250+260=510), while Sdi is the second row's 320
        // rather than 300+320.
        Assert.Equal(31, t.Dias);
        Assert.Equal(320, t.Sdi);
        Assert.Equal(510, t.Total);
        Assert.Equal(4, t.Exc);
    }

    [Fact]
    public void Emision_sin_hojas_ema_ni_eba_se_rechaza()
    {
        var ms = new MemoryStream();
        // A workbook whose only sheet has MiniExcel's default name and holds neither EMA nor EBA
        // data.
        ms.SaveAs(new List<Dictionary<string, object>> { Fila("OTRA", "HOJA") }, printHeader: false);
        ms.Position = 0;
        Assert.Throws<InvalidDataException>(() => EmisionImssParser.Parse(ms, "x.xlsx"));
    }

    private static byte[] Cedula()
    {
        var b = new PdfDocumentBuilder();
        var page = b.AddPage(PageSize.Letter);
        var font = b.AddStandard14Font(Standard14Font.Helvetica);
        // Lines start 740 points up a Letter page and step down 20 each, at x 25 in 10-point
        // Helvetica. The text holds only a title, the period 032026 and the workbook's
        // registration, with no worker rows.
        double y = 740;
        foreach (var l in new[] { "ESTUDIO DE RESUMEN", "PERIODO DE PAGO: 032026", "REGISTRO PATRONAL: Y5412345106" })
        { page.AddText(l, 10, new PdfPoint(25, y), font); y -= 20; }
        return b.Build();
    }

    [Fact]
    public async Task Validar_la_emision_contra_una_cedula_sin_el_trabajador_lo_reporta_solo_en_emision()
    {
        // The second constructor argument is null, so the validation paths these tests take must
        // run without that dependency.
        var v = new ValidadorSuaService(NullLogger<ValidadorSuaService>.Instance, null!);

        // Each PDF is passed as a (bytes, file name) pair, and the section's Archivo echoes that
        // name.
        var r = await v.ValidarAsync(Emision(), "emision.xlsx", new[] { (Cedula(), "ema.pdf") });

        Assert.True(r.Ok);
        Assert.Equal("Y5412345106", r.Registro);
        var s = Assert.Single(r.Secciones);
        Assert.Equal("ema.pdf", s.Archivo);
        // The workbook's worker has no match in the PDF, so it lands in SoloEmision and
        // HayDiferencias turns true while Ok stays true.
        Assert.NotEmpty(s.SoloEmision);
        Assert.True(r.HayDiferencias);
    }

    [Fact]
    public async Task Validar_sin_cedulas_legibles_da_error()
    {
        var v = new ValidadorSuaService(NullLogger<ValidadorSuaService>.Instance, null!);
        // Three bytes that are not a PDF: with no readable PDF the result fails, and a warning
        // names the file that could not be read.
        var r = await v.ValidarAsync(Emision(), "emision.xlsx", new[] { (new byte[] { 1, 2, 3 }, "mala.pdf") });
        Assert.False(r.Ok);
        Assert.Equal("No se pudieron leer las cédulas PDF del SUA.", r.Error);
        Assert.Contains(r.Advertencias, a => a.Contains("mala.pdf"));
    }
}
