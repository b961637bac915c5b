/*
 * Lets the admin pages (PlataformaPageController, View("Respaldos") and the like) find their views
 * under /Modulos/Plataforma/Views/ and under /Views/EnlaceComercialPro/, the folder of the older
 * page controller whose routes it carries, where the precompiled pages stand.
 */
using Microsoft.AspNetCore.Mvc.Razor;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public class PlataformaViewLocationExpander : IViewLocationExpander
{
    public void PopulateValues(ViewLocationExpanderContext context) { }

    public IEnumerable<string> ExpandViewLocations(ViewLocationExpanderContext context, IEnumerable<string> viewLocations) =>
        context.ControllerName == "PlataformaPage"
            ? viewLocations.Concat(new[] { "/Modulos/Plataforma/Views/{0}.cshtml", "/Views/EnlaceComercialPro/{0}.cshtml" })
            : viewLocations;
}
