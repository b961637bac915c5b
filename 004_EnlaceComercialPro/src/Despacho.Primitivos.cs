/*
 * Routes calls through static methods that each take their usual arguments plus a trailing int
 * selector, and a switch on that selector picks one operation of matching signature: a comparison,
 * an arithmetic step, a library call or a module rule. Any selector not listed, including zero and
 * negatives, falls to the underscore arm, so that arm is each method's default. Where a switch has
 * only that arm, the selector is ignored and every value gives the same call. The class holds no
 * fields, so calls share no state and may come in any order, and exceptions from the chosen
 * operation pass straight to the caller.
 */
#pragma warning disable
internal static partial class Despacho
{
    /// <summary>
    /// GetCultureInfo returns a cached read-only culture for name a and throws
    /// CultureNotFoundException for an unknown name, so a bad name surfaces here rather than later
    /// when formatting.
    /// </summary>
    internal static System.Globalization.CultureInfo CulturaPorNombre(string a, int b)
        => b switch 
        {
            _ => System.Globalization.CultureInfo.GetCultureInfo(a),
        };
    /// <summary>
    /// Builds a runtime-binder conversion for a dynamic call site: flags a, target type b, context
    /// type c; every selector value yields Binder.Convert.
    /// </summary>
    internal static System.Runtime.CompilerServices.CallSiteBinder BinderConversion(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags a, System.Type b, System.Type c, int d)
        => d switch 
        {
            _ => Microsoft.CSharp.RuntimeBinder.Binder.Convert(a, b, c),
        };
    /// <summary>
    /// Produces a member-invocation binder: b is the member name, c the explicit type arguments,
    /// and e holds one argument info per argument, receiver included; the selector has no effect.
    /// </summary>
    internal static System.Runtime.CompilerServices.CallSiteBinder BinderInvocarMiembro(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags a, string b, System.Collections.Generic.IEnumerable<System.Type> c, System.Type d, System.Collections.Generic.IEnumerable<Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo> e, int f)
        => f switch 
        {
            _ => Microsoft.CSharp.RuntimeBinder.Binder.InvokeMember(a, b, c, d, e),
        };
    /// <summary>
    /// Static string.Equals tolerates null on either side: two nulls compare equal, and one null
    /// against a string gives false, under whatever comparison c names.
    /// </summary>
    internal static bool TextosIguales(string a, string b, System.StringComparison c, int d)
        => d switch 
        {
            _ => string.Equals(a, b, c),
        };
    /// <summary>
    /// Selectors 1 to 5 map to &gt;, &lt;, &gt;=, != and ==, and 6 hands both dates to
    /// ReglasLicenciaEstado.RequiereValidar; any other selector, 0 included, gives a &lt;= b.
    /// DateTime comparison looks only at ticks and ignores Kind, so a UTC and a local value with
    /// equal ticks compare equal.
    /// </summary>
    internal static bool CompararFechas(System.DateTime a, System.DateTime b, int c)
        => c switch 
        {
            1 => a > b,
            2 => a < b,
            3 => a >= b,
            4 => a != b,
            5 => a == b,
            6 => EnlaceComercialPro.Modulos.Licencia.Servicios.ReglasLicenciaEstado.RequiereValidar(a, b),
            _ => a <= b,
        };
    /// <summary>
    /// 1 gives the larger value, 2 the smaller, and anything else raises a to the power b, e.g. (2,
    /// 10, 0) returns 1024. If either argument is NaN, Max and Min return NaN.
    /// </summary>
    internal static double OperarDobles(double a, double b, int c)
        => c switch 
        {
            1 => System.Math.Max(a, b),
            2 => System.Math.Min(a, b),
            _ => System.Math.Pow(a, b),
        };
    /// <summary>
    /// Path.Combine under 1 drops the parts before any rooted b or c, and Regex.Replace under 2
    /// reads b as a pattern and c as replacement text in which $1 names a group. Selectors 3 to 13
    /// pass the three strings to module rules unchanged. The default concatenates, and a null part
    /// adds nothing, so ("a", null, "c") gives "ac".
    /// </summary>
    internal static string TextoDeTresTextos(string a, string b, string c, int d)
        => d switch 
        {
            1 => System.IO.Path.Combine(a, b, c),
            2 => System.Text.RegularExpressions.Regex.Replace(a, b, c),
            // BuzonOCService.ValidarCfdi is private and is CatalogosCfdi.Validar, so the arm calls that.
            3 => EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC.CatalogosCfdi.Validar(a, b, c),
            4 => EnlaceComercialPro.Modulos.Soporte.Servicios.ReglasExtensionCotizador.UrlPublica(a, b, c),
            5 => EnlaceComercialPro.Modulos.Soporte.Servicios.ReglasExtensionCotizador.UpdatesXml(a, b, c),
            6 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasConfiguracion.DetalleCambioModulo(a, b, c),
            7 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEscritorioRemoto.ComandoAgente(a, b, c),
            8 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSetup.ErrorDatosAdmin(a, b, c),
            9 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSistemaEstado.IpDelBridge(a, b, c),
            10 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ConexionMovil.EnlaceApp(a, b, c),
            11 => EnlaceComercialPro.Modulos.Personal.Servicios.SuaImportFormato.NombreSua(a, b, c),
            12 => EnlaceComercialPro.Modulos.Contabilidad.Servicios.RepositorioXmlFisico.ResolverRutaXml(a, b, c),
            13 => EnlaceComercialPro.Modulos.Asistencia.Servicios.ReglasTabletaApp.ServidorParaApp(a, b, c),
            _ => a + b + c,
        };
    /// <summary>
    /// Selectors 1 and 2 hand the whole sequence to module rules; the default joins the items with
    /// no separator and counts null items as empty.
    /// </summary>
    internal static string ConcatenarSecuencia(System.Collections.Generic.IEnumerable<string> a, int b)
        => b switch 
        {
            1 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasArranque.PrimerErrorDbUp(a),
            2 => EnlaceComercialPro.Modulos.Personal.Servicios.SuaImportFormato.Archivo(a),
            _ => string.Concat(a),
        };
    /// <summary>
    /// Parses a in base b; Convert accepts only bases 2, 8, 10 and 16 and throws ArgumentException
    /// for any other. Example: ("1010", 2) gives 10 and ("ff", 16) gives 255, while a null string
    /// gives 0.
    /// </summary>
    internal static int EnteroEnBase(string a, int b, int c)
        => c switch 
        {
            _ => System.Convert.ToInt32(a, b),
        };
    /// <summary>
    /// Selector b is ignored; a goes to the view helper afuy, and its double result is returned as
    /// is.
    /// </summary>
    internal static double DoubleVistaReservas(int a, int b)
        => b switch 
        {
            _ => AspNetCoreGeneratedDocument.Modulos_Crm_Views_Booking_Publico.afuy(a),
        };
    /// <summary>
    /// Returns the host's local time zone whatever a is; TimeZoneInfo.Local is cached, so a zone
    /// change on the host is seen only after TimeZoneInfo.ClearCachedData.
    /// </summary>
    internal static System.TimeZoneInfo ZonaHorariaLocal(int a)
        => a switch 
        {
            _ => System.TimeZoneInfo.Local,
        };
    /// <summary>
    /// 1 to 4 map to &gt;=, &lt;=, &gt; and ==, and any other selector gives a &lt; b. Negative
    /// spans count as less than zero, so the span left by subtracting a later time sorts first.
    /// </summary>
    internal static bool CompararLapsos(System.TimeSpan a, System.TimeSpan b, int c)
        => c switch 
        {
            1 => a >= b,
            2 => a <= b,
            3 => a > b,
            4 => a == b,
            _ => a < b,
        };
    internal static string UnirTextos(string a, System.Collections.Generic.IEnumerable<string> b, int c)
        => c switch 
        {
            1 => EnlaceComercialPro.Modulos.Plataforma.Servicios.CarpetaProtegida.CrearProtegida(a, b),
            2 => EnlaceComercialPro.Services.CloudflareTunnelDetector.MergeIntoAllowedHosts(a, b),
            _ => string.Join(a, b),
        };
    /// <summary>
    /// Selector 1 builds a binary-operator binder and every other value a unary one; b names the
    /// operation, and d holds one argument info per operand, two for binary and one for unary.
    /// </summary>
    internal static System.Runtime.CompilerServices.CallSiteBinder BinderOperacion(Microsoft.CSharp.RuntimeBinder.CSharpBinderFlags a, System.Linq.Expressions.ExpressionType b, System.Type c, System.Collections.Generic.IEnumerable<Microsoft.CSharp.RuntimeBinder.CSharpArgumentInfo> d, int e)
        => e switch 
        {
            1 => Microsoft.CSharp.RuntimeBinder.Binder.BinaryOperation(a, b, c, d),
            _ => Microsoft.CSharp.RuntimeBinder.Binder.UnaryOperation(a, b, c, d),
        };
    /// <summary>
    /// The default is a &gt; b, and 1 to 5 are &lt;, &gt;=, &lt;=, == and !=. Decimal compares by
    /// value, not scale, so 1.0m and 1.00m are equal under selector 4.
    /// </summary>
    internal static bool CompararDecimales(decimal a, decimal b, int c)
        => c switch 
        {
            1 => a < b,
            2 => a >= b,
            3 => a <= b,
            4 => a == b,
            5 => a != b,
            _ => a > b,
        };
    /// <summary>
    /// 1 adds, 2 subtracts, 3 divides, 4 and 5 take the minimum and maximum, 6 hands both values to
    /// RecetarioCalculo.CantidadCompra, and the default multiplies. Decimal arithmetic throws
    /// OverflowException past roughly 7.9e28 and DivideByZeroException for a zero b under selector
    /// 3, rather than producing infinity as double would.
    /// </summary>
    internal static decimal OperarDecimales(decimal a, decimal b, int c)
        => c switch 
        {
            1 => a + b,
            2 => a - b,
            3 => a / b,
            4 => System.Math.Min(a, b),
            5 => System.Math.Max(a, b),
            6 => SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioCalculo.CantidadCompra(a, b),
            _ => a * b,
        };

    /// <summary>
    /// Creates a lambda parameter node of type a labelled b; expression trees match parameters by
    /// reference, not name, so the same instance must be reused wherever the parameter appears.
    /// </summary>
    internal static System.Linq.Expressions.ParameterExpression ParametroExpresion(System.Type a, string b, int c)
        => c switch
        {
            _ => System.Linq.Expressions.Expression.Parameter(a, b),
        };

    /// <summary>
    /// Resolves a method handle to its reflection object; every selector gives the same call.
    /// </summary>
    internal static System.Reflection.MethodBase MetodoDeHandle(System.RuntimeMethodHandle a, int b)
        => b switch
        {
            _ => System.Reflection.MethodBase.GetMethodFromHandle(a),
        };

    /// <summary>
    /// Builds a property access on instance a through accessor method b, which must be a property's
    /// get or set accessor; a null a makes it a static property access.
    /// </summary>
    internal static System.Linq.Expressions.MemberExpression PropiedadExpresion(System.Linq.Expressions.Expression a, System.Reflection.MethodInfo b, int c)
        => c switch
        {
            _ => System.Linq.Expressions.Expression.Property(a, b),
        };

    /// <summary>
    /// Always InvariantCulture, so numbers and dates formatted with it keep a dot decimal separator
    /// and fixed month names whatever the host's regional settings.
    /// </summary>
    internal static System.Globalization.CultureInfo CulturaInvariante(int a)
        => a switch
        {
            _ => System.Globalization.CultureInfo.InvariantCulture,
        };

    /// <summary>
    /// Selector 1 goes to ReglasMovilVendedor.Disponible and everything else to
    /// TableroFinancieroAnalisis.Variacion; both return a nullable decimal, so callers must handle
    /// a null result.
    /// </summary>
    internal static System.Nullable<decimal> VariacionODisponible(decimal a, decimal b, int c)
        => c switch
        {
            1 => EnlaceComercialPro.Modulos.Ventas.Servicios.ReglasMovilVendedor.Disponible(a, b),
            _ => EnlaceComercialPro.Modulos.Finanzas.Servicios.TableroFinancieroAnalisis.Variacion(a, b),
        };

    /// <summary>
    /// 1 formats through SisubCalculo.Num, and every other selector through
    /// TableroFinancieroAnalisis.TonoMeta.
    /// </summary>
    internal static string TextoDeDecimal(decimal a, int b)
        => b switch
        {
            1 => EnlaceComercialPro.Modulos.Personal.Servicios.SisubCalculo.Num(a),
            _ => EnlaceComercialPro.Modulos.Finanzas.Servicios.TableroFinancieroAnalisis.TonoMeta(a),
        };

    /// <summary>
    /// Clamps a into the range b to c: (12.5, 0, 10) gives 10 and (-3, 0, 10) gives 0; Math.Clamp
    /// throws ArgumentException when b exceeds c.
    /// </summary>
    internal static double AcotarDouble(double a, double b, double c, int d)
        => d switch
        {
            _ => System.Math.Clamp(a, b, c),
        };

    /// <summary>
    /// 1 routes the nullable amount to PolizasController.TextoDeDecimal, and any other value to the view
    /// helper ClaseCrecimiento.
    /// </summary>
    internal static string TextoDeDecimalNulo(System.Nullable<decimal> a, int b)
        => b switch
        {
            1 => EnlaceComercialPro.Modulos.Soporte.Controllers.PolizasController.TextoDeDecimal(a),
            _ => AspNetCoreGeneratedDocument.Modulos_Finanzas_Views_TableroFinanciero.ClaseCrecimiento(a),
        };

    /// <summary>
    /// The metrics and both flags pass unchanged to TableroFinancieroAnalisis.Recomendaciones,
    /// whatever the selector.
    /// </summary>
    internal static System.Collections.Generic.IReadOnlyList<EnlaceComercialPro.Modulos.Finanzas.Servicios.TableroFinancieroAnalisis.Recomendacion> RecomendacionesFinancieras(EnlaceComercialPro.Models.DashboardMetrics a, bool b, bool c, int d)
        => d switch
        {
            _ => EnlaceComercialPro.Modulos.Finanzas.Servicios.TableroFinancieroAnalisis.Recomendaciones(a, b, c),
        };

    /// <summary>
    /// Renders partial view b with c as its model; the returned task must be awaited before its
    /// content is written, and the selector is ignored.
    /// </summary>
    internal static System.Threading.Tasks.Task<Microsoft.AspNetCore.Html.IHtmlContent> RenderizarParcialAsync(Microsoft.AspNetCore.Mvc.Rendering.IHtmlHelper a, string b, object c, int d)
        => d switch
        {
            _ => Microsoft.AspNetCore.Mvc.Rendering.HtmlHelperPartialExtensions.PartialAsync(a, b, c),
        };

    /// <summary>
    /// Selector 1 tests equality and every other selector inequality, so 0 gives the opposite of 1;
    /// what == means here is whatever NominaPeriodoTotales defines.
    /// </summary>
    internal static bool IgualTotalesNomina(EnlaceComercialPro.Modulos.Nomina.Modelos.NominaPeriodoTotales a, EnlaceComercialPro.Modulos.Nomina.Modelos.NominaPeriodoTotales b, int c)
        => c switch
        {
            1 => a == b,
            _ => a != b,
        };

    /// <summary>
    /// Every selector reaches PermisoClaims.Cumple with the claim values a and the permission
    /// string b.
    /// </summary>
    internal static bool CumplePermiso(System.Collections.Generic.IEnumerable<string> a, string b, int c)
        => c switch
        {
            _ => EnlaceComercialPro.Helpers.PermisoClaims.Cumple(a, b),
        };

    /// <summary>
    /// 1 and 2 list the files and subdirectories of a as paths prefixed with a, and 8 reads every
    /// line of the file at a; these file calls throw when a does not exist. The other selectors
    /// pass a to module rules, with ZonasHorarias.IanaDe as the default.
    /// </summary>
    internal static string[] ArregloTextosDeTexto(string a, int b)
        => b switch
        {
            1 => System.IO.Directory.GetFiles(a),
            2 => System.IO.Directory.GetDirectories(a),
            3 => EnlaceComercialPro.Services.Productos.ProductoSugeridor.Tokens(a),
            4 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasHostPortal.HostnamesDeEntorno(a),
            5 => EnlaceComercialPro.Modulos.Licencia.Servicios.ReglasLicenciaEstado.FuncionesAfectadas(a),
            6 => EnlaceComercialPro.Modulos.Plataforma.Servicios.PermisosAsignables.Conjunto(a),
            7 => EnlaceComercialPro.Modulos.Personal.Servicios.SincBritevexMotor.Opciones(a),
            8 => System.IO.File.ReadAllLines(a),
            _ => EnlaceComercialPro.Modulos.Plataforma.Servicios.ZonasHorarias.IanaDe(a),
        };

    /// <summary>
    /// Joins b with separator a; a null separator joins with nothing, and null elements become
    /// empty, e.g. (",", ["x", null, "y"]) gives "x,,y".
    /// </summary>
    internal static string UnirArregloTextos(string a, string[] b, int c)
        => c switch
        {
            _ => string.Join(a, b),
        };

    /// <summary>
    /// Converting StringValues yields null when it holds no values, the single value when it holds
    /// one, and the values joined with commas when it holds several.
    /// </summary>
    internal static string TextoDeStringValues(Microsoft.Extensions.Primitives.StringValues a, int b)
        => b switch
        {
            _ => (string)a,
        };

    /// <summary>
    /// Every selector returns the grouping from AyudaCatalogo.PorGrupo as is.
    /// </summary>
    internal static System.Collections.Generic.IEnumerable<System.Linq.IGrouping<string, EnlaceComercialPro.Modulos.Plataforma.Servicios.AyudaCatalogo.Pantalla>> AyudaPorGrupo(int a)
        => a switch
        {
            _ => EnlaceComercialPro.Modulos.Plataforma.Servicios.AyudaCatalogo.PorGrupo(),
        };

    /// <summary>
    /// Configuration a passes to DispositivoConfianza.Dias whatever the selector.
    /// </summary>
    internal static int DiasDispositivoConfianza(Microsoft.Extensions.Configuration.IConfiguration a, int b)
        => b switch
        {
            _ => EnlaceComercialPro.Modulos.Plataforma.Servicios.DispositivoConfianza.Dias(a),
        };

    /// <summary>
    /// Takes no input besides the selector and returns one of thirty environment, path or module
    /// values; 0 and anything above 30 give the machine name. Arms 1, 5, 7, 18 to 20, 24, 25, 27,
    /// 28 and 30 call a method on each use, while the rest read a property or field.
    /// Environment.ProcessPath can be null, and Path.GetTempPath ends with a directory separator.
    /// </summary>
    internal static string TextoDeEntorno(int a)
        => a switch
        {
            1 => fhn.amux(),
            2 => System.Environment.NewLine,
            3 => EnlaceComercialPro.Modulos.Plataforma.Servicios.RutasConfiguracion.PersistentJson,
            4 => EnlaceComercialPro.Modulos.Plataforma.Servicios.RutasConfiguracion.CarpetaRespaldos,
            5 => System.IO.Path.GetTempPath(),
            6 => System.Environment.UserName,
            7 => System.Net.Dns.GetHostName(),
            8 => EnlaceComercialPro.Modulos.Plataforma.Servicios.LicenciaEstadoServicio.VersionInstalada,
            9 => EnlaceComercialPro.Services.LogoAssetService.CarpetaLogos,
            10 => System.AppContext.BaseDirectory,
            11 => EnlaceComercialPro.Services.PlaywrightSupport.CarpetaDependencias,
            12 => EnlaceComercialPro.Services.PlaywrightSupport.BaseDir,
            13 => EnlaceComercialPro.Services.PlaywrightSupport.CarpetaDriver,
            14 => EnlaceComercialPro.Services.RutasDocumentos.RutaPredeterminada,
            15 => EnlaceComercialPro.Services.ScheduledBackupService.LastBackupStatus,
            16 => System.Environment.UserDomainName,
            17 => System.Environment.SystemDirectory,
            18 => System.IO.Directory.GetCurrentDirectory(),
            19 => EnlaceComercialPro.Services.EscritorioRemoto.ErStartSigner.PublicaB64(),
            20 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ActualizacionesEstado.VersionDelPortal(),
            21 => System.Environment.ProcessPath,
            22 => EnlaceComercialPro.Modulos.Plataforma.Servicios.CarpetaActualizacion.RutaPredeterminada,
            23 => EnlaceComercialPro.Modulos.Plataforma.Servicios.RutasConfiguracion.CarpetaConfig,
            24 => EnlaceComercialPro.Modulos.Plataforma.Servicios.CredencialesIntegracion.RutaArchivo(),
            25 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCuenta.NuevoTokenRestablecer(),
            26 => EnlaceComercialPro.Modulos.Plataforma.Servicios.EmpresaInicialSetup.RutaEstado,
            27 => EnlaceComercialPro.Modulos.Plataforma.Servicios.LogoEmpresaBritevex.RutaPublica(),
            28 => EnlaceComercialPro.Services.Movil.MovilAuthDefaults.NuevoToken(),
            29 => EnlaceComercialPro.Modulos.Asistencia.Servicios.RostroServicio.CarpetaModelos,
            30 => EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaPin.Nuevo(),
            _ => System.Environment.MachineName,
        };

    /// <summary>
    /// 1 uses Convert.ToString, which gives an empty string for null; 2 to 10 pass the object to
    /// module and controller helpers, and any other selector goes to the view helper akgb.
    /// </summary>
    internal static string TextoDeObjeto(object a, int b)
        => b switch
        {
            1 => System.Convert.ToString(a),
            2 => EnlaceComercialPro.Modulos.Personal.Servicios.SuaTexto.NormNss(a),
            3 => EnlaceComercialPro.Modulos.Personal.Servicios.SuaTexto.NormTxt(a),
            4 => SynoBex.Modulos.Personal.Servicios.ReglasMovilPersonal.LeerAvisos(a),
            5 => SynoBex.Modulos.Personal.Servicios.ReglasMovilPersonal.LeerMensaje(a),
            6 => EnlaceComercialPro.Modulos.Inventarios.Controllers.BitacoraProducto.Fmt(a),
            7 => EnlaceComercialPro.Modulos.Facturacion.Controllers.FacturasSDKController.chpe(a),
            8 => EnlaceComercialPro.Modulos.Facturacion.Controllers.FacturasSDKController.chpb(a),
            9 => SynoBex.Modulos.Contabilidad.Servicios.CompraDesdeCfdi.Str(a),
            10 => EnlaceComercialPro.Modulos.Compras.Controllers.ComprasFlujoController.CeldaSegura(a),
            _ => AspNetCoreGeneratedDocument.Modulos_Plataforma_Views_Usuarios_Index.akgb(a),
        };

    /// <summary>
    /// 1 is Ordinal, 2 CurrentCultureIgnoreCase, and the default OrdinalIgnoreCase. A dictionary or
    /// set built with one comparer must be searched with the same one, since keys differing only in
    /// case match under 2 and the default but not under 1.
    /// </summary>
    internal static System.StringComparer ComparadorTextos(int a)
        => a switch
        {
            1 => System.StringComparer.Ordinal,
            2 => System.StringComparer.CurrentCultureIgnoreCase,
            _ => System.StringComparer.OrdinalIgnoreCase,
        };

    /// <summary>
    /// Selector 1 compares the two EmpresaContable values with ==, and any other selector with !=.
    /// </summary>
    internal static bool IgualEmpresaContable(EnlaceComercialPro.Services.Contabilidad.EmpresaContable a, EnlaceComercialPro.Services.Contabilidad.EmpresaContable b, int c)
        => c switch
        {
            1 => a == b,
            _ => a != b,
        };

    /// <summary>
    /// NominaAcceso.Filtrar receives the user principal and the candidate companies and returns a
    /// List; the selector is ignored.
    /// </summary>
    internal static System.Collections.Generic.List<EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaEmpresa> FiltrarEmpresasNomina(System.Security.Claims.ClaimsPrincipal a, System.Collections.Generic.IEnumerable<EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaEmpresa> b, int c)
        => c switch
        {
            _ => EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaAcceso.Filtrar(a, b),
        };

    /// <summary>
    /// 1 compares with ==, and every other selector with !=.
    /// </summary>
    internal static bool IgualEmpresaNomina(EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaEmpresa a, EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaEmpresa b, int c)
        => c switch
        {
            1 => a == b,
            _ => a != b,
        };

    /// <summary>
    /// TablerosCatalogo.Disponibles receives the principal whatever the selector.
    /// </summary>
    internal static System.Collections.Generic.List<EnlaceComercialPro.Services.Tablero> TablerosDelUsuario(System.Security.Claims.ClaimsPrincipal a, int b)
        => b switch
        {
            _ => EnlaceComercialPro.Services.TablerosCatalogo.Disponibles(a),
        };

    /// <summary>
    /// Equality follows Tablero's own == operator; selector 1 asks whether the values are equal and
    /// anything else whether they differ.
    /// </summary>
    internal static bool IgualTablero(EnlaceComercialPro.Services.Tablero a, EnlaceComercialPro.Services.Tablero b, int c)
        => c switch
        {
            1 => a == b,
            _ => a != b,
        };

    /// <summary>
    /// 1 tests control characters, 2 digits, 3 whitespace, 4 letters, 5 ASCII letters or digits,
    /// and the default any Unicode letter or digit. Only 5 rejects non-ASCII, so 'ñ' passes 4 and
    /// the default but not 5, and Arabic-Indic digits pass 2 but not 5.
    /// </summary>
    internal static bool ReglaCaracter(char a, int b)
        => b switch
        {
            1 => char.IsControl(a),
            2 => char.IsDigit(a),
            3 => char.IsWhiteSpace(a),
            4 => char.IsLetter(a),
            5 => char.IsAsciiLetterOrDigit(a),
            _ => char.IsLetterOrDigit(a),
        };

    /// <summary>
    /// Concatenates two spans into a new string; two empty spans give an empty string.
    /// </summary>
    internal static string ConcatenarSpans(System.ReadOnlySpan<char> a, System.ReadOnlySpan<char> b, int c)
        => c switch
        {
            _ => string.Concat(a, b),
        };

    /// <summary>
    /// Splits one string into a pair through one of six module parsers, with TicketEstados.Etiqueta
    /// as the default.
    /// </summary>
    internal static (string, string) ParTextosDeTexto(string a, int b)
        => b switch
        {
            1 => EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas.PolizaEstadoReal.Etiqueta(a),
            2 => EnlaceComercialPro.Services.Contabilidad.ContabilidadPolizaHelpers.NombresCliente(a),
            3 => EnlaceComercialPro.Modulos.Facturacion.Servicios.PolizaCobroReglas.ParsearCuenta(a),
            4 => EnlaceComercialPro.Modulos.Facturacion.Servicios.RepXmlReconstruido.DatosCadenaTimbre(a),
            5 => EnlaceComercialPro.Modulos.Compras.Datos.ComprasDatos.CadenaInstancia(a),
            _ => EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.TicketEstados.Etiqueta(a),
        };

    /// <summary>
    /// Subtracts b from a, ignoring Kind; the result is negative when a is earlier, e.g. 08:00
    /// minus 09:30 gives -01:30.
    /// </summary>
    internal static System.TimeSpan RestarFechas(System.DateTime a, System.DateTime b, int c)
        => c switch
        {
            _ => a - b,
        };

    /// <summary>
    /// Integer clamp: (15, 1, 10) gives 10; Math.Clamp throws ArgumentException when b exceeds c.
    /// </summary>
    internal static int AcotarEntero(int a, int b, int c, int d)
        => d switch
        {
            _ => System.Math.Clamp(a, b, c),
        };

    /// <summary>
    /// Evaluates the policy named c for user b; the selector is ignored, and the task must be
    /// awaited before Succeeded can be read.
    /// </summary>
    internal static System.Threading.Tasks.Task<Microsoft.AspNetCore.Authorization.AuthorizationResult> AutorizarPoliticaAsync(Microsoft.AspNetCore.Authorization.IAuthorizationService a, System.Security.Claims.ClaimsPrincipal b, string c, int d)
        => d switch
        {
            _ => Microsoft.AspNetCore.Authorization.AuthorizationServiceExtensions.AuthorizeAsync(a, b, c),
        };

    /// <summary>
    /// Maps an int to a string through one of thirteen module rules or, by default, the view helper
    /// TextoDeEntero.
    /// </summary>
    internal static string TextoDeEntero(int a, int b)
        => b switch
        {
            1 => EnlaceComercialPro.Services.EvidenciasVault.DirLegacy(a),
            2 => EnlaceComercialPro.Modulos.Plataforma.Servicios.TicketsDescargaApk.Emitir(a),
            3 => EnlaceComercialPro.Modulos.Tms.Servicios.TmsService.ClaseUnidadSibuac(a),
            4 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCanalizacion.JsonSesionExpulsada(a),
            5 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCentroEmpresas.ExtraTablasViejas(a),
            6 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCentroEmpresas.ExtraLiga(a),
            7 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSeguridadPortal.Html429(a),
            8 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSeguridadPortal.Json429(a),
            9 => EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.NuevoToken(a),
            10 => EnlaceComercialPro.Modulos.Inventarios.Servicios.ReglasCatalogoProductos.ClaveUnidadPorOmision(a),
            11 => EnlaceComercialPro.Modulos.Inventarios.Servicios.ReglasCatalogoProductos.UnidadPorOmision(a),
            12 => EnlaceComercialPro.Modulos.Asistencia.Servicios.ActaFaltasFormato.Blanco(a),
            13 => EnlaceComercialPro.Modulos.Asistencia.Controllers.AsistenciaController.nfq.dcnx(a),
            _ => AspNetCoreGeneratedDocument.Modulos_Soporte_Views_Kb_Publico.TextoDeEntero(a),
        };

    /// <summary>
    /// The default widens the int to decimal exactly, e.g. 90 becomes 90m; 1 routes to
    /// FitFormato.HorasHmm instead.
    /// </summary>
    internal static decimal DecimalDeEntero(int a, int b)
        => b switch
        {
            1 => EnlaceComercialPro.Modulos.Asistencia.Servicios.FitFormato.HorasHmm(a),
            _ => (decimal)a,
        };

    /// <summary>
    /// Rounds a to b decimals with midpoint rule c: 2.345 to 2 places gives 2.35 with AwayFromZero
    /// and 2.34 with ToEven; a b outside 0 to 28 throws ArgumentOutOfRangeException.
    /// </summary>
    internal static decimal RedondearDecimalModo(decimal a, int b, System.MidpointRounding c, int d)
        => d switch
        {
            _ => System.Math.Round(a, b, c),
        };

    /// <summary>
    /// 1 formats with PrestacionesController.FormatoFechaIso and other selectors with the view helper alcg;
    /// both receive the nullable date unchanged.
    /// </summary>
    internal static string TextoDeFechaNula(System.Nullable<System.DateTime> a, int b)
        => b switch
        {
            1 => EnlaceComercialPro.Modulos.Nomina.Controllers.PrestacionesController.FormatoFechaIso(a),
            _ => AspNetCoreGeneratedDocument.Modulos_Soporte_Views_Licencias_Detalle.alcg(a),
        };

    /// <summary>
    /// 1 to 19 pass the int to module rules, and the default returns its absolute value; Math.Abs
    /// throws OverflowException for int.MinValue because its positive counterpart does not fit in
    /// an int.
    /// </summary>
    internal static int EnteroDeEntero(int a, int b)
        => b switch
        {
            1 => EnlaceComercialPro.Modulos.Ventas.Servicios.ReglasMovilBuzon.DiasTablero(a),
            2 => EnlaceComercialPro.Modulos.Ventas.Servicios.ReglasMovilVendedor.Pagina(a),
            3 => EnlaceComercialPro.Modulos.Tms.Servicios.ReglasMovilChofer.DiasGastos(a),
            4 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCentroEmpresas.MinutosLiberar(a),
            5 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEscritorioRemoto.Dias(a),
            6 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasRespaldos.Retencion(a),
            7 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEstudio.FilasVistaPrevia(a),
            8 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasUsoIa.MaxReindex(a),
            9 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasUsoIa.Dias(a),
            10 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasMonitoreoSeguridad.Top(a),
            11 => EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasMonitoreoSeguridad.MaxEventos(a),
            12 => QuareNo.Motor.Fiscal.VacacionesLft.Dias(a),
            13 => EnlaceComercialPro.Modulos.Nomina.Servicios.PrestacionesService.DiasVacaciones(a),
            14 => EnlaceComercialPro.Modulos.Inventarios.Servicios.ReglasKardexReportes.DiasHistorial(a),
            15 => EnlaceComercialPro.Modulos.Inventarios.Servicios.ReglasKardexReportes.MaxBusqueda(a),
            16 => EnlaceComercialPro.Modulos.Inventarios.Servicios.ReglasKardexReportes.DiasClientes(a),
            17 => EnlaceComercialPro.Modulos.Inventarios.Servicios.ReglasKardexReportes.TopClientes(a),
            18 => EnlaceComercialPro.Modulos.Facturacion.Servicios.ReglasReportesComercial.Top(a),
            19 => EnlaceComercialPro.Modulos.Facturacion.Servicios.ReglasReportesComercial.Dias(a),
            _ => System.Math.Abs(a),
        };

    /// <summary>
    /// Both arms round to b decimals with banker's rounding, so they give the same result: 2.345
    /// becomes 2.34 and 2.355 becomes 2.36.
    /// </summary>
    internal static decimal RedondearDecimal(decimal a, int b, int c)
        => c switch
        {
            1 => decimal.Round(a, b),
            _ => System.Math.Round(a, b),
        };

    /// <summary>
    /// The string and both dates pass unchanged to PolizaEstadoReal.Calcular, whatever the
    /// selector.
    /// </summary>
    internal static string EstadoRealPoliza(string a, System.DateTime b, System.DateTime c, int d)
        => d switch
        {
            _ => EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas.PolizaEstadoReal.Calcular(a, b, c),
        };
}
