/*
 * Connects the application to a WhatsApp relay server over HTTP and JSON, holding one activation
 * record that is cached in memory and persisted to a file. ActivarAsync sends the licence envelope
 * and hardware id, then stores the returned key through GuardarActivacion. DirectorioAsync,
 * BuzonAsync and EnviarAsync only proceed when ClaveVigente yields a key and Disponible holds;
 * each sends that key with PostAsync. Activation state is guarded by _lock, while the shared
 * RelayEstado object collects sync counts, message counts, timestamps and the last error. Request
 * failures are turned into result tuples or recorded errors, with one exception: BuzonAsync
 * rethrows cancellation.
 */
using System.Net.Http.Headers;
using System.Text.Json;

using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public sealed class WhatsAppRelayClient
    : IWhatsAppRelay
{
    private readonly Microsoft.Extensions.Configuration.IConfiguration _config;
    private readonly EnlaceComercialPro.Services.ILicenseService _license;
    private readonly System.Net.Http.IHttpClientFactory _http;
    private readonly Microsoft.Extensions.Logging.ILogger<WhatsAppRelayClient> _log;
    /// <summary>
    /// Guards _activacion and _cargado, so the activation file is read, written or deleted by one
    /// caller at a time.
    /// </summary>
    private readonly object _lock = new object();
    /// <summary>
    /// Shared status object handed out by Estado; the methods below write to it without taking
    /// _lock.
    /// </summary>
    private readonly RelayEstado _estado = new RelayEstado();
    private WhatsAppRelayClient.ActivacionRelay _activacion;
    /// <summary>
    /// True once the activation file has been read, saved or deleted, so LeerActivacion reads the
    /// disk at most once until Desactivar or GuardarActivacion changes the cache.
    /// </summary>
    private bool _cargado;

    public WhatsAppRelayClient(Microsoft.Extensions.Configuration.IConfiguration config, EnlaceComercialPro.Services.ILicenseService license, System.Net.Http.IHttpClientFactory http, Microsoft.Extensions.Logging.ILogger<WhatsAppRelayClient> log)
    {
        this._config = config;
        this._license = license;
        this._http = http;
        this._log = log;
    }

    /// <summary>
    /// Static path to the activation file, built from a special folder plus fixed segments; every
    /// read, write and delete of the activation uses this one path.
    /// </summary>
    private static string Archivo
    {
        get
        {
            return Despacho.TextoDeCuatroTextos(Despacho.CarpetaEspecial((System.Environment.SpecialFolder)(int)nsh.dltr((long)1340), 0), nsj.dltz(8502), nsj.dltz(2512), nsj.dltz(31981), 1);
        }
    }

    /// <summary>
    /// Relay base URL from configuration, trimmed and with one trailing character removed; a
    /// missing setting becomes an empty string, which then fails the prefix check in Disponible.
    /// </summary>
    private string Url
    {
        get
        {
            return (this._config[nsj.dltz(31982)] ?? "").Trim().TrimEnd((char)(int)nsh.dltr((long)1352));
        }
    }

    public RelayEstado Estado
    {
        get
        {
            return this._estado;
        }
    }

    /// <summary>
    /// The first setting is checked first; if it fails that check the result is false whatever the
    /// second setting holds.
    /// </summary>
    public bool TieneNumeroPropio
    {
        get
        {
            if (Despacho.ReglaTexto(this._config[nsj.dltz(10739)], 1))
            {
                return false;
            }

            return !Despacho.ReglaTexto(this._config[nsj.dltz(10740)], 1);
        }
    }

    /// <summary>
    /// The relay counts as available only when all three checks pass: the URL starts with the
    /// expected prefix, TieneNumeroPropio is false, and a third setting passes a case-insensitive
    /// comparison.
    /// </summary>
    public bool Disponible
    {
        get
        {
            if (!this.Url.StartsWith(nsj.dltz(6744), System.StringComparison.OrdinalIgnoreCase))
            {
                return false;
            }

            if (this.TieneNumeroPropio)
            {
                return false;
            }

            return !Despacho.TextosIguales(this._config[nsj.dltz(31983)], nsj.dltz(2821), System.StringComparison.OrdinalIgnoreCase, 0);
        }
    }

    /// <summary>
    /// In use means available and also holding a key that ClaveVigente accepts for this machine.
    /// </summary>
    public bool EnUso
    {
        get
        {
            if (!this.Disponible)
            {
                return false;
            }

            return this.ClaveVigente() != null;
        }
    }

    /// <summary>
    /// The number saved with the activation wins; the configured number is the fallback when there
    /// is no activation or it has no number.
    /// </summary>
    public string Numero
    {
        get
        {
            return this.LeerActivacion()?.Numero ?? this._config[nsj.dltz(31984)];
        }
    }

    /// <summary>
    /// Returns the cached activation, loading it from the file on the first call; _cargado is set
    /// before the read, so a missing or corrupt file is logged once and not retried until the
    /// activation is saved or cleared.
    /// </summary>
    private WhatsAppRelayClient.ActivacionRelay LeerActivacion()
    {
        object bloqueo = this._lock;
        bool tomado = false;
        try
        {
            System.Threading.Monitor.Enter(bloqueo, ref tomado);
            if (this._cargado)
            {
                return this._activacion;
            }

            this._cargado = true;
            try
            {
                if (Despacho.ReglaTexto(WhatsAppRelayClient.Archivo, 3))
                {
                    this._activacion = System.Text.Json.JsonSerializer.Deserialize<WhatsAppRelayClient.ActivacionRelay>(Despacho.RecortarTexto(WhatsAppRelayClient.Archivo, (int)nsh.dltr((long)18)), (System.Text.Json.JsonSerializerOptions)null);
                }
            }
            catch (System.Exception ex)
            {
                Despacho.RegistrarLog(this._log, nsj.dltz(31985), new object[] { ex.Message }, 0);
                this._activacion = null;
            }

            return this._activacion;
        }
        finally
        {
            if (tomado)
            {
                Despacho.SalirMonitor(bloqueo, 0);
            }
        }
    }

    /// <summary>
    /// Returns null unless an activation exists, its stored key passes the first check, and its
    /// recorded hardware id matches the licence's current one ignoring case. An activation copied
    /// from another machine therefore yields no key.
    /// </summary>
    private string ClaveVigente()
    {
        WhatsAppRelayClient.ActivacionRelay activacion = this.LeerActivacion();
        if (activacion == null || Despacho.ReglaTexto(activacion.Clave, 0) || !Despacho.TextosIguales(activacion.Hwid, this._license.GetHWID(), System.StringComparison.OrdinalIgnoreCase, 0))
        {
            return null;
        }

        // The stored key is passed through a helper; an exception, an empty result or a result
        // with the rejected prefix all give null instead of a key.
        try
        {
            string clave = Despacho.RecortarTexto(activacion.Clave, (int)nsh.dltr((long)29));
            return Despacho.ReglaTexto(clave, 0) || clave.StartsWith(nsj.dltz(10484)) ? null : clave;
        }
        catch
        {
            return null;
        }
    }

    /// <summary>
    /// Persists the activation and updates the cache under the lock. The cache changes only after
    /// the file steps succeed, so an exception here leaves the previous activation in memory.
    /// </summary>
    private void GuardarActivacion(WhatsAppRelayClient.ActivacionRelay activacion)
    {
        object bloqueo = this._lock;
        bool tomado = false;
        try
        {
            System.Threading.Monitor.Enter(bloqueo, ref tomado);
            Despacho.CrearCarpeta(Despacho.RecortarTexto(WhatsAppRelayClient.Archivo, (int)nsh.dltr((long)368)), 0);
            // The JSON goes to a second path derived from the activation file path, and that path
            // is then passed with the activation file path to a helper with a true flag.
            string temporal = Despacho.ConcatenarTexto(WhatsAppRelayClient.Archivo, nsj.dltz(16186), 0);
            Despacho.EscribirTextoArchivo(temporal, System.Text.Json.JsonSerializer.Serialize<WhatsAppRelayClient.ActivacionRelay>(activacion, (System.Text.Json.JsonSerializerOptions)null), 1);
            Despacho.CopiarOMoverArchivo(temporal, WhatsAppRelayClient.Archivo, true, 1);
            this._activacion = activacion;
            this._cargado = true;
        }
        finally
        {
            if (tomado)
            {
                Despacho.SalirMonitor(bloqueo, 0);
            }
        }
    }

    /// <summary>
    /// Removes the activation. Errors while deleting the file are swallowed, but the cache is still
    /// set to null with _cargado true, so this process treats itself as deactivated even if the
    /// file remains.
    /// </summary>
    public void Desactivar()
    {
        object bloqueo = this._lock;
        bool tomado = false;
        try
        {
            System.Threading.Monitor.Enter(bloqueo, ref tomado);
            try
            {
                if (Despacho.ReglaTexto(WhatsAppRelayClient.Archivo, 3))
                {
                    Despacho.BorrarArchivo(WhatsAppRelayClient.Archivo, 2);
                }
            }
            catch
            {
            }

            this._activacion = null;
            this._cargado = true;
        }
        finally
        {
            if (tomado)
            {
                Despacho.SalirMonitor(bloqueo, 0);
            }
        }

        // Sync figures are reset outside the lock, so a concurrent DirectorioAsync could write
        // them again afterwards.
        this._estado.Celulares = 0;
        this._estado.UltimaSync = default;
    }

    /// <summary>
    /// Stores the message and a timestamp together; BuzonAsync later uses that timestamp to expire
    /// the error.
    /// </summary>
    private void RegistrarError(string mensaje)
    {
        this._estado.UltimoError = mensaje;
        this._estado.UltimoErrorEl = new System.Nullable<System.DateTime>(Despacho.AhoraLocal(0));
    }

    /// <summary>
    /// Posts the body as JSON to the relay URL joined with ruta and returns the status code
    /// together with the parsed body. A non-success status does not throw, but network errors,
    /// timeouts and cancellation propagate to the caller.
    /// </summary>
    private async System.Threading.Tasks.Task<System.ValueTuple<int, System.Nullable<System.Text.Json.JsonElement>>> PostAsync(string ruta, object cuerpo, string clave, System.Threading.CancellationToken ct = default, int timeoutSeg = 15)
    {
        System.Net.Http.HttpClient cliente = Despacho.CrearClienteHttp(this._http, 0);
        // The timeout is set on each client taken from the factory, so every call can use its own
        // limit.
        cliente.Timeout = Despacho.LapsoDeNumero(timeoutSeg, 0);
        using System.Net.Http.HttpRequestMessage peticion = new System.Net.Http.HttpRequestMessage(Despacho.MetodoHttp(0), Despacho.ConcatenarTexto(this.Url, ruta, 0));
        peticion.Content = new System.Net.Http.StringContent(System.Text.Json.JsonSerializer.Serialize<object>(cuerpo, (System.Text.Json.JsonSerializerOptions)null), Despacho.CodificacionTexto(0), nsj.dltz(8505));
        // The activation request passes null here because it has no key yet; every later call
        // sends the key in this header.
        if (clave != null)
        {
            peticion.Headers.Add(nsj.dltz(32010), clave);
        }

        using System.Net.Http.HttpResponseMessage respuesta = await cliente.SendAsync(peticion, ct);
        string texto = await respuesta.Content.ReadAsStringAsync(ct);
        System.Nullable<System.Text.Json.JsonElement> json = null;
        try
        {
            // A body that is not JSON leaves json null while the status code is still returned.
            // Clone gives an element that does not depend on the parsed document.
            json = Despacho.ParsearJson(texto, default(System.Text.Json.JsonDocumentOptions), 0).RootElement.Clone();
        }
        catch
        {
        }

        return ((int)respuesta.StatusCode, json);
    }

    /// <summary>
    /// Returns the string value of a property, or null when the JSON is absent, is not an object,
    /// lacks the property, or holds a non-string there.
    /// </summary>
    private static string LeerTexto(System.Nullable<System.Text.Json.JsonElement> json, string propiedad)
    {
        if (json.HasValue
            && json.Value.ValueKind == System.Text.Json.JsonValueKind.Object
            && json.Value.TryGetProperty(propiedad, out System.Text.Json.JsonElement valor)
            && valor.ValueKind == System.Text.Json.JsonValueKind.String)
        {
            return valor.GetString();
        }

        return null;
    }

    /// <summary>
    /// Only a JSON true gives true; a missing property, the string "true" or a number all give
    /// false.
    /// </summary>
    private static bool LeerBool(System.Nullable<System.Text.Json.JsonElement> json, string propiedad)
    {
        if (json.HasValue
            && json.Value.ValueKind == System.Text.Json.JsonValueKind.Object
            && json.Value.TryGetProperty(propiedad, out System.Text.Json.JsonElement valor))
        {
            return valor.ValueKind == System.Text.Json.JsonValueKind.True;
        }

        return false;
    }

    /// <summary>
    /// Returns 0 when the property is missing or is not a number. GetInt32 throws for values such
    /// as 3.5 or ones outside the int range, and the caller's catch handles that.
    /// </summary>
    private static int LeerEntero(System.Nullable<System.Text.Json.JsonElement> json, string propiedad)
    {
        if (json.HasValue
            && json.Value.ValueKind == System.Text.Json.JsonValueKind.Object
            && json.Value.TryGetProperty(propiedad, out System.Text.Json.JsonElement valor)
            && valor.ValueKind == System.Text.Json.JsonValueKind.Number)
        {
            return valor.GetInt32();
        }

        return 0;
    }

    /// <summary>
    /// Result tuple is (activated, flag read from the response, message). The message is null only
    /// on success.
    /// </summary>
    public async System.Threading.Tasks.Task<System.ValueTuple<bool, bool, string>> ActivarAsync(string licenseKey)
    {
        if (!this.Disponible)
        {
            // When the relay is unavailable, the message depends on whether a number of its own is
            // configured.
            return (false, false, this.TieneNumeroPropio ? nsj.dltz(31988) : nsj.dltz(31987));
        }

        string envelope = this._license.GetRawLicenseEnvelope();
        if (Despacho.ReglaTexto(envelope, 1))
        {
            return (false, false, nsj.dltz(31989));
        }

        try
        {
            string hwid = this._license.GetHWID();
            // Blank licence keys are sent as null and others are trimmed; no key header is sent
            // because none exists yet.
            var (codigo, json) = await this.PostAsync(nsj.dltz(31990), new
            {
                hwid = hwid,
                envelope = envelope,
                licenseKey = Despacho.ReglaTexto(licenseKey, 1) ? null : licenseKey.Trim()
            }, (string)null, default(System.Threading.CancellationToken), (int)nsh.dltr((long)32));
            string clave = WhatsAppRelayClient.LeerTexto(json, nsj.dltz(13131));
            // Success needs both the expected status code and a non-empty key in the body; a
            // success code without a key is handled as a failure.
            if (codigo == (int)nsh.dltr((long)5351) && !Despacho.ReglaTexto(clave, 0))
            {
                // The key is stored after passing through a helper, and ClaveVigente applies the
                // reverse helper when reading it; the hardware id saved here is what later calls
                // are matched against.
                this.GuardarActivacion(new WhatsAppRelayClient.ActivacionRelay()
                {
                    Hwid = hwid,
                    Clave = Despacho.RecortarTexto(clave, (int)nsh.dltr((long)56)),
                    Numero = WhatsAppRelayClient.LeerTexto(json, nsj.dltz(15377)),
                    Activado = new System.Nullable<System.DateTime>(Despacho.AhoraLocal(0))
                });
                this.Estado.UltimoError = null;
                Despacho.RegistrarLog(this._log, nsj.dltz(31991), System.Array.Empty<object>(), 0);
                return (true, false, null);
            }

            // The failure message prefers the server's error text and otherwise is built from the
            // status code, for example a code of 403 wrapped in fixed text.
            return (false, WhatsAppRelayClient.LeerBool(json, nsj.dltz(31992)), WhatsAppRelayClient.LeerTexto(json, nsj.dltz(3977)) ?? Despacho.TextoDeTresTextos(nsj.dltz(31993), codigo.ToString(), nsj.dltz(8915), 0));
        }
        catch (System.Exception ex)
        {
            Despacho.RegistrarLogExcepcion(this._log, ex, nsj.dltz(31994), System.Array.Empty<object>(), 0);
            return (false, false, nsj.dltz(31995));
        }
    }

    /// <summary>
    /// Uploads the phone list and returns (ok, count reported by the relay, error). Both the key
    /// and availability are required before any request is made.
    /// </summary>
    public async System.Threading.Tasks.Task<System.ValueTuple<bool, int, string>> DirectorioAsync(System.Collections.Generic.IReadOnlyCollection<string> telefonos)
    {
        string clave = this.ClaveVigente();
        if (clave == null || !this.Disponible)
        {
            return (false, 0, nsj.dltz(32001));
        }

        try
        {
            var (codigo, json) = await this.PostAsync(nsj.dltz(32002), new
            {
                hwid = this._license.GetHWID(),
                telefonos = telefonos
            }, clave, default(System.Threading.CancellationToken), (int)nsh.dltr((long)1365));
            // On success the reported count (0 if absent) and sync time are recorded, and a number
            // returned by the relay is saved into the activation when the comparison with the
            // stored number holds.
            if (codigo == (int)nsh.dltr((long)5351))
            {
                this.Estado.Celulares = WhatsAppRelayClient.LeerEntero(json, nsj.dltz(12070));
                this.Estado.UltimaSync = new System.Nullable<System.DateTime>(Despacho.AhoraLocal(0));
                string numero = WhatsAppRelayClient.LeerTexto(json, nsj.dltz(15377));
                if (!Despacho.ReglaTexto(numero, 0))
                {
                    WhatsAppRelayClient.ActivacionRelay activacion = this.LeerActivacion();
                    if (activacion != null && Despacho.TextosDistintos(activacion.Numero, numero, 0))
                    {
                        activacion.Numero = numero;
                        this.GuardarActivacion(activacion);
                    }
                }

                return (true, this.Estado.Celulares, null);
            }

            // Server or status-code errors are both recorded in Estado and returned.
            string error = WhatsAppRelayClient.LeerTexto(json, nsj.dltz(3977)) ?? Despacho.ConcatenarTexto(nsj.dltz(32003), codigo.ToString(), 0);
            this.RegistrarError(error);
            return (false, 0, error);
        }
        catch (System.Exception ex)
        {
            // A thrown exception records a fixed message in Estado, but the caller receives the
            // exception's own text.
            this.RegistrarError(nsj.dltz(31999));
            Despacho.RegistrarLogExcepcion(this._log, ex, nsj.dltz(32004), System.Array.Empty<object>(), 2);
            return (false, 0, ex.Message);
        }
    }

    /// <summary>
    /// Polls the inbox and returns the pending messages. It returns an empty list when there is no
    /// key or the relay is unavailable, and a partial list if parsing fails partway through.
    /// </summary>
    public async System.Threading.Tasks.Task<System.Collections.Generic.List<RelayMensaje>> BuzonAsync(System.Threading.CancellationToken ct)
    {
        System.Collections.Generic.List<RelayMensaje> mensajes = new System.Collections.Generic.List<RelayMensaje>();
        string clave = this.ClaveVigente();
        if (clave == null || !this.Disponible)
        {
            return mensajes;
        }

        try
        {
            var (codigo, json) = await this.PostAsync(nsj.dltz(31996), new
            {
                hwid = this._license.GetHWID()
            }, clave, ct, (int)nsh.dltr((long)46));
            // The poll time is stamped whenever a response arrives, even one with an error status.
            this.Estado.UltimoBuzon = new System.Nullable<System.DateTime>(Despacho.AhoraLocal(0));
            if (codigo != (int)nsh.dltr((long)5351))
            {
                this.RegistrarError(WhatsAppRelayClient.LeerTexto(json, nsj.dltz(3977)) ?? Despacho.TextoDeTresTextos(nsj.dltz(31997), codigo.ToString(), nsj.dltz(8915), 0));
                return mensajes;
            }

            if (json.HasValue)
            {
                // A JSON root that is not an object makes TryGetProperty throw, which ends in the
                // general catch below and records an error.
                System.Text.Json.JsonElement raiz = json.GetValueOrDefault();
                if (raiz.TryGetProperty(nsj.dltz(31998), out System.Text.Json.JsonElement lista) && lista.ValueKind == System.Text.Json.JsonValueKind.Array)
                {
                    foreach (System.Text.Json.JsonElement elemento in lista.EnumerateArray())
                    {
                        // Each field is read independently, so a message missing a property keeps
                        // null for that field and is still added.
                        mensajes.Add(new RelayMensaje()
                        {
                            Id = WhatsAppRelayClient.LeerTexto(elemento, nsj.dltz(3893)),
                            De = WhatsAppRelayClient.LeerTexto(elemento, nsj.dltz(3061)),
                            Texto = WhatsAppRelayClient.LeerTexto(elemento, nsj.dltz(8872)),
                            Tipo = WhatsAppRelayClient.LeerTexto(elemento, nsj.dltz(13745))
                        });
                    }
                }
            }

            // After a successful poll, a previously recorded error is cleared once its timestamp
            // passes a comparison against the current time shifted by a fixed number of minutes.
            // Older errors therefore disappear while the relay responds.
            if (this.Estado.UltimoError != null)
            {
                System.Nullable<System.DateTime> errorEl = this.Estado.UltimoErrorEl;
                System.DateTime limite = Despacho.AhoraLocal(0).AddMinutes(System.BitConverter.Int64BitsToDouble(nsh.dltr((long)5684)));
                if (errorEl.HasValue && Despacho.CompararFechas(errorEl.GetValueOrDefault(), limite, 2))
                {
                    this.Estado.UltimoError = null;
                }
            }
        }
        catch (System.OperationCanceledException) when (ct.IsCancellationRequested)
        {
            // Cancellation by the caller is rethrown so a polling loop can stop; all other failures
            // are recorded and the list is returned.
            throw;
        }
        catch (System.Exception ex)
        {
            this.RegistrarError(nsj.dltz(31999));
            Despacho.RegistrarLogExcepcion(this._log, ex, nsj.dltz(32000), System.Array.Empty<object>(), 2);
        }

        return mensajes;
    }

    /// <summary>
    /// Sends text, or a button message when url is given, and returns (sent, flag read from the
    /// response, error).
    /// </summary>
    public async System.Threading.Tasks.Task<System.ValueTuple<bool, bool, string>> EnviarAsync(string to, string texto, string boton = null, string url = null)
    {
        string clave = this.ClaveVigente();
        if (clave == null || !this.Disponible)
        {
            return (false, false, nsj.dltz(32005));
        }

        try
        {
            object cuerpo;
            // When a url is given the body uses the button type, and a missing button label falls
            // back to a fixed default.
            if (url != null)
            {
                cuerpo = new
                {
                    hwid = this._license.GetHWID(),
                    to = to,
                    tipo = nsj.dltz(32006),
                    texto = texto,
                    boton = boton ?? nsj.dltz(5840),
                    url = url
                };
            }
            else
            {
                cuerpo = new
                {
                    hwid = this._license.GetHWID(),
                    to = to,
                    tipo = nsj.dltz(8872),
                    texto = texto
                };
            }

            var (codigo, json) = await this.PostAsync(nsj.dltz(32007), cuerpo, clave, default(System.Threading.CancellationToken), (int)nsh.dltr((long)32));
            if (codigo == (int)nsh.dltr((long)5351))
            {
                // Only successful sends increase the served count.
                this.Estado.Atendidos++;
                return (true, false, null);
            }

            return (false, WhatsAppRelayClient.LeerBool(json, nsj.dltz(32008)), WhatsAppRelayClient.LeerTexto(json, nsj.dltz(3977)) ?? Despacho.ConcatenarTexto(nsj.dltz(32003), codigo.ToString(), 0));
        }
        catch (System.Exception ex)
        {
            Despacho.RegistrarLog(this._log, nsj.dltz(32009), new object[] { ex.Message }, 0);
            return (false, false, nsj.dltz(31999));
        }
    }

    /// <summary>
    /// Returns the first usable public URL: two individual settings are tried in order, then each
    /// child of a section, each passed through NormalizarUrlPublica; null if none qualifies.
    /// </summary>
    public string UrlPublica()
    {
        return Despacho.RecortarTexto(this._config[nsj.dltz(31986)], (int)nsh.dltr((long)5914)) ?? Despacho.RecortarTexto(this._config[nsj.dltz(10235)], (int)nsh.dltr((long)5914)) ?? System.Linq.Enumerable.FirstOrDefault<string>(System.Linq.Enumerable.Select<Microsoft.Extensions.Configuration.IConfigurationSection, string>(this._config.GetSection(nsj.dltz(8941)).GetChildren(), (Microsoft.Extensions.Configuration.IConfigurationSection c) => Despacho.RecortarTexto(c.Value, (int)nsh.dltr((long)5914))), (string x) => x != null);
    }

    /// <summary>
    /// Normalises a public URL or returns null. Blank input, a value that does not parse as an
    /// absolute URI, a scheme that fails the HTTPS comparison, and hosts failing the host checks
    /// are all rejected. Input without the scheme marker gets the fixed prefix added first.
    /// </summary>
    internal static string NormalizarUrlPublica(string u)
    {
        u = (u ?? "").Trim().TrimEnd((char)(int)nsh.dltr((long)1352));
        if (u.Length == 0)
        {
            return null;
        }

        if (!u.Contains(nsj.dltz(14498)))
        {
            u = Despacho.ConcatenarTexto(nsj.dltz(6744), u, 0);
        }

        System.Uri uri;
        if (!System.Uri.TryCreate(u, System.UriKind.Absolute, out uri) || Despacho.TextosDistintos(uri.Scheme, System.Uri.UriSchemeHttps, 0))
        {
            return null;
        }

        string host = uri.Host.ToLowerInvariant();
        if (Despacho.TextosDistintos(host, nsj.dltz(8712), 1) || host.StartsWith(nsj.dltz(31751)) || !host.Contains((char)(int)nsh.dltr((long)1351)))
        {
            return null;
        }

        // Only scheme, host and any non-default port are kept, so a path or query such as /app?x=1
        // is dropped.
        return uri.GetLeftPart(System.UriPartial.Authority);
    }

    /// <summary>
    /// Persisted activation record serialized to the activation file; Clave holds the key in its
    /// stored form, which only ClaveVigente turns back into a usable key.
    /// </summary>
    private sealed class ActivacionRelay
    {
        private string _hwid;
        private string _clave;
        private string _numero;
        private System.Nullable<System.DateTime> _activado;

        public string Hwid
        {
            get
            {
                return this._hwid;
            }

            set
            {
                this._hwid = value;
            }
        }

        public string Clave
        {
            get
            {
                return this._clave;
            }

            set
            {
                this._clave = value;
            }
        }

        public string Numero
        {
            get
            {
                return this._numero;
            }

            set
            {
                this._numero = value;
            }
        }

        public System.Nullable<System.DateTime> Activado
        {
            get
            {
                return this._activado;
            }

            set
            {
                this._activado = value;
            }
        }
    }
}
