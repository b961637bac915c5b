/*
 * Members that FacturasSDKController.TimbrarCartaPorte (the waybill stamping, [NonAction]: POST timbrar is served by
 * TimbradoManual) calls and that no piece declares, written from that caller. The stamping lock uses
 * sp_getapplock as the PDF lock does. The waybill reads (UUID, states, transfer routes, transfer
 * state, cooldown) and the PDF record are not in the source: CartaPorteTimbradoSql is a compile-only
 * stand-in (every member ""), and so is the post-stamp state number of the transfer module
 * (EstadoPostTimbrado.ModuloTraslado, 0); those reads do not run here.
 */
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController
    {
        private static async Task<bool> EsModuloTrasladoAsync(SqlConnection cn, int estado)
            => await cn.ExecuteScalarAsync<int?>(CartaPorteTimbradoSql.EstadoEsTraslado, new { estado }) > 0;

        // Seconds until a waybill started a moment ago may be stamped; 0 when it may be stamped now.
        private static async Task<int> ObtenerSegundosRestantesCooldownAsync(SqlConnection cn, long idCartaPorte)
            => Math.Max(0, await cn.ExecuteScalarAsync<int?>(CartaPorteTimbradoSql.SegundosCooldown, new { idCartaPorte }) ?? 0);

        private async Task GuardarPdfPostTimbradoAsync(long idCartaPorte)
        {
            await using var cn = new SqlConnection(_connectionString);
            await cn.ExecuteAsync(CartaPorteTimbradoSql.GuardarPdf, new { idCartaPorte });
        }
    }

    internal static class RutasAdquisicionRepository
    {
        public static string NombreLockTimbrado(long idCartaPorte) => $"CartaPorte.Timbrar.{idCartaPorte}";

        // Negative when another session is stamping the waybill.
        public static Task<int> AdquirirLockAsync(SqlConnection cn, long idCartaPorte)
            => cn.ExecuteScalarAsync<int>(
                "DECLARE @r int; EXEC @r = sp_getapplock @Resource = @res, @LockMode = 'Exclusive', @LockOwner = 'Session', @LockTimeout = 0; SELECT @r;",
                new { res = NombreLockTimbrado(idCartaPorte) });

        public static Task RelajarLockAsync(SqlConnection cn, long idCartaPorte)
            => cn.ExecuteAsync("EXEC sp_releaseapplock @Resource = @res, @LockOwner = 'Session'", new { res = NombreLockTimbrado(idCartaPorte) });

        public static Task<string?> ObtenerUuidTimbradoAsync(SqlConnection cn, long idCartaPorte)
            => cn.QueryFirstOrDefaultAsync<string?>(CartaPorteTimbradoSql.UuidTimbrado, new { idCartaPorte });

        // (post-stamp state, post-stamp date, API stamp date).
        public static async Task<(int?, DateTime?, DateTime?)> ObtenerEstadosAsync(SqlConnection cn, long idCartaPorte)
            => await cn.QueryFirstOrDefaultAsync<(int?, DateTime?, DateTime?)>(CartaPorteTimbradoSql.Estados, new { idCartaPorte });

        public static Task<int> ContarRutasTrasladoAsync(SqlConnection cn, long idCartaPorte)
            => cn.ExecuteScalarAsync<int>(CartaPorteTimbradoSql.RutasTraslado, new { idCartaPorte });
    }

    internal static class DetalleCartaPorteTmsModule
    {
        internal enum EstadoPostTimbrado { ModuloTraslado = 0 }
    }

    /* Compile-only stand-in: these statements are not in the source; each answers "". */
    internal static class CartaPorteTimbradoSql
    {
        internal static string EstadoEsTraslado => "";
        internal static string SegundosCooldown => "";
        internal static string GuardarPdf => "";
        internal static string UuidTimbrado => "";
        internal static string Estados => "";
        internal static string RutasTraslado => "";
    }
}
