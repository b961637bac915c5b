/*
 * Members the ContraReciboController pieces call and that stand in no piece, written from their
 * callers. Look-ups whose SQL is not in the source read FinanzasControladoresSql (compile-only).
 * SD and AuditoriaController are the names the payment piece (Pagos) uses for the company connection
 * and the audit log; here they are joined to the company context and ECP_LogAuditoria.
 */
using System.Data;
using System.Globalization;
using System.Security.Claims;
using Dapper;
using EnlaceComercialPro.Modulos.Finanzas.Datos;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    public partial class ContraReciboController
    {
        private const int MaxDimImagenPx = MAX_LADO_IMAGEN;

        /// <summary>
        /// Each read builds a fresh record over the controller's one connection string, and both of
        /// its getters return that same string, so the company and portal connections reach the
        /// same database.
        /// </summary>
        private ConexionesCR SD => new(_connectionString);

        /// <summary>
        /// Each read builds a new path helper rooted at the documents folder; a null setting
        /// becomes an empty root, and the folders it builds are then relative to the process's
        /// working directory.
        /// </summary>
        private RutasEvidenciaCR CuentasPorCobrarSourcingService => new(_rutaDocumentosXml ?? "");

        /// <summary>
        /// A second name for the same helper; each read still builds a separate instance.
        /// </summary>
        private RutasEvidenciaCR ContraReciboPaths => CuentasPorCobrarSourcingService;

        /// <summary>
        /// The user name and remote address are taken at the moment of each read; either is null
        /// outside a request or for an anonymous user, and that null is what gets logged.
        /// </summary>
        private RegistroAuditoriaCR AuditoriaController => new(_connectionString, User?.Identity?.Name, HttpContext?.Connection?.RemoteIpAddress?.ToString());

        /// <summary>
        /// Both getters hand back the stored string unchanged, so code written for two separate
        /// connections runs against one.
        /// </summary>
        private sealed record ConexionesCR(string Cnn)
        {
            public string GetCnnSAE() => Cnn;
            public string GetCnnPortal() => Cnn;
        }

        /// <summary>
        /// Each event opens its own connection, so an audit write never joins a transaction the
        /// caller has open.
        /// </summary>
        private sealed record RegistroAuditoriaCR(string Cnn, string? Usuario, string? Ip)
        {
            public async Task RegistrarEvento(string empresa, string modulo, string evento, string descripcion, string? antes, string? despues, string nivel)
            {
                await using var db = new SqlConnection(Cnn);
                // Company, module and level are folded into one text line. For example, empresa
                // E1, modulo Pagos, nivel Info and descripcion alta give "[E1] Pagos/Info: alta".
                // A before or after value is appended only when it is not null, so an empty string
                // still adds its label.
                var detalle = $"[{empresa}] {modulo}/{nivel}: {descripcion}"
                              + (antes is null ? "" : " antes=" + antes) + (despues is null ? "" : " despues=" + despues);
                // Only the event name travels as its own field; every other argument reaches the
                // log through the detail text built above.
                await Auditoria.RegistrarAsync(db, Usuario, evento, detalle, Ip);
            }
        }

        /// <summary>
        /// The code is passed as the message value, so the log entry reads as that code alone, with
        /// the exception attached.
        /// </summary>
        private void LogError(string codigo, Exception ex) => _logger.LogError(ex, "{Codigo}", codigo);

        /// <summary>
        /// The parameters come in the opposite order from the other overload, and the message is
        /// prefixed with ContraRecibo and the action name.
        /// </summary>
        private void LogError(Exception ex, string accion) => _logger.LogError(ex, "ContraRecibo {Accion}", accion);

        /// <summary>
        /// Falling back to the older evidence folder follows EsInterno, so only internal users are
        /// ever sent to the legacy CR/{id} path.
        /// </summary>
        private bool PermitirEvidenciaLegada() => EsInterno();

        /// <summary>
        /// Any extension other than exactly ".pdf" passes without a look at the bytes. For ".pdf",
        /// at most the first five bytes are handed to the format check, and an empty array gives it
        /// an empty span.
        /// </summary>
        private static bool EsPdf(string extension, byte[] bytes)
            => extension != ".pdf" || Despacho.EsFormatoArchivo(new ReadOnlySpan<byte>(bytes, 0, Math.Min(bytes.Length, 5)), 0);

        /// <summary>
        /// Forces the signature check by passing the ".pdf" extension, whatever the file was named.
        /// </summary>
        private static bool EsPdfValido(byte[] bytes) => EsPdf(".pdf", bytes);

        /// <summary>
        /// Forwards to the three-argument overload with the fixed values 1024 and 82.
        /// </summary>
        private static byte[] ComprimirImagenAJpeg(byte[] datos) => ComprimirImagenAJpeg(datos, 1024, 82L);

        // yyyy-MM-dd (the form) or dd/MM/yyyy (the extractor); none gives today.
        private static DateTime NormalizarFechaPago(string? fechaFormulario, string? fechaExtraida)
        {
            // TryParseExact tries every pattern in this array, and DateTimeStyles.None rejects
            // surrounding spaces, which is why the text is trimmed first.
            string[] formatos = { "yyyy-MM-dd", "dd/MM/yyyy", "d/M/yyyy", "yyyy-MM-ddTHH:mm:ss" };
            // The form value wins whenever it parses. An unparseable form value falls through to
            // the extracted one, and a value that carries a time keeps only its date part.
            foreach (var texto in new[] { fechaFormulario, fechaExtraida })
                if (!string.IsNullOrWhiteSpace(texto)
                    && DateTime.TryParseExact(texto.Trim(), formatos, CultureInfo.InvariantCulture, DateTimeStyles.None, out var fecha))
                    return fecha.Date;
            // Uses the server's local date when neither input parses or both are blank.
            return DateTime.Today;
        }

        /// <summary>
        /// Takes an exclusive SQL Server application lock owned by the session, not by a
        /// transaction. It stays held on this connection until it is released or the session ends,
        /// and the wait is capped at 5000 ms.
        /// </summary>
        private static async Task<int> AdquirirBloqueoAplicacion(SqlConnection cn, string recurso)
        {
            var p = new DynamicParameters();
            p.Add("@Resource", recurso);
            p.Add("@LockMode", "Exclusive");
            p.Add("@LockOwner", "Session");
            p.Add("@LockTimeout", 5000);
            // Collects the procedure's RETURN value: a non-negative result means the lock was
            // granted, a negative one means it was not. A refusal does not raise an exception, so
            // the caller must test the number itself.
            p.Add("@r", dbType: DbType.Int32, direction: ParameterDirection.ReturnValue);
            // The stored procedure runs through Dapper, which opens the connection if it is
            // closed.
            await cn.ExecuteAsync("sp_getapplock", p, commandType: CommandType.StoredProcedure);
            return p.Get<int>("@r");
        }

        /// <summary>
        /// Must run on the same connection with the same resource name and the Session owner, or
        /// SQL Server will not find the lock to release.
        /// </summary>
        private static Task LiberarBloqueoAplicacion(SqlConnection cn, string recurso)
            => cn.ExecuteAsync("sp_releaseapplock", new { Resource = recurso, LockOwner = "Session" }, commandType: CommandType.StoredProcedure);

        /// <summary>
        /// 5 × 1024 × 1024 = 5,242,880 bytes.
        /// </summary>
        private const long MaxUploadBytes = 5 * 1024 * 1024;

        /// <summary>
        /// Keeps the same order as NormalizarFechaPago: the manual date first, then the date read
        /// from the receipt.
        /// </summary>
        private static DateTime ResolverFechaPago(string? fechaManual, string? fechaComprobante)
            => NormalizarFechaPago(fechaManual, fechaComprobante);

        // The receipt readers of the payment upload (AnalizarPagos) are the module's ComprobantePagoPdf rules.
        private static List<decimal> ExtraerMontosDelTexto(string texto)
            => Servicios.ComprobantePagoPdf.Importes(Servicios.ComprobantePagoPdf.Limpiar(texto));

        /// <summary>
        /// The receipt amounts and an optional manual amount go to ImportesACasar, which picks the
        /// amounts to match.
        /// </summary>
        private static List<decimal> ExtraerPagosMultiples(List<decimal> montos, decimal? montoManual)
            => Servicios.ComprobantePagoPdf.ImportesACasar(montos, montoManual);

        /// <summary>
        /// Cleans the text before extraction, as ExtraerMontosDelTexto does, so both readers work
        /// from the same normalized text.
        /// </summary>
        private static Servicios.DatosComprobantePago ExtraerDatosComprobante(string texto)
            => Servicios.ComprobantePagoPdf.Extraer(Servicios.ComprobantePagoPdf.Limpiar(texto));

        // The supplier counter-receipt page (Editar): its header and the issuing company's name.
        private static Task<dynamic?> ObtenerCabeceraAsync(SqlConnection conn, int id)
            => conn.QueryFirstOrDefaultAsync(FinanzasControladoresSql.CabeceraContraRecibo, new { id });

        /// <summary>
        /// Loads the issuing company's record and keeps only its official name.
        /// </summary>
        private static async Task<string> ObtenerEmpresaEmisoraAsync(SqlConnection conn)
            => (await EnlaceComercialPro.Models.EmpresaEmisoraDto.CargarAsync(conn)).OfficialName;

        /// <summary>
        /// Yields null when the counter-receipt has no row, so callers can tell "not found" apart
        /// from a real customer id.
        /// </summary>
        private static Task<long?> ObtenerClienteIdDeCR(SqlConnection cn, int idContraRecibo)
            => cn.QueryFirstOrDefaultAsync<long?>(FinanzasControladoresSql.ClienteIdDeCR, new { idContraRecibo });

        private static Task<string?> ObtenerNombreClienteFinal(SqlConnection cn, long clienteId)
            => cn.QueryFirstOrDefaultAsync<string?>(FinanzasControladoresSql.NombreClienteFinal, new { clienteId });

        /// <summary>
        /// Both the folio as typed and its normalized form are sent, so the SQL can match either
        /// one; the result is the first row, or null.
        /// </summary>
        private static Task<dynamic?> LlamarSpPagoParcial(SqlConnection cn, string folio, string folioNormalizado, long clienteId)
            => cn.QueryFirstOrDefaultAsync(FinanzasControladoresSql.SpPagoParcial, new { folio, folioNormalizado, clienteId });

        private static Task<int> ContarComplementosEsperadosDeCR(SqlConnection cn, int idContraRecibo)
            => cn.ExecuteScalarAsync<int>(FinanzasControladoresSql.ComplementosEsperadosDeCR, new { idContraRecibo });

        /// <summary>
        /// Dapper expands the list into one parameter per item, so the SQL can compare the
        /// counter-receipt's complements against every name given.
        /// </summary>
        private static Task<int> ContarComplementosCoincidentesDeCR(SqlConnection cn, int idContraRecibo, List<string> complementos)
            => cn.ExecuteScalarAsync<int>(FinanzasControladoresSql.ComplementosCoincidentesDeCR, new { idContraRecibo, complementos });

        /// <summary>
        /// Returns the folio of a payment already recorded for the counter-receipt, or null if
        /// none.
        /// </summary>
        private static Task<string?> ObtenerPagoRegistradoDeCR(SqlConnection cn, int idContraRecibo)
            => cn.QueryFirstOrDefaultAsync<string?>(FinanzasControladoresSql.PagoRegistradoDeCR, new { idContraRecibo });

        /// <summary>
        /// Looks for an earlier payment of the same amount for the same customer; a non-null folio
        /// means a likely duplicate.
        /// </summary>
        private static Task<string?> BuscarPagoDuplicado(SqlConnection cn, decimal monto, long clienteId)
            => cn.QueryFirstOrDefaultAsync<string?>(FinanzasControladoresSql.PagoDuplicado, new { monto, clienteId });

        /// <summary>
        /// No transaction is passed, so this insert commits by itself even if the caller has one
        /// open on another connection.
        /// </summary>
        private static Task GuardarPagoParcial(SqlConnection cn, int idContraRecibo, string folioRecepcion, decimal monto, string rutaPdf,
            string json, string usuario, string empresa, DateTime fechaPago, string? observaciones)
            => cn.ExecuteAsync(FinanzasControladoresSql.GuardarPagoParcial,
                new { idContraRecibo, folioRecepcion, monto, rutaPdf, json, usuario, empresa, fechaPago, observaciones });

        private static Task<IEnumerable<dynamic>> ObtenerContraRecibosPorUsuarioAsync(SqlConnection con, bool mostrarTodos)
            => con.QueryAsync(FinanzasControladoresSql.ContraRecibosPorUsuario, new { mostrarTodos });

        private static Task<int> ConsultarHistorialAntiguoAsync(SqlConnection con, int id)
            => con.ExecuteScalarAsync<int>(FinanzasControladoresSql.HistorialAntiguo, new { id });

        /// <summary>
        /// Runs inside the caller's transaction, so the cleared marks roll back together with the
        /// rest of that unit of work.
        /// </summary>
        private static Task LimpiarMarcasCRAsync(IDbConnection con, IDbTransaction tran, int id, DateTime fecha, long proximoMovimientoId)
            => con.ExecuteAsync(FinanzasControladoresSql.LimpiarMarcasCR, new { id, fecha, proximoMovimientoId }, tran);

        /// <summary>
        /// Opens its own connection and reports true when at least one row was changed; the id is
        /// passed as text.
        /// </summary>
        private async Task<bool> DesmarcarIntereses(string idContraRecibo)
        {
            await using var cn = new SqlConnection(_connectionString);
            return await cn.ExecuteAsync(FinanzasControladoresSql.DesmarcarIntereses, new { idContraRecibo }) > 0;
        }

        /// <summary>
        /// Returns the affected-row count that the command reports, on a connection of its own.
        /// </summary>
        private async Task<int> RegenerarXmlsParaContraRecibo(int idContraRecibo)
        {
            await using var cn = new SqlConnection(_connectionString);
            return await cn.ExecuteAsync(FinanzasControladoresSql.RegenerarXmlsContraRecibo, new { idContraRecibo });
        }

        // A payment is "clear" once it stands in the books (EnBD = 1, as ConfirmarPagoParcial saves it);
        // the others are only reported.
        private static async Task<List<PagoContraReciboEstado>> ObtenerPagosContraRecibo(SqlConnection conn, int idContraRecibo)
            => (await conn.QueryAsync<PagoContraReciboEstado>(
                "SELECT FolioPago, CAST(ISNULL(EnBD, 0) AS bit) AS EsPagoClaro FROM dbo.PagosContraRecibo WITH (NOLOCK) WHERE IdContraRecibo = @idContraRecibo",
                new { idContraRecibo })).ToList();

        /// <summary>
        /// Dapper fills this by column name: FolioPago directly and EsPagoClaro from the aliased
        /// cast, where a null EnBD reads as false.
        /// </summary>
        private sealed class PagoContraReciboEstado
        {
            public string? FolioPago { get; set; }
            public bool EsPagoClaro { get; set; }
        }
    }

    /// <summary>Evidence and payment folders of a counter-receipt under the documents root
    /// (AppConfiguration:RutaDocumentosXml): {empresa}/CR/{id}, and the older CR/{id} folder of the
    /// evidence actions when legacy evidence is allowed.</summary>
    internal sealed record RutasEvidenciaCR(string Raiz)
    {
        /// <summary>
        /// For example, root R, company E1 and id 42 give R/E1/CR/42; the id is written with the
        /// invariant culture, so the digits never change with the server's locale.
        /// </summary>
        internal string RutaDocumentoPagoBase(string? empresa, int idContraRecibo)
            => Path.Combine(Raiz, SinSeparadores(empresa), "CR", idContraRecibo.ToString(CultureInfo.InvariantCulture));

        /// <summary>
        /// Every run of characters that a file name may not contain becomes an underscore, so "A/B"
        /// turns into "A_B"; a blank company becomes EMPRESA.
        /// </summary>
        private static string SinSeparadores(string? texto)
            => string.Join("_", (string.IsNullOrWhiteSpace(texto) ? "EMPRESA" : texto.Trim()).Split(Path.GetInvalidFileNameChars()));

        /// <summary>
        /// Prefers the current folder when it exists or when legacy folders are not allowed.
        /// Otherwise it takes the legacy folder if that exists, and falls back to the current path.
        /// No folder is created here.
        /// </summary>
        internal string GetContraReciboFolder(string? empresa, int id, bool permitirLegada)
        {
            var actual = RutaDocumentoPagoBase(empresa, id);
            if (Directory.Exists(actual) || !permitirLegada) return actual;
            var legada = Path.Combine(Raiz, "CR", id.ToString(CultureInfo.InvariantCulture));
            return Directory.Exists(legada) ? legada : actual;
        }

        /// <summary>
        /// Walks every subfolder, skips names ending in _thumb in any case, and sorts ordinally
        /// without case, so listings keep a stable order. A missing folder throws, which is why
        /// callers check that it exists first.
        /// </summary>
        internal IEnumerable<string> GetEvidenciaFilesRecursive(string carpeta)
            => Directory.EnumerateFiles(carpeta, "*", SearchOption.AllDirectories)
                .Where(f => !Path.GetFileNameWithoutExtension(f).EndsWith("_thumb", StringComparison.OrdinalIgnoreCase))
                .OrderBy(f => f, StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Returns null when the folder is missing or no name is given.
        /// </summary>
        internal string? ResolveExistingEvidenciaPath(string? empresa, int id, string nombre, bool permitirLegada)
        {
            var carpeta = Path.GetFullPath(GetContraReciboFolder(empresa, id, permitirLegada));
            if (!Directory.Exists(carpeta) || string.IsNullOrWhiteSpace(nombre)) return null;
            // Full paths must start with the folder plus a separator, so only files inside it can
            // match. The file name is compared without case, and when subfolders hold the same
            // name the first in sorted order wins.
            return GetEvidenciaFilesRecursive(carpeta)
                .Select(Path.GetFullPath)
                .FirstOrDefault(f => f.StartsWith(carpeta + Path.DirectorySeparatorChar, StringComparison.Ordinal)
                                     && string.Equals(Path.GetFileName(f), nombre, StringComparison.OrdinalIgnoreCase));
        }
    }

    /// <summary>Counter-receipt look-ups of the summary and report actions (Resumen).</summary>
    internal static class SetupSchemaHelpers
    {
        /// <summary>
        /// The counter-receipt's customer id and an hours figure go unchanged to the reviewers
        /// catalog query.
        /// </summary>
        internal static Task<IEnumerable<dynamic>> GetRevisoresCatalogoAsync(SqlConnection sql, int clienteId, int horas)
            => sql.QueryAsync(FinanzasControladoresSql.RevisoresCatalogo, new { clienteId, horas });

        internal static Task<dynamic?> GetContraReciboResumenAsync(SqlConnection sql, int id, int limite)
            => sql.QueryFirstOrDefaultAsync(FinanzasControladoresSql.ContraReciboResumen, new { id, limite });

        internal static Task<IEnumerable<dynamic>> GetContraReciboResumenDetallesAsync(SqlConnection sql, int id, long clienteId)
            => sql.QueryAsync(FinanzasControladoresSql.ContraReciboResumenDetalles, new { id, clienteId });

        internal static Task<string?> GetReporteRutaAsync(SqlConnection sql, string folio, long? clienteId)
            => sql.QueryFirstOrDefaultAsync<string?>(FinanzasControladoresSql.ReporteRuta, new { folio, clienteId });
    }

    /// <summary>The customer a portal user is scoped to (the "ClienteId" claim).</summary>
    internal static class ClientesScopeClaims
    {
        /// <summary>
        /// Reuses the claim type of the internal API, so both read the customer id from the same
        /// claim.
        /// </summary>
        internal const string TipoIdCliente = EnlaceComercialPro.Services.InternalApi.ClaimClienteId;

        internal static long? IdClienteDesdeClaims(ClaimsPrincipal user) => user.GetClienteId();
    }

    /// <summary>Counter-receipt reports and payments of the piece without routes (Consultas).</summary>
    internal static class ContraReciboConsultasSql
    {
        /// <summary>
        /// The start and end values are passed as the raw strings received, so any date parsing
        /// happens in the SQL.
        /// </summary>
        internal static Task<IEnumerable<dynamic>> ObtenerReporteContraRecibosAsync(this SqlConnection cn, int clienteId, string? inicio, string? fin)
            => cn.QueryAsync(FinanzasControladoresSql.ReporteContraRecibos, new { clienteId, inicio, fin });

        internal static Task<IEnumerable<dynamic>> ObtenerSelectorClientesAsync(this SqlConnection cn, int? clienteId)
            => cn.QueryAsync(FinanzasControladoresSql.SelectorClientes, new { clienteId });

        internal static Task<long?> ObtenerIdClientePorContraReciboAsync(this SqlConnection cn, int id)
            => cn.QueryFirstOrDefaultAsync<long?>(FinanzasControladoresSql.IdClientePorContraRecibo, new { id });

        internal static Task<IEnumerable<dynamic>> ObtenerPagosBritevexAsync(this SqlConnection cn, int id)
            => cn.QueryAsync(FinanzasControladoresSql.PagosBritevexCR, new { id });

        internal static Task<IEnumerable<dynamic>> ObtenerPagosManualesAsync(this SqlConnection cn, int id)
            => cn.QueryAsync(FinanzasControladoresSql.PagosManualesCR, new { id });

        internal static Task<IEnumerable<dynamic>> ObtenerResumenManualAsync(this SqlConnection cn, int id)
            => cn.QueryAsync(FinanzasControladoresSql.ResumenManualCR, new { id });

        internal static Task<IEnumerable<dynamic>> ObtenerFichaCfdiAsync(this SqlConnection cn, string folio, long? clienteId)
            => cn.QueryAsync(FinanzasControladoresSql.FichaCfdi, new { folio, clienteId });
    }

    /// <summary>The payment upload's (AnalizarPagos) name for the partial-reconciliation reads of ContraReciboPagosDatos.</summary>
    internal static class PagosRepository
    {
        /// <summary>
        /// Each member below keeps the name AnalizarPagos calls and forwards its arguments
        /// unchanged to ContraReciboPagosDatos.
        /// </summary>
        internal static Task<dynamic?> ExistePendienteConMontoAsync(IDbConnection db, decimal monto, int? clienteId) => ContraReciboPagosDatos.CrQueCasaConMontoAsync(db, monto, clienteId);
        internal static Task<IEnumerable<string>> ObtenerConCrAsync(IDbConnection db, long clienteId) => ContraReciboPagosDatos.AcusesDelClienteAsync(db, clienteId);
        internal static Task<IEnumerable<dynamic>> ObtenerDetallesPorFoliosAsync(IDbConnection db, int? clienteId) => ContraReciboPagosDatos.FacturasPendientesEnCrAsync(db, clienteId);
        internal static Task<string?> ObtenerRazonSocialClienteAsync(IDbConnection db, long clienteId) => ContraReciboPagosDatos.NombreClienteAsync(db, clienteId);
        internal static Task<int> ObtenerIdCrSinAsignarAsync(IDbConnection db, long clienteId) => ContraReciboPagosDatos.CrFacturasEmitidasLibreAsync(db, clienteId);
        internal static Task<int> CrearCrSinAsignarAsync(IDbConnection db, long clienteId) => ContraReciboPagosDatos.CrearCrFacturasEmitidasAsync(db, clienteId);
        internal static Task<string?> ObtenerPagoExistenteAsync(IDbConnection db, int idContraRecibo) => ContraReciboPagosDatos.FolioPagoDelCrAsync(db, idContraRecibo);
        internal static Task<IEnumerable<dynamic>> ObtenerFacturasDelCrAsync(IDbConnection db, int idContraRecibo) => ContraReciboPagosDatos.DetalleAcuseAsync(db, idContraRecibo);
        /// <summary>
        /// The transaction is optional; when it is null, the insert runs on its own.
        /// </summary>
        internal static Task InsertarPagoAsync(IDbConnection db, int idContraRecibo, string folio, decimal monto, string ruta, string json,
            string usuario, string empresa, DateTime? fechaPago, IDbTransaction? trx)
            => ContraReciboPagosDatos.InsertarAsync(db, idContraRecibo, folio, monto, ruta, json, usuario, empresa, fechaPago, trx);
    }

    internal static class FacturasRepository
    {
        /// <summary>
        /// Forwards to the query for the customer's loose invoices.
        /// </summary>
        internal static Task<IEnumerable<dynamic>> ObtenerFacturasPendientesAsync(IDbConnection db, long clienteId) => ContraReciboPagosDatos.FacturasSueltasAsync(db, clienteId);
    }

    /// <summary>
    /// NumberStyles.None rejects signs, spaces and separators, and only ids above zero count, so a
    /// missing claim, "0" or "-5" all give null.
    /// </summary>
    internal static class PartnerClaims
    {
        // The business partner a supplier user acts for ("PartnerId" claim).
        internal static long? PartnerId(this ClaimsPrincipal user)
            => long.TryParse(user?.FindFirst("PartnerId")?.Value, NumberStyles.None, CultureInfo.InvariantCulture, out var id) && id > 0 ? id : null;
    }

    /// <summary>The lines (Conceptos) of a CFDI XML as delivery-note lines.</summary>
    internal static class RemisionXmlService
    {
        /// <summary>
        /// Reads each Concepto element at any depth, whatever its namespace, because only the local
        /// name is compared. Malformed XML makes XDocument.Parse throw.
        /// </summary>
        internal static List<EnlaceComercialPro.Models.RemisionLinea> ExtraerRemisiones(string? xml)
        {
            var lineas = new List<EnlaceComercialPro.Models.RemisionLinea>();
            // Blank or null XML gives an empty list, not an exception.
            if (string.IsNullOrWhiteSpace(xml)) return lineas;
            var doc = System.Xml.Linq.XDocument.Parse(xml);
            foreach (var c in doc.Descendants().Where(e => e.Name.LocalName == "Concepto"))
            {
                // A missing or unparseable attribute becomes 0. Invariant parsing with thousands
                // allowed turns "1,250.50" into 1250.50.
                decimal Dec(string a) => decimal.TryParse((string?)c.Attribute(a), NumberStyles.Number, CultureInfo.InvariantCulture, out var v) ? v : 0m;
                lineas.Add(new EnlaceComercialPro.Models.RemisionLinea
                {
                    Codigo = (string?)c.Attribute("NoIdentificacion") ?? (string?)c.Attribute("ClaveProdServ") ?? "",
                    Descripcion = (string?)c.Attribute("Descripcion") ?? "",
                    Cantidad = Dec("Cantidad"),
                    PrecioUnitario = Dec("ValorUnitario"),
                });
            }
            return lineas;
        }
    }

    internal static class ContraReciboEmailService
    {
        internal static long? GetCurrentUserClienteId(ClaimsPrincipal user) => user.GetClienteId();
    }

    /// <summary>Opens the company database for the invoice checks of a counter-receipt (ValidarFactura).</summary>
    internal static class AppDb
    {
        /// <summary>
        /// The connection is opened synchronously before it is returned; the caller owns it and
        /// must dispose of it.
        /// </summary>
        internal static IDbConnection Open(string connectionString)
        {
            var cn = new SqlConnection(connectionString);
            cn.Open();
            return cn;
        }
    }

    /// <summary>Invoice look-ups and links of a counter-receipt (ValidarFactura).</summary>
    internal static class SolicitudPagoFacturas
    {
        /// <summary>
        /// A nullable customer id is passed through as is, so the SQL decides how a null customer
        /// is treated.
        /// </summary>
        internal static Task<int?> ContraReciboDeFacturaAsync(IDbConnection db, string? folio, string normBase, int? clienteId)
            => db.QueryFirstOrDefaultAsync<int?>(FinanzasControladoresSql.ContraReciboDeFactura, new { folio, normBase, clienteId });

        internal static Task<string?> FolioDeContraReciboAsync(IDbConnection db, int? idContraRecibo)
            => db.QueryFirstOrDefaultAsync<string?>(FinanzasControladoresSql.FolioDeContraRecibo, new { idContraRecibo });

        internal static Task<dynamic?> DatosFacturaAsync(IDbConnection db, string? folio, string normBase, long clienteId)
            => db.QueryFirstOrDefaultAsync(FinanzasControladoresSql.DatosFactura, new { folio, normBase, clienteId });

        /// <summary>
        /// Takes the caller's transaction when one is given, so the reads see the same uncommitted
        /// work.
        /// </summary>
        internal static Task<IEnumerable<Modelos.DetalleMarcaCR>> ObtenerDetallesMarcaAsync(IDbConnection db, IDbTransaction? t, long idContraRecibo)
            => db.QueryAsync<Modelos.DetalleMarcaCR>(FinanzasControladoresSql.DetallesMarca, new { idContraRecibo }, t);

        internal static Task LigarDocumentoAContraReciboAsync(IDbConnection db, IDbTransaction? t, long documentId, string ligaCR, string folioCR)
            => db.ExecuteAsync(FinanzasControladoresSql.LigarDocumentoAContraRecibo, new { documentId, ligaCR, folioCR }, t);

        /// <summary>
        /// The folio is sent both as typed and without hyphens, so the link can match either way it
        /// is stored.
        /// </summary>
        internal static Task LigarFacturaPorFolioAContraReciboAsync(IDbConnection db, IDbTransaction? t, string folio, string folioSinGuiones,
            long clienteId, string ligaCR, string folioCR)
            => db.ExecuteAsync(FinanzasControladoresSql.LigarFacturaPorFolioAContraRecibo, new { folio, folioSinGuiones, clienteId, ligaCR, folioCR }, t);

        /// <summary>
        /// The rows are materialized into a list before the transaction moves on.
        /// </summary>
        internal static async Task<List<Modelos.FacturaCandidataCR>> BuscarFacturasCandidatasFinalAsync(IDbConnection db, IDbTransaction? t,
            string? folio, string normBase, long clienteId)
            => (await db.QueryAsync<Modelos.FacturaCandidataCR>(FinanzasControladoresSql.FacturasCandidatasFinal, new { folio, normBase, clienteId }, t)).ToList();

        /// <summary>
        /// Returns a count, which callers read as "already used" when it is above zero.
        /// </summary>
        internal static Task<int> FacturaYaUsadaEnCRAsync(IDbConnection db, IDbTransaction? t, string? folio, string normBase, long clienteId)
            => db.ExecuteScalarAsync<int>(FinanzasControladoresSql.FacturaYaUsadaEnCR, new { folio, normBase, clienteId }, t);
    }

    /// <summary>Tells whether a transfer receipt was cancelled, from the bank's CSV history lines it is given.</summary>
    public sealed class CsvHistorialService
    {
        /// <summary>
        /// The lines are copied into a list at construction, so a later change to the source
        /// sequence does not affect the check.
        /// </summary>
        private readonly IReadOnlyList<string> _lineas;

        public CsvHistorialService(IEnumerable<string> lineasCsv) => _lineas = lineasCsv.ToList();

        /// <summary>
        /// The key is the receipt's file name without its extension. The first line that contains
        /// both the key and CANCEL, in any case, decides the result. For example, TR123.pdf matches
        /// a line holding "TR123" and "cancelada". An empty name is never treated as cancelled.
        /// </summary>
        public Task<(bool EsCancelado, string Motivo)> ValidarTransferenciaCanceladaAsync(string nombreComprobante)
        {
            var clave = Path.GetFileNameWithoutExtension(nombreComprobante ?? "");
            var linea = clave.Length == 0 ? null : _lineas.FirstOrDefault(l =>
                l.Contains(clave, StringComparison.OrdinalIgnoreCase) && l.Contains("CANCEL", StringComparison.OrdinalIgnoreCase));
            // The result is already complete, so it is wrapped with Task.FromResult and nothing
            // asynchronous runs.
            return Task.FromResult(linea is null ? (false, "") : (true, "transferencia cancelada: " + linea.Trim()));
        }
    }
}

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    /// <summary>
    /// Through an extension block, every string gains a RutaImagenes property whose value never
    /// depends on the string itself.
    /// </summary>
    internal static class EmpresaRutaImagenes
    {
        extension(string empresa)
        {
            // A company's image folder is kept nowhere in the source: the caller's own default applies.
            internal string? RutaImagenes => null;
        }
    }
}

namespace EnlaceComercialPro.Modulos.Finanzas.Controllers
{
    public partial class ContraReciboController
    {
        // Dates handed to the counter-receipt's stored marks: ISO basic form, read the same by any SQL Server language.
        private const string FormatoFechaSP = "yyyyMMdd";

        // The counter-receipt save (Actualizar) resolves each folio as the invoice validation of ValidarFactura does; the
        // main piece's ResolverFacturaCRAsync (amounts of a generated invoice) is another look-up.
        private async Task<FacturaCRResuelta> ResolverFacturaCRAsync(SqlConnection db, SqlTransaction t, string folio, long proveedor)
        {
            // An error returns only that error. On success the warehouse-entry id is set to the
            // same DocumentID, so both fields always hold one value.
            var r = await ValidarFacturaEnBDAsync(db, t, folio, proveedor);
            return r.Error != null
                ? new FacturaCRResuelta { Error = r.Error }
                : new FacturaCRResuelta { DocumentID = r.DocumentID, EntradaAlmacenID = r.DocumentID, FolioBd = r.FolioBd, FolioCompleto = r.FolioCompleto };
        }
    }
}
