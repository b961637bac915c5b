/*
 * Turns an uploaded receipt into a trip expense and manages the stored file. ProcesarViajeAsync
 * validates the input and rejects trips that cannot take expenses and unrecognized files. It skips
 * files already registered, matched by SHA-256 fingerprint or by CFDI uuid. It then reads the
 * receipt through LeerComprobanteAsync (PDF text first, AI vision as fallback), saves the file,
 * registers the expense and tries to reconcile it by uuid. ProcesarParaChoferAsync resolves a
 * driver's phone to a trip, or to an operator and unit, and turns the result into a chat reply.
 * ResolverArchivoAsync and EliminarGastoAsync map a stored relative path back to a physical file
 * through RutaFisica, which accepts only paths inside the attachments folder.
 */
using System.Globalization;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using UglyToad.PdfPig;
using UglyToad.PdfPig.Content;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Services;
namespace EnlaceComercialPro.Modulos.Tms.Servicios;
/// <summary>
/// Procesa y convierte archivos adjuntos en gastos automáticamente, combinando inteligencia artificial con lógica de conciliación.
/// </summary>
public sealed class TmsAdjuntoService : ITmsAdjuntoService
{
    /// <summary>
    /// Trip service used for the editability check, the phone, operator and unit lookups, and for
    /// adding and deleting expenses.
    /// </summary>
    private readonly ITmsService        _tms;
    /// <summary>
    /// Used only after an expense with a uuid has been registered.
    /// </summary>
    private readonly ITmsConciliacionService _conciliacion;
    private readonly IAIService         _ai;
    /// <summary>
    /// Every SQL connection opened here comes from this accessor, and so does the parameter lookup
    /// for the attachments folder.
    /// </summary>
    private readonly IConnectionStringAccessor _cs;
    private readonly ILogger<TmsAdjuntoService> _log;

    /// <summary>Prompt que pide a la visión que extraiga los datos del comprobante EN JSON (el mismo criterio de las facturas de compra del ERP).</summary>
    private const string    PromptVision =
      "Extrae los datos de este comprobante de gasto de transporte de carga (puede ser una factura CFDI, un ticket de caseta/peaje, " +
      "de combustible/diésel, o de viáticos/hospedaje). Devuelve ÚNICAMENTE un objeto JSON (sin texto adicional, sin ```), con estas llaves exactas: " +
      "tipo (uno de 'Peajes','Combustible','Viáticos','Operador','Costo fijo','Otros'), total (número con el total a pagar), " +
      "fecha ('YYYY-MM-DD'), rfc_emisor (RFC del emisor, 12-13 caracteres), uuid (folio fiscal de 36 caracteres con guiones, " +
      "SOLO si es un CFDI real; si no, null), folio, emisor (nombre). Usa null cuando no puedas leer un dato. No inventes el uuid ni el rfc.";
    /// <summary>
    /// Inicializa el servicio de adjuntos para trabajar con TMS.
    /// </summary>
    /// <param name="tms">Servicio principal de TMS.</param>
    /// <param name="conc">Servicio de conciliación de gastos.</param>
    /// <param name="ai">Servicio de IA para analizar documentos.</param>
    /// <param name="cs">Accesor de conexiones a la base de datos.</param>
    /// <param name="log">Logger para registrar eventos.</param>
    public TmsAdjuntoService(ITmsService tms, ITmsConciliacionService conc,
                             IAIService ai, IConnectionStringAccessor cs,
                             ILogger<TmsAdjuntoService> log)
    {
        this._tms = tms;
        this._conciliacion = conc;
        this._ai = ai;
        this._cs = cs;
        this._log = log;
    }
    /// <summary>
    /// Guarda el archivo, lo analiza automáticamente y lo convierte en un gasto si se logran reconocer los datos.
    /// </summary>
    /// <param name="viajeId">Identificador del viaje.</param>
    /// <param name="bytes">Contenido binario del archivo.</param>
    /// <param name="mime">Tipo MIME del archivo.</param>
    /// <param name="nombre">Nombre original del archivo.</param>
    /// <param name="origen">Origen (chofer, whatsapp, dashboard).</param>
    /// <param name="choferTel">Teléfono del chofer que subió el archivo.</param>
    /// <param name="usuario">Usuario que procesa.</param>
    /// <param name="caption">Texto adicional.</param>
    /// <returns>Resultado del procesamiento.</returns>
    public async Task<TmsAdjuntoResultado> ProcesarViajeAsync(
        int viajeId, byte[] bytes, string? mime, string? nombre,
        string origen, string? choferTel, string usuario, string? caption = null
        ) => await this.ProcesarViajeAsync(viajeId, bytes, mime, nombre,
               origen, choferTel, usuario, caption, null, null);
    /// <summary>
    /// Procesa el archivo asociado a un viaje y lo convierte a gasto.
    /// </summary>
    /// <param name="viajeId">Identificador del viaje.</param>
    /// <param name="bytes">Contenido binario del archivo.</param>
    /// <param name="mime">Tipo MIME del archivo.</param>
    /// <param name="nombre">Nombre original del archivo.</param>
    /// <param name="origen">Origen del archivo.</param>
    /// <param name="choferTel">Teléfono del chofer.</param>
    /// <param name="usuario">Usuario que procesa.</param>
    /// <param name="caption">Texto adicional.</param>
    /// <param name="operadorId">Operador asignado.</param>
    /// <param name="unidadId">Unidad asignada.</param>
    /// <returns>Resultado del procesamiento.</returns>
    public async Task<TmsAdjuntoResultado> ProcesarViajeAsync(
        int viajeId, byte[] bytes, string? mime, string? nombre,
        string origen, string? choferTel, string usuario, string? caption,
        int? operadorId, int? unidadId
        )
    {
        TmsAdjuntoResultado r = new TmsAdjuntoResultado();
        // A zero trip id with a positive operator id registers the expense to the operator alone;
        // for example, viajeId 0 with operadorId 12 gives true, while viajeId 0 with no operator
        // is rejected below.
        bool sinViaje = viajeId == 0 && operadorId.HasValue && operadorId.Value > 0;
        // && binds tighter than ||, so this reads (viajeId <= 0 && !sinViaje) || no bytes; a
        // negative trip id is always rejected, because sinViaje needs exactly zero.
        if (viajeId <= 0 && !sinViaje || bytes is null || bytes.Length == 0)
        {
            r.Ok = false;
            r.Mensaje = "Faltan datos del adjunto.";
            return r;
        }

        // Later steps see an empty string for an unknown type, and the vision call then falls back
        // to image/jpeg.
        if (mime is null) mime = "";

        // Both are read in the catch block to decide whether a file written to disk has become
        // orphaned.
        string? urlAdjunto = null;          bool gastoGuardado = false;
        try
        {
            // Si el viaje no admite gastos, no se consigue nada guardando el archivo ni leyéndolo.
            string? noEditable = sinViaje
                ? null
                : await this._tms.MotivoNoEditableAsync(viajeId);
            // A non-null text is the reason the trip cannot take expenses and is returned as the
            // message; operator-only uploads skip this check.
            if (noEditable is not null) { r.Ok = false; r.Mensaje = noEditable; return r; }

            // Que sí sea un comprobante aceptable, antes de guardar nada.
            if (ExtensionPorFirma(bytes) is null)
            {
                r.Ok = false;
                r.Mensaje = "El archivo no es un comprobante reconocible (PDF o imagen JPG/PNG/WebP, como mucho 8 MB).";
                return r;
            }

            // The fingerprint of the raw bytes is 64 lowercase hex characters. It is stored in
            // Notas and is what the lookup below matches, so re-sending the same bytes under
            // another name is still caught.
            string huella = Convert.ToHexString(SHA256.HashData(bytes)).ToLowerInvariant();

            // Si ya había un gasto de este mismo archivo, no se vuelve a registrar.
            int yaTenia;
            using (SqlConnection cn = new SqlConnection(this._cs.GetConexionIBC()))
            {
                // Takes the trip id, the fingerprint and the operator id (0 when absent); a
                // positive result is the id of the existing expense.
                yaTenia = await cn.BuscarGastoPorHuellaAsync(viajeId, huella, operadorId.GetValueOrDefault());
            }
            // A repeated file is reported as success with the existing expense id, so re-sending
            // is not treated as an error.
            if (yaTenia > 0)
            {
                r.Ok = true;
                r.GastoId = yaTenia;
                r.Mensaje = $"Este comprobante ya estaba en este viaje (gasto #{yaTenia}).";
                return r;
            }

            // Lectura del comprobante: primero el texto del PDF y, si no alcanza, la IA.
            AdjuntoGastoDatos datos = await LeerComprobanteAsync(bytes, mime, nombre);

            // La caption que escribió el despachador manda en el concepto y el importe
            // (en el importe solo cuando la lectura no dejó uno).
            if (!string.IsNullOrWhiteSpace(caption))
            {
                // The caption amount only fills a missing reading, and only when ExtraerImporte
                // returns a single positive value.
                if (!datos.Importe.HasValue)
                {
                    (decimal? impt, bool ambiguo) imp = TmsService.ExtraerImporte(caption);
                    if (!imp.ambiguo && imp.impt.HasValue && imp.impt.Value > 0m)
                        datos.Importe = imp.impt;
                }
                // The caption replaces the concept only when the reading fell back to "Otros", cut
                // to 300 characters; a 450-character caption keeps its first 300.
                if (string.Equals(datos.Concepto, "Otros", StringComparison.Ordinal))
                    datos.Concepto = caption.Substring(0, Math.Min(300, caption.Length));
            }

            // Dedupe del CFDI antes de guardar el archivo.
            if (!string.IsNullOrWhiteSpace(datos.Uuid))
            {
                int registrados;
                using (SqlConnection cnDup = new SqlConnection(this._cs.GetConexionIBC()))
                {
                    // Uppercased to match the form LeerComprobanteAsync stores. The count takes
                    // only the uuid, so a CFDI already registered on any trip counts.
                    registrados = await cnDup.ContarGastosPorUuidAsync(datos.Uuid!.ToUpperInvariant());
                }
                // GastoId 0 together with success is the signal ProcesarParaChoferAsync uses to
                // reply that nothing was duplicated; no file has been written yet, so nothing
                // needs cleaning up.
                if (registrados > 0)
                {
                    r.Ok = true;
                    r.GastoId = 0;
                    r.Uuid = datos.Uuid; r.Emisor = datos.Emisor; r.Concepto = datos.Concepto;
                    r.Importe = datos.Importe ?? 0m;
                    r.Mensaje = "Este comprobante ya estaba registrado. No se duplicó.";
                    return r;
                }
            }

            // The file is written only after both duplicate checks. From here on, the catch block
            // deletes it unless the expense row was created.
            urlAdjunto = await GuardarArchivoAsync(viajeId, bytes, mime, nombre);

            // Un importe fuera de rango se descarta; el tope es menor cuando lo envía el chofer.
            decimal tope = string.Equals(origen, "chofer", StringComparison.OrdinalIgnoreCase) ? 50000m : 1000000m;
            // With a driver upload of 72000 the cap is 50000, so the amount is dropped: the
            // expense is saved at 0 and the message asks for manual entry.
            if (datos.Importe.HasValue && (datos.Importe.Value <= 0m || datos.Importe.Value > tope))
            {
                _log.LogWarning("TMS adjunto: viaje {V}, importe leído {Importe} fuera de rango (origen {Origen}); se descarta",
                    viajeId, datos.Importe.Value, origen);
                datos.Importe = null;
            }

            // Description falls back from issuer to file name to a default text. Notas carries the
            // fingerprint that the duplicate lookup relies on, and an unread amount is stored as
            // 0.
            TmsGastoReal gasto = new TmsGastoReal
            {
                ViajeId = viajeId,
                Concepto = datos.Concepto,
                Descripcion = !string.IsNullOrWhiteSpace(datos.Emisor) ? datos.Emisor : nombre ?? "Comprobante adjunto",
                Importe = datos.Importe ?? 0m,
                Fecha = datos.Fecha,
                Origen = string.IsNullOrWhiteSpace(origen) ? "dashboard" : origen,
                ChoferTelefono = choferTel,
                AdjuntoUrl = urlAdjunto,
                Notas = "sha256:" + huella,
                UuidCFDI = datos.Uuid,
                RfcEmisor = datos.RfcEmisor,
                FolioFiscal = datos.Folio,
                Conciliado = false,
                OperadorId = operadorId,
                UnidadId = unidadId
            };
            // A missing user is recorded as "sistema". A non-positive id becomes an exception so
            // that the catch block removes the orphaned file.
            int gastoId = await _tms.AgregarGastoAsync(gasto, usuario ?? "sistema");
            if (gastoId <= 0)
                throw new InvalidOperationException("No se pudo registrar el gasto del comprobante.");

            // El gasto ya quedó registrado: el archivo se conserva pase lo que pase.
            gastoGuardado = true;
            // Failures after this point, such as in reconciliation, still return an error, but the
            // file stays because the expense references it.
            r.GastoId = gastoId;
            r.Concepto = gasto.Concepto;
            r.Importe = gasto.Importe;
            r.Emisor = datos.Emisor;
            r.Uuid = datos.Uuid;

            if (!string.IsNullOrWhiteSpace(datos.Uuid))
            {
                // Reconciles using the amount read from the receipt, or 0 when none was read.
                r.Conciliado = await _conciliacion.ConciliarGastoPorUuidAsync(gastoId, datos.Uuid!, datos.Importe ?? 0m);
                if (r.Conciliado)
                {
                    try
                    {
                        using SqlConnection cnImp = new SqlConnection(this._cs.GetConexionIBC());
                        // Re-reads the stored amount so the reply shows what the database holds
                        // after reconciliation; if this read fails, the amount from the receipt is
                        // kept.
                        r.Importe = await cnImp.ObtenerImporteGastoAsync(gastoId);
                    }
                    catch
                    {
                        // Se conserva el importe leído del comprobante.
                    }
                }
            }

            // The message is chosen in order: reconciled, then uuid pending reconciliation, then
            // no readable amount (including one discarded as out of range), then a plain expense
            // without CFDI.
            if (r.Conciliado)
                r.Mensaje = $"✅ Gasto conciliado con su CFDI: ${r.Importe:N2} ({r.Concepto}).";
            else if (!string.IsNullOrWhiteSpace(datos.Uuid))
                r.Mensaje = $"🧾 Gasto registrado con CFDI: ${r.Importe:N2} ({r.Concepto}). Queda pendiente de conciliar.";
            else if (!datos.Importe.HasValue)
                r.Mensaje = "🧾 Comprobante guardado como " + r.Concepto + ". No se pudo leer el importe; captúralo a mano.";
            else
                r.Mensaje = $"🧾 Gasto registrado: ${r.Importe:N2} ({r.Concepto}). Sin CFDI.";
            return r;
        }
        catch (Exception ex)
        {
            // Catches any failure after validation, including disk writes, database calls and
            // reconciliation.
            _log.LogError(ex, "TMS adjunto: no se pudo procesar el comprobante del viaje {V}", viajeId);
            // Si el gasto no llegó a registrarse, el archivo guardado queda huérfano y se borra.
            if (!gastoGuardado && urlAdjunto != null)
            {
                try
                {
                    // RutaFisica yields null for any path outside the attachments folder, so only
                    // a file this method could have written is deleted.
                    string? fisico = RutaFisica(urlAdjunto);
                    if (fisico != null && File.Exists(fisico))
                        File.Delete(fisico);
                }
                catch (Exception ex2)
                {
                    _log.LogWarning(ex2, "TMS adjunto: no se pudo borrar el archivo huérfano del viaje {V}", viajeId);
                }
            }
            r.Ok = false;
            r.Mensaje = "No se pudo procesar el comprobante. Intenta de nuevo en un momento.";
            return r;
        }
    }

    /// <summary>
    /// Procesa un comprobante que un chofer envía por WhatsApp: lo registra en su viaje activo o, si no tiene viaje,
    /// a nombre del operador y de la unidad que se reconozca.
    /// </summary>
    public async Task<(bool Ok, string Aviso)> ProcesarParaChoferAsync(
        string telefono, byte[] bytes, string? mime, string? nombre, string? caption)
    {
        // A false "manejado" means this method produced no reply for the message.
        if (bytes is null || bytes.Length == 0) return (false, null);

        // 1) ¿Trae viaje?
        (TmsViaje? viaje, bool ambiguo) = await _tms.ResolverViajeChoferAsync(telefono);
        // More than one active trip for the phone means the receipt cannot be placed, so the
        // driver is sent to the app.
        if (ambiguo)
            return (true, "📎 Tienes más de un viaje activo y no sé a cuál va este comprobante. Súbelo desde la app eligiendo el viaje.");

        (int Id, string Nombre)? operador = await this._tms.OperadorPorTelefonoAsync(telefono);

        // The operator lookup runs before branching because both branches pass its id on.
        if (viaje is null)
        {
            // 2) ¿Es un chofer sin operador registrado?
            if (!operador.HasValue)
            {
                // A phone recognized as an active operator gets a hint. Any other phone returns
                // unhandled, so the message is not treated as a receipt.
                if (await _tms.EsOperadorActivoAsync(telefono))
                    return (true, "📎 No encontré un viaje asignado vinculado a este número. " +
                                 "Si trabajas con nosotros, ábrelo primero con **#mi**.");
                return (false, null);
            }

            // 3) Operador sin viaje aún: el gasto se registra a su nombre y al de su unidad.
            (int Id, string Placa)? unidad = await this._tms.UnidadPorPlacaEnTextoAsync(caption ?? "")
                                ?? await _tms.UltimaUnidadDeOperadorAsync(operador.Value.Id);

            // Trip id 0 with an operator id sends ProcesarViajeAsync down its operator-only path;
            // the user is recorded as "wa:" plus the phone.
            TmsAdjuntoResultado resultado = await this.ProcesarViajeAsync(
                0, bytes, mime, nombre ?? "comprobante", "chofer", telefono, $"wa:{telefono}", caption, operador.Value.Id, unidad?.Id);
            if (!resultado.Ok)
                return (true, "📎 No pude guardar el comprobante, pásalo por la app en un rato.");
            // Only a uuid duplicate reaches this; a fingerprint duplicate returns the existing id
            // and falls through to the normal summary.
            if (resultado.GastoId == 0)
                return (true, "🧾 Este comprobante ya estaba registrado; no se duplicó.");

            // Uses the plate found in the caption or the operator's last unit; if neither exists,
            // the reply names "tu servicio".
            string nombreUnidad = unidad.HasValue
                                  ? unidad.Value.Placa
                                  : "tu servicio";
            // A reading of 850 for Combustible gives a line with the formatted amount and the
            // concept; with amount 0 only the concept is shown.
            string linea = resultado.Importe > 0m
                           ? $"🧾 Comprobante guardado: *${resultado.Importe:N2}* de {resultado.Concepto}"
                           : "🧾 Comprobante guardado.\nConcepto: *" + resultado.Concepto + "*";
            string resumen = string.Concat(linea, ", el cual se sumará a ", nombreUnidad, ".");
            return (true, resumen);
        }

        // On the trip path no unit is passed, and the operator id goes along only when the phone
        // matched one.
        TmsAdjuntoResultado res = await this.ProcesarViajeAsync(
            viaje.Id, bytes, mime, nombre ?? "comprobante", "chofer", telefono, $"wa:{telefono}", caption, operador?.Id, null);

        // El primer comprobante del día de un viaje programado lo pone en ruta.
        if (res.Ok && res.GastoId > 0 && string.Equals(viaje.Estado, "Programado", StringComparison.OrdinalIgnoreCase)
            && (!viaje.Fecha.HasValue || viaje.Fecha.Value.Date <= DateTime.Today))
        {
            try
            {
                await _tms.ActualizarEstadoAsync(viaje.Id, "En ruta");
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "TMS adjunto: no se pudo actualizar el estado del viaje {V}", viaje.Id);
            }
        }

        if (!res.Ok)
            return (true, "📎 No pude guardar el comprobante en tu viaje, pásalo por la app en un rato.");
        if (res.GastoId == 0)
            return (true, "🧾 Este comprobante ya estaba registrado; no se duplicó.");

        string texto;
        if (res.Conciliado)
            texto = $"✅ Factura conciliada: *${res.Importe:N2}* de {res.Concepto}. Quedó en tu viaje.";
        else if (string.IsNullOrWhiteSpace(res.Uuid))
        {
            // Covers both an unread amount and one discarded as out of range, which
            // ProcesarViajeAsync stores as 0.
            if (!(res.Importe > 0m))
                texto = $"🧾 Comprobante guardado.\nConcepto: *{res.Concepto}*\nNo pude leer el importe; mándalo escrito, por ejemplo: *{res.Concepto} 1500*";
            else
                texto = $"🧾 Comprobante guardado: *${res.Importe:N2}* de {res.Concepto}. Quedó en tu viaje.";
        }
        else
            texto = $"🧾 Factura guardada: *${res.Importe:N2}* de {res.Concepto}. Queda pendiente de conciliar.";
        return (true, texto);
    }

    /// <summary>
    /// Devuelve la ruta física, el tipo MIME y el nombre del archivo adjunto de un gasto,
    /// o null si el gasto no tiene un archivo disponible.
    /// </summary>
    public async Task<(string ruta, string contenido, string nombre)?> ResolverArchivoAsync(int gastoId)
    {
        string? guardado;
        using (SqlConnection cn = new SqlConnection(this._cs.GetConexionIBC()))
        {
            guardado = await cn.ObtenerAdjuntoUrlGastoAsync(gastoId);
        }

        // An empty or unexpected stored path, or one outside the attachments folder, gives null,
        // and so does a file missing on disk.
        string? archivo = RutaFisica(guardado);
        if (archivo is null || !File.Exists(archivo)) return null;
        string ext = Path.GetExtension(archivo).TrimStart('.').ToLowerInvariant();
        // The MIME type comes from the extension only; a ".jpeg" extension is also image/jpeg, and
        // anything else is served as octet-stream.
        string mime = ext == "pdf" ? "application/pdf" : ext == "png" ? "image/png"
                   : ext == "jpg" || ext == "jpeg" ? "image/jpeg" : "application/octet-stream";
        return (archivo, mime, Path.GetFileName(archivo));
    }

    /// <summary>
    /// Elimina un gasto y su archivo adjunto cuando ningún otro gasto lo usa.
    /// </summary>
    /// <param name="gastoId">El identificador del gasto a eliminar.</param>
    /// <returns>Una tarea asíncrona que completa cuando el gasto se elimina.</returns>
    public async Task EliminarGastoAsync(int gastoId)
    {
        // The path is read before the row is deleted, since it is no longer available afterwards;
        // a failed read is only logged, and the expense is still deleted.
        string? guardado = null;
        try
        {
            using SqlConnection cn = new SqlConnection(this._cs.GetConexionIBC());
            guardado = await cn.ObtenerAdjuntoUrlGastoAsync(gastoId);
        }
        catch (Exception ex) { _log.LogWarning(ex, "TMS gasto: no se pudo leer el adjunto del gasto {G}", gastoId); }

        // Exceptions from deleting the expense propagate to the caller; only the file cleanup
        // after this point is protected.
        await _tms.EliminarGastoAsync(gastoId);

        string? archivo = RutaFisica(guardado);
        if (archivo is null) return;
        try
        {
            int otros;
            using (SqlConnection cn = new SqlConnection(this._cs.GetConexionIBC()))
            {
                // Counts other expenses, excluding this one, that point at the same stored path; a
                // shared file stays on disk.
                otros = await cn.ContarGastosConAdjuntoAsync(guardado!, gastoId);
            }
            // Si otro gasto usa el mismo archivo, se conserva.
            if (otros > 0) return;
            if (File.Exists(archivo))
                File.Delete(archivo);
        }
        catch (Exception ex) { _log.LogWarning(ex, "TMS gasto: no se pudo quitar el adjunto del gasto {G}", gastoId); }
    }

    /// <summary>Carpeta relativa de los adjuntos de viajes, según el parámetro del ERP o la ruta por defecto.</summary>
    private string CarpetaAdjuntos()
    {
        // Starts empty so that a failed parameter read falls through to the default folder.
        string parametro = "";
        try
        {
            parametro = ConfigParametrosHelper.ObtenerValorParametro(_cs.GetConexionIBC(), 1367);
        }
        catch (Exception ex) { _log.LogWarning(ex, "No se pudo leer el parámetro de la ruta de adjuntos; se usa la ruta por defecto"); }
        // Rewrites one known local share prefix in the parameter into a network share path.
        parametro = parametro.Replace("C$\\SIEVok", "\\\\203.0.113.11\\SIEVok\\");
        // Stored paths embed this value and RutaFisica compares against it, so files saved under a
        // different folder value no longer resolve.
        if (!string.IsNullOrEmpty(parametro))
            return parametro;
        return "\\\\203.0.113.11\\SIEVok\\viajes";
    }

    /// <summary>Ruta física de un adjunto guardado, solo si está dentro de la carpeta de adjuntos.</summary>
    private string? RutaFisica(string? rel)
    {
        if (string.IsNullOrWhiteSpace(rel)) return null;
        // Expects the shape GuardarArchivoAsync writes, folder/tripId/32 hex
        // characters.pdf|jpg|png; the greedy first group takes everything before the last numeric
        // segment.
        Match m = Regex.Match(rel, @"^(.+)/\d+/[0-9A-Fa-f]{32}\.(?:pdf|jpg|png)$");
        if (!m.Success) return null;
        string carpeta = CarpetaAdjuntos();
        // The prefix must equal the current folder, ignoring case.
        if (!string.Equals(m.Groups[1].Value, carpeta, StringComparison.OrdinalIgnoreCase)) return null;
        // When the folder is rooted, such as a network share, Path.Combine ignores RaizArchivos;
        // the trailing separator stops a sibling folder such as "viajes2" from passing the prefix
        // check.
        string raiz = Path.GetFullPath(Path.Combine(RaizArchivos, carpeta)).TrimEnd(Path.DirectorySeparatorChar)
                      + Path.DirectorySeparatorChar;
        // GetFullPath resolves any ".." segments before the prefix check.
        string ruta = Path.GetFullPath(Path.Combine(RaizArchivos, rel.Replace('/', Path.DirectorySeparatorChar)));
        // A resolved path that escaped the folder gives null.
        return ruta.StartsWith(raiz, StringComparison.OrdinalIgnoreCase) ? ruta : null;
    }

    /// <summary>Guarda el archivo original en la carpeta de adjuntos del viaje y devuelve su ruta relativa.</summary>
    private async Task<string> GuardarArchivoAsync(int viajeId, byte[] bytes, string? mime, string? nombre)
    {
        // The extension comes from the content's signature, not from the MIME type or name, so it
        // always matches what RutaFisica's pattern allows.
        string ext = ExtensionPorFirma(bytes) ?? throw new InvalidOperationException("El archivo no es un comprobante reconocible (PDF o imagen JPG/PNG/WebP, como mucho 8 MB).");

        // Guid "N" format gives 32 hex characters without dashes, the form RutaFisica's pattern
        // requires; each upload gets a new name.
        string rel = $"{CarpetaAdjuntos()}/{viajeId}/{Guid.NewGuid():N}.{ext}";
        string rutaGuardada = Path.Combine(RaizArchivos, rel.Replace('/', Path.DirectorySeparatorChar));

        // Creates the per-trip folder when missing, and does nothing when it already exists.
        Directory.CreateDirectory(Path.GetDirectoryName(rutaGuardada)!);
        await File.WriteAllBytesAsync(rutaGuardada, bytes);
        return rel;
    }

    /// <summary>
    /// Classifies the content only by its first bytes, ignoring name and MIME type; fewer than four
    /// bytes or an unknown start gives null, which callers treat as not a receipt.
    /// </summary>
    private static string? ExtensionPorFirma(byte[] b)
    {
        if (b is null || b.Length < 4) return null;
        if (b[0] == 0x25 && b[1] == 0x50 && b[2] == 0x44 && b[3] == 0x46) return "pdf";
        if (b[0] == 0xFF && b[1] == 0xD8 && b[2] == 0xFF) return "jpg";
        if (b[0] == 0x89 && b[1] == 0x50 && b[2] == 0x4E && b[3] == 0x47) return "png";
        return null;
    }

    /// <summary>
    /// Returns a reading that may be partly empty but is never null; Concepto is "Otros" at worst.
    /// </summary>
    private async Task<AdjuntoGastoDatos> LeerComprobanteAsync(byte[] bytes, string? mime, string? nombre)
    {
        mime = (mime ?? "").ToLowerInvariant();
        // PDF detection uses the MIME type or name, not the signature, so a PDF sent as a generic
        // type with no ".pdf" name goes straight to vision.
        bool esPdf = mime.Contains("pdf") || (nombre ?? "").ToLowerInvariant().EndsWith(".pdf");
        AdjuntoGastoDatos d = new AdjuntoGastoDatos();

        if (esPdf)
        {
            string text = TextoPdf(bytes);
            if (!string.IsNullOrWhiteSpace(text))
            {
                // Takes the first uuid-shaped text anywhere in the document.
                Match um = UuidRegex.Match(text);
                if (um.Success)
                    d.Uuid = um.Value.ToUpperInvariant();
                d.Importe = ImporteDeTexto(text);
                d.Concepto = ConceptoDe(null, text);
                // Returns early once a uuid or an amount is found; date, RFC, issuer and folio
                // then stay empty.
                if (!string.IsNullOrWhiteSpace(d.Uuid) || d.Importe.HasValue)
                    // El texto del PDF ya alcanza.
                    return d;
            }
        }

        try
        {
            // A PDF whose text gave nothing is sent with its own MIME type; an empty type is sent
            // as image/jpeg.
            string raw = await _ai.GetVisionCompletionAsync("TMSLECTORGASTOS",
                bytes, string.IsNullOrWhiteSpace(mime) ? "image/jpeg" : mime, null);
            // A response starting with "ERROR" in any case is treated as no reading.
            if (!string.IsNullOrWhiteSpace(raw) && !raw.StartsWith("ERROR", StringComparison.OrdinalIgnoreCase))
            {
                (decimal? importe, DateTime? fecha, string? rfc, string? uuid, string? folio, string? emisor, string? tipo) p = ParsearJsonVision(raw);
                // Vision values replace the PDF text values only when present; the uuid is kept
                // only if it has the uuid shape.
                d.Importe = p.importe ?? d.Importe;
                d.Fecha = p.fecha ?? d.Fecha;
                d.RfcEmisor = NormalizarRfc(p.rfc);
                d.Emisor = p.emisor;
                d.Folio = p.folio;
                if (!string.IsNullOrWhiteSpace(p.uuid) && UuidRegex.IsMatch(p.uuid!))
                    d.Uuid = p.uuid!.ToUpperInvariant();
                // Prefers the returned type; otherwise concept keywords are looked for in the
                // issuer and folio.
                d.Concepto = ConceptoDe(p.tipo,
                    $"{p.emisor} {p.folio}");
            }
        }
        catch (Exception ex) { _log.LogWarning(ex, "TMS ence: lectura IA del comprobante falló"); }
        return d;
    }

    /// <summary>
    /// Joins every page with a newline and turns non-breaking spaces into plain spaces; an
    /// unreadable PDF gives an empty string, which sends the reading to vision.
    /// </summary>
    private static string TextoPdf(byte[] bytes)
    {
        try
        {
            using PdfDocument doc = PdfDocument.Open(bytes, null);
            StringBuilder sb = new StringBuilder();
            foreach (Page page in doc.GetPages())
                sb.Append('\n').Append(page.Text);
            return sb.ToString().Replace("\u00A0", " ");
        }
        catch
        {
            return "";
        }
    }

    /// <summary>
    /// Base directory for relative attachment paths, under the user profile.
    /// </summary>
    private static readonly string RaizArchivos = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), ".enlace", @"enlace-erp\app\espacios");

    /// <summary>
    /// Five hex groups of 8-4-4-4-12 characters bounded by word boundaries.
    /// </summary>
    private static readonly Regex UuidRegex  = new Regex(
        @"\b[0-9A-Fa-f]{8}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{4}-[0-9A-Fa-f]{12}\b", RegexOptions.Compiled);
    /// <summary>
    /// Captures 1 to 7 digits, or digits grouped in thousands with commas, with an optional
    /// two-digit decimal part after "$" or after "total"
    /// plus up to 12 non-digits; matching is case-sensitive, so "total: 850.00" yields 850.00 and
    /// "$1500" yields 1500.
    /// </summary>
    private static readonly Regex ImporteRegex = new Regex(
        @"(?:\$\s*|total[^0-9]{0,12})(\d{1,3}(?:,\d{3})+(?:\.\d{2})?|\d{1,7}(?:[.,]\d{2})?)",
        RegexOptions.Compiled);

    /// <summary>
    /// La respuesta de la IA puede traer texto alrededor del JSON ("aquí está: ```json ... ```"):
    /// se toma desde la primera llave hasta la última.
    /// </summary>
    private static (decimal? importe, DateTime? fecha, string? rfc, string? uuid, string? folio, string? emisor, string? tipo) ParsearJsonVision(string raw)
    {
        try
        {
            int
            ini = raw.IndexOf('{'), fin = raw.LastIndexOf('}');
            // A "{" must come before the last "}"; otherwise, like any parse error, the result is
            // the default tuple with every value null.
            if (ini < 0 || fin <= ini) return default;
            using JsonDocument doc = JsonDocument.Parse(raw.Substring(ini, fin - ini + 1));
            JsonElement r = doc.RootElement;
            // Only string properties are returned; numbers, nulls and missing keys give null.
            string? g(string k) => r.TryGetProperty(k, out JsonElement v) && v.ValueKind == JsonValueKind.String ? v.GetString() : null;

            decimal? imp = null;
            if (r.TryGetProperty("total", out JsonElement tv))
            {
                // Accepts total as a number or as text with "$" removed, parsed with invariant
                // culture, so "$1,500.00" gives 1500.00.
                if (tv.ValueKind == JsonValueKind.Number && tv.TryGetDecimal(out decimal d)) imp = d;
                else if (tv.ValueKind == JsonValueKind.String && decimal.TryParse(
                               (tv.GetString() ?? "").Replace("$", ""), NumberStyles.Any,
                               CultureInfo.InvariantCulture, out decimal d2)) imp = d2;
            }
            DateTime? fec = null;
            string? fStr = g("fecha");
            // A "YYYY-MM-DD" text parses with invariant culture; anything unparseable leaves the
            // date null.
            if (!string.IsNullOrWhiteSpace(fStr) && DateTime.TryParse(fStr, CultureInfo.InvariantCulture,
                                    DateTimeStyles.None, out DateTime fd)) fec = fd;
            return (imp, fec, g("rfc_emisor"), g("uuid"), g("folio"), g("emisor"), g("tipo"));
        }
        catch { return default; }
    }
    private static string? NormalizarRfc(string? rfc)
    {
        if (string.IsNullOrWhiteSpace(rfc)) return null;
        rfc = rfc.Trim().ToUpperInvariant();
        // Requires 3–4 letters (Ñ and & allowed), six digits and three alphanumerics, 12 or 13
        // characters in all; " abc010203xy9" becomes "ABC010203XY9", and any other shape gives
        // null.
        return Regex.IsMatch(rfc, @"^[A-ZÑ&]{3,4}\d{6}[A-Z0-9]{3}$") ? rfc : null;
    }

    /// <summary>Devuelve el mayor importe que aparece en el texto detrás de un signo de pesos o de "total".</summary>
    private static decimal? ImporteDeTexto(string texto)
    {
        decimal? mejor = null;
        foreach (Match m in ImporteRegex.Matches(texto))
        {
            if (!decimal.TryParse(m.Groups[1].Value.Replace(",", ""), NumberStyles.Any, CultureInfo.InvariantCulture, out decimal v))
                continue;
            // Keeps the largest captured value, so a "$120.00" subtotal next to "total 139.20"
            // gives 139.20.
            if (mejor is null || v > mejor.Value) mejor = v;
        }
        return mejor;
    }

    private static string ConceptoDe(string? tipo, string texto)
    {
        // A type that matches a catalog entry, ignoring case and accents, returns the catalog
        // spelling.
        if (!string.IsNullOrWhiteSpace(tipo))
        {
            string t = Normalizar(tipo);
            foreach (string c in TmsService.Conceptos)
                if (Normalizar(c) == t)
                    return c;
        }
        // Keywords are checked in a fixed order, so text holding both "hotel" and "diesel" becomes
        // Viáticos, and "ticket" maps to Peajes.
        string perfil = Normalizar($"{tipo} {texto}");
        if (Regex.IsMatch(perfil, "viatico|hospedaj|hotel"))
            return "Viáticos";
        if (Regex.IsMatch(perfil, "diesel|combustible|gasolina"))
            return "Combustible";
        if (Regex.IsMatch(perfil, "caseta|peaje|ticket"))
            return "Peajes";
        if (Regex.IsMatch(perfil, "operador|sueldo|nomina"))
            return "Operador";
        return "Otros";
    }

    private static string Normalizar(string? s)
    {
        if (string.IsNullOrEmpty(s)) return "";
        // Lowercases and decomposes characters, then drops the combining marks, so "Viáticos"
        // becomes "viaticos" and "ñ" becomes "n".
        s = s.ToLowerInvariant().Normalize(NormalizationForm.FormD);
        StringBuilder sb = new StringBuilder();
        foreach (char c in s)
            if (CharUnicodeInfo.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark)
                sb.Append(c);
        return sb.ToString();
    }

    /// <summary>
    /// Holds one receipt reading; Concepto starts as "Otros", which ProcesarViajeAsync treats as
    /// the sign that the caption may replace it.
    /// </summary>
    private sealed class AdjuntoGastoDatos
    {
        public decimal? Importe { get; set; }
        public DateTime? Fecha { get; set; }
        public string? RfcEmisor { get; set; }
        public string? Uuid { get; set; }
        public string? Folio { get; set; }
        public string? Emisor { get; set; }
        public string Concepto { get; set; } = "Otros";
    }
}
