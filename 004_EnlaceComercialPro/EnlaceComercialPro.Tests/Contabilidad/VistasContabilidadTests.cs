using System.Reflection;
using EnlaceComercialPro.Modulos.Contabilidad.Controllers;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Razor.Hosting;

namespace EnlaceComercialPro.Tests.Contabilidad;

public class VistasContabilidadTests
{
    [Fact]
    public void CadaPaginaDelModulo_TieneSuVistaCompilada()
    {
        var compiladas = typeof(ContabilidadPageController).Assembly
            .GetCustomAttributes<RazorCompiledItemAttribute>().Select(a => a.Identifier).ToHashSet(StringComparer.OrdinalIgnoreCase);
        var c = new ContabilidadPageController(null!, null!);
        var acciones = typeof(ContabilidadPageController).GetMethods(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly)
            .Where(m => m.ReturnType == typeof(IActionResult) && m.GetParameters().Length == 0 && m.Name != nameof(ContabilidadPageController.DescargaSatDireccionVieja));

        Assert.Equal(14, acciones.Count());
        var faltan = acciones.Select(m => ((ViewResult)m.Invoke(c, null)!).ViewName!.TrimStart('~'))
            .Where(v => !compiladas.Contains(v) && v != "/Modulos/Contabilidad/Views/Contabilizacion.cshtml")
            .ToList();

        Assert.Empty(faltan);
    }
}
