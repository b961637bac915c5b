/*
 * Steps the mail-entry pieces of BuzonOCService (.BusquedaYEliminacion: product search, delete mark and the mail's CFDI
 * values; .AprobarRechazar: approve and reject) call by name and that stood nowhere, written from those calls:
 * joins to the Ventas data classes and to the other pieces' members where they hold the step, the
 * rest over the compile-only holder SqlEBOCorreo (their statements are not in the source).
 */
using System.Text.RegularExpressions;
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public partial class BuzonOCService
    {
        private IConnectionStringAccessor _adm => _cs;
        private IConnectionStringAccessor _conexiones => _cs;

        private static Regex UsoRe => CatalogosCfdi.UsoRe;

        private static string? ValidarCfdi(string? metodo, string? forma, string? uso) => CatalogosCfdi.Validar(metodo, forma, uso);

        private static string? Truncar(string? s, int n) => Cortar(s, n);

        private static Task<IEnumerable<BuzonProducto>> ConEsquemaAsync(SqlConnection c, string q, string like) =>
            BuzonOCHomologacionDatos.ProductosALaVentaAsync(c, q, like);

        private static async Task<bool> TablaExisteAsync(SqlConnection c, SqlTransaction? tx) =>
            await c.ExecuteScalarAsync<int?>(SqlEBOCorreo.TablaCorreo, transaction: tx) == 1;

        private static Task AsegurarEliminacionAsync(SqlConnection c, int idEntrante) =>
            c.ExecuteAsync(SqlEBOCorreo.AsegurarEliminacion, new { id = idEntrante });

        private static Task<int> EliminarAsync(SqlConnection c, int idEntrante, string? motivo, string? usuario) =>
            c.ExecuteAsync(SqlEBOCorreo.MarcarEliminado, new { id = idEntrante, motivo, usuario });

        private static Task<(string Metodo, string Forma, string Uso, string Origen)> ObtenerCfdiBaseAsync(SqlConnection c, int idEntrante) =>
            c.QueryFirstOrDefaultAsync<(string, string, string, string)>(SqlEBOCorreo.CfdiBase, new { id = idEntrante });

        private static Task<(string? Metodo, string? Forma, string? Uso)> ObtenerCfdiExtrasAsync(SqlConnection c, int idEntrante) =>
            c.QueryFirstOrDefaultAsync<(string?, string?, string?)>(SqlEBOCorreo.CfdiExtras, new { id = idEntrante });

        private static Task<long?> ConsultarIdPedidoAsync(SqlConnection c, int idEntrante, SqlTransaction tx) =>
            c.ExecuteScalarAsync<long?>(SqlEBOCorreo.IdPedido, new { id = idEntrante }, tx);

        private Task RegistrarBitacoraAsync(SqlConnection c, int idEntrante, string accion, string? detalle, string? usuario, SqlTransaction? tx) =>
            AuditarAsync(c, idEntrante, accion, detalle, usuario, tx);

        // ---- aprobar / rechazar (.AprobarRechazar) ----
        private static Task<bool> TieneEsquemaAprobacionAsync(SqlConnection c, SqlTransaction? tx) => ExisteSchemaAsync(c, tx);

        private static Task<bool> EstaSincronizadoAsync(SqlConnection c, SqlTransaction? tx) => BuzonDisponibleAsync(c, tx);

        /// <summary>Aprueba la entrada si está en un estado que se puede aprobar (la misma regla que la factura).</summary>
        private static Task<int> MarcarAprobadoAsync(SqlConnection c, int idEntrante, string? usuario) =>
            c.ExecuteAsync(
                "UPDATE dbo.BuzonEntrante SET Estado = @a, ApprovedBy = @u, FechaAprobacion = GETDATE() WHERE BuzonEntranteID = @id " +
                "AND Estado IN (@p, @ia, @ip, @pv);",
                new { a = BuzonEstados.Aprobada, u = usuario, id = idEntrante, p = BuzonEstados.Pendiente, ia = BuzonEstados.IaAmbigua, ip = BuzonEstados.Incompleta, pv = BuzonEstados.PendienteValidacion });

        private static async Task<int> MarcarRechazadoAsync(SqlConnection c, int idEntrante, string? motivo, string? usuario) =>
            await BuzonOCDatos.RechazarAsync(c, idEntrante, motivo ?? "", usuario ?? "");

        private static Task<IEnumerable<(int IdEntrante, string CveDocum, string TipoDocto)>> MarcarAprobadosProcesadosAsync(SqlConnection c, bool conEsquema, int? soloId) =>
            c.QueryAsync<(int, string, string)>(SqlEBOCorreo.AprobadosProcesados, new { esquema = conEsquema, id = soloId });

        /// <summary>Tramo de mercancía: un documento con clave y tipo.</summary>
        private static bool EsTramoDocumentoMercancia(string? cveDocum, string? tipoDocto) =>
            !string.IsNullOrWhiteSpace(cveDocum) && !string.IsNullOrWhiteSpace(tipoDocto);
    }
}
