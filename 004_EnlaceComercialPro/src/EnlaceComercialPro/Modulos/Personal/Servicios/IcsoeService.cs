/*
 * Signs in to the subcontracting registry portal in a headless browser with the tenant's e.firma
 * and captures the bearer token from the portal's own requests. It then calls the portal's JSON
 * services directly with that token. ConsultarAsync turns the informative-return directory into
 * IcsoeInformativa objects, adding PDF receipts and, for some returns, contracts and workers.
 * EnsayoCapturaAsync uses the same sign-in to gather period dates, counts and form options into an
 * EnsayoCaptura, with page writes blocked. Both methods share the per-RFC lock dictionary and the
 * JSON path helpers. Every failure is reported as an (Ok, Mensaje, …) tuple rather than an
 * exception.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using Dapper;
using Microsoft.Extensions.Logging;
using Microsoft.Playwright;

namespace EnlaceComercialPro.Modulos.Personal.Servicios
{
    /// <summary>
    /// Obtiene avisos informativos desde el portal del ICSOE
    /// (<c>https://s-icsoe.imss.gob.mx</c>) iniciando sesión con la e.firma del tenant.
    ///
    /// Estrategia:
    ///  1. Toma RFC, certificado, llave y contraseña de la e.firma del tenant.
    ///  2. Abre un Chromium headless, inicia sesión y obtiene el bearer token interceptando
    ///     las peticiones que el portal hace a sus microservicios tras abrir el nodo
    ///     "Informativas" del menú.
    ///  3. Con ese token invoca los microservicios del portal (directorio de informativas,
    ///     acuse PDF, contratos y trabajadores).
    ///
    /// Devuelve diagnóstico explícito (motivo) para no fallar en silencio.
    /// </summary>
    public static partial class IcsoeService
    {
        /// <summary>
        /// Starting page for the browser session; both public methods navigate here first and then
        /// click through to the sign-in form.
        /// </summary>
        private const string IcsoeBase = "https://s-icsoe.imss.gob.mx";
        /// <summary>
        /// Serves two purposes: it is the prefix for every direct service call, and the Request
        /// handlers match it as a substring to pick out the calls whose authorization header holds
        /// the session token.
        /// </summary>
        private const string ServiciosApi = "https://s-icsoe.imss.gob.mx/icsoe-services-api/";

        /// <summary>
        /// Navega por JSON siguiendo la ruta de propiedades; devuelve el texto o el
        /// número encontrado como cadena, o null si la ruta no existe.
        /// </summary>
        private static string? P(JsonElement e, params string[] ruta)
        {
            // Walks one property per path segment and returns null as soon as a step is missing or
            // lands on a non-object. For example, P(el, "periodo", "anio") on
            // {"periodo":{"anio":2023}} returns "2023", but if "periodo" is an array it returns
            // null.
            foreach (var k in ruta)
            {
                if (e.ValueKind != JsonValueKind.Object || !e.TryGetProperty(k, out e)) return null;
            }
            // Numbers come back as their raw JSON text so callers parse them in whatever type they
            // need. Booleans, arrays, objects and JSON null all yield null.
            return e.ValueKind switch
            {
                JsonValueKind.String => e.GetString(),
                JsonValueKind.Number => e.GetRawText(),
                _ => null,
            };
        }

        /// <summary>
        /// Returns null when the path is missing or the text is not a whole int. For example, "7"
        /// gives 7, while "7.0" or a value beyond int range gives null.
        /// </summary>
        private static int? PInt(JsonElement e, params string[] ruta) =>
            int.TryParse(P(e, ruta), out var v) ? v : null;

        /// <summary>
        /// Parses with the current culture and keeps only the date part, so "2023-05-10T14:30:00"
        /// becomes 2023-05-10 00:00. Missing or unparseable text gives null.
        /// </summary>
        private static DateTime? PFecha(JsonElement e, params string[] ruta) =>
            DateTime.TryParse(P(e, ruta), out var v) ? v.Date : null;

        /// <summary>
        /// Same walk as P, but the final element must itself be an object; callers use it to reach
        /// nested records such as cliente and domicilio before reading their fields.
        /// </summary>
        private static JsonElement? Obj(JsonElement e, params string[] ruta)
        {
            foreach (var k in ruta)
            {
                if (e.ValueKind != JsonValueKind.Object || !e.TryGetProperty(k, out e)) return null;
            }
            return e.ValueKind == JsonValueKind.Object ? e : null;
        }

        /// <summary>Candado por RFC para evitar corridas simultáneas;
        /// el resto de empresas del host no se bloquea.</summary>
        private static readonly ConcurrentDictionary<string, SemaphoreSlim> Candados = new();

        /// <summary>
        /// Descarga el directorio de informativas del contratista con su acuse PDF y,
        /// para las presentadas, los contratos y trabajadores declarados. No modifica la BD.
        /// </summary>
        /// <param name="connectionString">Conexión del tenant (para leer la e.firma).</param>
        /// <param name="log">Bitácora (sin secretos).</param>
        /// <param name="acusesConocidos">Informativas cuyo acuse ya se tiene y no se vuelve a descargar.</param>
        public static async Task<(bool Ok, string? Mensaje, List<IcsoeInformativa> Informativas)> ConsultarAsync(
            string connectionString, ILogger? log, ISet<long>? acusesConocidos = null,
            CancellationToken ct = default)
        {
            // Created before any work starts so every return, including the exception handlers,
            // hands back a list. After a mid-run exception the list can hold the returns parsed so
            // far.
            var informativas = new List<IcsoeInformativa>();
            // The credential tuple is read first. If it is not Ok its message is returned
            // unchanged and no browser or lock is touched.
            var (okC, credMsg, rfc, certificado, llave, password) = await LeerCredencialAsync(connectionString, log);
            if (!okC) return (false, credMsg, informativas);

            // The browser installation is checked before the lock is taken, so an unavailable
            // browser never leaves the RFC locked.
            NavegadorPlaywright.AsegurarInstalacion();
            if (!NavegadorPlaywright.Disponible())
                return (false, "El navegador para el portal no está disponible en este servidor.", informativas);

            // One SemaphoreSlim per RFC, created on first use and kept in the static dictionary.
            // WaitAsync(0) only tries the lock without waiting, so a second run for the same RFC
            // returns the busy message at once instead of queuing. Runs for other RFCs use their
            // own semaphores and proceed.
            var candado = Candados.GetOrAdd(rfc!, _ => new SemaphoreSlim(1, 1));
            if (!await candado.WaitAsync(0, ct))
                return (false, $"Ya hay una corrida para el contrato {rfc} en curso. Repite en unos minutos.", informativas);

            // The outer try/finally starts only after the lock is held, so the release in finally
            // always pairs with a successful WaitAsync.
            try
            {
                // The inner try turns cancellation and unexpected errors into messages. The outer
                // finally still releases the lock and clears the secrets afterwards.
                try
                {
                    using var pw = await Playwright.CreateAsync().ConfigureAwait(false);
                    IBrowser browser;
                    // Tries the bundled Chromium first. If launch throws, it retries once with the
                    // msedge channel, and only if both fail does the method return a message.
                    try { browser = await pw.Chromium.LaunchAsync(new() { Headless = true }).ConfigureAwait(false); }
                    catch (Exception ex)
                    {
                        log?.LogWarning(ex, "No se pudo iniciar Chromium; se intenta con Edge.");
                        try { browser = await pw.Chromium.LaunchAsync(new() { Channel = "msedge", Headless = true }).ConfigureAwait(false); }
                        catch (Exception ex2) { log?.LogWarning(ex2, "No se pudo iniciar Chromium/Edge."); return (false, "No se pudo iniciar el navegador del cliente.", informativas); }
                    }

                    // Disposing the browser here closes it on every return inside the block,
                    // including the early failure returns.
                    await using (browser)
                    {
                        // The es-MX locale matters because several selectors below match Spanish
                        // visible text such as "Inicio de Sesión" and "Informativas".
                        var context = await browser.NewContextAsync(new() { Locale = "es-MX" }).ConfigureAwait(false);
                        var page = await context.NewPageAsync().ConfigureAwait(false);
                        // Page actions without an explicit timeout wait up to 90 seconds; most
                        // steps below pass shorter explicit limits.
                        page.SetDefaultTimeout(90000);

                        // Written from the Request event handler and polled later. Each service
                        // request that carries a non-empty authorization header overwrites it, so
                        // the most recent token wins.
                        string? auth = null;
                        // Registered before the first navigation so no token-bearing request made
                        // after sign-in can slip past unobserved.
                        page.Request += (_, r) => {
                            if (r.Url.Contains(ServiciosApi) && r.Headers.TryGetValue("authorization", out var a) && !string.IsNullOrEmpty(a)) auth = a;
                        };

                        await page.GotoAsync(IcsoeBase, new() { WaitUntil = WaitUntilState.DOMContentLoaded, Timeout = 60000 }).ConfigureAwait(false);
                        // The selector is a union that can match several links, so First picks the
                        // earliest in document order.
                        await page.Locator("a[href*='login'], a:has-text('Inicio de Sesión'), #inicioSesion").First.ClickAsync().ConfigureAwait(false);

                        // The sign-in form lives inside a frame. The selector prefers the named
                        // iframe but also accepts any iframe.
                        var frameLoc = page.FrameLocator("iframe#Emsamblador, iframe");
                        try
                        {
                            // Waiting for the user field confirms that the form rendered. A
                            // timeout becomes a message instead of an exception.
                            await frameLoc.Locator("input[name='usuario'], #usuario_comun").WaitForAsync(new() { Timeout = 60000 }).ConfigureAwait(false);
                        }
                        catch
                        {
                            return (false, "No se mostró el formulario de acceso del portal.", informativas);
                        }
                        // Runs once the form is visible. If a captcha element is present the run
                        // stops here, because the automation has no way to answer it.
                        if (await frameLoc.Locator("iframe[src*='captcha'], .g-recaptcha").CountAsync().ConfigureAwait(false) > 0)
                            return (false, "El portal solicitó un captcha; no es posible continuar de forma automática.", informativas);

                        // The RFC, certificate, key and password are entered in order. The .cer
                        // and .key are uploaded straight from the in-memory byte arrays as file
                        // payloads, so nothing is written to disk.
                        await frameLoc.Locator("input[name='usuario'], #usuario_comun").FillAsync(rfc!).ConfigureAwait(false);
                        await frameLoc.Locator("input[type='file'][accept*='.cer']").SetInputFilesAsync(new FilePayload { Name = "certificado.cer", MimeType = "application/x-x509-ca-cert", Buffer = certificado }).ConfigureAwait(false);
                        await frameLoc.Locator("input[type='file'][accept*='.key']").SetInputFilesAsync(new FilePayload { Name = "llave.key", MimeType = "application/octet-stream", Buffer = llave }).ConfigureAwait(false);
                        await frameLoc.Locator("input[name='password'], #password_comun").FillAsync(password!).ConfigureAwait(false);
                        await frameLoc.Locator("button#AceptarCom_ufi").ClickAsync().ConfigureAwait(false);

                        try
                        {
                            // Sign-in counts as complete only when the document is fully loaded
                            // and the app-root element exists. Bad credentials typically leave the
                            // page without it, which is why the message points at the e.firma.
                            await page.WaitForFunctionAsync("() => document.readyState === 'complete' && document.querySelector('app-root') !== null", null, new() { Timeout = 60000 }).ConfigureAwait(false);
                        }
                        catch
                        {
                            return (false, "El portal no terminó de cargar tras iniciar sesión (revisa la e.firma).", informativas);
                        }

                        IResponse respuesta;
                        try
                        {
                            // RunAndWaitForResponseAsync starts listening before the click, so the
                            // contratista response cannot arrive unseen. The first response whose
                            // URL contains api/contratista is the one kept.
                            respuesta = await page.RunAndWaitForResponseAsync(
                                () => page.Locator("text=Informativas").First.ClickAsync(),
                                r => r.Url.Contains("api/contratista"),
                                new() { Timeout = 60000 }).ConfigureAwait(false);
                        }
                        catch
                        {
                            return (false, "No se obtuvo respuesta del menú de informativas.", informativas);
                        }
                        // A non-success status ends the run before any body parsing.
                        if (!respuesta.Ok) return (false, "El portal rechazó la consulta del contratista.", informativas);

                        long idContratista;
                        using (var doc = JsonDocument.Parse(await respuesta.TextAsync().ConfigureAwait(false)))
                        {
                            // The contractor id may arrive as a JSON string or number; P returns
                            // both as text. Anything that does not parse as long ends the run.
                            if (!long.TryParse(P(doc.RootElement, "idContratistaUsuario"), out idContratista))
                                return (false, "No se identificó al contratista en la respuesta del portal.", informativas);
                        }

                        // Waiting for the informativas route is only a best effort. A timeout is
                        // ignored because the token poll below is what actually gates progress.
                        try { await page.WaitForURLAsync(u => u.Contains("/informativas"), new() { Timeout = 30000 }).ConfigureAwait(false); } catch { }

                        // Polls up to 20 times at 500 ms, about 10 seconds in all, for the Request
                        // handler to capture a token. Cancelling ct during a delay throws
                        // OperationCanceledException, which becomes the cancellation message.
                        for (int i = 0; i < 20 && auth == null; i++)
                            await Task.Delay(500, ct).ConfigureAwait(false);
                        if (auth == null) return (false, "No se obtuvo el token de sesión del portal.", informativas);

                        // This one header set is shared by every direct service call below, so all
                        // of them reuse the same captured session token.
                        var authHeaders = new Dictionary<string, string>
                        {
                            ["authorization"] = auth,
                            ["Accept"] = "application/json"
                        };

                        // Local helper for authenticated GETs. A non-success status is logged and
                        // returns null, and an empty or whitespace body also returns null.
                        // Malformed JSON throws, and callers dispose the returned document.
                        async Task<JsonDocument?> ObtenerJsonAsync(string ruta)
                        {
                            var r = await context.APIRequest.GetAsync(ServiciosApi + ruta, new APIRequestContextOptions { Headers = authHeaders, Timeout = 60000 }).ConfigureAwait(false);
                            if (!r.Ok)
                            {
                                log?.LogWarning("GET {Ruta} devolvió {Status}", ruta, r.Status);
                                return null;
                            }
                            var txt = await r.TextAsync().ConfigureAwait(false);
                            return string.IsNullOrWhiteSpace(txt) ? null : JsonDocument.Parse(txt);
                        }

                        // The state and type id lists are sent to the directory search exactly as
                        // written. numTrabajadores = true asks the search to include worker
                        // counts, which are read below as numTrabajadores.
                        var payload = new
                        {
                            idContratistaUsuario = idContratista,
                            numTrabajadores = true,
                            idEstadosInformativa = new int[] { 4, 6, 7, 8, 5 },
                            idTipoInformativa = new int[] { 1, 3, 4, 5, 6 }
                        };
                        var rDirectorio = await context.APIRequest.PostAsync(ServiciosApi + "informativa/buscarTodasConteo/9", new APIRequestContextOptions { Headers = authHeaders, Timeout = 60000, DataObject = payload }).ConfigureAwait(false);
                        // A 204 means no returns match; it is reported as success with an empty
                        // list rather than as an error.
                        if (rDirectorio.Status == 204) return (true, null, informativas);
                        if (!rDirectorio.Ok) return (false, "El portal no devolvió el directorio de informativas.", informativas);

                        // The body must be a JSON array. Otherwise EnumerateArray throws, and the
                        // general handler reports a failure.
                        using var docDirectorio = JsonDocument.Parse(await rDirectorio.TextAsync().ConfigureAwait(false));
                        foreach (var el in docDirectorio.RootElement.EnumerateArray())
                        {
                            // Entries without a parseable id are skipped, because the id is needed
                            // for every later call and for the acusesConocidos check.
                            if (!long.TryParse(P(el, "id"), out var id)) continue;
                            // Missing numeric fields default to 0 and missing descriptions to an
                            // empty string, so the filter below can drop incomplete entries.
                            var inf = new IcsoeInformativa
                            {
                                Id = id,
                                Anio = PInt(el, "periodo", "anio") ?? 0,
                                Cuatrimestre = PInt(el, "periodo", "cuatrimestre") ?? 0,
                                Tipo = P(el, "tipoInformativa", "descripcion") ?? "",
                                TipoId = PInt(el, "tipoInformativa", "id") ?? 0,
                                Estado = P(el, "estadoInformativa", "descripcion") ?? "",
                                EstadoId = PInt(el, "estadoInformativa", "id") ?? 0,
                                FolioDefinitivo = P(el, "folioDefinitivo"),
                                FolioProvisional = P(el, "folioProvisional"),
                                Fecha = PFecha(el, "fechaRegistro"),
                                Cumplimiento = P(el, "cumplimiento", "descripcion"),
                                Contratos = PInt(el, "numContratos"),
                                Trabajadores = PInt(el, "numTrabajadores"),
                            };
                            // Keeps only years from 2021 on and four-month terms 1 to 3. An entry
                            // with no periodo gets Anio 0 and is dropped; so is one with
                            // cuatrimestre 4.
                            if (inf.Anio < 2021 || inf.Cuatrimestre < 1 || inf.Cuatrimestre > 3) continue;
                            informativas.Add(inf);
                        }

                        foreach (var inf in informativas)
                        {
                            // Cancellation is checked before each return, so a cancelled run stops
                            // between items and not partway through one.
                            ct.ThrowIfCancellationRequested();
                            // The receipt is fetched unless its id is in acusesConocidos; a null
                            // set means every receipt is fetched.
                            if (acusesConocidos == null || !acusesConocidos.Contains(inf.Id))
                            {
                                // Receipt failures are logged and skipped so the remaining returns
                                // still get processed. Invalid base64, for example, throws
                                // FormatException and is caught here.
                                try
                                {
                                    using var docAcuse = await ObtenerJsonAsync("informativa/archivo?folio=" + inf.Id.ToString()).ConfigureAwait(false);
                                    // The PDF arrives as base64 text in the bin_arc_pdf property.
                                    // A null document or missing property leaves Acuse unset.
                                    var pdfBase64 = docAcuse == null ? null : P(docAcuse.RootElement, "bin_arc_pdf");
                                    if (!string.IsNullOrEmpty(pdfBase64))
                                    {
                                        // The decoded bytes are kept only when longer than 5 bytes
                                        // and starting with the PDF signature; anything else
                                        // leaves Acuse unset without an error.
                                        var pdf = Convert.FromBase64String(pdfBase64);
                                        // Solo se acepta si es un PDF (%PDF).
                                        if (pdf.Length > 5 && pdf[0] == 0x25 && pdf[1] == 0x50 && pdf[2] == 0x44 && pdf[3] == 0x46)
                                            inf.Acuse = pdf;
                                    }
                                }
                                catch (Exception ex)
                                {
                                    log?.LogWarning(ex, "No se pudo descargar el acuse de la informativa {Id}.", inf.Id);
                                }
                            }

                            // Contracts are fetched only for returns whose EstadoId is 4 and whose
                            // Contratos count is present and non-zero. The receipt step above runs
                            // for every return regardless.
                            if (inf.EstadoId != 4 || (inf.Contratos ?? 0) == 0) continue;

                            // Unlike the receipt step, errors here are not caught per item. A
                            // failure in a contract, detail or worker call reaches the outer
                            // handler and ends the whole run with the partial list.
                            using var docContratos = await ObtenerJsonAsync("informativa/contratos?idInformativa=" + inf.Id.ToString()).ConfigureAwait(false);
                            if (docContratos == null || docContratos.RootElement.ValueKind != JsonValueKind.Array) continue;

                            foreach (var c in docContratos.RootElement.EnumerateArray())
                            {
                                // Contract entries without a parseable id are skipped.
                                if (!long.TryParse(P(c, "id"), out var idContrato)) continue;

                                // A contract without a detail document or a cliente object is
                                // skipped entirely, since the client data is what the contract
                                // record holds.
                                using var docContrato = await ObtenerJsonAsync("contrato/detalle/" + idContrato.ToString()).ConfigureAwait(false);
                                if (docContrato == null) continue;
                                var raiz = docContrato.RootElement;
                                var cliente = Obj(raiz, "cliente");
                                if (!cliente.HasValue) continue;
                                // Prefers domicilio and falls back to domicilioFiscal. If neither
                                // exists, the address fields stay null.
                                var domicilio = Obj(cliente.Value, "domicilio") ?? Obj(cliente.Value, "domicilioFiscal");

                                var contrato = new IcsoeContrato
                                {
                                    Id = idContrato,
                                    Folio = P(raiz, "folioDefinitivo"),
                                    Inicio = PFecha(raiz, "fechaInicio"),
                                    Fin = PFecha(raiz, "fechaFin"),
                                    Objeto = P(raiz, "objeto"),
                                    Servicio = P(raiz, "servicio"),
                                    Rfc = (P(cliente.Value, "rfc") ?? "").Trim().ToUpperInvariant(),
                                    Nombre = P(cliente.Value, "razonSocial") ?? "",
                                    Correo = P(cliente.Value, "correo"),
                                    Celular = P(cliente.Value, "celular"),
                                    TelefonoFijo = P(cliente.Value, "telefono"),
                                };
                                // Address parts sit at different nesting depths. For example,
                                // Entidad is read from
                                // asentamiento.localidad.municipio.entidad.nombre, and a missing
                                // step leaves that one field null.
                                if (domicilio.HasValue)
                                {
                                    contrato.Calle = P(domicilio.Value, "calle");
                                    contrato.NumExterior = P(domicilio.Value, "numExterior");
                                    contrato.CodigoPostal = P(domicilio.Value, "codigoPostal", "codigoPostal");
                                    contrato.Colonia = P(domicilio.Value, "asentamiento", "nombre");
                                    contrato.Municipio = P(domicilio.Value, "asentamiento", "localidad", "municipio", "nombre");
                                    contrato.Entidad = P(domicilio.Value, "asentamiento", "localidad", "municipio", "entidad", "nombre");
                                }
                                // Contracts whose client RFC is empty are dropped before the
                                // worker request, so no worker call is made for them.
                                if (contrato.Rfc.Length == 0) continue;

                                // A null or non-array worker response still lets the contract be
                                // added, just with no workers.
                                using (var docTrabajadores = await ObtenerJsonAsync("contrato/" + idContrato.ToString() + "/trabajadores").ConfigureAwait(false))
                                {
                                    if (docTrabajadores != null && docTrabajadores.RootElement.ValueKind == JsonValueKind.Array)
                                    {
                                        foreach (var t in docTrabajadores.RootElement.EnumerateArray())
                                        {
                                            var nss = P(t, "nss");
                                            // Workers without an NSS are skipped; the NSS is
                                            // trimmed before storing.
                                            if (string.IsNullOrWhiteSpace(nss)) continue;
                                            contrato.Trabajadores.Add(new IcsoeTrabajador
                                            {
                                                Nss = nss.Trim(),
                                                Curp = P(t, "curp"),
                                                Inicio = PFecha(t, "fechaAlta"),
                                                Nombre = string.Join(" ", new[] { P(t, "nombres"), P(t, "primerApellido"), P(t, "segundoApellido") }.Where(z => !string.IsNullOrWhiteSpace(z))),
                                                Sbc = decimal.TryParse(P(t, "sbc"), NumberStyles.Any, CultureInfo.InvariantCulture, out var sbc) ? sbc : null,
                                            });
                                        }
                                    }
                                    // The contract is added after the worker step even when the
                                    // worker list came back empty.
                                    inf.ListaContratos.Add(contrato);
                                }
                            }
                        }

                        // Reached after every return has been processed. Individual receipt
                        // failures do not turn the result into a failure.
                        return (true, null, informativas);
                    }
                }
                catch (OperationCanceledException)
                {
                    // Covers cancellation through ct, both from ThrowIfCancellationRequested and
                    // from the polling delays.
                    return (false, "La consulta al ICSOE se canceló.", informativas);
                }
                catch (Exception ex)
                {
                    // Any other exception is logged in full, and the caller gets a generic message
                    // together with whatever returns were already collected.
                    log?.LogError(ex, "Error al consultar el ICSOE.");
                    return (false, "Falló la consulta al ICSOE; revisa la bitácora.", informativas);
                }
            }
            finally
            {
                // The lock is released first so a new run for this RFC can start. Then the local
                // password reference is reset and the key bytes are zeroed, on every exit path
                // after the lock was acquired.
                candado.Release();
                password = "";
                Array.Clear(llave, 0, llave.Length);
            }
        }

        /// <summary>
        /// Consulta la situación del periodo de Ensayo de Captura para un cuatrimestre:
        /// fechas de firma del periodo, informativas en captura, ya presentadas y los
        /// tipos de informativa que ofrece el formulario. El portal se navega en modo
        /// de solo consulta.
        /// </summary>
        public static async Task<(bool Ok, string? Mensaje, EnsayoCaptura? Datos)> EnsayoCapturaAsync(
            string connectionString,
            ILogger? log,
            int anio,
            int cuatrimestre,
            CancellationToken ct = default)
        {
            // Credential check, browser check and per-RFC lock follow the same order and rules as
            // ConsultarAsync, so this method and ConsultarAsync cannot run at the same time for
            // one RFC.
            var (okC, credMsg, rfc, certificado, llave, password) = await LeerCredencialAsync(connectionString, log);
            if (!okC) return (false, credMsg, null);

            NavegadorPlaywright.AsegurarInstalacion();
            if (!NavegadorPlaywright.Disponible())
                return (false, "El navegador para el portal no está disponible en este servidor.", null);

            var candado = Candados.GetOrAdd(rfc!, _ => new SemaphoreSlim(1, 1));
            if (!await candado.WaitAsync(0, ct))
                return (false, $"Ya hay una corrida para el contrato {rfc} en curso. Repite en unos minutos.", null);

            // Timing starts once the lock is held and is recorded in Segundos only when the method
            // reaches its successful return.
            var cronometro = System.Diagnostics.Stopwatch.StartNew();
            try
            {
                try
                {
                    using var pw = await Microsoft.Playwright.Playwright.CreateAsync().ConfigureAwait(false);
                    IBrowser browser;
                    // Same Chromium-then-Edge fallback as ConsultarAsync, but launch failures here
                    // are not logged.
                    try { browser = await pw.Chromium.LaunchAsync(new() { Headless = true }).ConfigureAwait(false); }
                    catch
                    {
                        try { browser = await pw.Chromium.LaunchAsync(new() { Channel = "msedge", Headless = true }).ConfigureAwait(false); }
                        catch { return (false, "No se pudo iniciar el navegador del cliente.", null); }
                    }

                    await using (browser)
                    {
                        var context = await browser.NewContextAsync(new() { Locale = "es-MX" }).ConfigureAwait(false);
                        var page = await context.NewPageAsync().ConfigureAwait(false);
                        page.SetDefaultTimeout(90000);

                        string? auth = null;
                        page.Request += (_, r) => {
                            if (r.Url.Contains(ServiciosApi) && r.Headers.TryGetValue("authorization", out var a) && !string.IsNullOrEmpty(a)) auth = a;
                        };

                        // Solo consulta: se bloquea cualquier petición del portal que pudiera modificar datos.
                        await page.RouteAsync("**/*", async (route) => {
                            // Every request the page makes passes through this handler.
                            var req = route.Request;
                            // GET and OPTIONS pass. Any URL containing /login or /oauth also
                            // passes whatever its method, so the sign-in submission still works.
                            // Every other request is logged and aborted.
                            if (req.Method == "GET" || req.Method == "OPTIONS" || req.Url.Contains("/login") || req.Url.Contains("/oauth"))
                            {
                                await route.ContinueAsync().ConfigureAwait(false);
                                return;
                            }
                            log?.LogWarning("Se bloqueó la petición {Metodo} {Url}; la revisión es de solo consulta.", req.Method, req.Url);
                            await route.AbortAsync().ConfigureAwait(false);
                        }).ConfigureAwait(false);

                        // From here to the token poll the sign-in and token capture repeat
                        // ConsultarAsync step for step, with the same timeouts and failure
                        // messages.
                        await page.GotoAsync(IcsoeBase, new() { WaitUntil = WaitUntilState.DOMContentLoaded, Timeout = 60000 }).ConfigureAwait(false);
                        await page.Locator("a[href*='login'], a:has-text('Inicio de Sesión'), #inicioSesion").First.ClickAsync().ConfigureAwait(false);

                        var frameLoc = page.FrameLocator("iframe#Emsamblador, iframe");
                        try
                        {
                            await frameLoc.Locator("input[name='usuario'], #usuario_comun").WaitForAsync(new() { Timeout = 60000 }).ConfigureAwait(false);
                        }
                        catch
                        {
                            return (false, "No se mostró el formulario de acceso del portal.", null);
                        }
                        if (await frameLoc.Locator("iframe[src*='captcha'], .g-recaptcha").CountAsync().ConfigureAwait(false) > 0)
                            return (false, "El portal solicitó un captcha; no es posible continuar de forma automática.", null);

                        await frameLoc.Locator("input[name='usuario'], #usuario_comun").FillAsync(rfc!).ConfigureAwait(false);
                        await frameLoc.Locator("input[type='file'][accept*='.cer']").SetInputFilesAsync(new FilePayload { Name = "certificado.cer", MimeType = "application/x-x509-ca-cert", Buffer = certificado }).ConfigureAwait(false);
                        await frameLoc.Locator("input[type='file'][accept*='.key']").SetInputFilesAsync(new FilePayload { Name = "llave.key", MimeType = "application/octet-stream", Buffer = llave }).ConfigureAwait(false);
                        await frameLoc.Locator("input[name='password'], #password_comun").FillAsync(password!).ConfigureAwait(false);
                        await frameLoc.Locator("button#AceptarCom_ufi").ClickAsync().ConfigureAwait(false);

                        try
                        {
                            await page.WaitForFunctionAsync("() => document.readyState === 'complete' && document.querySelector('app-root') !== null", null, new() { Timeout = 60000 }).ConfigureAwait(false);
                        }
                        catch
                        {
                            return (false, "El portal no terminó de cargar tras iniciar sesión (revisa la e.firma).", null);
                        }

                        IResponse respuesta;
                        try
                        {
                            respuesta = await page.RunAndWaitForResponseAsync(
                                () => page.Locator("text=Informativas").First.ClickAsync(),
                                r => r.Url.Contains("api/contratista"),
                                new() { Timeout = 60000 }).ConfigureAwait(false);
                        }
                        catch
                        {
                            return (false, "No se obtuvo respuesta del menú de informativas.", null);
                        }
                        if (!respuesta.Ok) return (false, "El portal rechazó la consulta del contratista.", null);

                        long idContratista;
                        using (var doc = JsonDocument.Parse(await respuesta.TextAsync().ConfigureAwait(false)))
                        {
                            // The same contractor-id check as ConsultarAsync, with a message tied
                            // to the capture-period review.
                            if (!long.TryParse(P(doc.RootElement, "idContratistaUsuario"), out idContratista))
                                return (false, "No se identificó al contratista; no es posible revisar el periodo de captura.", null);
                        }

                        try { await page.WaitForURLAsync(u => u.Contains("/informativas"), new() { Timeout = 30000 }).ConfigureAwait(false); } catch { }

                        for (int i = 0; i < 20 && auth == null; i++)
                            await Task.Delay(500, ct).ConfigureAwait(false);
                        if (auth == null) return (false, "No se obtuvo el token de sesión del portal.", null);

                        var authHeaders = new Dictionary<string, string>
                        {
                            ["authorization"] = auth,
                            ["Accept"] = "application/json"
                        };

                        // Filled section by section. A section that fails or returns nothing
                        // leaves its defaults (null, false, 0, empty list) and does not fail the
                        // whole review.
                        var consulta = new EnsayoCaptura();
                        // Reads the periods for the requested year. A non-success status leaves
                        // periodoId null, which later stops the form step from choosing a period.
                        var rPeriodos = await context.APIRequest.GetAsync(ServiciosApi + "periodo/anio/" + anio.ToString(), new APIRequestContextOptions { Headers = authHeaders, Timeout = 60000 }).ConfigureAwait(false);
                        string? periodoId = null;
                        if (rPeriodos.Ok)
                        {
                            using var docPeriodos = JsonDocument.Parse(await rPeriodos.TextAsync().ConfigureAwait(false));
                            // Every entry matching the requested cuatrimestre overwrites the
                            // values, so if several match, the last one wins.
                            foreach (var per in docPeriodos.RootElement.EnumerateArray())
                            {
                                if (PInt(per, "cuatrimestre") != cuatrimestre) continue;
                                periodoId = P(per, "id");
                                consulta.Periodo = P(per, "periodoCorto");
                                // Only the JSON literal true counts as active; a string "true" or
                                // a missing property leaves PeriodoActivo false.
                                consulta.PeriodoActivo = per.TryGetProperty("activo", out var pa) && pa.ValueKind == JsonValueKind.True;
                                // Signing dates arrive as Unix milliseconds and are shifted to a
                                // fixed UTC-6 offset before the date is taken. For example,
                                // 1672552800000 is 2023-01-01 06:00 UTC, which becomes 2023-01-01
                                // 00:00 at UTC-6, so the date is 2023-01-01.
                                if (long.TryParse(P(per, "controlDependientePeriodoFechaFirmaContratoDesde"), out var fdv)) consulta.FirmaDesde = DateTimeOffset.FromUnixTimeMilliseconds(fdv).ToOffset(TimeSpan.FromHours(-6)).DateTime.Date;
                                if (long.TryParse(P(per, "controlDependientePeriodoFechaFirmaContratoHasta"), out var fhv)) consulta.FirmaHasta = DateTimeOffset.FromUnixTimeMilliseconds(fhv).ToOffset(TimeSpan.FromHours(-6)).DateTime.Date;
                            }
                        }

                        // Uses the same directory search as ConsultarAsync but with state id 1 and
                        // type ids 1 and 3. Only the number of entries returned is used.
                        var payloadCaptura = new
                        {
                            idContratistaUsuario = idContratista,
                            numTrabajadores = true,
                            idEstadosInformativa = new int[] { 1 },
                            idTipoInformativa = new int[] { 1, 3 }
                        };
                        var rCaptura = await context.APIRequest.PostAsync(ServiciosApi + "informativa/buscarTodasConteo/9", new APIRequestContextOptions { Headers = authHeaders, Timeout = 60000, DataObject = payloadCaptura }).ConfigureAwait(false);
                        // A failure or a 204 leaves EnCaptura at 0, so a failed call and zero
                        // items in capture look the same.
                        if (rCaptura.Ok && rCaptura.Status != 204)
                        {
                            using var docCaptura = JsonDocument.Parse(await rCaptura.TextAsync().ConfigureAwait(false));
                            if (docCaptura.RootElement.ValueKind == JsonValueKind.Array)
                                consulta.EnCaptura = docCaptura.RootElement.GetArrayLength();
                        }

                        // Adds the year as a string to the search and filters to term 4 entries.
                        // The four-month term is then filtered on the client side below.
                        var payloadPresentadas = new
                        {
                            anio = anio.ToString(),
                            idContratistaUsuario = idContratista,
                            numTrabajadores = true,
                            idEstadosInformativa = new int[] { 4 },
                            idTipoInformativa = new int[] { 1, 4, 5, 6, 3 }
                        };
                        var rPresentadas = await context.APIRequest.PostAsync(ServiciosApi + "informativa/buscarTodasConteo/9", new APIRequestContextOptions { Headers = authHeaders, Timeout = 60000, DataObject = payloadPresentadas }).ConfigureAwait(false);
                        if (rPresentadas.Ok && rPresentadas.Status != 204)
                        {
                            using var docPresentadas = JsonDocument.Parse(await rPresentadas.TextAsync().ConfigureAwait(false));
                            if (docPresentadas.RootElement.ValueKind == JsonValueKind.Array)
                                foreach (var ypa in docPresentadas.RootElement.EnumerateArray())
                                    if (PInt(ypa, "periodo", "cuatrimestre") == cuatrimestre)
                                        consulta.YaPresentadas.Add(P(ypa, "folioDefinitivo") + " — " + P(ypa, "tipoInformativa", "descripcion"));
                        }

                        // The form check is best effort. Any failure is logged, and the result is
                        // still returned with FormularioAbrio and PeriodoDisponible showing how
                        // far the form got.
                        try
                        {
                            // Goes straight to the page that holds the after-the-fact registration
                            // action, without going back through the menu.
                            await page.GotoAsync("https://s-icsoe.imss.gob.mx/consultar-veracidad/#/ver-e-editar-v-a", new() { WaitUntil = WaitUntilState.DOMContentLoaded, Timeout = 60000 }).ConfigureAwait(false);
                            await page.Locator("text=Registrar informativa a posteriori").First.ClickAsync(new() { Timeout = 30000 }).ConfigureAwait(false);

                            var selAnio = page.Locator("select[formcontrolname='anio']").First;
                            await selAnio.WaitForAsync(new() { Timeout = 30000 }).ConfigureAwait(false);
                            // Set as soon as the year selector is visible, before any option is
                            // chosen, so it records only that the form rendered.
                            consulta.FormularioAbrio = true;
                            // The year is chosen by its visible label, so the option text must
                            // match the year's digits exactly.
                            await selAnio.SelectOptionAsync(new SelectOptionValue { Label = anio.ToString() }).ConfigureAwait(false);

                            var selPeriodo = page.Locator("select[formcontrolname='periodo']").First;
                            // Waits until the period selector holds more than one option, meaning
                            // the form has filled it in beyond its placeholder after the year
                            // change.
                            await page.WaitForFunctionAsync("() => document.querySelectorAll(\"select[formcontrolname='periodo'] option\").length > 1", null, new() { Timeout = 20000 }).ConfigureAwait(false);

                            // The period id from the periods service must exist as an option
                            // value. If the service failed or the form does not offer that period,
                            // PeriodoDisponible stays false and no types are read.
                            if (periodoId != null && await selPeriodo.Locator("option[value='" + periodoId + "']").CountAsync().ConfigureAwait(false) > 0)
                            {
                                await selPeriodo.SelectOptionAsync(new SelectOptionValue { Value = periodoId }).ConfigureAwait(false);
                                consulta.PeriodoDisponible = true;
                                // A fixed pause gives the form time to fill the type list after
                                // the period change; it also honours cancellation.
                                await Task.Delay(1500, ct).ConfigureAwait(false);

                                // Collects the type option texts, dropping blanks and the
                                // placeholder that contains "Seleccione", and trims each one.
                                var tipos = await page.Locator("select[formcontrolname='tipoInformativa'] option").AllInnerTextsAsync().ConfigureAwait(false);
                                foreach (var tipo in tipos)
                                    if (!string.IsNullOrWhiteSpace(tipo) && !tipo.Contains("Seleccione"))
                                        consulta.TiposInformativa.Add(tipo.Trim());
                            }
                        }
                        catch (Exception ex)
                        {
                            log?.LogWarning(ex, "No se pudo revisar el formulario de captura.");
                        }

                        cronometro.Stop();
                        // Whole seconds, truncated; an elapsed time of 83.7 s is stored as 83.
                        consulta.Segundos = (int)cronometro.Elapsed.TotalSeconds;
                        return (true, null, consulta);
                    }
                }
                catch (OperationCanceledException)
                {
                    return (false, "La revisión del periodo de captura se canceló.", null);
                }
                catch (Exception ex)
                {
                    log?.LogError(ex, "Error al revisar el periodo de captura del ICSOE.");
                    return (false, "Falló la revisión del periodo de captura; revisa la bitácora.", null);
                }
            }
            finally
            {
                // Same cleanup as ConsultarAsync: release the RFC lock, then reset the password
                // reference and zero the key bytes.
                candado.Release();
                password = "";
                Array.Clear(llave, 0, llave.Length);
            }
        }

        /// <summary>
        /// Result of EnsayoCapturaAsync. Every member starts at a neutral value, and the two lists
        /// are created with the object and have no setter, so callers never see them as null even
        /// when a section failed.
        /// </summary>
        public sealed class EnsayoCaptura
        {
            /// <summary>
            /// True only when the form offered the period id that the periods service returned for
            /// the requested term.
            /// </summary>
            public bool PeriodoDisponible { get; set; }
            public string? Periodo { get; set; }
            public bool PeriodoActivo { get; set; }
            /// <summary>
            /// Both signing dates are date-only values taken at the UTC-6 offset; each stays null
            /// when the service omitted it or it was not numeric.
            /// </summary>
            public DateTime? FirmaDesde { get; set; }
            public DateTime? FirmaHasta { get; set; }
            public List<string> TiposInformativa { get; } = new();
            /// <summary>
            /// Count of in-capture entries from the search; 0 also covers a failed call or a 204.
            /// </summary>
            public int EnCaptura { get; set; }
            /// <summary>
            /// One "folio — type" text per filed return of the requested term.
            /// </summary>
            public List<string> YaPresentadas { get; } = new();
            public bool FormularioAbrio { get; set; }
            public int Segundos { get; set; }
        }
    }
}
