/*
 * Lets the HR pages (PersonalPageController, View("TableroPersonal") and the like) find their views
 * under /Modulos/Personal/Views/, where the precompiled TableroPersonal and Repse pages stand.
 */
using Microsoft.AspNetCore.Mvc.Razor;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public class PersonalViewLocationExpander : IViewLocationExpander
{
    public void PopulateValues(ViewLocationExpanderContext context) { }

    public IEnumerable<string> ExpandViewLocations(ViewLocationExpanderContext context, IEnumerable<string> viewLocations) =>
        viewLocations.Concat(new[] { "/Modulos/Personal/Views/{0}.cshtml" });
}
