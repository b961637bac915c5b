/*
 * Receives purchase-order PDFs and manages their mailbox entries in dbo.BuzonEntrante. Both
 * receive paths funnel into ProcesarAsync, which hashes the PDF, returns the oldest matching entry
 * when the hash is already stored, and otherwise inserts a Pendiente row. It then optionally runs
 * the AI step, writes the AI outcome columns and posts a system message, all on one connection.
 * The other methods mostly delegate to Dapper.Buzon with the current connection string. Deletion
 * applies its ownership and document-lock checks before the single DELETE, and invoice generation
 * hands Dapper.Buzon two callbacks, one that approves the entry and one that recalculates its
 * state.
 */
using System.IO;
using System.Net.Http.Headers;
using Dapper;
using EnlaceComercialPro.Builders;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using EnlaceComercialPro.Modulos.Ventas.Servicios.Ordenes;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    /// <summary>
    /// Buzón de órdenes de compra recibidas por correo. La recepción guarda el PDF literal con
    /// directo a BD, intenta leerlo con la IA del sistema y queda PENDIENTE en el buzón.
    /// </summary>
    public partial class BuzonOCService : IBuzonOCService
    {
        /// <summary>
        /// Supplies the connection string, which each method reads on every call instead of caching
        /// it.
        /// </summary>
        private readonly IConnectionStringAccessor _cs;
        private readonly ILogger<BuzonOCService> _log;
        private readonly BridgeHttpClientFactory _bridge;
        /// <summary>
        /// May be null when no AI service is registered; IaHabilitada checks it before the receive
        /// path uses it.
        /// </summary>
        private readonly IAIService? _ia;
        /// <summary>
        /// Read once at construction from ComprasVariables:BuzonOC:IaActivada; when the key is
        /// missing it stays false and the AI step is skipped.
        /// </summary>
        private readonly bool _iaActivada;

        private const int SiatComprador = 21;

        /// <summary>Instrucciones fijas para que la IA extraiga los datos de una orden de compra en PDF.</summary>
        private const string PromptExtraccionOc =
            "El PDF adjunto es una ORDEN DE COMPRA que un cliente envía a su proveedor.\n" +
            "Extrae los datos EXACTAMENTE como aparecen impresos; no calcules ni inventes valores: si un dato no se ve, usa null.\n" +
            "- numero_oc: número/folio de la orden de compra (PO, O.C., Folio). Incluye la serie si la hay.\n" +
            "- requisicion: número de requisición o PR si aparece.\n" +
            "- fecha: fecha de la orden en formato AAAA-MM-DD.\n" +
            "- rfcs: TODOS los RFC que aparezcan (comprador y proveedor), sin espacios.\n" +
            "- cliente: razón social del COMPRADOR (quien emite la orden).\n" +
            "- moneda: código (MXN, USD) si aparece.\n" +
            "- periodo: texto del periodo del servicio si viene fuera de la tabla (p. ej. \"Servicio del 05 Octubre al 29 Octubre\").\n" +
            "- lineas: cada renglón de la tabla de conceptos con codigo, descripcion (completa, aunque ocupe varias líneas),\n" +
            "  cantidad, precio_unitario e importe tal cual están impresos.\n" +
            "- subtotal, descuento, iva_porcentaje (8 = 8 %), iva, total.\n" +
            "Los importes son números sin signo de pesos ni comas. Responde SOLO un JSON válido, sin texto adicional:\n" +
            "{\"numero_oc\":\"975\",\"requisicion\":\"PR-253\",\"fecha\":\"2026-10-07\",\"rfcs\":[\"AAA010101AA1\"],\"cliente\":\"CLIENTE DEMO\",\"moneda\":\"MXN\",\"periodo\":null,\n" +
            "\"lineas\":[{\"codigo\":\"100235\",\"descripcion\":\"Desayuno\",\"cantidad\":160,\"precio_unitario\":43.00,\"importe\":6880.00}],\n" +
            "\"subtotal\":15360.00,\"descuento\":0,\"iva_porcentaje\":8,\"iva\":1228.80,\"total\":16588.80}";

        /// <summary>
        /// The AI service is an optional parameter, so the service can be built without one; the
        /// bridge factory is only stored here.
        /// </summary>
        public BuzonOCService(
            IConnectionStringAccessor cs,
            ILogger<BuzonOCService> log,
            BridgeHttpClientFactory bridge,
            IConfiguration cfg,
            IAIService? ai = null)
        {
            _cs = cs;
            _log = log;
            _bridge = bridge;
            _ia = ai;
            // A configuration change after construction has no effect until a new instance is
            // created.
            _iaActivada = cfg.GetValue<bool>("ComprasVariables:BuzonOC:IaActivada", false);
        }

        /// <summary>IA lista = el robot activado Y un servicio de IA disponible. Apagada, la recepción
        /// sigue guardando el PDF y queda PENDIENTE.</summary>
        private bool IaHabilitada =>
            _iaActivada && _ia != null;

        /// <summary>
        /// Passes the filter through unchanged; the filtering and the join with users happen in the
        /// called SQL.
        /// </summary>
        public Task<BuzonBusquedaResultado> BuscarAsync(BuzonBusquedaFiltro f) =>
            // Los usuarios se unen en SQL (mismo patrón de CatalogosService).
            Dapper.Buzon.BuscarAsync(_cs.GetConfiguracion(), f);

        /// <summary>
        /// Upload path: remitente and asunto are stored as NULL, and the assignment step in
        /// ProcesarAsync is skipped because the user is not UsuarioDemonio.
        /// </summary>
        public Task<BuzonResultadoSubida> RecibirAsync(byte[] pdf, string nombreArchivo, string usuario) =>
            ProcesarAsync(pdf, nombreArchivo, usuario, null, null);

        /// <summary>
        /// The mail path records UsuarioDemonio as the receiving user, which is the condition that
        /// enables the AssignedTo update in ProcesarAsync.
        /// </summary>
        public Task<BuzonResultadoSubida> RecibirDeCorreoAsync(byte[] pdf, string nombreArchivo, string remitente, string asunto) =>
            ProcesarAsync(pdf, nombreArchivo, UsuarioDemonio, remitente, asunto);

        /// <summary>Corte de texto seguro para columnas con tope (null → null).</summary>
        private static string? Cortar(string? s, int n) => s == null ? null : (s.Length <= n ? s : s[..n]);

        /// <summary>
        /// Runs in a fixed order: duplicate check, insert, optional assignment, AI or claim stamp,
        /// status columns, then the system message. Only the duplicate check returns early, and it
        /// writes nothing.
        /// </summary>
        private async Task<BuzonResultadoSubida> ProcesarAsync(byte[] pdf, string nombreArchivo, string usuario, string? remitente, string? asunto)
        {
            var cs = _cs.GetConfiguracion();
            // Example: a 300-character name keeps its first 255 characters, and a null name
            // becomes orden_compra.pdf.
            string archivo = Cortar(nombreArchivo, 255) ?? "orden_compra.pdf";

            // Porta del Go: un webhook reintentado vuelve a mandar el mismo adjunto. SHA256 del PDF;
            // el duplicado regresa la entrada original con el campo extra DupSolicitado.
            string sha256;
            // The key is a lowercase hex SHA-256 of the raw bytes (64 characters), so the same
            // attachment sent twice maps to the same key whatever its file name.
            using (var hasher = System.Security.Cryptography.SHA256.Create())
                sha256 = Convert.ToHexString(hasher.ComputeHash(pdf)).ToLowerInvariant();

            using (var dup = new SqlConnection(cs))
            {
                // When nothing matches, the default tuple has PdfBytes 0, so the code continues to
                // the insert.
                var row = await dup.QueryFirstOrDefaultAsync<(int Solicitado, int PdfBytes)>(
                    "SELECT TOP 1 ISNULL(Solicitado, 0) AS Solicitado, DATALENGTH(Pdf) AS PdfBytes " +
                    "FROM dbo.BuzonEntrante WHERE Sha256 = @Sha ORDER BY BuzonEntranteID",
                    new { Sha = sha256 });
                // Only a stored row whose PDF has a positive length counts as a duplicate.
                if (row.PdfBytes > 0)
                {
                    // Uses the same ORDER BY as the first query, so it returns the id of the
                    // oldest entry with this hash.
                    int dupId = await dup.ExecuteScalarAsync<int>(
                        "SELECT TOP 1 BuzonEntranteID FROM dbo.BuzonEntrante WHERE Sha256 = @Sha ORDER BY BuzonEntranteID",
                        new { Sha = sha256 });
                    // The duplicate result carries that older entry's id and reports whether it
                    // was already requested; no new row is created.
                    return new BuzonResultadoSubida
                    {
                        IdEntrante = dupId,
                        Estado = BuzonEstados.Duplicado,
                        Mensaje = "Duplicado: esta orden ya se había recibido",
                        DupSolicitado = row.Solicitado != 0
                    };
                }
            }

            // This connection stays open for the rest of the method and is used for the insert,
            // the updates and the failure-summary read.
            using var c = new SqlConnection(cs);
            // OUTPUT INSERTED returns the new identity in the same statement, so the later updates
            // and the message target exactly this row.
            int id = await c.ExecuteScalarAsync<int>(@"
                INSERT INTO dbo.BuzonEntrante
                    (ArchivoNombre, Pdf, Estado, ReceivedBy, RemitenteCorreo, AsuntoCorreo, Sha256)
                OUTPUT INSERTED.BuzonEntranteID
                VALUES (@Arch, @Pdf, @Est, @Usr, @Rem, @Asu, @Sha);",
                new { Arch = archivo, Pdf = pdf, Est = BuzonEstados.Pendiente, Usr = usuario, Rem = remitente, Asu = asunto, Sha = sha256 });

            _log.LogInformation("Buzón OC: recibida entrada {Id} ({Arch}) por {Usr}", id, archivo, usuario);

            // Vendedor asignado (bot de correo). Un fallo aquí no tira la recepción.
            if (usuario == UsuarioDemonio)
            {
                // A failure here is only logged as a warning, and the entry remains stored.
                try
                {
                    await c.ExecuteAsync(
                        "UPDATE dbo.BuzonEntrante SET AsignadoA = @tmH WHERE BuzonEntranteID = @id AND AsignadoA IS NULL",
                        new { id, tmH = usuario });
                }
                catch (Exception exA)
                {
                    _log.LogWarning(exA, "Buzón OC: no se pudo asignar el usuario para la entrada {Id}", id);
                }
            }

            // Ok is the starting value and is also the value left when the AI step is disabled.
            EstadoIaOc estado = EstadoIaOc.Ok;
            OcExtraida? extract = null;
            string? tipoError = null;
            // True only when the configuration flag is on and an AI service was injected.
            if (IaHabilitada)
            {
                // UN ida-y-vuelta con la IA; si falla queda PendienteIa y los reintentos lo recuperan.
                // SQL ANTES de la llamada y AL TERMINAR, nunca dentro de una transacción grande.
                (estado, extract, tipoError) = await IaEncolarOProcesarAsync(pdf, archivo);
                // Clasifica el perfil del expediente. Un fallo no tumba la recepción.
                try { await new IaEnfocadoService(_ia!).ClasificarPerfilAsync(c, id); }
                catch (Exception exP) { _log.LogWarning(exP, "Buzón OC: clasificación del perfil falló en la {Id}", id); }
            }
            else
            {
                // Sin IA: sin robot en cola.
                await c.ExecuteAsync(
                    "UPDATE dbo.BuzonEntrante SET ReclamadoEn = GETDATE() WHERE BuzonEntranteID = @id", new { id });
            }

            // Records the outcome, the extractor version and an error of at most 800 characters.
            // The error is NULL when the extraction reports a channel (TieneCanal); otherwise it
            // comes from OcIaExtractor.ErrorSiSeñalOc.
            await c.ExecuteAsync(
                "UPDATE dbo.BuzonEntrante SET IaEstado = @e, IaExtractorVersion = @v, IaError = @err, FechaUltimaActividad = GETDATE() " +
                "WHERE BuzonEntranteID = @id",
                new { id, e = estado.ToString(), v = OcIaExtractor.Version,
                      err = Cortar(extract is { TieneCanal: true } ? null : OcIaExtractor.ErrorSiSeñalOc(extract), 800) });

            // Burbuja del demonio en el Canal del expediente (el error real va a la columna y al log).
            string mensaje = estado == EstadoIaOc.Ok
                ? $"OC {archivo} procesada por la IA."
                : estado == EstadoIaOc.Cuota
                    ? $"OC {archivo} recibida; la IA se reintentará (cuota saturada)."
                    : estado == EstadoIaOc.Encolada
                        ? $"OC {archivo} recibida; la IA la procesa en un momento."
                        // El resumen guardado por la clasificación es la explicación del error en la burbuja.
                        : $"OC {archivo} recibida; la IA no pudo procesarla: {(await c.QueryFirstOrDefaultAsync<string?>("SELECT FallaResumen FROM dbo.BuzonEntrante WHERE BuzonEntranteID = @id", new { id }) ?? tipoError)}";
            // Posted after the status update, with the origin reported by the extraction
            // normalized first; the state name is stored with the message.
            await BuzonSql.InsertarMensajeSistemaAsync(_cs.GetConfiguracion(), id, NormalizarOrigen(extract?.OrigenDoto), mensaje, estado.ToString());

            // A new entry always reports Pendiente; Encolada is shown to callers as EnCola, and
            // every other AI state uses its enum name.
            return new BuzonResultadoSubida { IdEntrante = id, Estado = BuzonEstados.Pendiente, IaEstado = estado == EstadoIaOc.Encolada ? "EnCola" : estado.ToString(), Mensaje = mensaje, ErrorIa = tipoError };
        }

        public Task<IEnumerable<BuzonEntradaResumen>> ListarAsync(string? estado) =>
            Dapper.Buzon.ListarAsync(_cs.GetConfiguracion(), estado);

        /// <summary>
        /// Returns null when the entry does not exist. A failure to fill the heroes only logs a
        /// warning and still returns the detail as Dapper.Buzon loaded it.
        /// </summary>
        public async Task<BuzonEntradaDetalle?> DetalleAsync(int idEntrante)
        {
            var det = await Dapper.Buzon.DetalleAsync(_cs.GetConfiguracion(), idEntrante);
            // Si el extractor del expediente ya dejó el RTF en NextIA, los héroes Canal/Conversación de
            // la vista salen de ahí. Si NextIA no responde se queda el plan B.
            if (det != null)
            {
                try { await new IaEnfocadoService(_ia).RellenarHerosDesdeBigTableAsync(det); }
                catch (Exception ex) { _log.LogWarning(ex, "Buzón OC: héroes desde big-table falló para la entrada {Id}", idEntrante); }
            }
            return det;
        }

        public Task<(byte[]? Pdf, string? Nombre)> ObtenerPdfAsync(int idEntrante) =>
            Dapper.Buzon.PdfAsync(_cs.GetConfiguracion(), idEntrante);

        public Task<(bool Ok, int? ClienteId, string? Mensaje)> VincularClienteAsync(int idEntrante, string usuario) =>
            Dapper.Buzon.VincularClienteAsync(_cs.GetConfiguracion(), idEntrante, usuario);

        /// <summary>
        /// Returns (false, message) for each refusal and (true, null) only after the DELETE has
        /// run.
        /// </summary>
        public async Task<(bool Ok, string? Mensaje)> EliminarAsync(int idEntrante, string usuario, bool esAdmin)
        {
            var cs = _cs.GetConfiguracion();
            using var c = new SqlConnection(cs);
            // When no row exists, the default tuple has a null Estado, which the next line uses as
            // the not-found signal.
            var row = await c.QueryFirstOrDefaultAsync<(string Estado, int Borrador, string? SenderEmail, int? OcDocumentoId)>(
                "SELECT Estado, Borrador, SenderEmail, OcDocumentoId FROM dbo.BuzonEntrante WHERE BuzonEntranteID = @idEntrante",
                new { idEntrante });
            if (row.Estado == null) return (false, "Entrada no encontrada");
            // Administrators skip the three checks below but are still stopped by the
            // OcDocumentoId lock.
            if (!esAdmin)
            {
                // Together with the next check, this leaves non-admin users able to delete only
                // entries that are Pendiente with Borrador nonzero. Example: Pendiente with
                // Borrador 0 fails here, and Rechazada with Borrador 1 also fails here.
                if (!EqualityComparer<bool>.Default.Equals(row.Estado == BuzonEstados.Pendiente, row.Borrador != 0))
                    return (false, "Usa el estado correcto: Pendiente X Borrador.");
                if (!(row.Estado == BuzonEstados.Pendiente && row.Borrador != 0))
                    return (false, "Solo puedes borrar borradores.");
                // The sender must match the user case-insensitively, or be the S/CORREO marker;
                // any other sender is refused.
                if (!string.Equals(row.SenderEmail, usuario, StringComparison.OrdinalIgnoreCase)
                    && !string.Equals(row.SenderEmail, "S/CORREO", StringComparison.OrdinalIgnoreCase))
                    return (false, "No eres el dueño de esta entrada ni es anónima.");
            }
            // Regla de oro: una OC incorporada por el sistema BLOQUEA el borrado — el borrado
            // nunca toca un documento real.
            if (row.OcDocumentoId != null)
            {
                // Runs for every caller, administrator included, so an entry linked to an
                // incorporated document is never deleted.
                _log.LogInformation("Buzón OC: borrado de la entrada {Id} bloqueado — OC {Doc} incorporada por {Usr}", idEntrante, row.OcDocumentoId, usuario);
                return (false,
                    "Esta OC ya fue incorporada por el sistema y no se puede borrar la entrada. Si es un error de transcripción, corrige los datos con Editar; si de verdad no debe existir, el folio es único y solo lo libera la purga reversible del operador Lucca — no lo borres aquí.\n\nOC incorporada por el sistema: no se borra la entrada.");
            }
            // The delete runs as a single statement only after all checks have passed.
            await c.ExecuteAsync("DELETE FROM dbo.BuzonEntrante WHERE BuzonEntranteID = @idEntrante", new { idEntrante });
            _log.LogInformation("Buzón OC: entrada {Id} eliminada por {Usr} (admin={Adm})", idEntrante, usuario, esAdmin);
            return (true, null);
        }

        /// <summary>
        /// Returns (null, null) when the entry's PDF or the document detail is missing; otherwise
        /// it returns whatever OcVinculadaPdf.Componer builds.
        /// </summary>
        public async Task<(byte[]? Pdf, string? Nombre)> OcLigadaAFacturaAsync(int idEntrante, long documentId)
        {
            var cs = _cs.GetConfiguracion();
            var pdf = await Dapper.Buzon.PdfRowAsync(cs, idEntrante);
            if (pdf == null) return (null, null);
            var d = await Dapper.Documentos.CopiarDetalleAsync(cs, documentId);
            if (d == null) return (null, null);
            byte[]? adjunto = null; string? nombre = null;
            // The view is queried only when the document reports an attachment. When no flagged
            // row exists, the default tuple leaves adjunto and nombre null.
            if (d.TieneAttachment)
                using (var c2 = new SqlConnection(cs))
                {
                    // Vista COI: sin tilde en la columna ni en el atributo.
                    var a = await c2.QueryFirstOrDefaultAsync<(byte[]? Archivo, string? Nombre)>(@"
                        SELECT TOP (1) Archivo AS Archivo, Nombre AS Nombre
                        FROM dbo.COI_DOCTO_INTEGRACION
                        WHERE DOCTO_CC_ID = @d AND ES_ARCHIVO_ADJUNTO = 'S';", new { d = documentId });
                    adjunto = a.Archivo;
                    nombre = a.Nombre;
                }
            // Receives the entry PDF and name, the document header, detail and PDF, plus the
            // optional attachment.
            var pack = OcVinculadaPdf.Componer(pdf.Value.Pdf, pdf.Value.Nombre, d.Cabecera, d.Detalle, d.Pdf, adjunto, nombre);
            return (pack.Pdf, pack.Nombre);
        }

        /// <summary>Registra en el seguimiento de la entrada el envío de la factura por correo.</summary>
        public Task RegistrarEnvioFacturaAsync(int idEntrante, string folio, string destinatario, bool conOc, string usuario) =>
            RegistrarEventoAsync(idEntrante, "FacturaEnviada",
                $"Factura {folio} enviada a {destinatario}" + (conOc ? " con la OC" : ""), usuario);

        /// <summary>Variante Microsip: <paramref name="productoPorLinea"/> mapea el número de línea de la OC
        /// al Producto de Microsip elegido en la pantalla (línea nueva). Las líneas no listadas conservan la
        /// homologación guardada (la columna del grid). Si falta alguna, la factura no se emite.
        /// <paramref name="descripcionPorLinea"/> trae la descripción editada en pantalla; se guarda en el
        /// respaldo para que un reinicio mantenga lo que el usuario vio y se pasa a la factura.</summary>
        public Task<BuzonResultadoFactura> GenerarFacturaAsync(int idEntrante, IReadOnlyDictionary<int, int> productoPorLinea, IReadOnlyDictionary<int, string> descripcionPorLinea, string usuario, BuzonCfdi? cfdi = null,
            IReadOnlyDictionary<int, decimal>? cantidadPorLinea = null,
            int? taxTypeId = null, bool confirmarPrecios = false) =>
            FacturarAsync(idEntrante, productoPorLinea, descripcionPorLinea, usuario, cfdi!, cantidadPorLinea!,
                taxTypeId, confirmarPrecios)!;
    }
}
