/*
 * The connection call ComprasAddDatos makes for the owned company's RFC, joined to the query that
 * already reads it (TmsConciliacionDatos.RfcEmpresaAsync; "" when none). Its only caller passes
 * empresaId 0: the company the connection points at. Written from its caller.
 */
using System.Data;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

internal static class ConexionComprasExtensions
{
    public static async Task<string?> RfcEmpresaAsync(this IDbConnection db, int empresaId)
        => await EnlaceComercialPro.Modulos.Tms.Datos.TmsConciliacionDatos.RfcEmpresaAsync(db);

    /// <summary>
    /// A purchasing setting read from the module's key/value table (ComprasCfdiRequisitosDatos,
    /// key compared ignoring case, as ComprasFlujoController reads it): on only when its value is "1".
    /// Written from its caller, ComprasCxpDatos.
    /// </summary>
    public static async Task<bool> PorClaveBoolAsync(this IDbConnection db, string clave)
        => (await ComprasCfdiRequisitosDatos.ConfiguracionAsync(db))
            .FirstOrDefault(c => string.Equals(c.Clave, clave, StringComparison.OrdinalIgnoreCase))?.Valor?.Trim() == "1";
}
