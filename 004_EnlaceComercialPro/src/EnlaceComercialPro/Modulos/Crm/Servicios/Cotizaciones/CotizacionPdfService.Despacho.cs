/*
 * Compile-only piece for the five hidden-name members the dispatcher Despacho.DispatchString (selectors
 * 247 to 251) names on CotizacionPdfService, written from those calls. The class holds six text
 * helpers of that shape (local H twice, HBr, Color, NormalizarPlantillaParaScriban,
 * DecodificarExpresiones) and nothing shows which five are meant or in which order, so they answer "".
 */
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones
{
    public partial class CotizacionPdfService
    {
        internal static string cnae(string a) => "";

        internal static string cnaf(string a) => "";

        internal static string cnah(string a) => "";

        internal static string cnaa(string a) => "";

        internal static string cnab(string a) => "";
    }
}
