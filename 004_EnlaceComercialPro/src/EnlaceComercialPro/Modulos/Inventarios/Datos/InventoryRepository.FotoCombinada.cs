/*
 * The helpers InventoryRepository.SucursalesFotoCombinada.cs (branches and the combined-photo article) calls, written from
 * its calls. The log and movement entries join the class's adjustment log. The source tables of the
 * article, the manual sources, the folio series and the module/folio-type ids are not in the source:
 * the source-table name answers "" (so the build stops with "no disponible"), the ids 0, and the
 * manual-source removal and the folio read do nothing / answer empty.
 */
using System.Data;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

public partial class InventoryRepository
{
    // SqlCommand's own default timeout.
    private const int TimeoutFuenteSegundos = 30;
    private const int IdModuloInventarios = 0;
    private const int IdTipoFolioFotoCombinada = 0;

    /// <summary>Rows of a source table; -1 when the table does not exist.</summary>
    private static async Task<int> ContarFilasFuenteAsync(SqlConnection db, IDbTransaction tran, string fuente, int timeoutSegundos)
    {
        if (await db.ExecuteScalarAsync<int?>("SELECT OBJECT_ID(@fuente)", new { fuente }, tran, timeoutSegundos) == null)
            return -1;
        return await db.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM " + fuente, null, tran, timeoutSegundos);
    }

    private static string ObtenerFuenteArticuloBase(int baseItemId) => "";

    private static Task PrepararTablasFotoCombinadaAsync(SqlConnection db, IDbTransaction tran)
        => AsegurarEstructuraFotoCombinadaAsync(db, tran);

    private static Task EliminarFuentesManualesAsync(SqlConnection db, IDbTransaction tran) => Task.CompletedTask;

    private static Task<(string Prefijo, string Folio)> ObtenerPrefijoFolioAsync(SqlConnection db, int idModulo, int idTipoFolio, int baseItemId, IDbTransaction tran)
        => Task.FromResult(("", ""));

    private Task RegistrarBitacoraAsync(SqlConnection db, IDbTransaction? tran, string? usuario, string accion, string detalle)
        => RegistrarAuditoriaAsync(db, tran, usuario, accion, detalle);

    private Task RegistrarMovimientoAsync(SqlConnection db, IDbTransaction? tran, string accion, string? usuario, int depotId, int tomaId,
        long? documentoId, string? folios, decimal? valor, int? partidas, string? motivo, string? detalle)
        => RegistrarEventoAsync(db, tran, accion, usuario, depotId, tomaId, documentoId, folios, valor, partidas, motivo, detalle);
}
