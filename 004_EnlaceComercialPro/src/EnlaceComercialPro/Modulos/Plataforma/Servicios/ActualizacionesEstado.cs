/*
 * Holds the update state shared by a background updater and the owner's settings page, with every
 * read and write taken under one lock. The owner calls PedirBusqueda or PedirInstalacion, which
 * sets the phase at once, stores a single pending request and signals a semaphore. The updater
 * waits on that signal in EsperarPedidoAsync, takes and clears the request, then reports its
 * progress through Revisando, AlDia, Descargando, Lista, Instalando or Fallo. Foto turns the state
 * into a view record, including whether each action is allowed and the seconds left before another
 * search.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Resultado de pedirle una acción al servicio de actualizaciones.</summary>
public sealed record RespuestaPedido(bool Aceptado, string Mensaje);

/// <summary>Estado que ve el dueño en la página, ya masticado para pintarlo.</summary>
public sealed record EstadoActualizacionVista(
    string VersionInstalada,
    string Fase,
    string? VersionDisponible,
    DateTime? UltimaRevision,
    string Mensaje,
    bool PuedeBuscar,
    bool PuedeInstalar,
    int SegundosParaBuscar);

/// <summary>
/// Estado de las actualizaciones compartido entre el servicio en segundo plano (que busca,
/// descarga e instala) y la página de Ajustes por el dueño (que pide buscar o instalar y
/// lee cómo va).
/// </summary>
public sealed class ActualizacionesEstado
{
    /// <summary>
    /// Every timestamp and the search cooldown read this clock, so the second constructor can
    /// supply a fixed one.
    /// </summary>
    private readonly Func<DateTime> _ahora;

    private FaseActualizacion _fase;
    private string? _versionDisponible;
    private DateTime? _ultimaRevision;
    private string? _mensaje;
    private string? _rutaInstaladorListo;
    private string? _sha256Listo;
    /// <summary>
    /// Only PedirBusqueda sets this, so the cooldown counts from the owner's last accepted request,
    /// not from the updater's own checks.
    /// </summary>
    private DateTime? _ultimoPedidoBusqueda;
    /// <summary>
    /// Holds at most one request: while a search is pending the phase is busy and both request
    /// methods refuse, and while an install is pending the phase is Instalando, so neither can
    /// overwrite the other.
    /// </summary>
    private PedidoActualizacion? _pedido;

    private readonly object _cerrojo = new();
    /// <summary>
    /// Starts at zero with a maximum of one, so a waiter blocks until some request signals it.
    /// </summary>
    private readonly SemaphoreSlim _pedidos = new(0, 1);

    /// <summary>Versión que está instalada ahora.</summary>
    public string VersionInstalada { get; }

    /// <summary>Tiempo mínimo entre dos búsquedas pedidas por el dueño.</summary>
    public static readonly TimeSpan EsperaEntreBusquedas = TimeSpan.FromSeconds(30);

    public ActualizacionesEstado() : this(() => DateTime.UtcNow, VersionDelPortal()) { }

    public ActualizacionesEstado(Func<DateTime> ahora, string versionInstalada)
    {
        _ahora = ahora;
        VersionInstalada = versionInstalada;
    }

    /// <summary>La versión del ensamblado.</summary>
    public static string VersionDelPortal() =>
        typeof(ActualizacionesEstado).Assembly.GetName().Version?.ToString(3) ??
        ActualizacionOpciones.DefaultInstalada;

    /// <summary>
    /// Compara ya como versiones ("1.4.960" no es mayor que "1.4.1118" aunque la comparación
    /// de texto diría lo contrario). Si publicada o instalada no se pueden leer como versión,
    /// la respuesta es False: no se avisa a nadie de que hay algo nuevo con datos que no se
    /// entienden.
    /// </summary>
    public static bool EsMasNueva(string publicada, string instalada)
    {
        // Missing parts count as lower, so "2.0.0" is newer than "2.0", because a missing build
        // number reads as -1 and is less than 0.
        return Version.TryParse(publicada, out var p) &&
               Version.TryParse(instalada, out var i) && p > i;
    }

    // ---------------- lo que pide el dueño ----------------

    /// <summary>Pide buscar antes del próximo chequeo. Se rechaza si ya está ocupado.</summary>
    public RespuestaPedido PedirBusqueda()
    {
        lock (_cerrojo)
        {
            if (EstaOcupada(_fase))
            {
                return new RespuestaPedido(false, "Ya hay una actualización trabajando.");
            }

            // Example: with an accepted request at t, a new one at t+12.3s leaves 17.7s, which is
            // rounded up and reported as 18 seconds.
            var espera = RestanteEntreBusquedas();
            if (espera > 0)
            {
                return new RespuestaPedido(false,
                    $"Apenas se revisó hace poco. Inténtalo en {espera} segundos.");
            }

            _ultimoPedidoBusqueda = _ahora();
            _pedido = PedidoActualizacion.Buscar;
            // The phase turns busy here, before the updater wakes up, so a second click is
            // rejected and Foto hides the button right away.
            _fase = FaseActualizacion.Revisando;
            _mensaje = "Se está mirando si hay algo nuevo";
        }

        // Signalled outside the lock, after the request is stored, so the waiter always finds it
        // when it reads _pedido.
        AvisarALaEspera();
        return new RespuestaPedido(true, "Se está mirando si hay algo nuevo");
    }

    /// <summary>
    /// Pide que se ponga a trabajar la versión que ya se encontró y se bajó. No revisa
    /// internet otra vez.
    /// </summary>
    public RespuestaPedido PedirInstalacion()
    {
        lock (_cerrojo)
        {
            // Both checks are needed: AlDia, Descargando and Fallo clear the path, so nothing can
            // be installed until a new Lista call.
            if (_fase != FaseActualizacion.Lista || _rutaInstaladorListo is null)
            {
                return new RespuestaPedido(false, "Todavía no hay nada descargado para poner a funcionar.");
            }

            _pedido = PedidoActualizacion.Instalar;
            _fase = FaseActualizacion.Instalando;
            _mensaje = $"Se está poniendo a funcionar la versión {_versionDisponible}. Queda lista en un par de minutos";
        }

        AvisarALaEspera();
        return new RespuestaPedido(true,
            "Listo. El sistema se va a parar un instante a avanzar lo pendiente y queda lista en un par de minutos.");
    }

    /// <summary>
    /// Espera a que alguien pida buscar o instalar, o a que pase la espera dada.
    /// Devuelve qué pidieron, o nulo si no hay pedido.
    /// </summary>
    public async Task<PedidoActualizacion?> EsperarPedidoAsync(TimeSpan espera, CancellationToken ct)
    {
        // The result of the wait, timeout or signal, is ignored and _pedido is read either way.
        // Cancellation throws here, before anything is cleared. A signal left over after a timeout
        // already took the request yields null on the next wait.
        await _pedidos.WaitAsync(espera, ct).ConfigureAwait(false);

        lock (_cerrojo)
        {
            var pedido = _pedido;
            _pedido = null;
            return pedido;
        }
    }

    // ---------------- lo que cuenta el servicio ----------------

    public void Revisando()
    {
        lock (_cerrojo)
        {
            // A routine check does not hide a download that is ready, so it stays installable
            // while the updater looks again.
            if (_fase != FaseActualizacion.Lista)
            {
                _fase = FaseActualizacion.Revisando;
                _mensaje = "Se está mirando si hay algo nuevo";
            }
        }
    }

    /// <summary>
    /// An empty publicada gives the up-to-date message. Otherwise the installed build counts as
    /// newer than the published one, and the download and offered version are dropped.
    /// </summary>
    public void AlDia(string publicada)
    {
        lock (_cerrojo)
        {
            LimpiarDescarga();
            _fase = FaseActualizacion.AlDia;
            _versionDisponible = null;
            _ultimaRevision = _ahora();
            _mensaje = string.IsNullOrEmpty(publicada)
                ? "Está en la versión más reciente"
                : $"La instalada es una versión de desarrollo, más nueva que la publicada ({publicada})";
        }
    }

    public void Descargando(string version)
    {
        lock (_cerrojo)
        {
            // Any earlier ready file is forgotten, so DescargaLista cannot hand out a path for the
            // old version while the new one is being fetched.
            LimpiarDescarga();
            _fase = FaseActualizacion.Descargando;
            _versionDisponible = version;
            _mensaje = $"Se está bajando la versión {version} y se revisa su firma";
        }
    }

    public void Lista(string version, string ruta, string sha256)
    {
        lock (_cerrojo)
        {
            _fase = FaseActualizacion.Lista;
            _versionDisponible = version;
            _rutaInstaladorListo = ruta;
            // Kept in lower case, so DescargaLista and ParaInstalar return the same form whatever
            // case the caller passed.
            _sha256Listo = sha256.ToLowerInvariant();
            _ultimaRevision = _ahora();
            _mensaje = $"La versión {version} está bajada, la firma es buena y ya se puede poner a funcionar";
        }
    }

    /// <summary>
    /// Lo que ya se bajó y se comprobó, para reaprovecharlo sin volver a bajar. Null si no
    /// hay descarga lista de esa versión.
    /// </summary>
    public (string Ruta, string Sha256)? DescargaLista(string version)
    {
        lock (_cerrojo)
        {
            // Exact ordinal match on the version text, so "1.4" does not reuse a download stored
            // as "1.4.0".
            return _rutaInstaladorListo is { } r && _sha256Listo is { } s &&
                   string.Equals(_versionDisponible, version, StringComparison.Ordinal)
                ? (r, s)
                : null;
        }
    }

    /// <summary>Lo que se va a poner a funcionar. Null si no hay nada listo.</summary>
    public (string Version, string Ruta, string Sha256)? ParaInstalar()
    {
        lock (_cerrojo)
        {
            // Returns null if any of the three parts is missing. It does not check the phase.
            return _rutaInstaladorListo is not { } r || _sha256Listo is not { } s ||
                   _versionDisponible is not { } v
                ? null
                : (v, r, s);
        }
    }

    public void Instalando(string version)
    {
        lock (_cerrojo)
        {
            _fase = FaseActualizacion.Instalando;
            _mensaje = $"Se está poniendo a funcionar la versión {version}. Queda lista en un par de minutos";
        }
    }

    public void Fallo(string mensaje)
    {
        lock (_cerrojo)
        {
            // A failure discards the ready file but keeps the offered version. PedirInstalacion
            // then refuses until a later Lista.
            LimpiarDescarga();
            _fase = FaseActualizacion.Error;
            _ultimaRevision = _ahora();
            _mensaje = mensaje;
        }
    }

    /// <summary>Copia del estado actual, tomada bajo el cerrojo.</summary>
    public EstadoActualizacionVista Foto()
    {
        lock (_cerrojo)
        {
            var espera = RestanteEntreBusquedas();
            return new EstadoActualizacionVista(
                VersionInstalada, _fase.ToString(), _versionDisponible, _ultimaRevision,
                _mensaje!, PuedeBuscar: !EstaOcupada(_fase) && espera == 0,
                PuedeInstalar: _fase == FaseActualizacion.Lista && _rutaInstaladorListo is not null, espera);
        }
    }

    private static bool EstaOcupada(FaseActualizacion fase)
        => fase == FaseActualizacion.Revisando ||
           fase == FaseActualizacion.Descargando ||
           fase == FaseActualizacion.Instalando;

    private int RestanteEntreBusquedas()
    {
        if (!_ultimoPedidoBusqueda.HasValue) return 0;
        var restante = EsperaEntreBusquedas - (_ahora() - _ultimoPedidoBusqueda.Value);
        // Rounded up, so a search is never offered while some fraction of a second of cooldown
        // remains.
        return restante <= TimeSpan.Zero ? 0 : (int)Math.Ceiling(restante.TotalSeconds);
    }

    private void LimpiarDescarga()
    {
        _rutaInstaladorListo = null;
        _sha256Listo = null;
    }

    /// <summary>Despierta a quien espera un pedido. Pulsos que vienen juntos cuentan una vez sola.</summary>
    private void AvisarALaEspera()
    {
        try
        {
            // The count check means several requests in a row leave a single wake-up. The catch
            // covers two callers that both saw zero, where the second Release would pass the
            // maximum of one.
            if (_pedidos.CurrentCount == 0) _pedidos.Release();
        }
        catch (SemaphoreFullException)
        {
        }
    }
}
