/*
 * Assigns the next series and folio for inventory documents, previews a stock-count adjustment,
 * appends audit entries through a stored procedure, and turns the automatic-adjustment trigger on
 * DatAlmaDetGen on or off. Folio assignment runs inside the caller's transaction: it takes an
 * exclusive application lock owned by that transaction, then reads its source rows with update
 * locks, so concurrent callers for the same module wait until commit or rollback. The preview
 * checks that the document belongs to the depot of its stock count before handing off to
 * PreviewAjusteDesdeSPAsync. Trigger changes run in their own transaction and roll back on any
 * failure.
 */
using Dapper;
using Microsoft.Data.SqlClient;
using System;
using System.Data;
using System.Text.Json;
using System.Threading.Tasks;
using SynoBex.Modulos.Inventarios.Datos;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos
{
    public partial class InventoryRepository : IInventoryRepository
    {
        /// <summary>
        /// The series comes from the first source found: a CentrosCosto row for module and depot,
        /// then a CatDocEmision row for moduleId, then one for docTypeId; if none is found, the
        /// series stays empty and the folio is 1. The number is the highest numeric Folio in
        /// DatAlma plus one, left-padded to the width of the highest existing folio. Because the
        /// lock owner is Transaction, a transaction must be active on db.
        /// </summary>
        private static async Task<(string Serie, string proximoFolio)> ObtenSerieFolioAsync(SqlConnection db, IDbTransaction? tran, int moduleId, int depotId, int docTypeId)
        {
            // 0) Serializar asignación de folio (por módulo) dentro de la transacción
            var ok = await ExecAsync(db, tran, $@"
DECLARE @r INT;
EXEC @r = sp_getapplock @Resource = 'IB_FOLIO_{moduleId}', @LockMode = 'Exclusive', @LockOwner = 'Transaction', @LockTimeout = 5000;
IF @r < 0 RAISERROR('No se pudo obtener lock de folio para el módulo.',16,1);", timeoutSeconds: 30);

            if (ok < 0)
                throw new InventarioNegocioException("No se pudo bloquear la asignación de folio.");

            // 1) Centro puntual (prioridad)
            var centro = await db.QueryFirstOrDefaultAsync<(string Serie, long? UltimoFolio)>(@"
SELECT TOP 1 Serie, UltimoFolio
FROM CentrosCosto WITH (UPDLOCK, ROWLOCK)
WHERE ModuloId = @moduleId AND AlmacenId = @depotId;", new { moduleId, depotId }, tran);


            string serie = "";
            int proximoFolio = 1;

            // A CentrosCosto row counts only when UltimoFolio is non-null; a row with a null
            // UltimoFolio falls through to the CatDocEmision lookup, the same as having no row.
            if (centro.UltimoFolio.HasValue)
            {
                serie = centro.Serie ?? "";
                long ultimoFolioPadre = centro.UltimoFolio ?? 1;

                // hijo POR MÓDULO
                var ultimoFolioHijo = await db.QueryFirstOrDefaultAsync<int?>(@"
SELECT MAX(TRY_CONVERT(int, Folio))
FROM DatAlma WITH (UPDLOCK, ROWLOCK)
WHERE ModuloId = @moduleId AND Serie = @prefix;", new { moduleId, prefix = serie }, tran);

                // When the module has no numeric folios in this series, the rows filed under
                // docTypeId in the same series are tried.
                if (ultimoFolioHijo == null)
                {
                    ultimoFolioHijo = await db.QueryFirstOrDefaultAsync<int?>(@"
SELECT MAX(TRY_CONVERT(int, Folio))
FROM DatAlma WITH (UPDLOCK, ROWLOCK)
WHERE ModuloId = @docTypeId AND Serie = @prefix;", new { docTypeId, prefix = serie }, tran);
                }

                // Example: UltimoFolio 120 and a DatAlma maximum of 37 give 38. With no numeric
                // folios under either id, 120 is used as it is, without adding one. TRY_CONVERT
                // returns null for values such as "A12", so they never count toward MAX.
                proximoFolio = ultimoFolioHijo.HasValue ? ultimoFolioHijo.Value + 1 : (int)ultimoFolioPadre;
            }
            else
            {
                // alterno POR MÓDULO
                var alt = await db.QueryFirstOrDefaultAsync<(string SerieLogica, string ProximoFolio)>(@"
SELECT SerieLogica, ProximoFolio
FROM CatDocEmision WITH (UPDLOCK, ROWLOCK)
WHERE ModuloId = @moduleId;", new { moduleId }, tran);

                // Only the presence of ProximoFolio is tested, and its value is not used. The
                // maximum below is taken over all series of the module, not just SerieLogica.
                if (alt.ProximoFolio != null)
                {
                    serie = alt.SerieLogica ?? "";
                    var ultimo = await db.QueryFirstOrDefaultAsync<int?>(@"
SELECT MAX(TRY_CONVERT(int, Folio))
FROM DatAlma WITH (UPDLOCK, ROWLOCK)
WHERE ModuloId = @moduleId;", new { moduleId }, tran);

                    // Example: a maximum of 999 gives 1000; no numeric folios gives 1.
                    proximoFolio = ultimo.HasValue ? ultimo.Value + 1 : 1;
                }
                else
                {
                    // docgeneral POR DOCTYPE
                    var dg = await db.QueryFirstOrDefaultAsync<(string SerieLogica, string ProximoFolio)>(@"
SELECT SerieLogica, ProximoFolio
FROM CatDocEmision WITH (UPDLOCK, ROWLOCK)
WHERE ModuloId = @docTypeId;", new { docTypeId }, tran);

                    if (dg.ProximoFolio != null)
                    {
                        serie = dg.SerieLogica ?? "";
                        var ultimo = await db.QueryFirstOrDefaultAsync<int?>(@"
SELECT MAX(TRY_CONVERT(int, Folio))
FROM DatAlma WITH (UPDLOCK, ROWLOCK)
WHERE ModuloId = @docTypeId;", new { docTypeId }, tran);

                        proximoFolio = ultimo.HasValue ? ultimo.Value + 1 : 1;
                    }
                    else
                    {
                        proximoFolio = 1;
                    }
                }
            }

            // Respeta el ancho (ceros a la izquierda) del último folio emitido
            string folio = proximoFolio.ToString();

            // Looks up the existing folio with the highest numeric value in this series, first
            // under moduleId and then under docTypeId, only to copy its width.
            string? last = await db.QueryFirstOrDefaultAsync<string?>(@"
SELECT TOP (1) Folio = LTRIM(RTRIM(TRY_CONVERT(nvarchar(30), Folio)))
FROM DatAlma WITH (UPDLOCK, ROWLOCK)
WHERE ModuloId = @moduleId AND Serie = @prefix
ORDER BY TRY_CONVERT(int, LEFT(LTRIM(RTRIM(Folio)), 30)) DESC;", new { moduleId, prefix = serie, prevNum = proximoFolio - 1 }, tran);

            if (last == null)
            {
                last = await db.QueryFirstOrDefaultAsync<string?>(@"
SELECT TOP (1) Folio = LTRIM(RTRIM(TRY_CONVERT(nvarchar(30), Folio)))
FROM DatAlma WITH (UPDLOCK, ROWLOCK)
WHERE ModuloId = @docTypeId AND Serie = @prefix
ORDER BY TRY_CONVERT(int, LEFT(LTRIM(RTRIM(Folio)), 30)) DESC;", new { docTypeId, prefix = serie, prevNum = proximoFolio - 1 }, tran);
            }

            // Example: a last folio of "00037" and a new number of 38 give "00038". "1000" after
            // "0999" stays unpadded, and a non-numeric last folio is ignored.
            if (last != null && last.Length > folio.Length && int.TryParse(last, out _))
            {
                folio = folio.PadLeft(last.Length, '0');
            }

            return (serie, folio);
        }

        public async Task<PreviewAjusteInventario> PreviewAjusteInventarioAsync(int documentId)
        {
            // Uses its own connection with no transaction, so null is passed as tran to
            // PreviewAjusteDesdeSPAsync.
            using var db = new SqlConnection(_connIBC);
            await db.OpenAsync();
            // The depot is read from the DatAlmaDetGenInv count row. The next query then requires
            // that the DatAlmaDetGen header with the same id sit in that same depot.
            var depotId = await db.QueryFirstOrDefaultAsync<int?>(@"
SELECT TOP (1) i.AlmacenId
FROM DatAlmaDetGenInv i
WHERE i.DatAlmaDetGenID = @documentId;", new { documentId });

            if (depotId == null)
                throw new InventarioNegocioException("No se encontró el IB de la toma de inventario.");

            var existe = await db.ExecuteScalarAsync<int?>(@"
SELECT TOP (1) 1
FROM DatAlmaDetGen
WHERE DatAlmaDetGenID = @documentId AND AlmacenId = @DepotID;", new { documentId, DepotID = depotId.Value });

            if (existe == null)
                throw new InventarioNegocioException("El documento no corresponde al almacén de la toma de inventario.");

            return await PreviewAjusteDesdeSPAsync(db, null, documentId, depotId.Value);
        }

        /// <summary>
        /// Appends one audit row through sp_Sistema_AccionProcesos_Append. When tran is given, the
        /// entry commits or rolls back together with the surrounding work.
        /// </summary>
        private async Task AppendSistemaAccionAsync(
            SqlConnection db,
            IDbTransaction? tran,
            string usuario,
            string accion,
            int depotId,
            int tomaId,
            long? documentId,
            string? folios,
            decimal? valor,
            int? partidas,
            string? motivo,
            string? detalle)
        {
            // Optional texts that are null or whitespace are sent as NULL; the rest pass through
            // Cut with limits of 50, 500, 80, 300 and 45. valor is rounded to two decimals with
            // decimal.Round's default to-even rule, so 12.345 becomes 12.34. The client IP is
            // obtained here rather than passed in.
            await db.ExecuteAsync(@"
EXEC dbo.sp_Sistema_AccionProcesos_Append
    @Usuario = @usuario,
    @Accion = @accion,
    @AlmacenId = @depotId,
    @TomaId = @tomaId,
    @DocumentId = @documentId,
    @Folios = @folios,
    @Valor = @valor,
    @Partidas = @partidas,
    @Motivo = @motivo,
    @Detalle = @detalle,
    @Ip = @ip;",
                new
                {
                    usuario = Cut(usuario, 50),
                    accion,              // 'CONSULTA' / 'EXPORT'
                    depotId,
                    tomaId,
                    documentId,
                    folios = string.IsNullOrWhiteSpace(folios) ? null : Cut(folios, 500),
                    valor = valor is null ? (decimal?)null : decimal.Round(valor.Value, 2),
                    partidas,
                    motivo = string.IsNullOrWhiteSpace(motivo) ? null : Cut(motivo, 80),
                    detalle = string.IsNullOrWhiteSpace(detalle) ? null : Cut(detalle, 300),
                    ip = Cut(GetClientIp(), 45)
                },
                transaction: tran);
        }

        public async Task SetInvAutoAjustarIBCAsync(bool enable)
        {
            // The installation check runs before any connection is opened, so a missing trigger
            // ends in a user-visible exception with nothing changed.
            var (installed, _) = await IsTriggerInstalledAndEnabledAsync();
            if (!installed)
                throw new InventarioNegocioException("Falta instalar el trigger dbo.tr_IBC_AjustarInventarioPorExistencias en IBCDIFARADM.", true);

            using var db = new SqlConnection(_connIBC);
            await db.OpenAsync();

            // The session context, the status query and the ALTER share this transaction, so a
            // failure at any step undoes the earlier ones.
            using var tran = db.BeginTransaction();
            try
            {
                // Permite escribir en tablas protegidas sin borrar el trigger
                var bypass = await ExecAsync(db, tran, "EXEC sys.sp_set_session_context @key=N'IB_BYPASS', @value=1;", timeoutSeconds: 30);
                if (bypass < 0)
                    throw new InventarioNegocioException("No se pudo preparar la sesión para modificar el trigger.");

                if (enable)
                {
                    // Enabling issues the ALTER without first reading the current state.
                    await db.ExecuteAsync(
                        "ALTER TABLE dbo.DatAlmaDetGen ENABLE TRIGGER tr_IBC_AjustarInventarioPorExistencias;",
                        transaction: tran);
                }
                else
                {
                    // Solo deshabilita si aún no lo está
                    var yaDeshabilitado = await db.ExecuteScalarAsync<int>(@"
SELECT COUNT(1)
FROM sys.triggers
WHERE name = 'tr_IBC_AjustarInventarioPorExistencias' AND is_disabled = 1;",
                        transaction: tran);

                    if (yaDeshabilitado == 0)
                    {
                        await db.ExecuteAsync(
                            "ALTER TABLE dbo.DatAlmaDetGen DISABLE TRIGGER tr_IBC_AjustarInventarioPorExistencias;",
                            transaction: tran);
                    }
                }

                tran.Commit();
            }
            catch
            {
                // Rollback followed by a bare throw hands the original exception and stack to the
                // caller.
                tran.Rollback();
                throw;
            }
        }
    }
}
