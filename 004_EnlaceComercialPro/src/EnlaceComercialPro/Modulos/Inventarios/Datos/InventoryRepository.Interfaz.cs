/*
 * The members of IInventoryRepository that the other parts of the class hold under other names or
 * argument orders, joined here (the trigger switch and the adjustment preview come from the piece in
 * SynoBex/Modulos/Inventarios/Datos/InventoryRepository.SerieFolio.cs), and the helpers and row shapes those
 * parts call. The global inventory reads build on SQL_PROD_BASE / SQL_CURR; the count session rows
 * live in dbo.INV_Toma.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using Microsoft.Data.SqlClient;
using SynoBex.Modulos.Inventarios.Datos;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

public partial class InventoryRepository : IInventoryRepository
{
    /// <summary>
    /// Maps the inventory interface's entry points onto the class's internal methods, mostly by
    /// reordering arguments. It also holds the SQL text, lock names, text helpers and row shapes
    /// those methods share. The paged global read builds one FROM/WHERE text and reuses it for both
    /// the count and the page query, so the total matches the page's filter. Starting a count
    /// session resolves the branch's depot first. Then, inside one transaction, it checks for an
    /// open session on that depot, inserts the new one and logs it, committing both together. Table
    /// setup runs once per connection string and is remembered in _tablasInicializadas.
    /// </summary>
    private const int TimeoutBloqueoMs = 15000;
    private const int MaxLongitudMotivo = 500;
    // The trigger that SetInvAutoAjustarIBCAsync (InventoryRepository.SerieFolio.cs of SynoBex) switches.
    private const string TRIGGER_AJUSTE = "tr_IBC_AjustarInventarioPorExistencias";

    private const string SQL_DEPOT_POR_SUCURSAL = "SELECT TOP 1 DepotID FROM dbo.INV_SucursalDepot WHERE SucursalID = @sucursalId";

    /// <summary>
    /// The one-row derived table keeps the LEFT JOIN from returning nothing, so the query always
    /// yields a row: Installed 0 and Enabled 0 when the trigger is absent, or 1 and 0 when it
    /// exists but is disabled.
    /// </summary>
    private const string SQL_TRIGGER_STATE = @"
        SELECT CASE WHEN t.object_id IS NULL THEN 0 ELSE 1 END AS Installed,
               CASE WHEN t.object_id IS NOT NULL AND t.is_disabled = 0 THEN 1 ELSE 0 END AS Enabled
        FROM (SELECT 1 AS x) d
        LEFT JOIN sys.triggers t ON t.name = '" + TRIGGER_AJUSTE + "'";

    /// <summary>
    /// The parameter is matched against either the setting key or the setting name, and the first
    /// row found is taken.
    /// </summary>
    private const string SQL_COSTO_PROMEDIO = @"
        SELECT TOP 1 PlhSettingValue FROM dbo.orgParametersDetailMenu WITH(NOLOCK)
        WHERE PlhSettingKey = @c OR PlhSettingName = @c";

    private const string SQL_BITACORA_INSERT = @"
        INSERT INTO dbo.ECP_InventarioTomaBitacora (Usuario, Accion, Ip, Detalle)
        VALUES (@usuario, @accion, @ip, @detalle)";

    public Task<ResultadoAplicarInventario> AplicarInventarioFisicoAsync(AplicarInventarioParams p, Func<AjusteBridgeRequest, Task<AjusteBridgeResult>> enviarAjuste)
        => AplicarDiferenciasInventarioAsync(p, enviarAjuste);

    public Task<ResultadoCancelarToma> CerrarInventarioFisicoAsync(int sucursalId, string usuario, string motivo)
        => CancelarTomaAsync(sucursalId, usuario, motivo);

    /// <summary>
    /// The arguments are passed on in a different order: modo moves ahead of usuario and the key
    /// goes last.
    /// </summary>
    public Task<ResultadoInyeccionConteo> InyectarConteoInventarioAsync(int documentId, List<ConteoItemDto> items, string usuario, string idempotencyKey, string modo)
        => InyectarConteoAsync(documentId, items, modo, usuario, idempotencyKey);

    public async Task<(bool Instalado, bool Habilitado)> IsTriggerInstalledAndEnabledAsync()
        => await IsTriggerInstalledAndEnabledDetailAsync();

    public async Task<IEnumerable<InventarioGlobalItem>> GetInventarioGlobalAsync(IReadOnlyCollection<int>? depots = null)
    {
        // A null list means every depot, but an empty list means none, so it returns at once
        // without opening a connection.
        if (depots != null && depots.Count == 0) return Array.Empty<InventarioGlobalItem>();
        var parametros = new DynamicParameters();
        parametros.Add("TopN", TOPE_INVENTARIO_GLOBAL);
        using var db = new SqlConnection(_connIBC);
        return await db.QueryAsync<InventarioGlobalItem>(
            "SELECT TOP (@TopN) " + SQL_PROD_BASE + " FROM orgProduct p WITH(NOLOCK) LEFT JOIN (" + SQL_CURR + ") q ON q.ProductID = p.ProductID"
            + FiltroDepositos(depots, parametros) + " ORDER BY p.ProductKey, q.DepotID;",
            parametros, commandTimeout: TIMEOUT_LARGO);
    }

    public async Task<(List<InventarioGlobalItem> Items, int Total)> GetInventarioGlobalPaginadoAsync(
        IReadOnlyCollection<int>? depots, int page, int size, string? search)
    {
        // Out-of-range paging is corrected rather than rejected. Page 0 becomes 1 and size 0
        // becomes 1; page 3 with size 20 gives an offset of 40.
        page = Math.Max(1, page);
        size = Math.Clamp(size, 1, PAG_TOPE);
        if (depots != null && depots.Count == 0) return (new List<InventarioGlobalItem>(), 0);
        var parametros = new DynamicParameters();
        parametros.Add("off", (page - 1) * size);
        parametros.Add("size", size);
        // A blank search is sent as NULL, which makes the @like test true for every row. " ab "
        // becomes "%ab%".
        parametros.Add("like", string.IsNullOrWhiteSpace(search) ? null : "%" + search.Trim() + "%");
        // FiltroDepositos always returns a WHERE clause, so the search condition can be appended
        // with AND in every case.
        string desde = " FROM orgProduct p WITH(NOLOCK) LEFT JOIN (" + SQL_CURR + ") q ON q.ProductID = p.ProductID"
            + FiltroDepositos(depots, parametros)
            + " AND (@like IS NULL OR p.ProductKey LIKE @like OR p.ProductName LIKE @like OR p.BarCode LIKE @like)";
        using var db = new SqlConnection(_connIBC);
        // Both queries use the same parameter object and the same FROM/WHERE text, so the total
        // counts exactly the rows being paged.
        int total = await db.ExecuteScalarAsync<int>("SELECT COUNT(*)" + desde, parametros, commandTimeout: TIMEOUT_LARGO);
        var filas = await db.QueryAsync<InventarioGlobalItem>(
            "SELECT " + SQL_PROD_BASE + desde + " ORDER BY p.ProductKey, q.DepotID OFFSET @off ROWS FETCH NEXT @size ROWS ONLY;",
            parametros, commandTimeout: TIMEOUT_LARGO);
        return (filas.ToList(), total);
    }

    private static string FiltroDepositos(IReadOnlyCollection<int>? depots, DynamicParameters parametros)
    {
        if (depots == null) return " WHERE 1 = 1";
        int i = 0;
        foreach (var d in depots) { parametros.Add("DIG" + i, d); i++; }
        return " WHERE q.DepotID IN (" + string.Join(",", depots.Select((d, n) => "@DIG" + n)) + ")";
    }

    /// <summary>
    /// Returns the number of open count sessions on the branch's depots, so any nonzero value means
    /// the warehouse is frozen.
    /// </summary>
    public async Task<int> IsAlmacenCongeladoAsync(int sucursalId)
    {
        using var db = new SqlConnection(_connIBC);
        return await db.ExecuteScalarAsync<int>(
            @"SELECT COUNT(*) FROM dbo.INV_Toma t
              INNER JOIN dbo.INV_SucursalDepot s ON s.DepotID = t.DepotID
              WHERE s.SucursalID = @sucursalId AND t.Estatus = 'ABIERTA'",
            new { sucursalId });
    }

    /// <summary>
    /// Returns the new session id, or 0 when the depot already has an open session. It throws when
    /// the branch has no depot.
    /// </summary>
    public async Task<int> IniciarInventarioFisicoAsync(int sucursalId, string usuario, bool bloqueoEstricto = false)
    {
        await AsegurarTablasInventarioAsync();
        int depotId = await ObtenerDepotIdPorSucursalAsync(sucursalId);
        if (depotId <= 0)
            throw new InventarioNegocioException("No se pudo determinar el almacén de la sucursal.");
        using var db = new SqlConnection(_connIBC);
        await db.OpenAsync();
        using var tran = db.BeginTransaction();
        try
        {
            // UPDLOCK with HOLDLOCK keeps the range locked until the transaction ends, so a
            // concurrent start on the same depot waits here instead of also inserting.
            int? abierta = await db.ExecuteScalarAsync<int?>(
                "SELECT TOP 1 TomaId FROM dbo.INV_Toma WITH (UPDLOCK, HOLDLOCK) WHERE DepotID = @depotId AND Estatus = 'ABIERTA'",
                new { depotId }, tran);
            if (abierta.HasValue) { tran.Rollback(); return 0; }
            int tomaId = await db.ExecuteScalarAsync<int>(
                "INSERT INTO dbo.INV_Toma (DepotID, Estatus) OUTPUT INSERTED.TomaId VALUES (@depotId, 'ABIERTA')",
                new { depotId }, tran);
            // The log entry is written in the same transaction, so the session and its log row are
            // committed or discarded together.
            await RegistrarBitacoraAjusteAsync(db, tran, "INICIAR_TOMA", usuario, depotId, tomaId, null, null, null, null, null,
                bloqueoEstricto ? "Bloqueo estricto" : null);
            tran.Commit();
            return tomaId;
        }
        catch
        {
            // The rollback is wrapped so that a failure while rolling back cannot replace the
            // exception being rethrown.
            try { tran.Rollback(); } catch { }
            throw;
        }
    }

    public Task ToggleTriggerAsync(bool enable) => SetInvAutoAjustarIBCAsync(enable);

    /// <summary>The trigger's body is not in the source: installing answers that it is missing.</summary>
    public async Task InstalarTriggersAsync()
    {
        // Only the installed flag is checked. When the trigger exists the method returns without
        // doing anything, whether or not it is enabled.
        var (instalado, _) = await IsTriggerInstalledAndEnabledDetailAsync();
        if (!instalado)
            throw new InventarioNegocioException("El script del trigger " + TRIGGER_AJUSTE + " no está disponible en esta instalación.", true);
    }

    public Task<PreviewAjusteInventario> PreviewAjusteAsync(int documentId) => PreviewAjusteInventarioAsync(documentId);

    /// <summary>Sucursal del documento de inventario (tipo 20); null si no existe o no es de inventario.</summary>
    public async Task<int?> GetDepotDeDocumentoInventarioAsync(string connectionString, int documentId)
    {
        // An empty or null connection string falls back to the class's own connection.
        using var db = new SqlConnection(string.IsNullOrEmpty(connectionString) ? _connIBC : connectionString);
        // With no matching row the nullable result is null, which covers both a missing document
        // and one of another type.
        return await db.QueryFirstOrDefaultAsync<int?>(
            @"SELECT TOP 1 s.SucursalID
              FROM InvDocumentos d WITH(NOLOCK)
              INNER JOIN dbo.INV_SucursalDepot s ON s.DepotID = d.DepotID
              WHERE d.DocumentID = @documentId AND d.DocumentTypeID = 20",
            new { documentId });
    }

    // ── Nombres que usan las otras partes ──

    private Task<PreviewAjusteInventario> ConstruirPreviewAjusteAsync(SqlConnection db, IDbTransaction? tran, int tomaId, int depotId)
        => ObtenerPreviewAjusteDesdeTomaAsync(db, tomaId, depotId, tran);

    private Task<AjusteBridgeResult> EnviarAjusteAsync(SqlConnection db, Func<AjusteBridgeRequest, Task<AjusteBridgeResult>> enviar,
        AplicarInventarioParams p, int depotId, int tomaId, string tipo, string titulo, List<PreviewAjusteItem> items, decimal valor, AjusteBridgeResult? previoOk)
        => EjecutarAjusteConBitacoraAsync(db, tipo, titulo, p, depotId, tomaId, items, valor, enviar, previoOk);

    private Task<PreviewAjusteInventario> PreviewAjusteDesdeSPAsync(SqlConnection db, IDbTransaction? tran, int documentId, int depotId)
        => ObtenerPreviewAjusteDesdeTomaAsync(db, documentId, depotId, tran);

    /// <summary>
    /// ADO.NET reports -1 rows for statements that affect no rows in the usual sense, so the result
    /// is clamped to never go below zero.
    /// </summary>
    private static async Task<int> ExecAsync(SqlConnection db, IDbTransaction? tran, string sql, int timeoutSeconds)
        => Math.Max(0, await db.ExecuteAsync(sql, null, tran, timeoutSeconds));

    private string Cut(string? texto, int max) => Recortar(texto, max);
    private string? GetClientIp() => ObtenerIPActual();

    private Task<decimal> LoadAjusteUmbralAsync(SqlConnection db, IDbTransaction? tran) => ObtenerUmbralAutorizacionAsync(db, tran);

    private static Task<int> AdquirirBloqueoAsync(SqlConnection db, IDbTransaction tran, string recurso, int timeoutMs)
        => TomarAplicationLockAsync(db, tran, recurso, timeoutMs);

    /// <summary>
    /// The different prefixes keep the apply, session and depot locks apart even for the same
    /// number. Depot 7 gives "InvAplicar:7" and "InvDeposito:7".
    /// </summary>
    private static string NombreCandadoAplicacion(int depotId) => "InvAplicar:" + depotId;
    private static string NombreBloqueoToma(int tomaId) => "InvToma:" + tomaId;
    private static string NombreBloqueoDeposito(int depotId) => "InvDeposito:" + depotId;

    private Task RegistrarBitacoraAsync(SqlConnection db, IDbTransaction? tran, string accion, string? usuario, int depotId, int tomaId,
        long? documentoId, string? folios, decimal? valor, int? partidas, string? motivo, string? detalle)
        => RegistrarBitacoraAjusteAsync(db, tran, accion, usuario, depotId, tomaId, documentoId, folios, valor, partidas, motivo, detalle);

    private Task RegistrarEventoAsync(SqlConnection db, IDbTransaction? tran, string accion, string? usuario, int depotId, int tomaId,
        long? documentoId, string? folios, decimal? valor, int? partidas, string? motivo, string? detalle)
        => RegistrarBitacoraAjusteAsync(db, tran, accion, usuario, depotId, tomaId, documentoId, folios, valor, partidas, motivo, detalle);

    /// <summary>
    /// Audit entries carry depot and session 0 with no document data, and the detail is cut to 1000
    /// characters.
    /// </summary>
    private Task RegistrarAuditoriaAsync(SqlConnection db, IDbTransaction? tran, string? usuario, string accion, string detalle)
        => RegistrarBitacoraAjusteAsync(db, tran, accion, usuario, 0, 0, null, null, null, null, null, Recortar(detalle, 1000));

    private Task RegistrarAuditoriaSeguraAsync(SqlConnection db, IDbTransaction? tran, string? usuario, string accion, string detalle)
        => RegistrarAuditoriaAsync(db, tran, usuario, accion, detalle);

    /// <summary>
    /// Each step is null-conditional, so the result is null when there is no current HTTP request
    /// or no remote address.
    /// </summary>
    private string? ObtenerIPActual() => _httpContextAccessor?.HttpContext?.Connection?.RemoteIpAddress?.ToString();

    /// <summary>
    /// Never returns null: null or empty input gives "", and ("abcdef", 3) gives "abc".
    /// </summary>
    private static string Recortar(string? texto, int max)
        => string.IsNullOrEmpty(texto) ? "" : texto.Length <= max ? texto : texto.Substring(0, max);

    /// <summary>
    /// Trims before cutting, so surrounding spaces do not use up the length limit.
    /// </summary>
    private static string Limpiar(string? texto, int max) => Recortar(texto?.Trim(), max);

    /// <summary>
    /// Lists at most ten codes and reports the rest as a count. Twelve codes give the first ten
    /// joined by ", " followed by " (+2)".
    /// </summary>
    private static string ResumirCodigos(List<string> codigos)
        => string.Join(", ", codigos.Take(10)) + (codigos.Count > 10 ? $" (+{codigos.Count - 10})" : "");

    private async Task AsegurarTablasInventarioAsync()
    {
        // The flag is set only after both scripts have run, so a script that fails is tried again
        // on the next call.
        if (_tablasInicializadas.ContainsKey(_connIBC)) return;
        using var db = new SqlConnection(_connIBC);
        await db.ExecuteAsync(SQL_INIT_TABLES_AJUSTE);
        await db.ExecuteAsync(SQL_INIT_TABLES_IDEMPOTENCIA);
        _tablasInicializadas[_connIBC] = true;
    }

    private Task EnsureReadyAsync() => AsegurarTablasInventarioAsync();
    private Task AsegurarEsquemaAsync() => AsegurarTablasInventarioAsync();

    /// <summary>
    /// The 'SO' type code makes OBJECT_ID match only a sequence object.
    /// </summary>
    private static async Task<bool> ExisteNumeroFolioFiscalESyncAsync(SqlConnection db, IDbTransaction tran)
        => await db.ExecuteScalarAsync<int>("SELECT CASE WHEN OBJECT_ID('dbo.NumeroFolioFiscalESync', 'SO') IS NULL THEN 0 ELSE 1 END", null, tran) == 1;

    private static Task CrearNumeroFolioFiscalESyncAsync(SqlConnection db, IDbTransaction tran)
        => db.ExecuteAsync("CREATE SEQUENCE dbo.NumeroFolioFiscalESync AS bigint START WITH 1 INCREMENT BY 1", null, tran);

    private sealed class AplicacionTomaRow
    {
        public string Accion { get; set; } = "";
        public long? DocumentId { get; set; }
        public string? Folios { get; set; }
        public int Partidas { get; set; }
    }

    private sealed class TomaConteoRow
    {
        public int ProductID { get; set; }
        public string Codigo { get; set; } = "";
        public string Nombre { get; set; } = "";
        public decimal Contado { get; set; }
    }

    private sealed class TomaSistemaRow
    {
        public long LineaTabla { get; set; }
        public int ProductID { get; set; }
        public decimal Qty { get; set; }
    }

    private sealed class TomaProductoMaestrosRow
    {
        public int ProductID { get; set; }
        public string Codigo { get; set; } = "";
        public string Nombre { get; set; } = "";
        public decimal? ValorCat { get; set; }
        public decimal CostPrice { get; set; }
        public decimal? CostoProm { get; set; }
        public decimal? ListaPrecio { get; set; }
    }

    /// <summary>
    /// The column aliases of the code lookup in InyectarConteoAsync fill these properties by name.
    /// The flags stay as int and are compared with 1 there.
    /// </summary>
    private sealed class ProductoFila
    {
        public string Codigo { get; set; } = "";
        public int Prioridad { get; set; }
        public int ProductID { get; set; }
        public int EsServicio { get; set; }
        public int ProductTypeID { get; set; }
        public int UsaLote { get; set; }
        public int UsaSerie { get; set; }
    }
}

/// <summary>Topes de la inyección de conteos (ECP_InventarioTomaLote: IdemKey 64, Usuario 128).</summary>
internal static class ImportacionLimites
{
    /// <summary>
    /// The batch limit applies to the submitted list before blank codes are dropped.
    /// </summary>
    public const int MaxItemsPorConteo = 5000;
    public const int MaxLongitudCodigo = 60;
    public const int MaxLongitudIdempotencyKey = 64;
    public const int MaxLongitudUsuario = 128;
    /// <summary>
    /// This is the wait, in milliseconds, for the depot lock taken while counts are injected.
    /// </summary>
    public const int TimeoutBloqueoMs = 15000;
}
