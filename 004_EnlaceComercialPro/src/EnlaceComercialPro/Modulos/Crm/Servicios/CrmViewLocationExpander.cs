using System.Collections.Generic;
using System.Linq;
using Microsoft.AspNetCore.Mvc.Razor;

namespace EnlaceComercialPro.Modulos.Crm.Servicios;

/// <summary>
/// Adds the CRM view folders to Razor's search path ahead of the default locations.
/// </summary>
public class CrmViewLocationExpander : IViewLocationExpander
{
    /// <summary>
    /// The expanded locations do not depend on any route value, so nothing needs to be added to the
    /// view lookup cache key.
    /// </summary>
    public void PopulateValues(ViewLocationExpanderContext context) { }
    /// <summary>
    /// In Razor's location formats, {1} is the controller name and {0} is the view name. For
    /// example, controller Empresas with view Index is looked up first at
    /// /Views/Crm/Empresas/Index.cshtml, then at /Views/Crm/Shared/Index.cshtml,
    /// and only then in the framework's default folders. The prefix applies to every view lookup in
    /// the application.
    /// </summary>
    public IEnumerable<string> ExpandViewLocations(ViewLocationExpanderContext context, IEnumerable<string> viewLocations)
        => new[] { "/Views/Crm/{1}/{0}.cshtml", "/Views/Crm/Shared/{0}.cshtml" }.Concat(viewLocations);
}
