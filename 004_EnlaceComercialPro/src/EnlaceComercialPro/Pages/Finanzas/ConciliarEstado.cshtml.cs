/*
 * Page model whose GET handler does nothing, so the page renders with no model data.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;

namespace EnlaceComercialPro.Pages.Finanzas
{
    public class ConciliarEstadoModel : PageModel
    {
        public void OnGet()
        {
        }
    }
}
