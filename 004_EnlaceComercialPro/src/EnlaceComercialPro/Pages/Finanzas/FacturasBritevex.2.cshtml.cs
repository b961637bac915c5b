/*
 * Backs a Razor page whose GET request renders without loading data.
 */
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.RazorPages;

namespace EnlaceComercialPro.Pages.Finanzas;

public class FacturasBritevexModel : PageModel
{
    public void OnGet()
    {
    }
}
