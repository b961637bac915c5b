/*
 * Checks that every Personal page view is compiled into the application assembly at the path
 * PersonalViewLocationExpander produces. The expander is asked for its locations with a null
 * context and no incoming locations, and Single requires exactly one format string back. Each view
 * name, subfolders included, is formatted into that string and looked up among the compiled Razor
 * item identifiers, compared without regard to case.
 */
using Microsoft.AspNetCore.Razor.Hosting;

namespace EnlaceComercialPro.Tests.Personal;

public class VistasPersonalTests
{
    [Fact]
    public void Cada_vista_de_las_paginas_de_personal_esta_compilada_donde_la_busca_el_expansor()
    {
        var rutas = new RazorCompiledItemLoader()
            .LoadItems(typeof(EnlaceComercialPro.Modulos.Personal.Controllers.PersonalPageController).Assembly)
            .Select(i => i.Identifier)
            .ToHashSet(StringComparer.OrdinalIgnoreCase);
        var formato = new EnlaceComercialPro.Modulos.Personal.Servicios.PersonalViewLocationExpander()
            .ExpandViewLocations(null!, Array.Empty<string>()).Single();

        foreach (var vista in new[] { "Empleados", "ExpedientesPersonal", "ExpedientesPersonalFicha", "TableroPersonal",
                     "CentrosTrabajo", "Repse", "SincroniaPersonal", "SincronizacionBritevex", "Asistencia", "Prestaciones",
                     "MovimientosImss", "Reportes/ConstanciasIdsePage", "ValidadorSua/Index" })
            Assert.Contains(string.Format(formato, vista), rutas);
    }
}
