using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using Microsoft.AspNetCore.Authorization;

namespace EnlaceComercialPro.Pages.Finanzas
{
    /// <summary>
    /// Requires an authenticated user; GET only renders the view.
    /// </summary>
    [Authorize]
    [EnlaceComercialPro.Filters.RequiresPermission("ComprasXML")]
    [EnlaceComercialPro.Filters.ModuloActivo("MOD_XML_RECIBIDOS")]
    public class SATXMLRecibidosModel : PageModel
    {
        public void OnGet()
        {
        }
    }
}
