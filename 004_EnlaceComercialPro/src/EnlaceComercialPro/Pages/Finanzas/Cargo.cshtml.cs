/*
 * Page model whose GET handler does nothing, so the page renders with no model data.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;

namespace EnlaceComercialPro.Pages.Finanzas
{
    public class CargoModel : PageModel
    {
        public void OnGet()
        {
        }
    }
}
