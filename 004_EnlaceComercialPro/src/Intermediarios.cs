internal static partial class Intermediarios
{
    /// <summary>
    /// Registers manejador on patron for requests of any HTTP method through the framework Map
    /// extension. It returns that endpoint's convention builder, so the caller can keep chaining
    /// options such as authorization or a name onto this one route.
    /// </summary>
    internal static Microsoft.AspNetCore.Builder.IEndpointConventionBuilder MapearRuta(Microsoft.AspNetCore.Routing.IEndpointRouteBuilder rutas, string patron, Microsoft.AspNetCore.Http.RequestDelegate manejador, int selector)
    {
        return Microsoft.AspNetCore.Builder.EndpointRouteBuilderExtensions.Map(rutas, patron, manejador);
    }

    /// <summary>
    /// Reads texto into an optional pair of strings with the parser that selector picks. The result
    /// is nullable, so callers must handle null from whichever parser ran.
    /// </summary>
    internal static System.Nullable<System.ValueTuple<string, string>> LeerPar(string texto, int selector)
    {
        // Only 1, 2 and 3 are matched. Any other value, including 0 or a negative number, goes to
        // the remote desktop payload reader, so selector 7 behaves exactly like selector 0.
        switch (selector)
        {
            case 1:
                // Selector 1 uses the splitter of the staff change-request service.
                return EnlaceComercialPro.Modulos.Personal.Servicios.SolicitudesCambioService.Partir(texto);
            case 2:
                // Selector 2 uses the attendance link splitter.
                return EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaEnlace.Partir(texto);
            case 3:
                // Selector 3 reads the agent through the tablet app rules of the attendance
                // module.
                return EnlaceComercialPro.Modulos.Asistencia.Servicios.ReglasTabletaApp.LeerAgente(texto);
            default:
                return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEscritorioRemoto.LeerPayload(texto);
        }
    }

    /// <summary>
    /// Passes the administrator flag and the user name unchanged to the remote desktop rules. It
    /// returns their answer on whether sessions with no owner may be viewed.
    /// </summary>
    internal static bool PuedeVerSinDueno(bool esAdministrador, string usuario, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEscritorioRemoto.PuedeVerSinDueno(esAdministrador, usuario);
    }

    /// <summary>
    /// Hands an open WebSocket, with its room, role and extra data, to the room registry. The task
    /// comes back without being awaited here, so the caller's await is where its completion and any
    /// failure are observed.
    /// </summary>
    internal static System.Threading.Tasks.Task ManejarSalaAsync(System.Net.WebSockets.WebSocket socket, string sala, string rol, object[] datos, int selector)
    {
        return EnlaceComercialPro.Services.EscritorioRemoto.RoomRegistry.HandleAsync(socket, sala, rol, datos);
    }

    /// <summary>
    /// Hands a host's WebSocket, host name and key to the host registry's registration handler. The
    /// returned task is awaited by the caller, not here.
    /// </summary>
    internal static System.Threading.Tasks.Task ManejarRegistroHostAsync(System.Net.WebSockets.WebSocket socket, string host, string clave, int selector)
    {
        return EnlaceComercialPro.Services.EscritorioRemoto.HostRegistry.HandleRegistroAsync(socket, host, clave);
    }

    /// <summary>
    /// Renders a studio report result as an HTML page under titulo and returns the markup as one
    /// string.
    /// </summary>
    internal static string PaginaEstudio(EnlaceComercialPro.Modulos.Plataforma.Servicios.EnlaceStudioReportService.ResultadoReporte resultado, string titulo, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.EstudioVistaHtml.Pagina(resultado, titulo);
    }

    /// <summary>
    /// Returns the empty AI usage total from the usage rules. It is typed as object, so callers get
    /// no compile-time shape for it.
    /// </summary>
    internal static object TotalUsoIaVacio(int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasUsoIa.TotalVacio();
    }

    /// <summary>
    /// Forwards zona and fecha to the AI usage rules and returns their integer minute offset. The
    /// int has the same form that ResumenUsoIaAsync takes as offsetMinutos.
    /// </summary>
    internal static int OffsetMinutos(System.TimeZoneInfo zona, System.DateTime fecha, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasUsoIa.OffsetMinutos(zona, fecha);
    }

    /// <summary>
    /// Loads the AI usage summary from the database behind conexion for dias days. It passes the
    /// minute offset through untouched, so a value from OffsetMinutos can be handed straight in.
    /// </summary>
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Plataforma.Datos.IaUsoDatos.Resumen> ResumenUsoIaAsync(string conexion, int dias, int offsetMinutos, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Datos.IaUsoDatos.ResumenAsync(conexion, dias, offsetMinutos);
    }

    /// <summary>
    /// Wraps valor as a JSON body. Selector 1 gives 400 Bad Request and every other value gives 200
    /// OK, so selectors 0 and 2 both produce the same success response.
    /// </summary>
    internal static Microsoft.AspNetCore.Http.IResult ResultadoObjeto(object valor, int selector)
    {
        switch (selector)
        {
            case 1:
                return Microsoft.AspNetCore.Http.Results.BadRequest(valor);
            default:
                return Microsoft.AspNetCore.Http.Results.Ok(valor);
        }
    }

    /// <summary>
    /// Asks the license access rules whether the current request may manage the license, from the
    /// HTTP context and the shared app state.
    /// </summary>
    internal static bool PuedeGestionarLicencia(Microsoft.AspNetCore.Http.HttpContext contexto, EnlaceComercialPro.Services.AppStateService estado, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.LicenciaAcceso.PuedeGestionar(contexto, estado);
    }

    /// <summary>
    /// Produces a result that carries only a status code and no body. For example, 204 yields an
    /// empty No Content response.
    /// </summary>
    internal static Microsoft.AspNetCore.Http.IResult ResultadoEstado(int codigo, int selector)
    {
        return Microsoft.AspNetCore.Http.Results.StatusCode(codigo);
    }

    /// <summary>
    /// Reads license registration suggestions from the application configuration and returns the
    /// data layer's task unawaited.
    /// </summary>
    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Plataforma.Datos.LicenciaRegistroDatos.Sugerencias> LeerSugerenciasLicenciaAsync(Microsoft.Extensions.Configuration.IConfiguration configuracion, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Datos.LicenciaRegistroDatos.LeerAsync(configuracion);
    }

    /// <summary>
    /// Computes a wait from the last failure value and the failure count through the mobile auth
    /// rules. ultimaFalla is passed as the same long with no unit conversion here.
    /// </summary>
    internal static int EsperaFalla(long ultimaFalla, int fallas, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasMovilAuth.EsperaFalla(ultimaFalla, fallas);
    }

    /// <summary>
    /// Builds the module list for a mobile user through the mobile login service. It is returned as
    /// object, so its shape is whatever that service produces.
    /// </summary>
    internal static object ModulosMovil(EnlaceComercialPro.Services.Movil.MovilUsuarioInfo usuario, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.MovilLoginServicio.Modulos(usuario);
    }

    /// <summary>
    /// Turns a pinned-tab config into the text form that GuardarPestanasAsync accepts as json and
    /// that LeerPestanas turns back into a config.
    /// </summary>
    internal static string SerializarPestanas(EnlaceComercialPro.Modulos.Plataforma.Servicios.PestanasFijas.Config config, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.PestanasFijas.Serializar(config);
    }

    /// <summary>
    /// Stores json as the pinned-tab configuration of usuarioId. The bool is the data layer's
    /// outcome, so a false value must be checked by the caller.
    /// </summary>
    internal static System.Threading.Tasks.Task<bool> GuardarPestanasAsync(string conexion, int usuarioId, string json, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Datos.PestanasFijasDatos.GuardarAsync(conexion, usuarioId, json);
    }

    /// <summary>
    /// Parses stored pinned-tab text back into a config, which is the reverse step of
    /// SerializarPestanas.
    /// </summary>
    internal static EnlaceComercialPro.Modulos.Plataforma.Servicios.PestanasFijas.Config LeerPestanas(string json, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.PestanasFijas.Leer(json);
    }

    /// <summary>
    /// Fetches watchdog events from the security log, passing maximo unchanged as the only
    /// argument.
    /// </summary>
    internal static System.Collections.Generic.List<EnlaceComercialPro.Modulos.Plataforma.Servicios.EventoWatchdog> EventosWatchdog(int maximo, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.BitacoraSeguridad.EventosWatchdog(maximo);
    }

    /// <summary>
    /// Writes contenido as a text response with the given content type and encoding. A null codigo
    /// leaves the status at 200, while, for example, 422 returns the same text with that status.
    /// </summary>
    internal static Microsoft.AspNetCore.Http.IResult ResultadoTexto(string contenido, string tipoContenido, System.Text.Encoding codificacion, System.Nullable<int> codigo, int selector)
    {
        return Microsoft.AspNetCore.Http.Results.Text(contenido, tipoContenido, codificacion, codigo);
    }

    /// <summary>
    /// Builds a forbid result that runs the forbid step of each listed authentication scheme with
    /// propiedades. A null or empty list falls back to the default forbid scheme.
    /// </summary>
    internal static Microsoft.AspNetCore.Http.IResult ResultadoProhibido(Microsoft.AspNetCore.Authentication.AuthenticationProperties propiedades, System.Collections.Generic.IList<string> esquemas, int selector)
    {
        return Microsoft.AspNetCore.Http.Results.Forbid(propiedades, esquemas);
    }

    /// <summary>
    /// Opens the root key of a registry hive in the requested 32-bit, 64-bit or default view. This
    /// API exists only on Windows, and the caller owns the returned key and must dispose it.
    /// </summary>
    internal static Microsoft.Win32.RegistryKey AbrirRegistroBase(Microsoft.Win32.RegistryHive raiz, Microsoft.Win32.RegistryView vista, int selector)
    {
        return Microsoft.Win32.RegistryKey.OpenBaseKey(raiz, vista);
    }

    /// <summary>
    /// Loads a catalog list chosen by selector, with every row typed as object. Unmatched values
    /// fall to the setup company list, so selector 0 and selector 9 both query companies.
    /// </summary>
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<object>> ListaCatalogoAsync(string conexion, int selector)
    {
        switch (selector)
        {
            case 1:
                // Selector 1 reads inventory families.
                return EnlaceComercialPro.Modulos.Inventarios.Datos.CatalogosInventariosDatos.FamiliasAsync(conexion);
            case 2:
                // Selector 2 reads customer types.
                return EnlaceComercialPro.Modulos.Inventarios.Datos.CatalogosInventariosDatos.TiposClienteAsync(conexion);
            case 3:
                // Selector 3 reads the supplier list from the purchasing data.
                return EnlaceComercialPro.Modulos.Compras.Datos.ProveedoresSdkDatos.ListaAsync(conexion);
            default:
                return EnlaceComercialPro.Modulos.Plataforma.Datos.SetupDatos.EmpresasBritevexAsync(conexion);
        }
    }

    /// <summary>
    /// Serializes valor as JSON with opciones. A null tipoContenido uses the JSON default content
    /// type, and a null codigo gives status 200.
    /// </summary>
    internal static Microsoft.AspNetCore.Http.IResult ResultadoJson(object valor, System.Text.Json.JsonSerializerOptions opciones, string tipoContenido, System.Nullable<int> codigo, int selector)
    {
        return Microsoft.AspNetCore.Http.Results.Json(valor, opciones, tipoContenido, codigo);
    }

    /// <summary>
    /// Asks the SQL bootstrap rules for the reason setup cannot go ahead, from the admin flag, the
    /// instance name and the installed flag. The nullable pair is their answer, passed through
    /// untouched.
    /// </summary>
    internal static System.Nullable<System.ValueTuple<string, string>> MotivoNoPuedeSql(bool esAdministrador, string instancia, bool instalado, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSqlBootstrap.MotivoNoPuede(esAdministrador, instancia, instalado);
    }

    /// <summary>
    /// Checks instancia against servidor with the caller's existe predicate, which the rules call
    /// with two strings. It returns both the optional pair and the string the rules produce.
    /// </summary>
    internal static System.ValueTuple<System.Nullable<System.ValueTuple<string, string>>, string> InstanciaSqlPermitida(string instancia, string servidor, System.Func<string, string, bool> existe, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSqlBootstrap.InstanciaPermitida(instancia, servidor, existe);
    }

    /// <summary>
    /// Synchronizes the company logo over a SqlConnection the caller created and still owns,
    /// writing its log output to logger.
    /// </summary>
    internal static System.Threading.Tasks.Task SincronizarLogoAsync(Microsoft.Data.SqlClient.SqlConnection conexion, Microsoft.Extensions.Logging.ILogger logger, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.LogoEmpresaBritevex.SincronizarAsync(conexion, logger);
    }

    /// <summary>
    /// Returns the text the active-company rules produce for a change involving empresaId, esFisica
    /// and nombre.
    /// </summary>
    internal static string RechazoCambioFisico(int empresaId, bool esFisica, string nombre, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEmpresaActiva.RechazoCambioFisico(empresaId, esFisica, nombre);
    }

    /// <summary>
    /// Runs the request check that selector picks: 1 asks the active-module filter whether the
    /// request counts as navigation, and any other value tests for a JSON body.
    /// </summary>
    internal static bool RevisarSolicitud(Microsoft.AspNetCore.Http.HttpRequest solicitud, int selector)
    {
        switch (selector)
        {
            case 1:
                return EnlaceComercialPro.Filters.ModuloActivoAttribute.EsNavegacion(solicitud);
            default:
                // HasJsonContentType is true for application/json and for media types ending in
                // +json, such as application/problem+json. It is false when the request sends no
                // Content-Type header.
                return Microsoft.AspNetCore.Http.HttpRequestJsonExtensions.HasJsonContentType(solicitud);
        }
    }

    /// <summary>
    /// Reads the worker quota from the license service through the quota rules. Null is a possible
    /// result, so callers must handle it.
    /// </summary>
    internal static System.Nullable<int> CupoTrabajadores(EnlaceComercialPro.Services.ILicenseService licencia, int selector)
    {
        return EnlaceComercialPro.Modulos.Plataforma.Servicios.CupoLicencia.CupoTrabajadores(licencia);
    }

    /// <summary>
    /// Builds the permission entries shown in a view from the label map and the set of granted
    /// permissions.
    /// </summary>
    internal static System.Collections.Generic.List<object> PermisosParaVista(System.Collections.Generic.IDictionary<string, string> etiquetas, System.Collections.Generic.ISet<string> permisos, int selector)
    {
        return EnlaceComercialPro.Services.PermisosCatalogo.ParaVista(etiquetas, permisos);
    }

    /// <summary>
    /// Returns the reason text the document intake rules give about the AI reading. It is based on
    /// the enabled flag, the configured flag, whether the file is a PDF, and tipo.
    /// </summary>
    internal static string MotivoIaDocumento(bool habilitada, bool configurada, bool esPdf, string tipo, int selector)
    {
        return EnlaceComercialPro.Modulos.Personal.ReglasDocumentoAlta.MotivoIa(habilitada, configurada, esPdf, tipo);
    }

    /// <summary>
    /// Reads page groups from texto for a document of totalPaginas pages. Each inner list is one
    /// group, which is the shape ExtraerPaginas takes as paginas.
    /// </summary>
    internal static System.Collections.Generic.List<System.Collections.Generic.List<int>> LeerGruposPaginas(string texto, int totalPaginas, int selector)
    {
        return EnlaceComercialPro.Modulos.Personal.Servicios.LectorDocumentosPersonal.LeerGrupos(texto, totalPaginas);
    }

    /// <summary>
    /// Copies the listed pages out of the pdf bytes into a new byte array through the staff
    /// document reader. One inner list from LeerGruposPaginas can be passed here per group.
    /// </summary>
    internal static byte[] ExtraerPaginas(byte[] pdf, System.Collections.Generic.IReadOnlyList<int> paginas, int selector)
    {
        return EnlaceComercialPro.Modulos.Personal.Servicios.LectorDocumentosPersonal.ExtraerPaginas(pdf, paginas);
    }

    /// <summary>
    /// Interprets texto into the documents read from a file of totalPaginas pages. The list it
    /// returns can go to DocumentoPrincipal.
    /// </summary>
    internal static System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Servicios.DocumentoLeido> InterpretarDocumentos(string texto, int totalPaginas, int selector)
    {
        return EnlaceComercialPro.Modulos.Personal.Servicios.LectorDocumentosPersonal.Interpretar(texto, totalPaginas);
    }

    internal static EnlaceComercialPro.Modulos.Personal.Servicios.DocumentoLeido DocumentoPrincipal(System.Collections.Generic.IReadOnlyList<EnlaceComercialPro.Modulos.Personal.Servicios.DocumentoLeido> documentos, int selector)
    {
        // Picks the main document from a list, such as the one InterpretarDocumentos returns,
        // through the intake rules.
        return EnlaceComercialPro.Modulos.Personal.ReglasDocumentoAlta.Principal(documentos);
    }

    internal static bool MismaFuncion(EnlaceComercialPro.Modulos.Personal.Servicios.AppTrabajadorService.Funcion izquierda, EnlaceComercialPro.Modulos.Personal.Servicios.AppTrabajadorService.Funcion derecha, int selector)
    {
        // True when both worker-app function values are equal under their type's == operator.
        return izquierda == derecha;
    }

    internal static bool MismoResultado(EnlaceComercialPro.Modulos.Personal.Servicios.AppTrabajadorService.Resultado izquierda, EnlaceComercialPro.Modulos.Personal.Servicios.AppTrabajadorService.Resultado derecha, int selector)
    {
        // True when both worker-app result values are equal under their type's == operator.
        return izquierda == derecha;
    }

    internal static System.Threading.Tasks.Task<System.ValueTuple<int, string, bool>> UsuarioEmpleadoAsync(System.Data.IDbConnection conexion, string usuario, System.Data.IDbTransaction transaccion, int selector)
    {
        // Looks up the app user for a login inside transaccion. When a transaction is given it
        // must belong to conexion, or the provider rejects the command.
        return EnlaceComercialPro.Modulos.Plataforma.Datos.AppEmpleadoDatos.UsuarioAsync(conexion, usuario, transaccion);
    }

    internal static string Mensaje(int usados, int cupo, int selector)
    {
        // Formats a message from usados and cupo. Selector 1 uses the bank statement success text
        // and any other value uses the worker-app quota text, with both numbers passed unchanged.
        switch (selector)
        {
            case 1:
                return EnlaceComercialPro.Modulos.Finanzas.Servicios.EstadoBancoReglas.MensajeExito(usados, cupo);
            default:
                return EnlaceComercialPro.Modulos.Personal.Servicios.AppTrabajadorService.MensajeCupo(usados, cupo);
        }
    }

    internal static System.Threading.Tasks.Task<System.ValueTuple<string, int>> LigaEmpleadoAsync(System.Data.IDbConnection conexion, int expedienteId, System.Data.IDbTransaction transaccion, int selector)
    {
        // Fetches the app link of an employee file inside transaccion and returns the string and
        // int the data layer yields.
        return EnlaceComercialPro.Modulos.Plataforma.Datos.AppEmpleadoDatos.LigaAsync(conexion, expedienteId, transaccion);
    }

    internal static System.Threading.Tasks.Task ReactivarEmpleadoAsync(System.Data.IDbConnection conexion, System.Data.IDbTransaction transaccion, int usuarioId, string nombre, string correo, string hash, int selector)
    {
        // Reactivates an employee's app user with a new name, email and hash inside transaccion.
        // Passing the same transaction used for UsuarioEmpleadoAsync and LigaEmpleadoAsync makes
        // the lookups and this write commit or roll back together.
        return EnlaceComercialPro.Modulos.Plataforma.Datos.AppEmpleadoDatos.ReactivarAsync(conexion, transaccion, usuarioId, nombre, correo, hash);
    }

    internal static System.Threading.Tasks.Task<System.Collections.Generic.Dictionary<string, string>> ConfiguracionAsync(System.Data.IDbConnection conexion, int selector)
    {
        // Reads key/value settings: selector 1 gives the attendance settings, and any other value
        // gives the worker-app settings.
        switch (selector)
        {
            case 1:
                return EnlaceComercialPro.Modulos.Asistencia.Datos.AsistConfigDatos.TodasAsync(conexion);
            default:
                return EnlaceComercialPro.Modulos.Personal.Datos.AppTrabajadorDatos.ConfigAsync(conexion);
        }
    }

    internal static System.Threading.Tasks.Task<System.Collections.Generic.Dictionary<string, bool>> FuncionesAppAsync(System.Data.IDbConnection conexion, int selector)
    {
        // Reads which worker-app functions are switched on, as a map from name to flag.
        return EnlaceComercialPro.Modulos.Personal.Servicios.AppTrabajadorService.FuncionesAsync(conexion);
    }

    internal static double ADouble(object valor, int selector)
    {
        switch (selector)
        {
            case 1:
                return System.Convert.ToDouble(valor);
            default:
                return EnlaceComercialPro.Modulos.Personal.Servicios.SuaTexto.ParseMoney(valor);
        }
    }

    /// <summary>
    /// Extracts a date from texto: selector 1 takes the issue date from a tax opinion, and any
    /// other value takes the birth date from the CURP rules. Null means no date came back.
    /// </summary>
    internal static System.Nullable<System.DateTime> ExtraerFecha(string texto, int selector)
    {
        switch (selector)
        {
            case 1:
                return EnlaceComercialPro.Modulos.Contabilidad.Servicios.ClasificadorOpinionFiscal.ExtraerFechaEmision(texto);
            default:
                return SynoBex.Modulos.Personal.Servicios.CurpReglas.FechaNacimiento(texto);
        }
    }

    internal static string ErrorCurp(string curp, System.Nullable<System.DateTime> nacimiento, int selector)
    {
        // Returns the CURP error text for curp checked against nacimiento, which can be the date
        // ExtraerFecha returns under its default selector.
        return SynoBex.Modulos.Personal.Servicios.CurpReglas.Error(curp, nacimiento);
    }

    internal static char CaracterDispmag(string texto, int selector)
    {
        // Returns the single character the DISPMAG format rules pick for texto.
        return EnlaceComercialPro.Modulos.Personal.Servicios.DispmagFormato.Caracter(texto);
    }

    internal static long ParsearLong(string texto, System.IFormatProvider formato, int selector)
    {
        // Parses texto as a long with formato. It throws FormatException for non-numeric text and
        // OverflowException past the Int64 range, for example on 9223372036854775808.
        return long.Parse(texto, formato);
    }

    internal static bool EsDiaHabil(System.DateTime fecha, int selector)
    {
        // Asks the DISPMAG rules whether fecha counts as a business day.
        return EnlaceComercialPro.Modulos.Personal.Servicios.DispmagFormato.EsHabil(fecha);
    }

    internal static ExcelDataReader.IExcelDataReader CrearLectorExcel(System.IO.Stream flujo, ExcelDataReader.ExcelReaderConfiguration configuracion, int selector)
    {
        // Creates a reader over flujo that detects the workbook format from its content. The
        // caller must dispose the reader and keep flujo open while reading, and legacy .xls files
        // need the code pages encoding provider registered first.
        return ExcelDataReader.ExcelReaderFactory.CreateReader(flujo, configuracion);
    }

    internal static System.Data.DataSet LeerDataSetExcel(ExcelDataReader.IExcelDataReader lector, ExcelDataReader.ExcelDataSetConfiguration configuracion, int selector)
    {
        // Reads every sheet of lector into a DataSet with one DataTable per sheet, shaped by
        // configuracion, for example whether the first row is used as headers.
        return ExcelDataReader.ExcelDataReaderExtensions.AsDataSet(lector, configuracion);
    }

    internal static string NombreCompletoEmpleado(EnlaceComercialPro.Modulos.Personal.Modelos.EmpleadoNominaCpq empleado, int selector)
    {
        // Builds an employee's full name from a payroll record through ExpedienteDesdeBritevex.
        return EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteDesdeBritevex.NombreCompleto(empleado);
    }

    internal static System.Nullable<System.DateTime> IngresoEmpleado(EnlaceComercialPro.Modulos.Personal.Modelos.EmpleadoNominaCpq empleado, int selector)
    {
        // Returns the entry date that ExpedienteDesdeBritevex takes from a payroll record. Null
        // means it found none.
        return EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteDesdeBritevex.Ingreso(empleado);
    }

    /// <summary>
    /// Runs the missing-data test that selector picks: selector 1 runs SinTurno, and any other
    /// value runs SinCentro, both on the same row and schema.
    /// </summary>
    internal static bool FaltaDato(EnlaceComercialPro.Modulos.Personal.Modelos.ExpedienteFila fila, EnlaceComercialPro.Modulos.Personal.Modelos.EsquemaExpedientes esquema, int selector)
    {
        switch (selector)
        {
            case 1:
                return EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteReglas.SinTurno(fila, esquema);
            default:
                return EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteReglas.SinCentro(fila, esquema);
        }
    }

    internal static System.Collections.Generic.HashSet<string> TiposDocumento(string texto, int selector)
    {
        // Turns texto into a set of document type names. Because the result is a HashSet, a
        // repeated name appears only once, and the set can go straight to AvanceExpediente.
        return EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteReglas.Tipos(texto);
    }

    internal static System.ValueTuple<int, int, System.Collections.Generic.List<string>> AvanceExpediente(System.Collections.Generic.ISet<string> tipos, int selector)
    {
        // Computes file progress from a type set, such as the one from TiposDocumento, as two ints
        // and a list of strings from the file rules.
        return EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteReglas.Avance(tipos);
    }

    internal static bool MismoTipoDocumento(EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteReglas.TipoDocumento izquierda, EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteReglas.TipoDocumento derecha, int selector)
    {
        // True when both document type values are equal under their type's == operator.
        return izquierda == derecha;
    }

    internal static System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Modelos.PendienteExpediente> PendientesExpediente(EnlaceComercialPro.Modulos.Personal.Modelos.ExpedienteFila fila, EnlaceComercialPro.Modulos.Personal.Modelos.EsquemaExpedientes esquema, int selector)
    {
        // Lists the pending items for one file row, read under the given schema.
        return EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteReglas.PorAtender(fila, esquema);
    }

    internal static System.Collections.Generic.List<string> IndicadoresExpediente(EnlaceComercialPro.Modulos.Personal.Modelos.ExpedienteFila fila, EnlaceComercialPro.Modulos.Personal.Modelos.EsquemaExpedientes esquema, System.Nullable<bool> tieneApp, System.DateTime hoy, int selector)
    {
        // Builds status indicators for a file row. hoy is passed in rather than read from the
        // clock, so the same inputs always give the same list.
        return EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteReglas.Indicadores(fila, esquema, tieneApp, hoy);
    }

    internal static System.Threading.Tasks.Task<System.ValueTuple<int, bool, bool, int, System.Nullable<System.DateTime>>> EstadoEmpleadoAsync(System.Data.IDbConnection conexion, string usuario, int expedienteId, int selector)
    {
        // Reads an employee's app state by user and file id as a five-part tuple whose last item,
        // a date, may be null.
        return EnlaceComercialPro.Modulos.Plataforma.Datos.AppEmpleadoDatos.EstadoAsync(conexion, usuario, expedienteId);
    }

    internal static System.Threading.Tasks.Task<System.Collections.Generic.HashSet<int>> ConjuntoIdsAsync(System.Data.IDbConnection conexion, string usuario, int selector)
    {
        // Loads a set of ids for usuario: selector 1 gives the centers from EncargadosDatos, and
        // any other value gives the files that have the app.
        switch (selector)
        {
            case 1:
                return EnlaceComercialPro.Modulos.Asistencia.Datos.EncargadosDatos.CentrosDeAsync(conexion, usuario);
            default:
                return EnlaceComercialPro.Modulos.Plataforma.Datos.AppEmpleadoDatos.ExpedientesConAppAsync(conexion, usuario);
        }
    }

    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Personal.Modelos.EsquemaExpedientes> EsquemaExpedientesAsync(System.Data.IDbConnection conexion, int selector)
    {
        // Reads the expediente schema that FilaExpedienteAsync, FilasExpedientesAsync and the row
        // rules all take. Load it first and reuse it.
        return EnlaceComercialPro.Modulos.Personal.Datos.ExpedientesTableroDatos.EsquemaAsync(conexion);
    }

    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Personal.Modelos.ExpedienteFila> FilaExpedienteAsync(System.Data.IDbConnection conexion, EnlaceComercialPro.Modulos.Personal.Modelos.EsquemaExpedientes esquema, int expedienteId, int selector)
    {
        // Reads one file row by id under the schema. With the three lookups below it supplies the
        // inputs of HistoriaExpediente.
        return EnlaceComercialPro.Modulos.Personal.Datos.ExpedientesTableroDatos.FilaAsync(conexion, esquema, expedienteId);
    }

    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Modelos.DocumentoHistoria>> DocumentosExpedienteAsync(System.Data.IDbConnection conexion, int expedienteId, int selector)
    {
        // Reads the document history of one file.
        return EnlaceComercialPro.Modulos.Personal.Datos.ExpedientesTableroDatos.DocumentosAsync(conexion, expedienteId);
    }

    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Modelos.PeriodoCentroExp>> PeriodosExpedienteAsync(System.Data.IDbConnection conexion, int expedienteId, int selector)
    {
        // Reads the center periods of one file.
        return EnlaceComercialPro.Modulos.Personal.Datos.ExpedientesTableroDatos.PeriodosAsync(conexion, expedienteId);
    }

    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Modelos.EventoSincExpediente>> EventosSincExpedienteAsync(System.Data.IDbConnection conexion, int expedienteId, int selector)
    {
        // Reads the sync events of one file.
        return EnlaceComercialPro.Modulos.Personal.Datos.ExpedientesTableroDatos.EventosSincAsync(conexion, expedienteId);
    }

    internal static System.Threading.Tasks.Task<EnlaceComercialPro.Modulos.Personal.Modelos.ConfigSincBritevex> ConfigSincBritevexAsync(System.Data.IDbConnection conexion, System.Data.IDbTransaction transaccion, int selector)
    {
        // Reads the payroll sync configuration inside transaccion, which must belong to conexion
        // when given.
        return SynoBex.Modulos.Personal.Datos.SincBritevexDatos.ConfigAsync(conexion, transaccion);
    }

    internal static System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Modelos.HechoHistoria> HistoriaExpediente(EnlaceComercialPro.Modulos.Personal.Modelos.ExpedienteFila fila, System.Collections.Generic.IEnumerable<EnlaceComercialPro.Modulos.Personal.Modelos.PeriodoCentroExp> periodos, System.Collections.Generic.IEnumerable<EnlaceComercialPro.Modulos.Personal.Modelos.EventoSincExpediente> eventos, System.Collections.Generic.IEnumerable<EnlaceComercialPro.Modulos.Personal.Modelos.DocumentoHistoria> documentos, int selector)
    {
        // Merges the row, periods, sync events and documents into one history list through the
        // file rules.
        return EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteReglas.Historia(fila, periodos, eventos, documentos);
    }

    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Modelos.ExpedienteFila>> FilasExpedientesAsync(System.Data.IDbConnection conexion, EnlaceComercialPro.Modulos.Personal.Modelos.EsquemaExpedientes esquema, int selector)
    {
        // Reads every file row under the schema.
        return EnlaceComercialPro.Modulos.Personal.Datos.ExpedientesTableroDatos.FilasAsync(conexion, esquema);
    }

    internal static System.Security.Cryptography.RSA CrearRsa(int selector)
    {
        // Creates a new RSA instance with the platform's default implementation. The caller owns
        // it and must dispose it.
        return System.Security.Cryptography.RSA.Create();
    }

    internal static System.Security.Cryptography.RSA LlavePublicaRsa(System.Security.Cryptography.X509Certificates.X509Certificate2 certificado, int selector)
    {
        // Returns the certificate's RSA public key as a new object the caller disposes. It returns
        // null when the certificate's key is not RSA.
        return System.Security.Cryptography.X509Certificates.RSACertificateExtensions.GetRSAPublicKey(certificado);
    }

    internal static bool MismoResultadoFiel(EnlaceComercialPro.Modulos.Personal.Servicios.FielPatron.Resultado izquierda, EnlaceComercialPro.Modulos.Personal.Servicios.FielPatron.Resultado derecha, int selector)
    {
        // True when both FIEL result values are equal under their type's == operator.
        return izquierda == derecha;
    }

    internal static System.Threading.Tasks.Task<System.ValueTuple<bool, string, string, byte[], byte[], string>> LeerFielAsync(string conexion, Microsoft.Extensions.Logging.ILogger logger, int selector)
    {
        // Reads the FIEL data from the database as a flag, two strings, two byte arrays and a
        // final string, logging through logger.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.LeerFielAsync(conexion, logger);
    }

    internal static System.DateTimeOffset DesdeUnix(long valor, int selector)
    {
        // Converts valor from Unix time. Selector 1 reads seconds and any other value reads
        // milliseconds, so 60 is one minute after the epoch with selector 1 but 60 ms with any
        // other selector.
        switch (selector)
        {
            case 1:
                return System.DateTimeOffset.FromUnixTimeSeconds(valor);
            default:
                return System.DateTimeOffset.FromUnixTimeMilliseconds(valor);
        }
    }

    internal static System.Threading.Tasks.Task EscribirTextoAsync(string ruta, string contenido, System.Text.Encoding codificacion, System.Threading.CancellationToken cancelacion, int selector)
    {
        // Writes contenido to ruta with the given encoding, creating the file or overwriting an
        // existing one. cancelacion can stop the write.
        return System.IO.File.WriteAllTextAsync(ruta, contenido, codificacion, cancelacion);
    }

    internal static System.Threading.Tasks.Task<System.ValueTuple<bool, string, System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Servicios.EmisionIdseResultado>>> DescargarEmisionesAsync(string conexion, Microsoft.Extensions.Logging.ILogger logger, System.Threading.CancellationToken cancelacion, int selector)
    {
        // Downloads IDSE emissions and returns a flag, a message and the result list. That list is
        // what GuardarEmisionesAsync and ResumirEmisiones take.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.DescargarAsync(conexion, logger, cancelacion);
    }

    internal static System.Threading.Tasks.Task GuardarEmisionesAsync(string conexion, string registroPatronal, string carpeta, System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Servicios.EmisionIdseResultado> resultados, string usuario, string origen, Microsoft.Extensions.Logging.ILogger logger, int selector)
    {
        // Saves downloaded emission results for registroPatronal under carpeta, recording usuario
        // and origen.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.GuardarAsync(conexion, registroPatronal, carpeta, resultados, usuario, origen, logger);
    }

    internal static string ResumirEmisiones(System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Servicios.EmisionIdseResultado> resultados, int selector)
    {
        // Condenses an emission result list into one text.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.ResumirResultados(resultados);
    }

    internal static System.Threading.Tasks.Task<System.ValueTuple<bool, string, System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Servicios.LoteIdseResultado>, int, int>> DescargarLotesAsync(string conexion, Microsoft.Extensions.Logging.ILogger logger, int dias, System.Threading.CancellationToken cancelacion, int selector)
    {
        // Downloads IDSE batches, passing dias through. It returns a flag, a message, the batch
        // list and two counts, and the list can go to GuardarLotesAsync.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.DescargarLotesAsync(conexion, logger, dias, cancelacion);
    }

    internal static System.Threading.Tasks.Task<int> GuardarLotesAsync(string conexion, string registroPatronal, string carpeta, System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Servicios.LoteIdseResultado> lotes, string usuario, int selector)
    {
        // Saves the batch list for registroPatronal under carpeta and returns the int the service
        // reports.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.GuardarLotesAsync(conexion, registroPatronal, carpeta, lotes, usuario);
    }

    internal static System.Threading.Tasks.Task<System.ValueTuple<int, int>> ConciliarMovimientosAsync(string conexion, int selector)
    {
        // Reconciles IMSS movements and returns the two counts the service reports.
        return EnlaceComercialPro.Modulos.Personal.Servicios.MovimientosImssService.ConciliarAsync(conexion);
    }

    internal static System.Threading.Tasks.Task<System.ValueTuple<bool, string, EnlaceComercialPro.Modulos.Personal.Servicios.CruceSuaResultado, EnlaceComercialPro.Modulos.Personal.Servicios.SuaDatos>> CruzarSuaAsync(string conexion, Microsoft.Extensions.Logging.ILogger logger, string usuario, System.Threading.CancellationToken cancelacion, int selector)
    {
        // Crosses the SUA data and saves the outcome, returning a flag, a message, the cross
        // result and the SUA data read.
        return EnlaceComercialPro.Modulos.Personal.Servicios.MovimientosImssService.CruzarSuaYGuardarAsync(conexion, logger, usuario, cancelacion);
    }

    internal static System.Threading.Tasks.Task<System.ValueTuple<bool, string, int, int>> DescargarYGuardarLotesAsync(string conexion, string registroPatronal, string carpeta, string usuario, string origen, Microsoft.Extensions.Logging.ILogger logger, System.Threading.CancellationToken cancelacion, int selector)
    {
        // Downloads and saves batches in one call, taking the registro, folder and audit fields
        // that DescargarLotesAsync and GuardarLotesAsync otherwise take separately.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseLotesTareas.DescargarYGuardarAsync(conexion, registroPatronal, carpeta, usuario, origen, logger, cancelacion);
    }

    internal static System.Threading.Tasks.Task<System.ValueTuple<bool, string, System.Collections.Generic.List<EnlaceComercialPro.Modulos.Personal.Servicios.EmisionIdseResultado>>> DescargarYGuardarEmisionesAsync(string conexion, string registroPatronal, string carpeta, string usuario, string origen, Microsoft.Extensions.Logging.ILogger logger, System.Threading.CancellationToken cancelacion, int selector)
    {
        // Downloads and saves emissions in one call, the combined form of DescargarEmisionesAsync
        // followed by GuardarEmisionesAsync.
        return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionTareas.DescargarYGuardarAsync(conexion, registroPatronal, carpeta, usuario, origen, logger, cancelacion);
    }

    internal static System.Runtime.CompilerServices.AsyncVoidMethodBuilder CrearConstructorAsyncVoid(int selector)
    {
        // Create captures the current SynchronizationContext, if any, and tells it an operation
        // started. The builder must therefore be finished with SetResult or SetException to
        // balance that.
        return System.Runtime.CompilerServices.AsyncVoidMethodBuilder.Create();
    }

    internal static System.Collections.Generic.List<int> LeerPaginas(string texto, int totalPaginas, int selector)
    {
        // Reads a flat list of ints from texto for a document of totalPaginas pages, which is the
        // single-list counterpart of LeerGruposPaginas.
        return EnlaceComercialPro.Modulos.Personal.Servicios.LectorDocumentosPersonal.LeerPaginas(texto, totalPaginas);
    }
}
