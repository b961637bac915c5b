using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;
using Microsoft.AspNetCore.Authorization;

namespace EnlaceComercialPro.Pages.Finanzas
{
    /// <summary>
    /// Requires an authenticated user; GET only renders the view.
    /// </summary>
    [Authorize]
    public class SATXMLRecibidosModel : PageModel
    {
        public void OnGet()
        {
        }
    }
}
