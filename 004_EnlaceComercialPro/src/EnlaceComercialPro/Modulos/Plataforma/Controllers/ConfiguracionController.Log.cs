/*
 * The error log the module's ConfiguracionController writes to: the exception with its origin tag,
 * through the program's log (HttpContextRegistro.LogError). Written from its callers.
 */
using EnlaceComercialPro.ExtensionMethods;

namespace EnlaceComercialPro.Modulos.Plataforma.Controllers
{
    public partial class ConfiguracionController
    {
        private void Log(Exception ex, string origen, string mensaje) => HttpContext.LogError(ex, origen, mensaje);
    }
}
