/*
 * Builds purchase-order PDFs in memory and checks what OrdenCompraPdfParser reads from them. Text
 * is placed by coordinates, with each row at a y position and each cell at an x position, so the
 * test can lay out a header, a table of lines and totals that the parser must put back together.
 * One test checks the order number, the lines, the subtotal and that the totals agree; the other
 * checks that bytes that are not a PDF raise InvalidDataException.
 */
using EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;
using UglyToad.PdfPig.Content;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;

namespace EnlaceComercialPro.Tests.Ventas;

public class OrdenCompraPdfTests
{
    /// <summary>
    /// Each cell is split on spaces and each word is drawn on its own at 9 points, 60 points right
    /// of the word before it. For example, "ORDEN DE COMPRA: 4500123" at x 40 puts its words at 40,
    /// 100, 160 and 220, so the parser sees separate words and must group them by position.
    /// </summary>
    private static MemoryStream Pdf(params (double y, (double x, string t)[] celdas)[] renglones)
    {
        var b = new PdfDocumentBuilder();
        var f = b.AddStandard14Font(Standard14Font.Helvetica);
        var p = b.AddPage(PageSize.A4);
        foreach (var (y, celdas) in renglones)
            foreach (var (x, t) in celdas)
                foreach (var (w, i) in t.Split(' ').Select((w, i) => (w, i)))
                    p.AddText(w, 9, new PdfPoint(x + i * 60, y), f);
        // A MemoryStream built on a byte array starts at position 0, ready for the parser.
        return new MemoryStream(b.Build());
    }

    [Fact]
    public void UnaOcEnPdfDaEncabezadoLineasYTotalesQueCuadran()
    {
        using var pdf = Pdf(
            (780, new[] { (40d, "ORDEN DE COMPRA: 4500123") }),
            (700, new[] { (40d, "ITEM"), (100d, "DESCRIPCION"), (300d, "CANTIDAD"), (380d, "PRECIO"), (460d, "IMPORTE") }),
            (680, new[] { (40d, "1"), (100d, "TORNILLO"), (300d, "3"), (380d, "10.00"), (460d, "30.00") }),
            (660, new[] { (40d, "2"), (100d, "TUERCA"), (300d, "2"), (380d, "5.00"), (460d, "10.00") }),
            (600, new[] { (380d, "SUBTOTAL"), (460d, "40.00") }),
            (585, new[] { (380d, "IVA"), (460d, "6.40") }),
            (570, new[] { (380d, "TOTAL"), (460d, "46.40") }));

        var oc = OrdenCompraPdfParser.Parse(pdf);

        Assert.Equal("4500123", oc.NumeroOC);
        Assert.Equal(new[] { "TORNILLO", "TUERCA" }, oc.Lineas.Select(l => l.Descripcion));
        Assert.Equal(new[] { 30m, 10m }, oc.Lineas.Select(l => l.Importe));
        Assert.Equal(40m, oc.Subtotal);
        // The lines add to 40.00, and 40.00 plus 6.40 gives the stated 46.40. Observaciones is
        // joined into the failure message so that a mismatch explains itself.
        Assert.True(oc.Cuadra, string.Join(" | ", oc.Observaciones));
    }

    [Fact]
    public void LoQueNoEsPdfSeRechaza()
        => Assert.Throws<InvalidDataException>(() => OrdenCompraPdfParser.Parse(new MemoryStream("hola"u8.ToArray())));
}
