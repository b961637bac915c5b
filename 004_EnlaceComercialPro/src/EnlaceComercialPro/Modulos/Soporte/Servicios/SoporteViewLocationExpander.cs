/*
 * Puts the module's Vistas folder ahead of Razor's existing view locations, with {0} filled by the
 * view name, so module views win on name clashes.
 */
using Microsoft.AspNetCore.Mvc.Razor;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios;

public class SoporteViewLocationExpander : IViewLocationExpander {
    public void PopulateValues(ViewLocationExpanderContext context) { }

    public IEnumerable<string> ExpandViewLocations(ViewLocationExpanderContext context, IEnumerable<string> viewLocations) {
        return new[] { "/Modulos/Soporte/Views/{1}/{0}.cshtml" }.Concat(viewLocations);
    }
}
