internal static partial class Despacho
{
    /// <summary>
    /// Forwards each call to one static data-access, rule, model-factory or library method, and
    /// picks that method with the trailing integer __ordinal through a switch expression. Every
    /// switch ends in a discard arm, so a value with no arm of its own never throws; it runs the
    /// last listed target. For example, 0, -1 or 99 all fall there. No method keeps state or guards
    /// its arguments: connections, configuration, strings and nullable values reach the target
    /// unchanged. Tasks come back as the target produced them, not awaited, so callers must await
    /// them to see results or errors. No call order is needed, and any method may be called on its
    /// own.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> TablasViejasEmpresasAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        string p0,
        string p1,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CentroEmpresasDatos.TablasViejasAsync(
                a,
                p0,
                p1
            ),
        };

    /// <summary>
    /// Selector 1 calls ReglasMovilAdmin.BitacoraHabilitar; any other value, including 0, calls
    /// ReglasCentroEmpresas.EstadoNomina. Both take the same (string, bool, int) arguments in the
    /// same order, so a wrong selector still compiles and quietly runs the other rule.
    /// </summary>
    internal static string TextoEstadoRegistro(string p0, bool p1, int p2, int __ordinal) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasMovilAdmin.BitacoraHabilitar(
                p0,
                p1,
                p2
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCentroEmpresas.EstadoNomina(
                p0,
                p1,
                p2
            ),
        };

    /// <summary>
    /// Has only the discard arm, so __ordinal is ignored and every call reaches
    /// NominaLigaRevision.RevisarAsync with p0. The list of Diferencia comes back as the target's
    /// task, not awaited.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<global::EnlaceComercialPro.Modulos.Personal.Servicios.NominaLigaRevision.Diferencia>> RevisarLigaNominaAsync(
        string p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Personal.Servicios.NominaLigaRevision.RevisarAsync(
                p0
            ),
        };

    /// <summary>
    /// Ignores __ordinal and always forwards the connection and p0 to
    /// CentroEmpresasDatos.SesionesAsync. The wrapper never opens, closes or disposes the
    /// connection, so its state stays the caller's concern.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.List<global::EnlaceComercialPro.Modulos.Plataforma.Modelos.SesionSql>> SesionesSqlEmpresaAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        string p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CentroEmpresasDatos.SesionesAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Always reaches NominaBasePortal.SincronizarAtajos, whatever the selector. The logger p2 goes
    /// through unchanged, and the named tuple (Agregadas, Retiradas) is returned exactly as the
    /// target builds it.
    /// </summary>
    internal static (int Agregadas, int Retiradas) SincronizarAtajosNomina(
        string p0,
        string p1,
        global::Microsoft.Extensions.Logging.ILogger p2,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaBasePortal.SincronizarAtajos(
                p0,
                p1,
                p2
            ),
        };

    /// <summary>
    /// Compares two Codigo values with the type's own == and != operators. Selector 1 returns p0 !=
    /// p1 and every other selector returns p0 == p1, so the same pair gives opposite answers. For
    /// example, equal codes give false with 1 and true with 0.
    /// </summary>
    internal static bool CompararCodigoMovil(
        global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ConexionMovil.Codigo p0,
        global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ConexionMovil.Codigo p1,
        int __ordinal
    ) =>
        __ordinal switch
        {
            1 => p0 != p1,
            _ => p0 == p1,
        };

    /// <summary>
    /// Always calls BritevexConfiguracionDatos.ParametroAsync with the connection and the long key
    /// p0. The nullable ParametroEng result is passed on, so callers must handle a null row.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::EnlaceComercialPro.Modulos.Plataforma.Modelos.ParametroEng?> ParametroBritevexAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        long p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.BritevexConfiguracionDatos.ParametroAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Forwards the connection, long p0, string p1 and bool p2 to
    /// BritevexConfiguracionDatos.ActualizarParametroAsync, ignoring __ordinal. The int in the
    /// returned task is whatever count the target reports, and the wrapper does not check it.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> GuardarParametroBritevexAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        long p0,
        string p1,
        bool p2,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.BritevexConfiguracionDatos.ActualizarParametroAsync(
                a,
                p0,
                p1,
                p2
            ),
        };

    /// <summary>
    /// Forwards six arguments in order to ReglasBritevexConfiguracion.DetalleParametro. Nullable p0
    /// and p4 are not checked here, so null reaches the rule as is. p2 and p3 are both strings, so
    /// swapping them would compile without complaint.
    /// </summary>
    internal static string DetalleParametroBritevex(
        string? p0,
        long p1,
        string p2,
        string p3,
        bool? p4,
        bool p5,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasBritevexConfiguracion.DetalleParametro(
                p0,
                p1,
                p2,
                p3,
                p4,
                p5
            ),
        };

    /// <summary>
    /// Always calls ConfiguracionDatos.BitacoraAsync with three strings after the connection.
    /// Because all three share one type, their order is kept only by position and must match the
    /// target's parameters.
    /// </summary>
    internal static global::System.Threading.Tasks.Task BitacoraConfiguracionAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        string p0,
        string p1,
        string p2,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.ConfiguracionDatos.BitacoraAsync(
                a,
                p0,
                p1,
                p2
            ),
        };

    /// <summary>
    /// Ten routes that share the one signature of a connection in and untyped rows out. Selectors 1
    /// to 9 pick, in turn, the document catalogue, affectable accounts, modules with parameters,
    /// modules, modules in development, latest movements, backup history, recent backups and the
    /// product list. Every other value, such as 0 or 10, calls
    /// BritevexConfiguracionDatos.AlmacenesAsync. A mistyped selector therefore returns a different
    /// result set without any error, and callers must cast the objects to the shape each query
    /// yields.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<
        global::System.Collections.Generic.IEnumerable<object>
    > FilasPorConexionAsync(global::Microsoft.Data.SqlClient.SqlConnection a, int __ordinal) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.BritevexConfiguracionDatos.CatalogoDocumentosAsync(
                a
            ),
            2 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.BritevexConfiguracionDatos.CuentasAfectablesAsync(
                a
            ),
            3 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.BritevexConfiguracionDatos.ModulosConParametrosAsync(
                a
            ),
            4 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.ConfiguracionDatos.ModulosAsync(
                a
            ),
            5 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.ConfiguracionDatos.ModulosEnDesarrolloAsync(
                a
            ),
            6 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.ConfiguracionDatos.UltimosMovimientosAsync(
                a
            ),
            7 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.RespaldosDatos.HistorialAsync(
                a
            ),
            8 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.RespaldosDatos.RecientesAsync(a),
            9 => global::EnlaceComercialPro.Modulos.Inventarios.Datos.CatalogoProductosDatos.ListaAsync(
                a
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.BritevexConfiguracionDatos.AlmacenesAsync(
                a
            ),
        };

    /// <summary>
    /// Always forwards the connection and the int sequence p0 to
    /// BritevexConfiguracionDatos.ModulosConocidosAsync. The HashSet result means duplicate ids in
    /// the answer are already merged.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<
        global::System.Collections.Generic.HashSet<int>
    > ModulosSdkConocidosAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        global::System.Collections.Generic.IEnumerable<int> p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.BritevexConfiguracionDatos.ModulosConocidosAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Passes the int sequence straight to ReglasBritevexConfiguracion.MensajeDesconocidos and
    /// returns its string. The sequence is not materialised here, so a lazy source is enumerated by
    /// the target, not by this wrapper.
    /// </summary>
    internal static string MensajeModulosDesconocidos(
        global::System.Collections.Generic.IEnumerable<int> p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasBritevexConfiguracion.MensajeDesconocidos(
                p0
            ),
        };

    /// <summary>
    /// Seven routes taking a connection and one string. Selectors 1 and 2 reach the RotarSelloAsync
    /// of CuentaDatos and of GestionUsuariosDatos. Selectors 3 and 4 reach
    /// PerfilesDatos.EnsurePerfilesTable and EliminarAsync, and 5 and 6 reach the candado-release
    /// methods of XmlRecibidosDatos and ProveedoresSdkDatos. Any other value, for example 7, runs
    /// BritevexConfiguracionDatos.GuardarModulosSdkAsync with the same string. The selector alone
    /// decides which write happens.
    /// </summary>
    internal static global::System.Threading.Tasks.Task EscribirConTextoAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        string p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.RotarSelloAsync(
                a,
                p0
            ),
            2 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.GestionUsuariosDatos.RotarSelloAsync(
                a,
                p0
            ),
            3 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.PerfilesDatos.EnsurePerfilesTable(
                a,
                p0
            ),
            4 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.PerfilesDatos.EliminarAsync(
                a,
                p0
            ),
            5 => global::EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.SoltarCandadoCompraAsync(
                a,
                p0
            ),
            6 => global::EnlaceComercialPro.Modulos.Compras.Datos.ProveedoresSdkDatos.SoltarCandadoAsync(
                a,
                p0
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.BritevexConfiguracionDatos.GuardarModulosSdkAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Selector 1 calls CuentaDatos.AuditarAsync and 2 calls GestionUsuariosDatos.AuditarAsync.
    /// Everything else, 0 included, calls BritevexConfiguracionDatos.BitacoraConIpAsync. All three
    /// get the same four strings in order, and since the four share one type, a swapped pair would
    /// compile and be recorded under the wrong fields.
    /// </summary>
    internal static global::System.Threading.Tasks.Task AuditarConIpAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        string p0,
        string p1,
        string p2,
        string p3,
        int __ordinal
    ) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.AuditarAsync(
                a,
                p0,
                p1,
                p2,
                p3
            ),
            2 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.GestionUsuariosDatos.AuditarAsync(
                a,
                p0,
                p1,
                p2,
                p3
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.BritevexConfiguracionDatos.BitacoraConIpAsync(
                a,
                p0,
                p1,
                p2,
                p3
            ),
        };

    /// <summary>
    /// Ignores the selector and returns ReglasBritevexConfiguracion.ParsearModulosSdk(p0) directly,
    /// so how an empty or malformed string is handled is decided entirely by that rule.
    /// </summary>
    internal static global::System.Collections.Generic.List<int> ParsearModulosSdk(string p0, int __ordinal) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasBritevexConfiguracion.ParsearModulosSdk(
                p0
            ),
        };

    /// <summary>
    /// Always calls BritevexConfiguracionDatos.DocumentosDeModulosAsync with the connection and
    /// module ids. The rows come back untyped as objects for the caller to project.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<
        global::System.Collections.Generic.IEnumerable<object>
    > DocumentosDeModulosAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        global::System.Collections.Generic.IEnumerable<int> p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.BritevexConfiguracionDatos.DocumentosDeModulosAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Forwards seven search arguments in order to
    /// BritevexConfiguracionDatos.BuscarParametrosAsync. Nullable int p1 and the nullable long
    /// array p2 pass through unchecked, so a null there reaches the query builder as null rather
    /// than as an empty filter.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<
        global::System.Collections.Generic.IEnumerable<object>
    > BuscarParametrosBritevexAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        string p0,
        int? p1,
        long[]? p2,
        bool p3,
        global::System.Collections.Generic.IEnumerable<string> p4,
        int p5,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.BritevexConfiguracionDatos.BuscarParametrosAsync(
                a,
                p0,
                p1,
                p2,
                p3,
                p4,
                p5
            ),
        };

    /// <summary>
    /// Seven routes share the signature of a connection plus two strings. Selector 1 saves the
    /// WhatsApp number and 2 and 3 save the Google and Microsoft accounts of
    /// CuentasCorreoOAuthDatos. Selector 4 goes to RespaldosDatos, 5 to ConfiguracionEcpDatos and 6
    /// to XmlRecibidosDatos.BitacoraConciliacionAsync. Any other value, such as 0, saves through
    /// ConfiguracionDatos.GuardarInterruptorAsync, so a wrong selector writes p0 and p1 to a
    /// different store.
    /// </summary>
    internal static global::System.Threading.Tasks.Task GuardarConDosTextosAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        string p0,
        string p1,
        int __ordinal
    ) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.ConfiguracionDatos.GuardarNumeroWhatsAppAsync(
                a,
                p0,
                p1
            ),
            2 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentasCorreoOAuthDatos.GuardarGoogleAsync(
                a,
                p0,
                p1
            ),
            3 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentasCorreoOAuthDatos.GuardarMicrosoftAsync(
                a,
                p0,
                p1
            ),
            4 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.RespaldosDatos.GuardarAsync(
                a,
                p0,
                p1
            ),
            5 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.ConfiguracionEcpDatos.GuardarAsync(
                a,
                p0,
                p1
            ),
            6 => global::EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.BitacoraConciliacionAsync(
                a,
                p0,
                p1
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.ConfiguracionDatos.GuardarInterruptorAsync(
                a,
                p0,
                p1
            ),
        };

    /// <summary>
    /// Selector 1 returns ReglasMovilAdmin.EsInternoPerfil(p0) and anything else returns
    /// ReglasConfiguracion.ValorInterruptor(p0). The nullable bool, including null, reaches either
    /// rule unchanged.
    /// </summary>
    internal static string TextoDeInterruptor(bool? p0, int __ordinal) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasMovilAdmin.EsInternoPerfil(
                p0
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasConfiguracion.ValorInterruptor(
                p0
            ),
        };

    /// <summary>
    /// Always calls ConfiguracionDatos.PrevioAsync; the nullable ValorPrevio in the task is
    /// returned as is, so a missing entry surfaces as null to the caller.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::EnlaceComercialPro.Modulos.Plataforma.Modelos.ValorPrevio?> ValorPrevioConfigAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        string p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.ConfiguracionDatos.PrevioAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Forwards connection, p0, nullable p1, p2 and nullable int p3 to
    /// ConfiguracionDatos.GuardarModuloAsync regardless of selector; null in p1 or p3 is not
    /// replaced here.
    /// </summary>
    internal static global::System.Threading.Tasks.Task GuardarModuloConfigAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        string p0,
        string? p1,
        string p2,
        int? p3,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.ConfiguracionDatos.GuardarModuloAsync(
                a,
                p0,
                p1,
                p2,
                p3
            ),
        };

    /// <summary>
    /// Always calls ConfiguracionDatos.NumeroWhatsAppAsync with the key string and the nullable int
    /// p1, returning its string task unchanged.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<string> NumeroWhatsAppAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        string p0,
        int? p1,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.ConfiguracionDatos.NumeroWhatsAppAsync(
                a,
                p0,
                p1
            ),
        };

    /// <summary>
    /// Takes only a connection and ignores __ordinal, returning the typed ModuloGestorFila rows
    /// from ConfiguracionDatos.ModulosGestorAsync.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<
        global::System.Collections.Generic.IEnumerable<global::EnlaceComercialPro.Modulos.Plataforma.Modelos.ModuloGestorFila>
    > ModulosGestorAsync(global::Microsoft.Data.SqlClient.SqlConnection a, int __ordinal) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.ConfiguracionDatos.ModulosGestorAsync(
                a
            ),
        };

    /// <summary>
    /// Passes the nullable CredencialesRequest to ReglasConfiguracion.TocaMercadoPago without a
    /// null check and returns its bool.
    /// </summary>
    internal static bool TocaMercadoPago(
        global::EnlaceComercialPro.Modulos.Plataforma.Modelos.CredencialesRequest? p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasConfiguracion.TocaMercadoPago(
                p0
            ),
        };

    /// <summary>
    /// Always forwards the two strings and the Encoding to ArchivoAtomico.EscribirAsync. The
    /// Encoding p2 is used as given, so the caller picks the byte form written.
    /// </summary>
    internal static global::System.Threading.Tasks.Task EscribirArchivoAtomicoAsync(
        string p0,
        string p1,
        global::System.Text.Encoding p2,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ArchivoAtomico.EscribirAsync(
                p0,
                p1,
                p2
            ),
        };

    /// <summary>
    /// Selector 1 calls CuentaDatos.SembrarSelloAsync, 2 calls InicioDatos.TableroElegidoAsync, and
    /// any other value calls CuentaDatos.HashParaCambioForzosoAsync. All take the connection and an
    /// int, and all yield a nullable string, so callers must allow for null from any route.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<string?> TextoDeUsuarioAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        int p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.SembrarSelloAsync(
                a,
                p0
            ),
            2 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.InicioDatos.TableroElegidoAsync(
                a,
                p0
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.HashParaCambioForzosoAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Ignores the selector and returns BCrypt.Net.BCrypt.Verify(p0, p1, p2, p3), which checks the
    /// text p0 against the stored hash p1. The enhanced-entropy flag p2 and hash type p3 must match
    /// the settings used when the hash was made; otherwise a correct text still verifies as false.
    /// </summary>
    internal static bool VerificarHashBcrypt(string p0, string p1, bool p2, global::BCrypt.Net.HashType p3, int __ordinal) =>
        __ordinal switch
        {
            _ => global::BCrypt.Net.BCrypt.Verify(p0, p1, p2, p3),
        };

    /// <summary>
    /// Always forwards connection, int p0 and string p1 to CuentaDatos.CambiarClaveForzadaAsync;
    /// the returned int is the target's result and is not checked here.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> CambiarClaveForzadaAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        int p0,
        string p1,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.CambiarClaveForzadaAsync(
                a,
                p0,
                p1
            ),
        };

    /// <summary>
    /// Builds a failed ResultadoLogin from message p0. Selector 1 uses
    /// ResultadoLogin.FalloConTiempo, and every other value uses ResultadoLogin.Fallo.
    /// </summary>
    internal static global::EnlaceComercialPro.Modulos.Plataforma.Modelos.ResultadoLogin ResultadoLoginFallido(
        string p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Modelos.ResultadoLogin.FalloConTiempo(
                p0
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Modelos.ResultadoLogin.Fallo(p0),
        };

    /// <summary>
    /// Always calls CuentaDatos.UsuarioAsync with the connection and the lookup string; a null
    /// UsuarioLogin in the task means the target found no row.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::EnlaceComercialPro.Modulos.Plataforma.Modelos.UsuarioLogin?> UsuarioLoginAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        string p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.UsuarioAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Accepts any IDbConnection, not only a SqlConnection, and forwards it with the int p0 to
    /// BloqueoCuentaDatos.ConfirmarFalloAsync. The named tuple (Fallos, Bloqueado) comes back
    /// unchanged.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<(int Fallos, bool Bloqueado)> ConfirmarFalloLoginAsync(
        global::System.Data.IDbConnection a,
        int p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.BloqueoCuentaDatos.ConfirmarFalloAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Always calls CuentaDatos.BanderasAsync; the nullable BanderasLogin is passed on, so a null
    /// must be handled by the caller.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::EnlaceComercialPro.Modulos.Plataforma.Modelos.BanderasLogin?> BanderasLoginAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        int p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.BanderasAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Forwards p0, the current HttpRequest and two strings to
    /// DispositivoConfianza.EsConfiableAsync, whatever the selector. The request object itself is
    /// passed, so the target can read anything it carries.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<bool> DispositivoConfiableAsync(
        string p0,
        global::Microsoft.AspNetCore.Http.HttpRequest p1,
        string p2,
        string p3,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.DispositivoConfianza.EsConfiableAsync(
                p0,
                p1,
                p2,
                p3
            ),
        };

    /// <summary>
    /// Always calls CuentaDatos.SucursalAsync; the task yields a nullable int, where null is the
    /// target's answer for no value.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int?> SucursalUsuarioAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        int p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.SucursalAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Selector 1 calls CuentaDatos.EmpresasNominaAsync, 2 calls
    /// GestionUsuariosDatos.NominaAsignadaAsync, and any other value, 0 included, calls
    /// CuentaDatos.EmpresasAsync. All three take the connection and an int, and all three return a
    /// list of strings.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<
        global::System.Collections.Generic.List<string>
    > EmpresasDeUsuarioAsync(global::Microsoft.Data.SqlClient.SqlConnection a, int p0, int __ordinal) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.EmpresasNominaAsync(
                a,
                p0
            ),
            2 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.GestionUsuariosDatos.NominaAsignadaAsync(
                a,
                p0
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.EmpresasAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Takes an IConfiguration in place of a connection and always forwards it with p0 to
    /// ContabAcceso.AsignadasAsync, returning the string list task.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<
        global::System.Collections.Generic.List<string>
    > EmpresasContabAsignadasAsync(
        global::Microsoft.Extensions.Configuration.IConfiguration a,
        int p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Services.Contabilidad.ContabAcceso.AsignadasAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Always calls CuentaDatos.PerfilEsInternoAsync. The task's bool? has three outcomes, true,
    /// false or null, and callers must not treat null as false unless they mean to.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<bool?> PerfilEsInternoAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        string p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.PerfilEsInternoAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Forwards five strings by position to ReglasCuenta.SinComercialPermitido and returns its
    /// bool; with five same-typed arguments the order is the only thing tying each value to its
    /// parameter.
    /// </summary>
    internal static bool SinComercialPermitido(
        string p0,
        string p1,
        string p2,
        string p3,
        string p4,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCuenta.SinComercialPermitido(
                p0,
                p1,
                p2,
                p3,
                p4
            ),
        };

    /// <summary>
    /// Always calls CuentaDatos.TokenAsync with the connection and token string; a null TokenReset
    /// in the task means no match was returned.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::EnlaceComercialPro.Modulos.Plataforma.Modelos.TokenReset?> TokenResetAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        string p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.TokenAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Selector 1 calls FechaPagoRegla.EsFutura and any other value calls
    /// ReglasCuenta.TokenVigente, each with (p0, p1). The nullable date p0 is not checked here, so
    /// both rules receive null unchanged.
    /// </summary>
    internal static bool ReglaFechaVigente(global::System.DateTime? p0, global::System.DateTime p1, int __ordinal) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Finanzas.Servicios.FechaPagoRegla.EsFutura(
                p0,
                p1
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCuenta.TokenVigente(
                p0,
                p1
            ),
        };

    /// <summary>
    /// Always forwards connection, int p0 and two strings to CuentaDatos.RestablecerAsync,
    /// returning its int task without inspecting it.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> RestablecerClaveAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        int p0,
        string p1,
        string p2,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.RestablecerAsync(
                a,
                p0,
                p1,
                p2
            ),
        };

    /// <summary>
    /// Always calls CuentaDatos.UsuarioPorCorreoAsync; the nullable UsuarioCorreo is returned as
    /// the target produces it.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::EnlaceComercialPro.Modulos.Plataforma.Modelos.UsuarioCorreo?> UsuarioPorCorreoAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        string p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.UsuarioPorCorreoAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Forwards connection, int p0, string p1 and DateTime p2 to CuentaDatos.GuardarTokenAsync,
    /// whatever the selector. The DateTime's Kind is kept as the caller set it.
    /// </summary>
    internal static global::System.Threading.Tasks.Task GuardarTokenResetAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        int p0,
        string p1,
        global::System.DateTime p2,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.CuentaDatos.GuardarTokenAsync(
                a,
                p0,
                p1,
                p2
            ),
        };

    /// <summary>
    /// Returns Convert.ToHexString(p0, p1, p2), where p1 is the start offset and p2 the byte count.
    /// The result is uppercase with two characters per byte. For example, bytes {0x0A, 0xFF} with
    /// offset 0 and count 2 give "0AFF". A count of 0 gives an empty string, a null array throws
    /// ArgumentNullException, and a range past the array's end throws ArgumentOutOfRangeException.
    /// </summary>
    internal static string HexDeBytes(byte[] p0, int p1, int p2, int __ordinal) =>
        __ordinal switch
        {
            _ => global::System.Convert.ToHexString(p0, p1, p2),
        };

    /// <summary>
    /// Selector 1 calls ComparativoDatos.EmpresaComercialAsync(a) and any other value calls
    /// EmpresaPropiaDatos.LeerAsync(a). Both yield the named tuple (Nombre, Url).
    /// </summary>
    internal static global::System.Threading.Tasks.Task<(string Nombre, string Url)> NombreUrlEmpresaAsync(
        string a,
        int __ordinal
    ) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Contabilidad.Datos.ComparativoDatos.EmpresaComercialAsync(
                a
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.EmpresaPropiaDatos.LeerAsync(
                a
            ),
        };

    /// <summary>
    /// Wraps message p0 in a ResultadoReporte. Selector 1 builds it with Bloqueado and every other
    /// value with Error, so the caller's selector fixes which kind of failure the report shows.
    /// </summary>
    internal static global::EnlaceComercialPro.Modulos.Plataforma.Servicios.EnlaceStudioReportService.ResultadoReporte ResultadoReporteFallido(
        string p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.EnlaceStudioReportService.ResultadoReporte.Bloqueado(
                p0
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.EnlaceStudioReportService.ResultadoReporte.Error(
                p0
            ),
        };

    /// <summary>
    /// Returns Enumerable.Range(p0, p1), where p1 is a count, not an end value. For example, (5, 3)
    /// yields 5, 6, 7 and (5, 0) yields nothing. A negative count, or one where p0 + p1 - 1 would
    /// pass int.MaxValue, throws ArgumentOutOfRangeException. The sequence is lazy and produced as
    /// it is enumerated.
    /// </summary>
    internal static global::System.Collections.Generic.IEnumerable<int> RangoEnteros(int p0, int p1, int __ordinal) =>
        __ordinal switch
        {
            _ => global::System.Linq.Enumerable.Range(p0, p1),
        };

    /// <summary>
    /// Has no switch at all: __ordinal is unused and every call runs
    /// RoomRegistry.RegistrarDueno(p0, p1, p2). The method returns void, so the caller gets no
    /// result from it.
    /// </summary>
    internal static void RegistrarDuenoSala(string p0, string p1, global::System.TimeSpan p2, int __ordinal) =>
        global::EnlaceComercialPro.Services.EscritorioRemoto.RoomRegistry.RegistrarDueno(
            p0,
            p1,
            p2
        );

    /// <summary>
    /// Always forwards three strings and the object array p3 to HostRegistry.SendStartAsync. It
    /// returns the target's bool task without awaiting it.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<bool> EnviarInicioHostAsync(
        string p0,
        string p1,
        string p2,
        object[] p3,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Services.EscritorioRemoto.HostRegistry.SendStartAsync(
                p0,
                p1,
                p2,
                p3
            ),
        };

    /// <summary>
    /// Five routes taking string a and string p0 and yielding a nullable string. Selector 1 calls
    /// DispositivoConfianza.HuellaPasswordAsync and 2 calls
    /// AddExploradorDatos.DbMetaDeEmpresaAsync. Selector 3 calls
    /// AuditoriaContableDatos.AddDeEmpresaAsync and 4 calls FiscalContable.ConexionAsync. Any other
    /// value calls SoporteSesionesDatos.TecnicoAsync, so callers must allow null from every route.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<string?> TextoPorCadenaConexionAsync(
        string a,
        string p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.DispositivoConfianza.HuellaPasswordAsync(
                a,
                p0
            ),
            2 => global::EnlaceComercialPro.Modulos.Contabilidad.Datos.AddExploradorDatos.DbMetaDeEmpresaAsync(
                a,
                p0
            ),
            3 => global::EnlaceComercialPro.Modulos.Contabilidad.Datos.AuditoriaContableDatos.AddDeEmpresaAsync(
                a,
                p0
            ),
            4 => global::EnlaceComercialPro.Modulos.Contabilidad.Servicios.FiscalContable.ConexionAsync(
                a,
                p0
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.SoporteSesionesDatos.TecnicoAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Selector 1 calls OcEnlacePublico.RevocarTokenAsync and any other value calls
    /// SoporteSesionesDatos.SellarFinAsync, each with (a, p0). The plain Task carries only
    /// completion or failure.
    /// </summary>
    internal static global::System.Threading.Tasks.Task RevocarOSellarFinAsync(string a, string p0, int __ordinal) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Compras.Servicios.OcEnlacePublico.RevocarTokenAsync(
                a,
                p0
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.SoporteSesionesDatos.SellarFinAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Forwards a, seven strings and one bool to SoporteSesionesDatos.InsertarAsync in fixed order,
    /// ignoring the selector. With eight same-typed strings, only position ties each value to its
    /// parameter.
    /// </summary>
    internal static global::System.Threading.Tasks.Task InsertarSesionSoporteAsync(string a, string p0, string p1, string p2, string p3, string p4, bool p5, string p6, string p7, int __ordinal) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.SoporteSesionesDatos.InsertarAsync(
                a,
                p0,
                p1,
                p2,
                p3,
                p4,
                p5,
                p6,
                p7
            ),
        };

    /// <summary>
    /// Always calls SoporteSesionesDatos.UltimasAsync with a and the int p0, and returns untyped
    /// rows for the caller to project.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<global::System.Collections.Generic.IEnumerable<object>> UltimasSesionesSoporteAsync(
        string a,
        int p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.SoporteSesionesDatos.UltimasAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Always returns EstadosOAuth.Guardar(p0, p1, p2) synchronously. The string result is whatever
    /// the target hands back for the saved entry.
    /// </summary>
    internal static string GuardarEstadoOAuth(
        string p0,
        string p1,
        global::System.DateTime p2,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.EstadosOAuth.Guardar(
                p0,
                p1,
                p2
            ),
        };

    /// <summary>
    /// Always calls EstadosOAuth.Buscar(p0, p1), with p1 given as the reference time. A null
    /// OAuthPendiente is returned unchanged when the target finds nothing.
    /// </summary>
    internal static global::EnlaceComercialPro.Modulos.Plataforma.Modelos.OAuthPendiente? BuscarEstadoOAuth(
        string p0,
        global::System.DateTime p1,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.EstadosOAuth.Buscar(
                p0,
                p1
            ),
        };

    /// <summary>
    /// Selector 1 calls ReglasNucleoPlataforma.SegundosCacheIdentidad, 2 calls
    /// ReglasReportesComercial.Meses, and any other value calls ReglasEstudio.LoteDescripciones.
    /// Each gets the nullable int p0 as is, so a null is handled inside the chosen rule.
    /// </summary>
    internal static int EnteroDeEnteroNulo(int? p0, int __ordinal) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasNucleoPlataforma.SegundosCacheIdentidad(
                p0
            ),
            2 => global::EnlaceComercialPro.Modulos.Facturacion.Servicios.ReglasReportesComercial.Meses(
                p0
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEstudio.LoteDescripciones(
                p0
            ),
        };

    /// <summary>
    /// Forwards two strings, a string sequence, another string, another sequence and a final string
    /// to ReglasEstudio.PeticionGenerar. The sequences are passed, not copied, so a lazy source is
    /// enumerated by the rule.
    /// </summary>
    internal static string PeticionGenerarEstudio(
        string p0,
        global::System.Collections.Generic.IEnumerable<string> p1,
        string p2,
        global::System.Collections.Generic.IEnumerable<string> p3,
        string p4,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEstudio.PeticionGenerar(
                p0,
                p1,
                p2,
                p3,
                p4
            ),
        };

    /// <summary>
    /// Always returns ReglasEstudio.FuenteUsada(p0, p1); the nullable sequence p0 may arrive as
    /// null because no check is made here.
    /// </summary>
    internal static string FuenteUsadaEstudio(
        global::System.Collections.Generic.IEnumerable<string>? p0,
        string p1,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEstudio.FuenteUsada(
                p0,
                p1
            ),
        };

    /// <summary>
    /// Always forwards p0, the string sequence p1 and two more strings to
    /// ReglasEstudio.PeticionCorreccion and returns its string.
    /// </summary>
    internal static string PeticionCorreccionEstudio(
        string p0,
        global::System.Collections.Generic.IEnumerable<string> p1,
        string p2,
        string p3,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEstudio.PeticionCorreccion(
                p0,
                p1,
                p2,
                p3
            ),
        };

    /// <summary>
    /// Ignores the selector and compares two nullable Lugar values with the type's == operator, so
    /// what counts as equal is set by Lugar itself.
    /// </summary>
    internal static bool CompararLugar(
        global::EnlaceComercialPro.Modulos.Plataforma.Servicios.Geocodificador.Lugar? p0,
        global::EnlaceComercialPro.Modulos.Plataforma.Servicios.Geocodificador.Lugar? p1,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => p0 == p1,
        };

    /// <summary>
    /// Always returns Geocodificador.Leer(p0); the read-only list may be null, so callers must
    /// check before indexing.
    /// </summary>
    internal static global::System.Collections.Generic.IReadOnlyList<
        global::EnlaceComercialPro.Modulos.Plataforma.Servicios.Geocodificador.Lugar
    >? LeerLugaresGeo(string p0, int __ordinal) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Servicios.Geocodificador.Leer(p0),
        };

    /// <summary>
    /// Always calls GestionUsuariosDatos.ObjetivoAsync; a null UsuarioObjetivo in the task means no
    /// row came back for p0.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<
        global::EnlaceComercialPro.Modulos.Plataforma.Modelos.UsuarioObjetivo?
    > UsuarioObjetivoAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        int p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.GestionUsuariosDatos.ObjetivoAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Ignores the selector and builds ResultadoUsuarios.Error from message p0 and int p1.
    /// </summary>
    internal static global::EnlaceComercialPro.Modulos.Plataforma.Modelos.ResultadoUsuarios ResultadoUsuariosError(
        string p0,
        int p1,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Modelos.ResultadoUsuarios.Error(
                p0,
                p1
            ),
        };

    /// <summary>
    /// Takes no data, only the unused selector, and always returns
    /// ResultadoUsuarios.DeTrabajador().
    /// </summary>
    internal static global::EnlaceComercialPro.Modulos.Plataforma.Modelos.ResultadoUsuarios ResultadoUsuariosTrabajador(int __ordinal) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Modelos.ResultadoUsuarios.DeTrabajador(),
        };

    /// <summary>
    /// Selector 1 calls GestionUsuariosDatos.EliminarAsync, and every other value calls
    /// AdminsActivosAsync, both with the connection and id p0. Passing 0 by mistake gives a count
    /// and not the deletion, while passing 1 by mistake deletes instead of counting.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> EliminarOContarAdminsAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        int p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.GestionUsuariosDatos.EliminarAsync(
                a,
                p0
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.GestionUsuariosDatos.AdminsActivosAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Always forwards connection, id p0 and bool p1 to GestionUsuariosDatos.CambiarActivoAsync;
    /// the same call serves both true and false.
    /// </summary>
    internal static global::System.Threading.Tasks.Task CambiarActivoUsuarioAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        int p0,
        bool p1,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.GestionUsuariosDatos.CambiarActivoAsync(
                a,
                p0,
                p1
            ),
        };

    /// <summary>
    /// Accepts any IDbConnection and forwards it with the nullable int p0 and string p1 to
    /// AppEmpleadoDatos.RolDeAsync. It returns a nullable string, so a null p0 is not rejected
    /// here.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<string?> RolEmpleadoAppAsync(
        global::System.Data.IDbConnection a,
        int? p0,
        string p1,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.AppEmpleadoDatos.RolDeAsync(
                a,
                p0,
                p1
            ),
        };

    /// <summary>
    /// Forwards the connection, p0 and the transaction p1 to AppEmpleadoDatos.CuentasActivasAsync,
    /// so the count is read inside the caller's transaction. Commit or rollback stays with the
    /// caller, since the wrapper does neither.
    /// </summary>
    internal static global::System.Threading.Tasks.Task<int> CuentasActivasAppAsync(
        global::System.Data.IDbConnection a,
        string p0,
        global::System.Data.IDbTransaction p1,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.AppEmpleadoDatos.CuentasActivasAsync(
                a,
                p0,
                p1
            ),
        };

    /// <summary>
    /// Takes an IConfiguration and always forwards it with p0 to ContabAcceso.BorrarUsuarioAsync.
    /// The task signals only completion or failure.
    /// </summary>
    internal static global::System.Threading.Tasks.Task BorrarUsuarioContabAsync(
        global::Microsoft.Extensions.Configuration.IConfiguration a,
        int p0,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Services.Contabilidad.ContabAcceso.BorrarUsuarioAsync(
                a,
                p0
            ),
        };

    /// <summary>
    /// Ignores the selector and returns TablerosCatalogo.Buscar(p0) synchronously as a Tablero.
    /// </summary>
    internal static global::EnlaceComercialPro.Services.Tablero BuscarTablero(string p0, int __ordinal) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Services.TablerosCatalogo.Buscar(p0),
        };

    /// <summary>
    /// Selector 1 calls InicioDatos.GuardarTableroAsync and every other value calls
    /// GestionUsuariosDatos.GuardarTableroAsync. Both take (connection, int, string), so the
    /// selector alone decides which store the value p1 lands in.
    /// </summary>
    internal static global::System.Threading.Tasks.Task GuardarTableroUsuarioAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        int p0,
        string p1,
        int __ordinal
    ) =>
        __ordinal switch
        {
            1 => global::EnlaceComercialPro.Modulos.Plataforma.Datos.InicioDatos.GuardarTableroAsync(
                a,
                p0,
                p1
            ),
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.GestionUsuariosDatos.GuardarTableroAsync(
                a,
                p0,
                p1
            ),
        };

    /// <summary>
    /// Always forwards the connection, id p0 and the int sequence p1 to
    /// GestionUsuariosDatos.ReemplazarSucursalesAsync. The sequence is not materialised here, so a
    /// lazy source is enumerated inside the target.
    /// </summary>
    internal static global::System.Threading.Tasks.Task ReemplazarSucursalesAsync(
        global::Microsoft.Data.SqlClient.SqlConnection a,
        int p0,
        global::System.Collections.Generic.IEnumerable<int> p1,
        int __ordinal
    ) =>
        __ordinal switch
        {
            _ => global::EnlaceComercialPro.Modulos.Plataforma.Datos.GestionUsuariosDatos.ReemplazarSucursalesAsync(
                a,
                p0,
                p1
            ),
        };
}
