/*
 * Members of ComprasFlujoController that the CfdisPendientes piece (pending CFDIs, SAT look-ups, open orders,
 * dashboard) calls and that stand in no piece, written from its calls: the per-request connection
 * on the controller's connection string, the company RFC (AddEmpresaRfc), and the UUID reads over
 * the compile-only holder ComprasFlujoOcFacturasSql (their statements are not in the source).
 */
using System.Security.Claims;
using System.Text.RegularExpressions;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController
{
    private ConexionPorUsuario _conexiones => new(_connectionString);

    private sealed class ConexionPorUsuario(string cs)
    {
        /// <summary>Conexión abierta a la base de la empresa para la petición del usuario.</summary>
        public async Task<SqlConnection> GetConnectionAsync(ClaimsPrincipal usuario)
        {
            var db = new SqlConnection(cs);
            await db.OpenAsync();
            return db;
        }
    }

    private static Task<string> ObtenerRfcContribuyenteAsync(SqlConnection db) => AddEmpresaRfc(db);

    private static async Task<HashSet<string>> ObtenerUuidsFacturasAsync(SqlConnection db, List<long> ids) =>
        (await db.QueryAsync<string>(ComprasFlujoOcFacturasSql.UuidsDeFacturas, new { ids }))
            .Where(u => !string.IsNullOrWhiteSpace(u)).Select(u => u.Trim().ToUpperInvariant()).ToHashSet();

    private static Task<int> ContarUsosUuidAsync(SqlConnection db, string uuid, long docPropio, long finOpPropio) =>
        db.ExecuteScalarAsync<int>(ComprasFlujoOcFacturasSql.UsosUuid, new { uuid, docPropio, finOpPropio });

    private static readonly Regex _uuidEnTexto = new(@"[0-9A-Fa-f]{8}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{12}", RegexOptions.Compiled);

    /// <summary>UUID del CFDI en la ruta de su PDF (el nombre del archivo lo lleva); "" si no hay.</summary>
    private static string ExtraerUuidDesdeRuta(string? ruta) =>
        string.IsNullOrWhiteSpace(ruta) ? "" : ExtraerUuidDesdeOrigen(Path.GetFileName(ruta.Replace('\\', '/')));

    /// <summary>Primer UUID que aparece en el texto de referencia, en mayúsculas; "" si no hay.</summary>
    private static string ExtraerUuidDesdeOrigen(string? texto)
    {
        var m = _uuidEnTexto.Match(texto ?? "");
        return m.Success ? m.Value.ToUpperInvariant() : "";
    }
}
