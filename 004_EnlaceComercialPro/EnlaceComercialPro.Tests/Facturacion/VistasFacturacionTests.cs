/*
 * Loads the compiled Razor items from the assembly of FacturacionController and checks, ignoring
 * case, that each of the four page views is present at its /Modulos/Facturacion/Views path.
 */
using Microsoft.AspNetCore.Razor.Hosting;

namespace EnlaceComercialPro.Tests.Facturacion;

public class VistasFacturacionTests
{
    [Fact]
    public void Cada_vista_que_devuelve_el_modulo_esta_compilada_en_su_ruta()
    {
        var rutas = new RazorCompiledItemLoader()
            .LoadItems(typeof(EnlaceComercialPro.Modulos.Facturacion.Controllers.FacturacionController).Assembly)
            .Select(i => i.Identifier)
            .ToHashSet(StringComparer.OrdinalIgnoreCase);

        foreach (var vista in new[] { "FacturacionPage", "PagosPage", "ReportesPage", "ConvertidorPage" })
            Assert.Contains($"/Modulos/Facturacion/Views/{vista}.cshtml", rutas);
    }
}
