/*
 * Piece of TmsService with the route lookups of the Carta Porte route tariff
 * (CartaPorteController.RutaTarifa): the grouping code of the destination, the high-sierra postal
 * codes and the provider's kilometres. Written from their caller over the connection it gives;
 * the statements are not in the source (CartaPorteSql answers ""), so they do not run here.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public sealed partial class TmsService
{
    /// <summary>Código de agrupación (CONSOLIDADO_VALORES) del CP y sus colonias; null si no hay.</summary>
    public async Task<string?> ObtenerCodigoAgrupacionAsync(SqlConnection cn, string cpOrigen, string cpDestino, string[] colonias)
    {
        var cols = colonias.Where(c => !string.IsNullOrWhiteSpace(c)).Select(c => c.Trim()).ToArray();
        var codigo = await cn.ExecuteScalarAsync<string?>(CartaPorteSql.CodigoAgrupacion,
            new { cpOrigen, cpDestino, colonias = cols.Length == 0 ? new[] { "" } : cols });
        return string.IsNullOrWhiteSpace(codigo) ? null : codigo.Trim();
    }

    public async Task<HashSet<string>> ObtenerCpsAltaSierraAsync(SqlConnection cn)
        => (await cn.QueryAsync<string>(CartaPorteSql.CpsAltaSierra))
            .Where(c => !string.IsNullOrWhiteSpace(c)).Select(c => c.Trim()).ToHashSet(StringComparer.Ordinal);

    /// <summary>Kilómetros del proveedor entre los dos CP; null si la ruta no los tiene.</summary>
    public async Task<decimal?> ObtenerKmRutaAsync(SqlConnection cn, string cpOrigen, string cpDestino)
        => await cn.ExecuteScalarAsync<decimal?>(CartaPorteSql.KmRuta, new { cpOrigen, cpDestino });
}
