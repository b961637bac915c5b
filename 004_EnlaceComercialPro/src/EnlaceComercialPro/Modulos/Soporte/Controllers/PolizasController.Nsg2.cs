/*
 * The helpers the dispatchers nsg.DispatchString (selectors 91, 92) and nsg.diah (selector 1) name
 * on PolizasController, written from those calls. bgck, bgcl and bgcn are the static local
 * functions Esc, Dinero and TipoActividad of ArmarCorreoPoliza (the names follow their order, bgcm
 * being Fila); a local function can't be called from outside its method, so each body stands here.
 */
using System.Globalization;

namespace EnlaceComercialPro.Modulos.Soporte.Controllers
{
    public partial class PolizasController
    {
        internal static string bgck(string? s) => EnlaceComercialPro.Filters.SecurityHelper.SanitizeHtml(string.IsNullOrWhiteSpace(s) ? "—" : s);

        internal static string bgcl(decimal? d) => d.GetValueOrDefault().ToString("C2", CultureInfo.GetCultureInfo("es-MX"));

        internal static string bgcn(string? tp) => string.IsNullOrWhiteSpace(tp) ? "OPERACION" : tp;
    }
}
