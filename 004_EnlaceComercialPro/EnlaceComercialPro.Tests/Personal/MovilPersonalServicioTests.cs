/*
 * Checks that TextoPdf reads only the first five pages: a six-page PDF with one text line per page
 * gives five lines, including the fifth page's text but not the sixth's.
 */
using EnlaceComercialPro.Modulos.Personal.Servicios;
using UglyToad.PdfPig.Content;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Fonts.Standard14Fonts;
using UglyToad.PdfPig.Writer;

namespace EnlaceComercialPro.Tests.Personal;

public class MovilPersonalServicioTests
{
    [Fact]
    public void El_texto_de_un_documento_subido_desde_la_app_sale_de_sus_primeras_cinco_paginas()
    {
        var b = new PdfDocumentBuilder();
        var font = b.AddStandard14Font(Standard14Font.Helvetica);
        for (var i = 1; i <= 6; i++)
            b.AddPage(PageSize.Letter).AddText($"PAGINA {i}", 12, new PdfPoint(40, 700), font);

        var texto = MovilPersonalServicio.TextoPdf(b.Build());

        Assert.Equal(5, texto.Split('\n', StringSplitOptions.RemoveEmptyEntries).Length);
        Assert.Contains("PAGINA 5", texto);
        Assert.DoesNotContain("PAGINA 6", texto);
    }
}
