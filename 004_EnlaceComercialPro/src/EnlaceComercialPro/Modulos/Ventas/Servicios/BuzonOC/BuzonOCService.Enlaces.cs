/*
 * Joins of the PO inbox service's pieces: the pieces name the one connection accessor, logger and
 * helper steps under their own names (_adm, _config, _conexionZALSAZO, CadenasConexion, AnotarEventoAsync, ...); here each
 * points at the main piece's member or at the Ventas data class that holds the step. Also the
 * interface members the controllers call under the names the pieces implement them.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Ventas.Datos;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    /// <summary>
    /// Extension that lets code ask the accessor for GetConfiguracion and get back the same string
    /// as GetConexionIBC, so every alias here reaches one database.
    /// </summary>
    internal static class ConexionConfiguracion
    {
        public static string GetConfiguracion(this IConnectionStringAccessor a) => a.GetConexionIBC();
    }

    public partial class BuzonOCService
    {
        /// <summary>Usuario con el que el monitor de correo recibe las OC.</summary>
        internal const string UsuarioDemonio = "BuzonOC.Correo";

        /// <summary>
        /// _config and CadenasConexion both return the injected _cs, so code written against either
        /// name uses the same accessor.
        /// </summary>
        private IConnectionStringAccessor _config => _cs;
        private IConnectionStringAccessor CadenasConexion => _cs;
        /// <summary>
        /// _logger is an alias of _log, so messages written through either name go to one logger.
        /// </summary>
        private ILogger<BuzonOCService> _logger => _log;
        /// <summary>
        /// Returns this service itself, so calls made through _conexionZALSAZO land on this class's
        /// own members.
        /// </summary>
        private BuzonOCService _conexionZALSAZO => this;
        /// <summary>
        /// Each call builds a new, unopened SqlConnection, and the caller owns and disposes it.
        /// </summary>
        private SqlConnection GetConexionZALSAZO() => new(_cs.GetConexionIBC());
        /// <summary>
        /// A new ConexionBuzon is built on every read of Cx; it holds only the accessor, never an
        /// open connection.
        /// </summary>
        private ConexionBuzon Cx => new(_cs);

        private sealed class ConexionBuzon(IConnectionStringAccessor cs)
        {
            /// <summary>
            /// Opens the connection before returning it, so callers can run commands at once;
            /// disposing it falls to the caller.
            /// </summary>
            public async Task<SqlConnection> AbrirAsync()
            {
                var c = new SqlConnection(cs.GetConexionIBC());
                await c.OpenAsync();
                return c;
            }
        }

        /// <summary>
        /// A null, empty or whitespace origin becomes "Sistema"; anything else is trimmed, e.g. "
        /// Correo " gives "Correo".
        /// </summary>
        private static string NormalizarOrigen(string? origen) =>
            string.IsNullOrWhiteSpace(origen) ? "Sistema" : origen.Trim();

        /// <summary>Lectura de la OC con la IA de visión: Ok con la OC leída, Cuota si el servicio
        /// está saturado, Error con el tipo del error en otro caso.</summary>
        private async Task<(EstadoIaOc, OcExtraida?, string?)> IaEncolarOProcesarAsync(byte[] pdf, string archivo)
        {
            try
            {
                // The PDF bytes go to the vision model with the extraction prompt, and the JSON
                // answer is parsed by OrdenCompraPdfParser; a null parse is reported as
                // RespuestaNoValida, not thrown.
                var json = await _ia!.GetVisionCompletionAsync(PromptExtraccionOc, pdf, "application/pdf");
                var oc = OrdenCompraPdfParser.DesdeJsonIa(json);
                return oc == null ? (EstadoIaOc.Error, null, "RespuestaNoValida") : (EstadoIaOc.Ok, oc, null);
            }
            catch (HttpRequestException ex) when ((int?)ex.StatusCode == 429)
            {
                // The exception filter sends only HTTP 429 here, so rate limiting is told apart;
                // any other HTTP error falls to the general catch below.
                return (EstadoIaOc.Cuota, null, "Cuota");
            }
            catch (Exception ex)
            {
                // Every other failure is logged with the file name and returned as Error carrying
                // the exception's type name; nothing is rethrown.
                _log.LogWarning(ex, "Buzón OC: la IA no pudo leer {Arch}", archivo);
                return (EstadoIaOc.Error, null, ex.GetType().Name);
            }
        }

        /// <summary>
        /// Reorders the arguments for FacturarAsync and turns a missing description map into an
        /// empty one. A null cantidadPorLinea makes FacturarAsync bill each line's pending balance,
        /// and a null cfdi makes it load the customer's stored CFDI data.
        /// </summary>
        private Task<BuzonResultadoFactura> FacturarLineasAsync(int idEntrante, IReadOnlyDictionary<int, int> productoPorLinea, IReadOnlyDictionary<int, string>? descripcionPorLinea, string usuario, BuzonCfdi? cfdi, IReadOnlyDictionary<int, decimal>? cantidadPorLinea, int? taxTypeId, bool confirmarPrecios) =>
            FacturarAsync(idEntrante, cantidadPorLinea!, descripcionPorLinea ?? new Dictionary<int, string>(), productoPorLinea, confirmarPrecios, usuario, cfdi!, taxTypeId);

        /// <summary>
        /// Forwards to the RegistrarEventoAsync overload that takes no connection or transaction.
        /// </summary>
        private Task AnotarEventoAsync(int idEntrante, string accion, string? detalle, string? usuario) =>
            RegistrarEventoAsync(idEntrante, accion, detalle, usuario);

        /// <summary>
        /// A null Detalle is stored as an empty string, and the transaction is passed on as given.
        /// </summary>
        private static Task RegistrarAuditoriaAsync(SqlConnection c, BuzonBitacora a, SqlTransaction? tx) =>
            BuzonOCRevisionDatos.InsertarBitacoraAsync(c, a.IdEntrante, a.Usuario, a.Accion, a.Detalle ?? "", tx!);

        /// <summary>
        /// Overload for callers already inside a transaction, such as CrearPedidoDesdeOCAsync; it
        /// hands their connection and transaction to AuditarAsync.
        /// </summary>
        private Task RegistrarEventoAsync(SqlConnection c, int idEntrante, string accion, string? detalle, string? usuario, SqlTransaction? tx) =>
            AuditarAsync(c, idEntrante, accion, detalle, usuario, tx);

        // ---- interfaz que llaman los controladores ----
        public Task<IEnumerable<BuzonProducto>> BuscarProductosAsync(string q) => ObtenerAsync(q);

        public Task<BuzonTablero> TableroAsync(int diasEstancada, int anio = 0, int mes = 0) =>
            ObtenerTableroAsync(diasEstancada, anio, mes);

        public Task<List<BuzonFacturaCandidata>> FacturasCandidatasAsync(int idEntrante) =>
            ListarCandidatasAsync(idEntrante);

        /// <summary>
        /// Deconstructs and rebuilds the tuple, so the named elements from AplicarAsync come back
        /// as the unnamed (bool, string, bool, string) shape.
        /// </summary>
        public async Task<(bool, string, bool, string)> LigarFacturaAsync(int idEntrante, long documentId, string usuario)
        {
            var (ok, mensaje, alTope, numero) = await AplicarAsync(idEntrante, documentId, usuario);
            return (ok, mensaje, alTope, numero);
        }

        /// <summary>Cierra el saldo de la OC sin ligarla a factura; la base rechaza el cierre de una OC
        /// sin saldo por confirmar.</summary>
        public async Task<(bool, string)> CerrarSaldoAsync(int idEntrante, string motivo, string usuario)
        {
            await using var c = new SqlConnection(_cs.GetConexionIBC());
            // A zero row count covers both a missing entry and a close the database refused, and
            // in that case no event is written.
            if (await BuzonOCLigarDatos.CerrarSaldoAsync(c, idEntrante, motivo, usuario) == 0)
                return (false, "La OC no existe o su saldo no se puede cerrar con ese motivo.");
            // The event is recorded only after the update changed a row.
            await RegistrarEventoAsync(idEntrante, "CerrarSaldo", motivo, usuario);
            return (true, null!);
        }

        public async Task<(bool, string)> ReabrirSaldoAsync(int idEntrante, string usuario)
        {
            await using var c = new SqlConnection(_cs.GetConexionIBC());
            // As with closing, a zero row count returns an error and writes no event.
            if (await BuzonOCLigarDatos.ReabrirSaldoAsync(c, idEntrante, usuario) == 0)
                return (false, "Entrada no encontrada");
            await RegistrarEventoAsync(idEntrante, "ReabrirSaldo", null, usuario);
            return (true, null!);
        }

        /// <summary>Entradas que mandó el mismo remitente que la entrada dada (null si no existe).</summary>
        public async Task<EnviadoPorInfo?> EnviadoPorAsync(int beid, string? sku = null)
        {
            await using var c = new SqlConnection(_cs.GetConexionIBC());
            // QueryFirstOrDefaultAsync gives null both for a missing entry and for a null address,
            // and either case returns null.
            var correo = await c.QueryFirstOrDefaultAsync<string?>(
                "SELECT RemitenteCorreo FROM dbo.BuzonEntrante WHERE BuzonEntranteID = @id", new { id = beid });
            if (correo == null) return null;
            // Lists every entry (null filter) and keeps, in memory, those whose sender matches
            // ignoring case; the given entry itself is therefore included.
            var entradas = (await BuzonOCDatos.ListarAsync(c, null))
                .Where(e => string.Equals(e.RemitenteCorreo, correo, StringComparison.OrdinalIgnoreCase)).ToList();
            return new EnviadoPorInfo { IdEntrante = beid, Correo = correo, Sku = sku, Entradas = entradas };
        }

        /// <summary>Cierre manual: la entrada queda RevisadaSinAnexo con su evento en la bitácora.</summary>
        public async Task<CerrarExpedienteResultado?> CerrarRevisadaAsync(int idEntrante, string? motivo, string usuario)
        {
            await using var c = new SqlConnection(_cs.GetConexionIBC());
            var estado = await c.QueryFirstOrDefaultAsync<string?>(
                "SELECT Estado FROM dbo.BuzonEntrante WHERE BuzonEntranteID = @id", new { id = idEntrante });
            // A missing entry returns null, while an entry in a closed state returns a result with
            // Error set and its current Estado.
            if (estado == null) return null;
            var r = new CerrarExpedienteResultado { IdEntrante = idEntrante, Estado = estado };
            // Rechazada, RevisadaSinAnexo and Duplicado are treated as already closed, so nothing
            // is written for them.
            if (estado is BuzonEstados.Rechazada or BuzonEstados.RevisadaSinAnexo or BuzonEstados.Duplicado)
            {
                r.Error = "La entrada no está en un estado de cierre.";
                return r;
            }
            // The state change and activity date are written before the event, as separate
            // commands with no transaction around them.
            await c.ExecuteAsync("UPDATE dbo.BuzonEntrante SET Estado = @e, FechaUltimaActividad = GETDATE() WHERE BuzonEntranteID = @id",
                new { e = BuzonEstados.RevisadaSinAnexo, id = idEntrante });
            await RegistrarEventoAsync(idEntrante, "Revisión manual", motivo, usuario);
            r.Estado = BuzonEstados.RevisadaSinAnexo;
            return r;
        }

        /// <summary>Recalcula el estado de UNA entrada fuera de transacción; null si no existe.</summary>
        public async Task<EnlaceComercialPro.Services.NextIA.ResultadoReconciliacion?> ReconciliarExpedienteAsync(int idEntrante, string usuario)
        {
            await using var c = new SqlConnection(_cs.GetConexionIBC());
            // Opened explicitly because the lookup and the recalculation share this one
            // connection.
            await c.OpenAsync();
            var extras = await BuzonOCLigarDatos.ExtrasListoAsync(c);
            // FirstOrDefault on tuple rows yields a default tuple when nothing comes back, so
            // Entrante equal to 0 is the not-found signal.
            var fila = (await BuzonOCSeguimientoDatos.RecalcularEstadosAsync(c, extras, idEntrante)).FirstOrDefault();
            if (fila.Entrante == 0) return null;
            await RegistrarEventoAsync(idEntrante, "Reconciliar", fila.Motivo, usuario);
            return new EnlaceComercialPro.Services.NextIA.ResultadoReconciliacion { IdEntrante = idEntrante, Estado = fila.Abierto, Motivo = fila.Motivo };
        }

        // ---- tablero ----
        private static Task AseguraSchemaPanelOCAsync(SqlConnection c) => Task.CompletedTask;

        private static Task<IEnumerable<(int IdEntrante, string NumeroOC, string Cliente, int? IdCliente, decimal? TotalOc, string Etapa, DateTime FechaRecepcion)>> ObtenerEntrantesPanelOCAsync(SqlConnection c, DateTime ini) =>
            BuzonOCSeguimientoDatos.EntradasTableroAsync(c, ini);

        private static Task<List<BuzonFacturaSeguimiento>> ObtenerFacturasSeguimientoAsync(SqlConnection c, IEnumerable<int> ids, SqlTransaction? tx) =>
            ConsultarSeguimientoAsync(c, tx, ids);

        // ---- ligar factura (pasos de BuzonOCLigarDatos) ----
        private static Task<bool> EmpresaValidaAsync(SqlConnection c, SqlTransaction? tx) => BuzonDisponibleAsync(c, tx);

        /// <summary>
        /// The lock helper's 1 means acquired and maps to 0; any other value maps to -1, the same
        /// mapping TrySpIdempotenciaLockAsync uses.
        /// </summary>
        private static async Task<int> AdquirirBloqueoAsync(SqlConnection c, string recurso) =>
            await BuzonOCLigarDatos.CandadoSesionAsync(c, recurso) == 1 ? 0 : -1;

        private static Task LiberarBloqueoAsync(SqlConnection c, string recurso) => BuzonOCLigarDatos.LiberarCandadoAsync(c, recurso);

        private static async Task ActualizarSaldosAsync(SqlConnection c, int idEntrante) => await BuzonSql.RecalcularEstadoAsync(c, idEntrante);

        private static async Task<(string? Estado, int? Proveedor)> ObtenerEstadoLoteAsync(SqlConnection c, int idEntrante)
        {
            var e = await BuzonOCLigarDatos.EntradaCandidatasAsync(c, false, idEntrante);
            // An entry with no provider returns (null, null) without reading the staging table.
            if (e.Proveedor == null) return (null, null);
            // The state comes from StrProp6 of the staging row and is null when that row is
            // missing.
            var estado = await c.ExecuteScalarAsync<string?>(
                "SELECT StrProp6 FROM Enlace.dbo.SpRecepDocMsg_Staging_BuzonEntrada WHERE idEntrante=@id", new { id = idEntrante });
            return (estado, e.BussinessEntityId);
        }

        /// <summary>
        /// Returns the document only when it is in the given module, not deleted (a null DeletedOn
        /// and the 1900-01-01 value both count) and not cancelled. The third value joins prefix and
        /// folio, e.g. prefix "A" and folio 15 give "A15". With no match the result is the default
        /// tuple with DocId 0.
        /// </summary>
        private static Task<(long DocId, int? Proveedor, string? Numero)> ObtenerDocumentoAsync(SqlConnection c, long documentId, int mod) =>
            c.QueryFirstOrDefaultAsync<(long, int?, string?)>(
                @"SELECT d.DocumentID, d.BussinessEntityID, ISNULL(d.FolioPrefix,'') + CAST(d.Folio AS VARCHAR(30))
                    FROM Enlace.dbo.DocEnc d
                   WHERE d.DocumentID=@doc AND d.ModuleID=@mod AND ISNULL(d.DeletedOn,'1900-01-01') = '1900-01-01' AND d.CancelledOn IS NULL",
                new { doc = documentId, mod });

        private static Task<int?> ObtenerLoteAplicadoDelDocumentoAsync(SqlConnection c, long documentId) =>
            BuzonOCLigarDatos.EntradaDeLaFacturaAsync(c, documentId);

        private static Task<IEnumerable<(long Renglon, decimal Cantidad, decimal Importe, string Descripcion)>> ObtenerLineasDocumentoAsync(SqlConnection c, long documentId) =>
            BuzonOCLigarDatos.RenglonesFacturaAsync(c, documentId);

        private static Task<IEnumerable<(int Linea, decimal Cantidad, decimal Importe)>> ObtenerLineasSolpedLoteAsync(SqlConnection c, int idEntrante) =>
            BuzonOCLigarDatos.RenglonesEntradaAsync(c, idEntrante);

        private static Task<IEnumerable<BuzonSaldoLinea>> ObtenerSaldosLoteAsync(SqlConnection c, int idEntrante, SqlTransaction? tx) =>
            BuzonOCSeguimientoDatos.SaldoLineasAsync(c, idEntrante, false, tx!);

        private static Task<bool> EsCierreAutomaticoAsync(SqlConnection c, SqlTransaction? tx) => BuzonOCLigarDatos.ExtrasListoAsync(c, tx!);

        private static Task InsertarAfectacionAsync(SqlConnection c, SqlTransaction tx, int idEntrante, long documentId, int linea, decimal cantidad, decimal total, string usuario) =>
            BuzonOCLigarDatos.InsertarLigaAsync(c, tx, idEntrante, documentId, linea, cantidad, total, usuario);

        private static Task VincularLineaDocumentoAsync(SqlConnection c, SqlTransaction tx, int idLineaDoc, int idEntrante, int linea) =>
            BuzonOCLigarDatos.AsignarProductoAsync(c, tx, idLineaDoc, idEntrante, linea);

        private static Task MarcarLoteAplicadoAsync(SqlConnection c, SqlTransaction tx, bool extras, string nuevo, long documentId, string usuario, int idEntrante) =>
            BuzonOCLigarDatos.MarcarLigadaAsync(c, tx, extras, nuevo, documentId, usuario, idEntrante);

        /// <summary>Estado válido para filtrar el buzón (los de la entrada y los del filtro de la pantalla).</summary>
        public static bool IsValidEstado(string estado) =>
            estado is BuzonEstados.Pendiente or BuzonEstados.Aprobada or BuzonEstados.Rechazada or BuzonEstados.Duplicado
                or BuzonEstados.IaAmbigua or BuzonEstados.Incompleta or BuzonEstados.PendienteValidacion or BuzonEstados.RevisadaSinAnexo
                or EnlaceComercialPro.Common.BuzonEstado.Recibida or EnlaceComercialPro.Common.BuzonEstado.Errores
                or EnlaceComercialPro.Common.BuzonEstado.ProcesadaErp;

        /// <summary>El contenido es un PDF (%PDF-) o un XML (&lt;?xml, con o sin BOM).</summary>
        public static bool EsPdfOXml(byte[] b)
        {
            if (b == null || b.Length < 5) return false;
            // Skips a UTF-8 byte-order mark (EF BB BF) when present, so the 5-byte signature is
            // read after it.
            int i = b.Length >= 3 && b[0] == 0xEF && b[1] == 0xBB && b[2] == 0xBF ? 3 : 0;
            // With a BOM the content needs at least 8 bytes, so a BOM followed by only "<?xm" (7
            // bytes) is rejected.
            if (b.Length < i + 5) return false;
            var cab = System.Text.Encoding.ASCII.GetString(b, i, 5);
            // The comparison is exact and case-sensitive, so "%pdf-" is rejected.
            return cab == "%PDF-" || cab == "<?xml";
        }

        /// <summary>
        /// Treats null as empty, trims, and cuts to at most n characters, e.g. Norm(" abcdef ", 3)
        /// gives "abc". A negative n with any text makes the range throw.
        /// </summary>
        internal static string Norm(string? s, int n) { s = (s ?? "").Trim(); return s.Length <= n ? s : s[..n]; }
    }
}
