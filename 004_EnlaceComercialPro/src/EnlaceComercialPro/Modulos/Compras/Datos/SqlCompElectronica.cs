/*
 * Compile-only stand-in for SqlCompElectronica, the statements and the tolerance that the AfectarOc piece of
 * ComprasFlujoController (afectar-oc) names: their text and value are not in the source, so every
 * statement is "" and the tolerance 0 (an invoice that differs from its PO is only logged, never
 * adjusted). The methods run those statements with the values as parameters.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras;

internal static class SqlCompElectronica
{
    internal const decimal PlantaZeroReal = 0m;

    private static string UsuarioPlanta => "";
    private static string TotalesOc => "";
    private static string AjustarTotalOc => "";

    /// <summary>El usuario de la sesión tiene acceso a la planta @planta.</summary>
    internal static async Task<bool> UsuarioTienePlanta(SqlConnection db, int planta, decimal tolerancia) =>
        await db.ExecuteScalarAsync<int?>(UsuarioPlanta, new { planta, tolerancia }) > 0;

    /// <summary>(total de la OC, pagado) de la OC de la factura @facId.</summary>
    internal static Task<(decimal, decimal)> ObtenerTotalesOcAsync(SqlConnection db, long facId) =>
        db.QueryFirstOrDefaultAsync<(decimal, decimal)>(TotalesOc, new { facId });

    internal static Task<int> AjustarTotalOcAsync(SqlConnection db, decimal diferencia, decimal totalFactura, long facId, decimal totalOc) =>
        db.ExecuteAsync(AjustarTotalOc, new { diferencia, totalFactura, facId, totalOc });
}
