internal static partial class Despacho
{
    /// <summary>
    /// The selector d never changes the outcome. Case 0 only breaks, so 0 and every other value
    /// reach the single AccesoRemotoDatos.GuardarUrl call, with a, b and c passed in the same
    /// order.
    /// </summary>
    internal static void GuardarUrlAccesoRemoto(string a, string b, string c, int d)
    {
        switch (d)
        {
            case 0:
                break;
        }
        EnlaceComercialPro.Modulos.Plataforma.Datos.AccesoRemotoDatos.GuardarUrl(a, b, c);
    }
    /// <summary>
    /// The selector b picks one of six List&lt;string&gt; producers for the same string a. Case 0
    /// breaks out, and so does any value outside 1 to 5 (for example 9 or -1), so both end at
    /// ReglasAccesoRemoto.HostsFijos. That makes 0 the default route, not a no-op.
    /// </summary>
    internal static System.Collections.Generic.List<string> ListaTextosDeTexto(string a, int b)
    {
        switch (b)
        {
            case 0:
                break;
            // Cases 1 and 2 reach two different installers, MigracionesEcp and EcpSchemaInstaller,
            // with the same argument. Renumbering these cases silently changes which installer a
            // caller runs.
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Servicios.MigracionesEcp.InstalarTablasYRetornarLogs(a);
            case 2: return EnlaceComercialPro.Services.EcpSchemaInstaller.Install(a);
            case 3: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasAccesoExterno.TokensInternos(a);
            case 4: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasHostPortal.HostsReenviados(a);
            case 5: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEmpresaActiva.Permitidas(a);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasAccesoRemoto.HostsFijos(a);
    }
    /// <summary>
    /// This method has one route only. The selector c is accepted but ignored, and a and b go to
    /// ReglasAccesoRemoto.Personalizados unchanged.
    /// </summary>
    internal static System.Collections.Generic.List<string> HostsPersonalizados(string a, System.Collections.Generic.IReadOnlyCollection<string> b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasAccesoRemoto.Personalizados(a, b);
    }
    /// <summary>
    /// The tuple from ReglasAccesoRemoto.Clasificar is returned as is, so the meaning and order of
    /// its two lists are whatever Clasificar defines. The selector b has no effect.
    /// </summary>
    internal static (System.Collections.Generic.List<string>, System.Collections.Generic.List<string>) ClasificarHosts(System.Collections.Generic.IEnumerable<string> a, int b)
    {
        switch (b)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasAccesoRemoto.Clasificar(a);
    }
    /// <summary>
    /// Selector 1 sends both sequences to ReglasHostPortal.MezclarHostnames. Every other value
    /// sends them to ReglasAccesoRemoto.ListaFinal. Both targets receive a first and b second.
    /// </summary>
    internal static System.Collections.Generic.List<string> MezclarListasHosts(System.Collections.Generic.IEnumerable<string> a, System.Collections.Generic.IEnumerable<string> b, int c)
    {
        switch (c)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasHostPortal.MezclarHostnames(a, b);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasAccesoRemoto.ListaFinal(a, b);
    }
    /// <summary>
    /// The (string, string) pair from ReglasAccesoRemoto.UrlPublica is passed straight back. The
    /// selector c is ignored.
    /// </summary>
    internal static (string, string) UrlPublicaAccesoRemoto(string a, System.Collections.Generic.IReadOnlyCollection<string> b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasAccesoRemoto.UrlPublica(a, b);
    }
    /// <summary>
    /// Three asynchronous writers share the (string, string, string) shape: 1 goes to
    /// SistemaEstadoDatos, 2 to ConfiguracionEcpDatos, and 0 or any other value to
    /// AccesoRemotoDatos.GuardarUrlAsync. The Task is returned without being awaited here, so the
    /// caller must await it to see completion or failure.
    /// </summary>
    internal static System.Threading.Tasks.Task GuardarTresTextosAsync(string a, string b, string c, int d)
    {
        switch (d)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Datos.SistemaEstadoDatos.RegistrarDesconexionAsync(a, b, c);
            case 2: return EnlaceComercialPro.Modulos.Plataforma.Datos.ConfiguracionEcpDatos.GuardarAsync(a, b, c);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.AccesoRemotoDatos.GuardarUrlAsync(a, b, c);
    }
    /// <summary>
    /// The int and the two strings go unchanged to ReglasAccesoRemoto.InstalacionOk. The selector d
    /// does not alter the route.
    /// </summary>
    internal static bool InstalacionRemotaOk(int a, string b, string c, int d)
    {
        switch (d)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasAccesoRemoto.InstalacionOk(a, b, c);
    }
    /// <summary>
    /// The result is whatever the == operator of the Solicitud type yields. The selector c is
    /// ignored.
    /// </summary>
    internal static bool IgualSolicitudActivador(EnlaceComercialPro.Modulos.Plataforma.Servicios.ActivadorComercial.Solicitud a, EnlaceComercialPro.Modulos.Plataforma.Servicios.ActivadorComercial.Solicitud b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return a == b;
    }
    /// <summary>
    /// This equality check uses the == defined for RespuestaPedido. The selector c has no effect.
    /// </summary>
    internal static bool IgualRespuestaPedido(EnlaceComercialPro.Modulos.Plataforma.Servicios.RespuestaPedido a, EnlaceComercialPro.Modulos.Plataforma.Servicios.RespuestaPedido b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return a == b;
    }
    /// <summary>
    /// This equality check uses the == defined for EstadoActualizacionVista. The selector c has no
    /// effect.
    /// </summary>
    internal static bool IgualEstadoActualizacion(EnlaceComercialPro.Modulos.Plataforma.Servicios.EstadoActualizacionVista a, EnlaceComercialPro.Modulos.Plataforma.Servicios.EstadoActualizacionVista b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return a == b;
    }
    /// <summary>
    /// Selector 1 tests a &lt; b, and every other value tests a &gt; b, so equal versions give
    /// false on both routes. Version compares components numerically, not as text: 1.2 against 1.10
    /// compares minor parts 2 and 10, so a &lt; b is true. A null Version orders below any non-null
    /// one.
    /// </summary>
    internal static bool CompararVersiones(System.Version a, System.Version b, int c)
    {
        switch (c)
        {
            case 0:
                break;
            case 1: return a < b;
        }
        return a > b;
    }
    internal static void ReemplazarArchivo(string a, string b, string c, bool d, int e)
    {
        switch (e)
        {
            case 0:
                break;
        }
        // The arguments are source, destination, backup path and ignore-metadata-errors, in that
        // order. The contents of a replace b, the old b is moved to c, and a no longer exists
        // afterwards. Both a and b must already exist or the call throws.
        System.IO.File.Replace(a, b, c, d);
    }
    /// <summary>
    /// The (int, int) tuple comes from ArranqueDatos.VersionYCompatibilidad on connection a.
    /// Opening and disposing that connection are left to the caller.
    /// </summary>
    internal static (int, int) VersionYCompatibilidadSql(Microsoft.Data.SqlClient.SqlConnection a, int b)
    {
        switch (b)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.ArranqueDatos.VersionYCompatibilidad(a);
    }
    /// <summary>
    /// Two ints go to ReglasArranque.EvaluarSqlServer, which returns its EstadoSql. The selector c
    /// is ignored.
    /// </summary>
    internal static EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasArranque.EstadoSql EvaluarSqlServer(int a, int b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasArranque.EvaluarSqlServer(a, b);
    }
    /// <summary>
    /// ArranqueDatos.SubirCompatibilidad130 runs on the caller's connection. Nothing is returned,
    /// so any failure reaches the caller only as an exception.
    /// </summary>
    internal static void SubirCompatibilidad130(Microsoft.Data.SqlClient.SqlConnection a, int b)
    {
        switch (b)
        {
            case 0:
                break;
        }
        EnlaceComercialPro.Modulos.Plataforma.Datos.ArranqueDatos.SubirCompatibilidad130(a);
    }
    /// <summary>
    /// This writes process-wide static state. Every later reader of BaseMaestra.Config sees a, so
    /// the call must come before those readers, and a second call replaces the earlier
    /// configuration.
    /// </summary>
    internal static void FijarConfigMaestra(Microsoft.Extensions.Configuration.IConfiguration a, int b)
    {
        switch (b)
        {
            case 0:
                break;
        }
        EnlaceComercialPro.Services.Maestra.BaseMaestra.Config = a;
    }
    /// <summary>
    /// The configuration and logger go unchanged to BaseMaestra.MoverIdentidad, and its
    /// List&lt;string&gt; is returned. The selector c is ignored.
    /// </summary>
    internal static System.Collections.Generic.List<string> MoverIdentidadConfig(Microsoft.Extensions.Configuration.IConfiguration a, Microsoft.Extensions.Logging.ILogger b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Services.Maestra.BaseMaestra.MoverIdentidad(a, b);
    }
    /// <summary>
    /// The delegate is stored in the static CentroEmpresas.ContarComerciales, not invoked. It runs
    /// only when that field is later called, and a repeated call overwrites the previous delegate.
    /// </summary>
    internal static void FijarContadorComerciales(System.Func<int> a, int b)
    {
        switch (b)
        {
            case 0:
                break;
        }
        EnlaceComercialPro.Services.Maestra.CentroEmpresas.ContarComerciales = a;
    }
    /// <summary>
    /// Selector 1 asks ReglasSistemaEstado.MotivoNoDesconectar for its text. Every other value asks
    /// ReglasArranque.MensajeLicencia. Both take the same (bool, bool, string) arguments in the
    /// same order.
    /// </summary>
    internal static string MensajeDeBanderas(bool a, bool b, string c, int d)
    {
        switch (d)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSistemaEstado.MotivoNoDesconectar(a, b, c);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasArranque.MensajeLicencia(a, b, c);
    }
    /// <summary>
    /// The TimeSpan comes from ReglasArranque.PausaReconexion for the int a. The selector b has no
    /// effect.
    /// </summary>
    internal static System.TimeSpan PausaReconexion(int a, int b)
    {
        switch (b)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasArranque.PausaReconexion(a);
    }
    /// <summary>
    /// The bool, double and int go to ReglasArranque.SigueReconectando in order, and its verdict is
    /// returned. The selector d is ignored.
    /// </summary>
    internal static bool SigueReconectando(bool a, double b, int c, int d)
    {
        switch (d)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasArranque.SigueReconectando(a, b, c);
    }
    /// <summary>
    /// The double and int go to ReglasArranque.SondeoAgotado. The selector c does not change the
    /// route.
    /// </summary>
    internal static bool SondeoAgotado(double a, int b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasArranque.SondeoAgotado(a, b);
    }
    /// <summary>
    /// The selector is the only parameter. Selector 1 starts ConsoleHelper.HideConsoleAsync, and 2
    /// returns an already completed Task so nothing runs. Selector 0 and unlisted values return the
    /// Task from fhd.amsm.
    /// </summary>
    internal static System.Threading.Tasks.Task TareaConsolaAsync(int a)
    {
        switch (a)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Services.ConsoleHelper.HideConsoleAsync();
            case 2: return System.Threading.Tasks.Task.CompletedTask;
        }
        return fhd.amsm();
    }
    /// <summary>
    /// Seven Task&lt;bool&gt; checks on one SqlConnection are spread across the Plataforma, Nomina,
    /// Finanzas and Asistencia modules. Selector 0 and any value above 6 reach
    /// ArranqueDatos.SinComercialAsync. The connection must be in whatever state each target
    /// expects.
    /// </summary>
    internal static System.Threading.Tasks.Task<bool> CondicionSqlAsync(Microsoft.Data.SqlClient.SqlConnection a, int b)
    {
        switch (b)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Datos.CentroEmpresasDatos.PuedeVerSesionesAsync(a);
            case 2: return EnlaceComercialPro.Modulos.Plataforma.Datos.RespaldosDatos.HistorialMigradoAsync(a);
            case 3: return EnlaceComercialPro.Modulos.Plataforma.Datos.EmpresaActivaDatos.TieneComercialAsync(a);
            case 4: return EnlaceComercialPro.Modulos.Nomina.Servicios.NominaRecibosSatMonitor.SatVigenteAsync(a);
            case 5: return EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago.MpRegistroCobro.ListoAsync(a);
            case 6: return EnlaceComercialPro.Modulos.Asistencia.Servicios.RostroSolicitud.DisponibleAsync(a);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.ArranqueDatos.SinComercialAsync(a);
    }
    /// <summary>
    /// Selector 1 looks up CatalogoProductosDatos.ClaveProductoAsync for the long key b. Every
    /// other value looks up ArranqueDatos.NombreEmpresaAsync for it.
    /// </summary>
    internal static System.Threading.Tasks.Task<string> NombreOClavePorIdAsync(Microsoft.Data.SqlClient.SqlConnection a, long b, int c)
    {
        switch (c)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Inventarios.Datos.CatalogoProductosDatos.ClaveProductoAsync(a, b);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.ArranqueDatos.NombreEmpresaAsync(a, b);
    }
    /// <summary>
    /// The long a is turned into a string by one of four builders. Selectors 1 to 3 use the
    /// Facturacion data classes, and 0 or any other value uses
    /// ReglasArranque.EmpresaContableInexistente.
    /// </summary>
    internal static string TextoDeIdLargo(long a, int b)
    {
        switch (b)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturasCandadoDatos.RecursoFactura(a);
            case 2: return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosTimbrarDatos.Recurso(a);
            case 3: return EnlaceComercialPro.Modulos.Facturacion.Datos.PagosPolizaEscrituraDatos.RecursoSincronizar(a);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasArranque.EmpresaContableInexistente(a);
    }
    /// <summary>
    /// This sets Dapper's global command timeout for the whole process. Every later Dapper command
    /// that does not pass its own timeout uses it, and null leaves the ADO.NET provider's default
    /// in effect.
    /// </summary>
    internal static void FijarTiempoComandoDapper(int? a, int b)
    {
        switch (b)
        {
            case 0:
                break;
        }
        Dapper.SqlMapper.Settings.CommandTimeout = a;
    }
    /// <summary>
    /// The string is an assembly name, not a file path. Assembly.Load throws when no assembly with
    /// that name can be resolved.
    /// </summary>
    internal static System.Reflection.Assembly CargarEnsamblado(string a, int b)
    {
        switch (b)
        {
            case 0:
                break;
        }
        return System.Reflection.Assembly.Load(a);
    }
    /// <summary>
    /// Both arrays go to fhr.amvg in the order a, b, and its byte[] is returned. The selector c is
    /// ignored.
    /// </summary>
    internal static byte[] BytesOcultosFhr(byte[] a, byte[] b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return fhr.amvg(a, b);
    }
    /// <summary>
    /// The array goes unchanged to ReglasArranquePrevio.OcultarConsola, and its bool is returned.
    /// The selector b has no effect.
    /// </summary>
    internal static bool OcultarConsolaPorArgs(string[] a, int b)
    {
        switch (b)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasArranquePrevio.OcultarConsola(a);
    }
    /// <summary>
    /// Four flags go to ReglasArranquePrevio.OrigenConfiguracion in the order given. Swapping any
    /// two bool arguments still compiles, so callers must keep that order.
    /// </summary>
    internal static EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasArranquePrevio.OrigenConfig OrigenConfiguracion(bool a, bool b, bool c, bool d, int e)
    {
        switch (e)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasArranquePrevio.OrigenConfiguracion(a, b, c, d);
    }
    /// <summary>
    /// The comparison relies on the == of AyudaCatalogo.Pantalla. The selector c is ignored.
    /// </summary>
    internal static bool IgualPantallaAyuda(EnlaceComercialPro.Modulos.Plataforma.Servicios.AyudaCatalogo.Pantalla a, EnlaceComercialPro.Modulos.Plataforma.Servicios.AyudaCatalogo.Pantalla b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return a == b;
    }
    /// <summary>
    /// Seven values pass positionally to AyudaDatos.GuardarAsync. Because c, d and e are all
    /// strings, a call that swaps them still compiles and stores the values in the wrong places.
    /// </summary>
    internal static System.Threading.Tasks.Task<bool> GuardarAyudaAsync(System.Data.IDbConnection a, int b, string c, string d, string e, int f, bool g, int h)
    {
        switch (h)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.AyudaDatos.GuardarAsync(a, b, c, d, e, f, g);
    }
    /// <summary>
    /// The string b goes with the connection to AyudaDatos.TemasAsync, and its list of AyudaTema is
    /// returned unawaited.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Plataforma.Modelos.AyudaTema>> TemasAyudaAsync(System.Data.IDbConnection a, string b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.AyudaDatos.TemasAsync(a, b);
    }
    /// <summary>
    /// Every AyudaFila comes from AyudaDatos.TodasAsync on the given connection. The selector b has
    /// no effect.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Plataforma.Modelos.AyudaFila>> TodasAyudasAsync(System.Data.IDbConnection a, int b)
    {
        switch (b)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.AyudaDatos.TodasAsync(a);
    }
    /// <summary>
    /// The list and the int b go to ReglasMonitoreoSeguridad.UltimosEventos, which builds the
    /// EventoWatchdog list. The selector c is ignored.
    /// </summary>
    internal static System.Collections.Generic.List<EnlaceComercialPro.Modulos.Plataforma.Servicios.EventoWatchdog> UltimosEventosWatchdog(System.Collections.Generic.IReadOnlyList<string> a, int b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasMonitoreoSeguridad.UltimosEventos(a, b);
    }
    /// <summary>
    /// The two flags go to ReglasBridgePoolAdmin.MensajeAlta, and its text is returned. The
    /// selector c does not change the route.
    /// </summary>
    internal static string MensajeAltaBridgePool(bool a, bool b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasBridgePoolAdmin.MensajeAlta(a, b);
    }
    /// <summary>
    /// Selector 1 asks GestorModulosCatalogo.BloqueadoEnPrueba, and every other value asks
    /// PeticionLocal.EsInstanciaConocida. Both receive the string and the sequence unchanged.
    /// </summary>
    internal static bool ReglaTextoYLista(string a, System.Collections.Generic.IEnumerable<string> b, int c)
    {
        switch (c)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Servicios.GestorModulosCatalogo.BloqueadoEnPrueba(a, b);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.PeticionLocal.EsInstanciaConocida(a, b);
    }
    /// <summary>
    /// Selector 1 builds ReglasCanalizacion.RedireccionInterceptor. Every other value builds
    /// ReglasBridgePoolAdmin.MensajeBaja from the same string and two flags.
    /// </summary>
    internal static string RedireccionOMensajeBaja(string a, bool b, bool c, int d)
    {
        switch (d)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCanalizacion.RedireccionInterceptor(a, b, c);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasBridgePoolAdmin.MensajeBaja(a, b, c);
    }
    /// <summary>
    /// Four existence checks take two strings each. Selectors 1 to 3 reach support sessions,
    /// product-service keys and unit keys, and 0 or any other value reaches
    /// BridgePoolAdminDatos.ExisteBaseAsync.
    /// </summary>
    internal static System.Threading.Tasks.Task<bool> ExisteDosTextosAsync(string a, string b, int c)
    {
        switch (c)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Datos.SoporteSesionesDatos.ExisteAsync(a, b);
            case 2: return EnlaceComercialPro.Modulos.Inventarios.Datos.ProductosEdicionDatos.ClaveProdServExisteAsync(a, b);
            case 3: return EnlaceComercialPro.Modulos.Inventarios.Datos.ProductosEdicionDatos.ClaveUnidadExisteAsync(a, b);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.BridgePoolAdminDatos.ExisteBaseAsync(a, b);
    }
    /// <summary>
    /// The pair sequence and the two strings go to ReglasEmpresaActiva.ExisteDescubierta unchanged.
    /// The selector d is ignored.
    /// </summary>
    internal static bool ExisteEmpresaDescubierta(System.Collections.Generic.IEnumerable<(string, string)> a, string b, string c, int d)
    {
        switch (d)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEmpresaActiva.ExisteDescubierta(a, b, c);
    }
    /// <summary>
    /// Each selector adds one middleware and returns the builder, so a pipeline is built by calling
    /// this repeatedly. Middleware runs in call order. Selector 0 and unlisted values add
    /// forwarded-header handling, which must run before anything that reads the client address or
    /// scheme.
    /// </summary>
    internal static Microsoft.AspNetCore.Builder.IApplicationBuilder UsarMiddlewareCanalizacion(Microsoft.AspNetCore.Builder.IApplicationBuilder a, int b)
    {
        switch (b)
        {
            case 0:
                break;
            // Default-file handling only rewrites the request path, so it must be added before the
            // static-file middleware in UsarArchivosEstaticos to have any effect.
            case 1: return Microsoft.AspNetCore.Builder.DefaultFilesExtensions.UseDefaultFiles(a);
            case 2: return EnlaceComercialPro.Middleware.EmpresaCookieMiddlewareExtensions.UseEmpresaCookie(a);
            // Routing must be added before authentication and authorization (selectors 5 and 7),
            // so that authorization can see the chosen endpoint.
            case 3: return Microsoft.AspNetCore.Builder.EndpointRoutingApplicationBuilderExtensions.UseRouting(a);
            case 4: return Microsoft.AspNetCore.Builder.RateLimiterApplicationBuilderExtensions.UseRateLimiter(a);
            case 5: return Microsoft.AspNetCore.Builder.AuthAppBuilderExtensions.UseAuthentication(a);
            case 6: return EnlaceComercialPro.Services.Movil.MovilTokenMiddleware.UseMovilToken(a);
            case 7: return Microsoft.AspNetCore.Builder.AuthorizationAppBuilderExtensions.UseAuthorization(a);
        }
        return Microsoft.AspNetCore.Builder.ForwardedHeadersExtensions.UseForwardedHeaders(a);
    }
    /// <summary>
    /// The WebSocket middleware must be added before any endpoint that accepts socket upgrades, or
    /// those requests are never upgraded.
    /// </summary>
    internal static Microsoft.AspNetCore.Builder.IApplicationBuilder UsarWebSockets(Microsoft.AspNetCore.Builder.IApplicationBuilder a, Microsoft.AspNetCore.Builder.WebSocketOptions b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return Microsoft.AspNetCore.Builder.WebSocketMiddlewareExtensions.UseWebSockets(a, b);
    }
    /// <summary>
    /// UseNominaMantenimiento is called on the builder and nothing is returned, so this call cannot
    /// be chained.
    /// </summary>
    internal static void UsarNominaMantenimiento(Microsoft.AspNetCore.Builder.IApplicationBuilder a, int b)
    {
        switch (b)
        {
            case 0:
                break;
        }
        EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaMantenimientoMiddleware.UseNominaMantenimiento(a);
    }
    /// <summary>
    /// Static files are served with the given StaticFileOptions. The builder is returned for
    /// chaining, and UsarMiddlewareCanalizacion's default-file step must come before this one.
    /// </summary>
    internal static Microsoft.AspNetCore.Builder.IApplicationBuilder UsarArchivosEstaticos(Microsoft.AspNetCore.Builder.IApplicationBuilder a, Microsoft.AspNetCore.Builder.StaticFileOptions b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return Microsoft.AspNetCore.Builder.StaticFileExtensions.UseStaticFiles(a, b);
    }
    /// <summary>
    /// The (HttpContext, Func&lt;Task&gt;) shape matches inline middleware, so
    /// ConfinamientoEmpresa.Aplicar can be plugged into the pipeline directly. Whether the next
    /// component runs depends on Aplicar.
    /// </summary>
    internal static System.Threading.Tasks.Task AplicarConfinamientoEmpresa(Microsoft.AspNetCore.Http.HttpContext a, System.Func<System.Threading.Tasks.Task> b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ConfinamientoEmpresa.Aplicar(a, b);
    }
    /// <summary>
    /// Three string builders share the (bool, string) shape. Selector 1 gives
    /// ReglasSistemaEstado.IpVisible, 2 gives ReglasMovilPersonal.MensajeImssBaja, and 0 or any
    /// other value gives ReglasCanalizacion.CacheControlEstatico.
    /// </summary>
    internal static string TextoDeBanderaYTexto(bool a, string b, int c)
    {
        switch (c)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSistemaEstado.IpVisible(a, b);
            case 2: return SynoBex.Modulos.Personal.Servicios.ReglasMovilPersonal.MensajeImssBaja(a, b);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCanalizacion.CacheControlEstatico(a, b);
    }
    /// <summary>
    /// Append adds to any values already stored for header b instead of replacing them. If
    /// "no-cache" is present and c is "no-store", the header ends up carrying both.
    /// </summary>
    internal static void AgregarCabecera(Microsoft.AspNetCore.Http.IHeaderDictionary a, string b, Microsoft.Extensions.Primitives.StringValues c, int d)
    {
        switch (d)
        {
            case 0:
                break;
        }
        Microsoft.AspNetCore.Http.HeaderDictionaryExtensions.Append(a, b, c);
    }
    /// <summary>
    /// Both branches use the Windows access-control APIs. Selector 1 applies b to an existing
    /// directory, and every other value creates directory a with b applied as it is created.
    /// </summary>
    internal static void AplicarAclCarpeta(System.IO.DirectoryInfo a, System.Security.AccessControl.DirectorySecurity b, int c)
    {
        switch (c)
        {
            case 0:
                break;
            // This return keeps selector 1 from falling through to the Create call after the
            // switch.
            case 1:
                System.IO.FileSystemAclExtensions.SetAccessControl(a, b);
                return;
        }
        System.IO.FileSystemAclExtensions.Create(a, b);
    }
    /// <summary>
    /// Selector 1 asks ReglasHostPortal.EsCarpetaBin about directory a. Every other value asks
    /// CarpetaActualizacion.Privada.
    /// </summary>
    internal static bool ReglaCarpeta(System.IO.DirectoryInfo a, int b)
    {
        switch (b)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasHostPortal.EsCarpetaBin(a);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.CarpetaActualizacion.Privada(a);
    }
    /// <summary>
    /// The flags in b choose which parts of the security descriptor are read, for example only
    /// Access or Owner. Parts not requested are left unset in the result.
    /// </summary>
    internal static System.Security.AccessControl.DirectorySecurity LeerAclCarpeta(System.IO.DirectoryInfo a, System.Security.AccessControl.AccessControlSections b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return System.IO.FileSystemAclExtensions.GetAccessControl(a, b);
    }
    /// <summary>
    /// The comparison uses IdentityReference's overloaded ==. No translation between an account
    /// name and a SID happens here.
    /// </summary>
    internal static bool IgualIdentidad(System.Security.Principal.IdentityReference a, System.Security.Principal.IdentityReference b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return a == b;
    }
    /// <summary>
    /// Unlike the neighbouring equality helpers, this one returns true when the two SIDs differ.
    /// </summary>
    internal static bool DistintoSid(System.Security.Principal.SecurityIdentifier a, System.Security.Principal.SecurityIdentifier b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return a != b;
    }
    /// <summary>
    /// The directory and the string sequence go to CarpetaProtegida.ProtegerAcl, and its string is
    /// returned. The selector c is ignored.
    /// </summary>
    internal static string TextoCarpetaProtegida(System.IO.DirectoryInfo a, System.Collections.Generic.IEnumerable<string> b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.CarpetaProtegida.ProtegerAcl(a, b);
    }
    /// <summary>
    /// The result is typed as object, so callers receive whatever view
    /// ReglasCentroEmpresas.SesionVista builds and must handle that shape themselves.
    /// </summary>
    internal static object VistaSesionSql(EnlaceComercialPro.Modulos.Plataforma.Modelos.SesionSql a, string b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCentroEmpresas.SesionVista(a, b);
    }
    /// <summary>
    /// Selector 1 asks ReglasCentroEmpresas.EsDelPortal about the session. Every other value asks
    /// CerrableAlLiberar. Both receive the same SesionSql and string.
    /// </summary>
    internal static bool ReglaSesionSql(EnlaceComercialPro.Modulos.Plataforma.Modelos.SesionSql a, string b, int c)
    {
        switch (c)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCentroEmpresas.EsDelPortal(a, b);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCentroEmpresas.CerrableAlLiberar(a, b);
    }
    /// <summary>
    /// The two strings and the connection go to CentroEmpresasDatos.JournalAsync, whose result is a
    /// HashSet, so it holds no duplicate entries.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.HashSet<string>> JournalCentroAsync(Microsoft.Data.SqlClient.SqlConnection a, string b, string c, int d)
    {
        switch (d)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.CentroEmpresasDatos.JournalAsync(a, b, c);
    }
    /// <summary>
    /// The sequence a and the collection b go to ReglasCentroEmpresas.Pendientes, which returns the
    /// int count. The selector c is ignored.
    /// </summary>
    internal static int ContarPendientes(System.Collections.Generic.IEnumerable<string> a, System.Collections.Generic.ICollection<string> b, int c)
    {
        switch (c)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCentroEmpresas.Pendientes(a, b);
    }
    /// <summary>
    /// The Info for string a comes from NominaMantenimiento.Estado. The selector b has no effect.
    /// </summary>
    internal static EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaMantenimiento.Info EstadoNominaMantenimiento(string a, int b)
    {
        switch (b)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaMantenimiento.Estado(a);
    }
    /// <summary>
    /// Selector 1 tests inequality, and every other value tests equality, using the operators of
    /// NominaMantenimiento.Info.
    /// </summary>
    internal static bool CompararInfoMantenimiento(EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaMantenimiento.Info a, EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaMantenimiento.Info b, int c)
    {
        switch (c)
        {
            case 0:
                break;
            case 1: return a != b;
        }
        return a == b;
    }
    /// <summary>
    /// Selector 1 reaches UsuariosEsquemaDatos.UbicarAsync. Every other value reaches
    /// CentroEmpresasDatos.EmpresaContabilidadAsync. Both return a (string, string) pair for key b.
    /// </summary>
    internal static System.Threading.Tasks.Task<(string, string)> ParTextosDeClaveAsync(Microsoft.Data.SqlClient.SqlConnection a, string b, int c)
    {
        switch (c)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Datos.UsuariosEsquemaDatos.UbicarAsync(a, b);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.CentroEmpresasDatos.EmpresaContabilidadAsync(a, b);
    }
    /// <summary>
    /// The pair list comes from CentroEmpresasDatos.EmpresasContabilidadAsync on the given
    /// connection. The selector b is ignored.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<(string, string)>> EmpresasContabilidadAsync(Microsoft.Data.SqlClient.SqlConnection a, int b)
    {
        switch (b)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.CentroEmpresasDatos.EmpresasContabilidadAsync(a);
    }
    /// <summary>
    /// Ten single-string lookups share one connection parameter and span the Plataforma, Personal
    /// and Contabilidad modules. Selector 0 and any value above 9 reach
    /// CentroEmpresasDatos.EdicionAsync.
    /// </summary>
    internal static System.Threading.Tasks.Task<string> DatoEmpresaSqlAsync(Microsoft.Data.SqlClient.SqlConnection a, int b)
    {
        switch (b)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Datos.BritevexConfiguracionDatos.ModulosSdkPermitidosAsync(a);
            case 2: return EnlaceComercialPro.Modulos.Plataforma.Datos.EmpresaActivaDatos.RutaLogoAsync(a);
            case 3: return EnlaceComercialPro.Modulos.Plataforma.Datos.RespaldosDatos.BaseActualAsync(a);
            case 4: return EnlaceComercialPro.Modulos.Plataforma.Datos.RespaldosDatos.RutaAsync(a);
            case 5: return EnlaceComercialPro.Modulos.Plataforma.Datos.EmpresaActivaDatos.NombreAsync(a);
            case 6: return EnlaceComercialPro.Modulos.Personal.Servicios.MovimientosImssService.RutaSuaAsync(a);
            case 7: return EnlaceComercialPro.Modulos.Personal.Servicios.MovimientosImssService.SugerirRegistroPatronalAsync(a);
            case 8: return EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.RutaXmlFisicaAsync(a);
            case 9: return EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.RfcEmpresaAsync(a);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.CentroEmpresasDatos.EdicionAsync(a);
    }
    /// <summary>
    /// The name-to-decimal dictionary comes from CentroEmpresasDatos.TamanosAsync. The selector b
    /// has no effect.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.Dictionary<string, decimal>> TamanosBasesAsync(Microsoft.Data.SqlClient.SqlConnection a, int b)
    {
        switch (b)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.CentroEmpresasDatos.TamanosAsync(a);
    }
    /// <summary>
    /// Selector 1 counts through ProspectosAsync, and every other value through
    /// UsuariosActivosAsync. Both return int?, so callers must handle a null count.
    /// </summary>
    internal static System.Threading.Tasks.Task<int?> ConteoCentroEmpresasAsync(Microsoft.Data.SqlClient.SqlConnection a, int b)
    {
        switch (b)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Datos.CentroEmpresasDatos.ProspectosAsync(a);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.CentroEmpresasDatos.UsuariosActivosAsync(a);
    }
    /// <summary>
    /// The three arguments go to NominaMantenimiento.Iniciar in order, and the resulting Info is
    /// returned. Its state can then be compared with CompararInfoMantenimiento.
    /// </summary>
    internal static EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaMantenimiento.Info IniciarMantenimientoNomina(string a, int b, string c, int d)
    {
        switch (d)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaMantenimiento.Iniciar(a, b, c);
    }
    /// <summary>
    /// Four writers act on the same int key b. Selectors 1 to 3 reach the GestionUsuariosDatos
    /// deletions and the 2FA reset, and 0 or any other value reaches
    /// CentroEmpresasDatos.CerrarSesionAsync. An unchecked selector therefore closes a session
    /// instead of failing.
    /// </summary>
    internal static System.Threading.Tasks.Task AccionUsuarioOSesionAsync(Microsoft.Data.SqlClient.SqlConnection a, int b, int c)
    {
        switch (c)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Datos.GestionUsuariosDatos.BorrarEmpresasAsync(a, b);
            case 2: return EnlaceComercialPro.Modulos.Plataforma.Datos.GestionUsuariosDatos.BorrarSucursalesAsync(a, b);
            case 3: return EnlaceComercialPro.Modulos.Plataforma.Datos.GestionUsuariosDatos.Restablecer2FAAsync(a, b);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.CentroEmpresasDatos.CerrarSesionAsync(a, b);
    }
    /// <summary>
    /// The text comes from ReglasCentroEmpresas.MsgLiberada with the nullable int c passed through
    /// as is. The selector d is ignored.
    /// </summary>
    internal static string MensajeSesionLiberada(string a, System.DateTime b, int? c, int d)
    {
        switch (d)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCentroEmpresas.MsgLiberada(a, b, c);
    }
    /// <summary>
    /// The selector is the only argument and never changes the route. The list always comes from
    /// PersonalSchema.ScriptsEmbebidos.
    /// </summary>
    internal static System.Collections.Generic.List<string> ScriptsEsquemaPersonal(int a)
    {
        switch (a)
        {
            case 0:
                break;
        }
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.PersonalSchema.ScriptsEmbebidos();
    }
    /// <summary>
    /// Three int? queries take the same string key. Selectors 1 and 2 reach PerfilesDatos, and 0 or
    /// any other value reaches CentroEmpresasDatos.EmpleadosActivosAsync.
    /// </summary>
    internal static System.Threading.Tasks.Task<int?> EnteroNuloPorClaveAsync(Microsoft.Data.SqlClient.SqlConnection a, string b, int c)
    {
        switch (c)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Datos.PerfilesDatos.EsSistemaAsync(a, b);
            case 2: return EnlaceComercialPro.Modulos.Plataforma.Datos.PerfilesDatos.EsInternoAsync(a, b);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.CentroEmpresasDatos.EmpleadosActivosAsync(a, b);
    }
    /// <summary>
    /// Five existence checks take a string key. Selectors 1 to 4 cover profiles, OAuth mail
    /// accounts, UUIDs and used fiscal folios, and 0 or any other value checks
    /// CentroEmpresasDatos.TieneExpedientesAsync.
    /// </summary>
    internal static System.Threading.Tasks.Task<bool> ExistePorClaveAsync(Microsoft.Data.SqlClient.SqlConnection a, string b, int c)
    {
        switch (c)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Datos.PerfilesDatos.ExisteAsync(a, b);
            case 2: return EnlaceComercialPro.Modulos.Plataforma.Datos.CuentasCorreoOAuthDatos.ExisteAsync(a, b);
            case 3: return EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.UuidExisteAsync(a, b);
            case 4: return EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.FolioFiscalUsadoAsync(a, b);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.CentroEmpresasDatos.TieneExpedientesAsync(a, b);
    }
    /// <summary>
    /// Four int-returning calls take a string key. Two of them, selectors 2 and 3, reach methods
    /// named TomarCandado, and 0 or any other value reaches
    /// CentroEmpresasDatos.ExpedientesActivosAsync.
    /// </summary>
    internal static System.Threading.Tasks.Task<int> EnteroPorClaveAsync(Microsoft.Data.SqlClient.SqlConnection a, string b, int c)
    {
        switch (c)
        {
            case 0:
                break;
            case 1: return EnlaceComercialPro.Modulos.Plataforma.Datos.PerfilesDatos.UsuariosConRolAsync(a, b);
            case 2: return EnlaceComercialPro.Modulos.Contabilidad.Datos.XmlRecibidosDatos.TomarCandadoCompraAsync(a, b);
            case 3: return EnlaceComercialPro.Modulos.Compras.Datos.ProveedoresSdkDatos.TomarCandadoAsync(a, b);
        }
        return EnlaceComercialPro.Modulos.Plataforma.Datos.CentroEmpresasDatos.ExpedientesActivosAsync(a, b);
    }
}
