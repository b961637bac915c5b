/*
 * The quotations controller's CRM reads and writes in the form it calls them (extensions on the
 * connection), over CotizacionesDatos.
 */
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Datos;

public static class CotizacionesDatosExtensions
{
    public static Task<IEnumerable<MapeoRowDto>> BuscarMapeosAsync(this IDbConnection db, string empresa, string[] claves)
        => CotizacionesDatos.MapeoAsync(db, empresa, claves);

    public static Task GuardarMapeoAsync(this IDbConnection db, string empresa, string clave, int productId, string? codigo, string? nombre, string usuario)
        => CotizacionesDatos.GuardarMapeoAsync(db, empresa, clave, productId, codigo!, nombre!, usuario);

    public static Task<CotizacionesDatos.InfoEnvio?> ObtenerInfoEnvioAsync(this IDbConnection db, int idCotizacion)
        => CotizacionesDatos.InfoEnvioAsync(db, idCotizacion);
}
