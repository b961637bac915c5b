internal static partial class Despacho {
    /// <summary>
    /// Maps an integer selector to exactly one string routine and returns that routine's result
    /// unchanged. The text goes to the chosen routine as is, and the selector itself is never
    /// passed on. The method keeps no state, so each call is one switch lookup plus one call. There
    /// is no try/catch, so any exception thrown by the chosen routine, or by a library call on bad
    /// input, reaches the caller exactly as thrown.
    /// </summary>
    internal static string DispatchString(string a, int b) {
        // Each selector from 0 to 299 appears exactly once, with no gaps, and every arm returns
        // directly, so no case falls through. Only these labels fix the mapping. Moving a label
        // makes every existing use of that number reach a different routine, so a new routine
        // should take a new number rather than shift or reuse an old one.
        switch (b) {
            // Percent-encodes every character other than ASCII letters, digits and - _ . ~, so "a
            // b&c" becomes "a%20b%26c". A null input throws ArgumentNullException instead of
            // returning null, unlike several other library arms below.
            case 0: return System.Uri.EscapeDataString(a);
            // Selectors 1 and 2 call members aiwm and alaz on view classes in the
            // AspNetCoreGeneratedDocument namespace. As with every non-library arm, the dispatcher
            // adds no checks, so the result and any null handling belong to those members alone.
            case 1: return AspNetCoreGeneratedDocument.Modulos_Plataforma_Views_AdminAvisos.aiwm(a);
            case 2: return AspNetCoreGeneratedDocument.Modulos_Soporte_Views_Kb_Publico.alaz(a);
            // Keeps only the text after the last directory separator: "C:\temp\logo.png" gives
            // "logo.png", a path ending in a separator gives an empty string, and null gives null.
            // On Windows both '\' and '/' count as separators, but on Linux only '/' does, so the
            // same input can give different results on different hosts.
            case 3: return System.IO.Path.GetFileName(a);
            // Selectors 4 and 93 both reach TicketEstados, through TextoCliente and ClaseCliente.
            // They are separate methods, so swapping the two numbers swaps which one runs for the
            // same input.
            case 4: return EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.TicketEstados.TextoCliente(a);
            // Selectors 5 and 6 pair on AyudaCatalogo, through ClavePara and NombrePara.
            // Neighbouring numbers often reach members of one class, but that means nothing beyond
            // the labels: other members of a class can sit far away, as 4 and 93 show.
            case 5: return EnlaceComercialPro.Modulos.Plataforma.Servicios.AyudaCatalogo.ClavePara(a);
            case 6: return EnlaceComercialPro.Modulos.Plataforma.Servicios.AyudaCatalogo.NombrePara(a);
            // Selector 7 is one of several hash-named routes, along with 40, 119, 262 and 279,
            // each into a different class. Nothing in this switch links them, so each number
            // stands for its own routine and they cannot be swapped for one another.
            case 7: return EnlaceComercialPro.Services.ActiveSessionService.HashToken(a);
            case 8: return EnlaceComercialPro.Services.Maestra.BaseMaestra.Tabla(a);
            // Selectors 9, 12, 26, 32 and 156 reach members of ReglasContrasena, fpl (twice, through aplr and
            // aplq), fig and hyb. The dispatcher only forwards a to them and returns their result.
            case 9: return ReglasContrasena.aoqb(a);
            // Reads the whole file named by a into one string. A relative path resolves against
            // the process's current directory. The encoding comes from a byte-order mark when one
            // is present and is UTF-8 otherwise. A missing file throws FileNotFoundException
            // instead of returning empty text.
            case 10: return System.IO.File.ReadAllText(a);
            // Returns the value of the process environment variable named a, or null when it is
            // not set. This arm can therefore return null even though the method is declared to
            // return string, so callers of selector 11 need a null check. Name matching ignores
            // case on Windows and respects it on Linux.
            case 11: return System.Environment.GetEnvironmentVariable(a);
            case 12: return fpl.aplr(a);
            // Selectors 13, 16, 19 and 20 all reach IaModelos, each through a different member.
            // They are separate routines even though they share a class, so the selector alone
            // decides which one runs.
            case 13: return EnlaceComercialPro.Services.IaModelos.Claude(a);
            // Puts a backslash before regex metacharacters and white space so the text matches
            // literally: "1.5*2" becomes "1\.5\*2", and a space becomes "\ ". A null input throws
            // ArgumentNullException.
            case 14: return System.Text.RegularExpressions.Regex.Escape(a);
            // Strips both the directory and the last extension only: "C:\docs\recibo.v2.pdf" gives
            // "recibo.v2". A null input gives null.
            case 15: return System.IO.Path.GetFileNameWithoutExtension(a);
            case 16: return EnlaceComercialPro.Services.IaModelos.Embedding(a);
            case 17: return EnlaceComercialPro.Services.IaUsoBase.EmpresaDe(a);
            case 18: return EnlaceComercialPro.Services.EmisorFiscalService.Limpiar(a);
            case 19: return EnlaceComercialPro.Services.IaModelos.Gemini(a);
            case 20: return EnlaceComercialPro.Services.IaModelos.Groq(a);
            // Selectors 21 and 22 both go to LogoAssetService, through NombreSeguro and
            // RutaLogoSubido, while selector 131 goes to LogoEmpresaPropia. These are three
            // distinct routines, so pick by number, not by the word they share.
            case 21: return EnlaceComercialPro.Services.LogoAssetService.NombreSeguro(a);
            case 22: return EnlaceComercialPro.Services.LogoAssetService.RutaLogoSubido(a);
            // Returns the last extension including its dot: "factura.xml" gives ".xml". Both
            // "archivo" and "archivo." give an empty string, and null gives null.
            case 23: return System.IO.Path.GetExtension(a);
            // Selectors 24 and 163 are the only two routes into ModuleCatalog, through
            // LicenseToConfig and NombreLegible. They sit far apart in the numbering, so searching
            // by class name is the reliable way to find both.
            case 24: return EnlaceComercialPro.Services.ModuleCatalog.LicenseToConfig(a);
            case 25: return EnlaceComercialPro.Modulos.Facturacion.Servicios.FormatoFacturaReglas.MetodoPagoDescripcion(a);
            case 26: return fpl.aplq(a);
            // Selector 27 reaches PlaywrightSupport and selector 28 reaches PublicUrlHelper. Both
            // forward a and nothing else.
            case 27: return EnlaceComercialPro.Services.PlaywrightSupport.BundlePlaywrightDir(a);
            case 28: return EnlaceComercialPro.Services.PublicUrlHelper.apbf(a);
            // Drops the last path segment: "C:\data\in\a.csv" gives "C:\data\in". A root such as
            // "C:\" or a null input gives null, and a bare name with no separator gives an empty
            // string.
            case 29: return System.IO.Path.GetDirectoryName(a);
            // Makes the path absolute against the current directory and collapses "." and ".."
            // segments: with current directory "C:\app", the input "..\logs" gives "C:\logs". It
            // never checks that the path exists. A null input throws ArgumentNullException and an
            // empty string throws ArgumentException.
            case 30: return System.IO.Path.GetFullPath(a);
            // Returns only the root: "C:\data\x.txt" gives "C:\" on Windows and "/var/x" gives "/"
            // on Linux. A relative path gives an empty string, and null gives null.
            case 31: return System.IO.Path.GetPathRoot(a);
            case 32: return fig.amyk(a);
            // Replaces <, >, &, double quote and apostrophe with entities and also encodes
            // characters from U+00A0 to U+00FF as numbers: "<b>&'é" becomes
            // "&lt;b&gt;&amp;&#39;&#233;". A null input gives null.
            case 33: return System.Net.WebUtility.HtmlEncode(a);
            case 34: return EnlaceComercialPro.Modulos.Plataforma.Servicios.CarpetaActualizacion.Preparar(a);
            // Selectors 35, 36 and 37 reach three different classes. Selectors 36 and 37 share the
            // method name Normalizar yet are separate routines, so a method name alone never
            // identifies a selector.
            case 35: return EnlaceComercialPro.Services.WhatsAppClienteResolver.UltimosDiez(a);
            case 36: return EnlaceComercialPro.Services.WhatsAppWebhookLotes.Normalizar(a);
            case 37: return EnlaceComercialPro.Services.WhatsAppNumeros.Normalizar(a);
            // Selector 38 is the only route to SecretRedactor.Redact here. The dispatcher changes
            // nothing in the text itself, so whatever that routine returns is exactly what the
            // caller receives.
            case 38: return EnlaceComercialPro.Services.Security.SecretRedactor.Redact(a);
            case 39: return EnlaceComercialPro.Services.Productos.ProductoSugeridor.Limpiar(a);
            case 40: return EnlaceComercialPro.Services.Movil.MovilAuthDefaults.Hash(a);
            // Replaces the five XML-special characters with &lt;, &gt;, &amp;, &quot; and &apos;,
            // so "a<b&c" becomes "a&lt;b&amp;c". Unlike selector 33, it leaves characters such as
            // 'é' untouched, and a null input gives null.
            case 41: return System.Security.SecurityElement.Escape(a);
            // Selector 42 reaches ReglasMovilVendedor.EscLike, and selector 216 reaches a member
            // of the same name in ProductosConsultasDatos. They are different routines despite the
            // shared name.
            case 42: return EnlaceComercialPro.Modulos.Ventas.Servicios.ReglasMovilVendedor.EscLike(a);
            case 43: return EnlaceComercialPro.Modulos.Ventas.Servicios.ReglasMovilVendedor.NotasFinal(a);
            case 44: return EnlaceComercialPro.Modulos.Ventas.Servicios.ReglasResumenFiscal.CodigoRegimen(a);
            case 45: return EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC.BuzonOCCorreoMonitor.Sanitizar(a);
            // NombreBase is reached three times, through VentasDatos (46), TmsDatos (62) and
            // FacturacionDatos (241). Each number maps to its own class's member only.
            case 46: return EnlaceComercialPro.Modulos.Ventas.Datos.VentasDatos.NombreBase(a);
            // BuzonOCService.Normalizar is private and is ProductoSugeridor.Limpiar, so the arm calls that.
            case 47: return EnlaceComercialPro.Services.Productos.ProductoSugeridor.Limpiar(a);
            case 48: return EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC.BuzonOCService.asjw(a);
            // Selectors 49, 51, 230 and 231 all reach FinanzasSql, and 50 reaches
            // CarteraMovilDatos. The string each returns for a is passed back without change.
            case 49: return EnlaceComercialPro.Modulos.Finanzas.Datos.FinanzasSql.SaldoRealFactura(a);
            case 50: return EnlaceComercialPro.Modulos.Ventas.Datos.CarteraMovilDatos.DiasCreditoSql(a);
            case 51: return EnlaceComercialPro.Modulos.Finanzas.Datos.FinanzasSql.FacturaClienteViva(a);
            case 52: return EnlaceComercialPro.Modulos.Ventas.Servicios.ReglasListaPrecios.Accion(a);
            case 53: return EnlaceComercialPro.Modulos.Ventas.Servicios.ReglasListaPrecios.Usuario(a);
            case 54: return EnlaceComercialPro.Modulos.Ventas.Servicios.ReglasListaPrecios.Vista(a);
            case 55: return EnlaceComercialPro.Modulos.Ventas.Servicios.ReglasMovilBuzon.Motivo(a);
            case 56: return EnlaceComercialPro.Modulos.Ventas.Servicios.ReglasMovilBuzon.NombreArchivo(a);
            case 57: return EnlaceComercialPro.Modulos.Ventas.Servicios.ReglasMovilVendedor.Estatus(a);
            case 58: return EnlaceComercialPro.Modulos.Ventas.Servicios.ReglasMovilVendedor.Busqueda(a);
            case 59: return EnlaceComercialPro.Modulos.Ventas.Servicios.PlantaReglas.NormalizarNombre(a);
            case 60: return EnlaceComercialPro.Modulos.Ventas.Servicios.ReglasPantallasVentas.TituloGenerar(a);
            case 61: return EnlaceComercialPro.Modulos.Ventas.Servicios.ReglasPantallasVentas.NombreProspecto(a);
            case 62: return EnlaceComercialPro.Modulos.Tms.Datos.TmsDatos.NombreBase(a);
            case 63: return EnlaceComercialPro.Modulos.Tms.Servicios.TmsChoferGastoService.DeducirConcepto(a);
            case 64: return EnlaceComercialPro.Modulos.Tms.Datos.TmsDatos.ConexionSinBase(a);
            case 65: return EnlaceComercialPro.Modulos.Tms.Servicios.TmsFlotillaService.NormalizarLugar(a);
            case 66: return EnlaceComercialPro.Modulos.Tms.Servicios.TmsService.NormalizarEstado(a);
            case 67: return EnlaceComercialPro.Modulos.Tms.Servicios.TmsService.UltimosDiezDigitos(a);
            case 68: return EnlaceComercialPro.Modulos.Tms.Servicios.TmsService.NormalizarConcepto(a);
            case 69: return EnlaceComercialPro.Modulos.Tms.Servicios.TmsService.ClaseUnidadTarifa(a);
            case 70: return EnlaceComercialPro.Modulos.Tms.Servicios.EstadosMx.Codigo(a);
            case 71: return EnlaceComercialPro.Modulos.Tms.Servicios.CotizacionGuardada.Clave(a);
            case 72: return EnlaceComercialPro.Modulos.Tms.Servicios.ReglasMovilChofer.TipoEvento(a);
            case 73: return EnlaceComercialPro.Modulos.Tms.Servicios.ReglasMovilChofer.LimpiarClave(a);
            case 74: return EnlaceComercialPro.Modulos.Tms.Servicios.ReglasMovilChofer.ConceptoApp(a);
            case 75: return EnlaceComercialPro.Modulos.Tms.Controllers.TmsApiController.Digitos(a);
            case 76: return EnlaceComercialPro.Modulos.Soporte.Servicios.ReglasExtensionCotizador.SecretoDeServido(a);
            case 77: return EnlaceComercialPro.Modulos.Soporte.Servicios.ReglasExtensionCotizador.PsLit(a);
            // CrmTenantScope is reached through four selectors (78, 79, 86 and 252), spread across
            // the numbering. Changing one of them leaves the other three pointing where they did.
            case 78: return EnlaceComercialPro.Modulos.Crm.Servicios.Auth.CrmTenantScope.SqlPorIdProspecto(a);
            case 79: return EnlaceComercialPro.Modulos.Crm.Servicios.Auth.CrmTenantScope.SqlPorIdEmpresa(a);
            case 80: return EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas.PolizaPdfService.Esc(a);
            case 81: return EnlaceComercialPro.Modulos.Soporte.Servicios.Licencias.LicenciasRepository.bbfu(a);
            case 82: return EnlaceComercialPro.Modulos.Soporte.Servicios.Licencias.LicenciasRepository.bbft(a);
            case 83: return EnlaceComercialPro.Modulos.Soporte.Servicios.Kb.KbService.Slugify(a);
            // Selectors 84, 210, 211 and 253 reach sanitizing-named members of four classes. This
            // switch treats them as unrelated routines: each number runs one of them and nothing
            // else.
            case 84: return EnlaceComercialPro.Modulos.Soporte.Servicios.Kb.KbService.SanitizarHtml(a);
            case 85: return EnlaceComercialPro.Modulos.Soporte.Servicios.Kb.KbService.NormalizarIcono(a);
            case 86: return EnlaceComercialPro.Modulos.Crm.Servicios.Auth.CrmTenantScope.SqlProspecto(a);
            case 87: return EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Resumen.HelpDeskResumenService.Html(a);
            // Turns entities back into characters: "&lt;b&gt; &amp; &#233;" becomes "<b> & é".
            // Unknown entities stay as written, and a null input gives null.
            case 88: return System.Net.WebUtility.HtmlDecode(a);
            case 89: return EnlaceComercialPro.Modulos.Soporte.Controllers.CotizadorBritevexController.Sanitizar(a);
            case 90: return EnlaceComercialPro.Modulos.Integraciones.Servicios.BritevexMarketplaceLicenciaService.Ultimos4(a);
            case 91: return EnlaceComercialPro.Modulos.Soporte.Controllers.PolizasController.bgck(a);
            case 92: return EnlaceComercialPro.Modulos.Soporte.Controllers.PolizasController.TextoDeTipo(a);
            case 93: return EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.TicketEstados.ClaseCliente(a);
            case 94: return EnlaceComercialPro.Services.Movil.MovilAuthDefaults.UsuarioChofer(a);
            case 95: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasAccesoInternet.Accion(a);
            case 96: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasAccesoRemoto.Version(a);
            case 97: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasAccesoRemoto.ClaveUrlTunel(a);
            case 98: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasAccesoRemoto.ErrorToken(a);
            case 99: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasArranquePrevio.UrlsForzadas(a);
            // Selectors 100 to 105 run through six members of ReglasBridgePoolAdmin in a row, so
            // adding another member of that class here means taking a number from the end rather
            // than inserting one.
            case 100: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasBridgePoolAdmin.MsgNoEstaEnPool(a);
            case 101: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasBridgePoolAdmin.NombreServicio(a);
            case 102: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasBridgePoolAdmin.MsgNoRegistrada(a);
            case 103: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasBridgePoolAdmin.CredsWizard(a);
            case 104: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasBridgePoolAdmin.MsgBdNoExiste(a);
            case 105: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasBridgePoolAdmin.MsgDbUpFallo(a);
            // ReglasEmpresaActiva is split between selector 106 and selectors 171 to 173. The gap
            // comes from the labels alone and has no effect on behaviour.
            case 106: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEmpresaActiva.MsgNoExiste(a);
            case 107: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCanalizacion.PermissionsPolicy(a);
            case 108: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCanalizacion.HostPublicoHttps(a);
            case 109: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCentroEmpresas.MsgDesactivada(a);
            // Recortar is reached through ReglasCentroEmpresas (110), ReglasBritevexConfiguracion
            // (148) and ReglasReporteCsp (161). These are three distinct routines under one name.
            case 110: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCentroEmpresas.Recortar(a);
            case 111: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCentroEmpresas.MsgNominaFallo(a);
            case 112: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ConexionMovil.Limpiar(a);
            case 113: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasBritevexConfiguracion.MensajeLlaveInterna(a);
            case 114: return EnlaceComercialPro.Modulos.Plataforma.Servicios.GestorModulosCatalogo.FamiliaDe(a);
            // CorreoBienvenidaSetup.bhtg: the hidden-name helper's rule is not in the source; compile-only.
            case 115: return "";
            case 116: return EnlaceComercialPro.Modulos.Plataforma.Servicios.CredencialesIntegracion.Enmascarar(a);
            case 117: return EnlaceComercialPro.Modulos.Plataforma.Servicios.DispositivoConfianza.HuellaPassword(a);
            case 118: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCuenta.PermisosPorOmision(a);
            case 119: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasCuenta.HashTokenRestablecer(a);
            case 120: return EnlaceComercialPro.Modulos.Plataforma.Servicios.DispositivoConfianza.NombreCookie(a);
            case 121: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEscritorioRemoto.SidDeAgente(a);
            case 122: return EnlaceComercialPro.Services.EscritorioRemoto.RoomRegistry.DuenoDe(a);
            case 123: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEstudio.LimpiarSql(a);
            case 124: return EnlaceComercialPro.Modulos.Plataforma.Servicios.GestionUsuariosServicio.ResumenParaAuditoria(a);
            case 125: return EnlaceComercialPro.Modulos.Plataforma.Servicios.PermisosAsignables.Ordenada(a);
            case 126: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasAccesoExterno.PermisosCliente(a);
            case 127: return EnlaceComercialPro.Modulos.Plataforma.Servicios.PermisosAsignables.Normalizar(a);
            case 128: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasHostPortal.RaizProyecto(a);
            case 129: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasHostPortal.DestinoMarca(a);
            // Selectors 130 and 168 both end in a member named Login, on IdentidadConexionSql and
            // ReglasSqlBootstrap. Each number reaches its own member.
            case 130: return EnlaceComercialPro.Services.IdentidadConexionSql.Login(a);
            case 131: return EnlaceComercialPro.Modulos.Plataforma.Servicios.LogoEmpresaPropia.DetalleQuitado(a);
            case 132: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasMovilAdmin.MensajeAgente(a);
            case 133: return EnlaceComercialPro.Services.Movil.MovilAuthDefaults.UsuarioEmpleado(a);
            // Nomina-related routes are scattered across 134, 135, 136, 144, 155 and 184, over
            // NominaSql, NominaBasePortal and NominaConnection. NominaSql alone takes three of
            // them (134, 155 and 184).
            case 134: return EnlaceComercialPro.Modulos.Plataforma.Datos.NominaSql.NombreBasePortal(a);
            case 135: return EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaBasePortal.Nombre(a);
            case 136: return EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaConnection.BasePortalDe(a);
            case 137: return EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaLiga.Cookie(a);
            case 138: return EnlaceComercialPro.Modulos.Plataforma.Servicios.NotificacionesService.UrlSegura(a);
            case 139: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasOAuthCorreo.HtmlErrorGoogle(a);
            case 140: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasOAuthCorreo.HtmlNoCoincide(a);
            case 141: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasOAuthCorreo.HtmlListoGoogle(a);
            case 142: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasOAuthCorreo.MsgErrorMicrosoft(a);
            case 143: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasOAuthCorreo.TokenMicrosoft(a);
            case 144: return EnlaceComercialPro.Modulos.Plataforma.Servicios.NominaConnection.EmpresaDeCatalogo(a);
            case 145: return EnlaceComercialPro.Modulos.Plataforma.Servicios.PestanasFijas.NombreLimpio(a);
            case 146: return EnlaceComercialPro.Modulos.Plataforma.Servicios.PestanasFijas.IconoLimpio(a);
            case 147: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasAccesoInternet.LimpiarClave(a);
            case 148: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasBritevexConfiguracion.Recortar(a);
            case 149: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEscritorioRemoto.EsquemaWs(a);
            case 150: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSeguridadPortal.RutaTelemetria(a);
            case 151: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSetup.NormalizarCelular(a);
            case 152: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSetup.TextoEstadoAdmin(a);
            case 153: return EnlaceComercialPro.Modulos.Plataforma.Datos.CentroEmpresasDatos.Q(a);
            case 154: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasMovilAuth.UsuarioBitacora(a);
            case 155: return EnlaceComercialPro.Modulos.Plataforma.Datos.NominaSql.Real(a);
            case 156: return hyb.bjzn(a);
            // Encodes for form data: a space becomes "+" instead of the "%20" that selector 0
            // produces, so "a b&c" gives "a+b%26c". A null input gives null instead of throwing.
            case 157: return System.Net.WebUtility.UrlEncode(a);
            case 158: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ConexionMovil.QrPngBase64(a);
            case 159: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasConfiguracion.ModoMercadoPago(a);
            case 160: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasRespaldos.HoraValida(a);
            case 161: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasReporteCsp.Recortar(a);
            case 162: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEscritorioRemoto.MaquinaRegistro(a);
            case 163: return EnlaceComercialPro.Services.ModuleCatalog.NombreLegible(a);
            case 164: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasMonitoreoSeguridad.Modo(a);
            case 165: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasMonitoreoSeguridad.Confianza(a);
            case 166: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSetup.NombreInstancia(a);
            case 167: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSetup.MensajeFalloConexion(a);
            case 168: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSqlBootstrap.Login(a);
            case 169: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSqlBootstrap.Servidor(a);
            case 170: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasSqlBootstrap.BaseDatos(a);
            case 171: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEmpresaActiva.MsgSinAutorizacion(a);
            case 172: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEmpresaActiva.MsgNoDisponible(a);
            case 173: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ReglasEmpresaActiva.MsgFueraDelPool(a);
            case 174: return EnlaceComercialPro.Modulos.Personal.Servicios.SuaTexto.NormNombre(a);
            case 175: return EnlaceComercialPro.Modulos.Personal.Servicios.DispmagFormato.MensajeNombreCurp(a);
            // Selectors 176 to 180 are five consecutive members of ExpedienteDesdeBritevex (Dig,
            // Curp, Rfc, Nss, Depto). Each receives the same unmodified text.
            case 176: return EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteDesdeBritevex.Dig(a);
            case 177: return EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteDesdeBritevex.Curp(a);
            case 178: return EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteDesdeBritevex.Rfc(a);
            case 179: return EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteDesdeBritevex.Nss(a);
            case 180: return EnlaceComercialPro.Modulos.Personal.Servicios.ExpedienteDesdeBritevex.Depto(a);
            case 181: return EnlaceComercialPro.Modulos.Personal.Servicios.IdseEmisionService.LimpiarHtmlIdse(a);
            case 182: return EnlaceComercialPro.Modulos.Personal.Servicios.LectorDocumentosPersonal.TipoExpedienteDe(a);
            case 183: return EnlaceComercialPro.Modulos.Personal.Servicios.NominaLigaRevision.Norm(a);
            case 184: return EnlaceComercialPro.Modulos.Plataforma.Datos.NominaSql.Existe(a);
            // SoloDigitos is reached through three classes: NominaVinculo (185), RepseValidacion
            // (188) and SisubCalculo (192). Nothing here makes them equivalent.
            case 185: return EnlaceComercialPro.Modulos.Personal.Servicios.NominaVinculo.SoloDigitos(a);
            case 186: return EnlaceComercialPro.Modulos.Personal.Servicios.PaquetePlantaService.NombreMes(a);
            case 187: return SynoBex.Modulos.Personal.Servicios.ReglasMovilPersonal.TipoDe(a);
            case 188: return EnlaceComercialPro.Modulos.Personal.Servicios.RepseValidacion.SoloDigitos(a);
            case 189: return EnlaceComercialPro.Modulos.Personal.Servicios.RepseValidacion.ClaveNss(a);
            case 190: return SynoBex.Modulos.Personal.Servicios.SincroniaPersonal.Norm(a);
            // SincroniaPersonalService.CarpetaEntrada: that class is out of the build (README), so the arm answers "" until it comes in.
            case 191: return "";
            case 192: return EnlaceComercialPro.Modulos.Personal.Servicios.SisubCalculo.SoloDigitos(a);
            // A member named Diez is reached through SolicitudCambioReglas (193), AsistenciaTexto
            // (277) and AsistenciaEnlace (278). Like every repeated name here, each is a separate
            // route.
            case 193: return SynoBex.Modulos.Personal.Servicios.SolicitudCambioReglas.Diez(a);
            case 194: return SynoBex.Modulos.Personal.Servicios.SolicitudCambioReglas.Banco(a);
            case 195: return SynoBex.Modulos.Personal.Servicios.SolicitudCambioReglas.Ultimos4(a);
            case 196: return SynoBex.Modulos.Personal.Servicios.SolicitudCambioReglas.TextoParaComparar(a);
            case 197: return SynoBex.Modulos.Personal.Servicios.SolicitudCambioReglas.Nombre(a);
            case 198: return EnlaceComercialPro.Modulos.Personal.Servicios.SuaLector.ValidarCarpeta(a);
            case 199: return EnlaceComercialPro.Modulos.Personal.Servicios.SuaVsEmision.TipoDescuentoSua(a);
            // Selectors 200 and 201 reach brvh and brvg on RecibosNominaDatos. Both forward a and
            // return its result unchanged.
            case 200: return EnlaceComercialPro.Modulos.Personal.Datos.RecibosNominaDatos.brvh(a);
            case 201: return EnlaceComercialPro.Modulos.Personal.Datos.RecibosNominaDatos.brvg(a);
            case 202: return EnlaceComercialPro.Modulos.Plataforma.Servicios.Geocodificador.Limpiar(a);
            case 203: return SynoBex.Modulos.Personal.Servicios.ReglasMovilPersonal.MensajeAltaError(a);
            case 204: return SynoBex.Modulos.Personal.Servicios.ReglasMovilPersonal.MensajeAltaOk(a);
            case 205: return SynoBex.Modulos.Personal.Servicios.ReglasMovilPersonal.ErrorRespuestaIa(a);
            case 206: return EnlaceComercialPro.Modulos.Personal.Controllers.RepseController.btwv(a);
            case 207: return EnlaceComercialPro.Modulos.Nomina.Servicios.CfdiNominaRepresentacionImpresa.SoloAlfanumerico(a);
            case 208: return EnlaceComercialPro.Modulos.Nomina.Controllers.PrestacionesController.TruncarTexto(a);
            case 209: return EnlaceComercialPro.Modulos.Marketing.Servicios.LandingPageService.ValidarUrlGracias(a);
            case 210: return EnlaceComercialPro.Modulos.Marketing.Servicios.LandingPageService.SanitizarHtmlPublico(a);
            case 211: return EnlaceComercialPro.Modulos.Marketing.Servicios.LandingPageService.SanitizarCssPublico(a);
            case 212: return EnlaceComercialPro.Modulos.Inventarios.Servicios.ImportExcelCeldas.ClaveProdServDeCelda(a);
            case 213: return EnlaceComercialPro.Modulos.Inventarios.Servicios.ImportExcelCeldas.NormCol(a);
            case 214: return EnlaceComercialPro.Modulos.Inventarios.Servicios.ReglasProductosAyudas.PromptClaveSat(a);
            case 215: return EnlaceComercialPro.Modulos.Inventarios.Servicios.ReglasProductosAyudas.LimpiarRespuestaIa(a);
            case 216: return EnlaceComercialPro.Modulos.Inventarios.Datos.ProductosConsultasDatos.EscLike(a);
            case 217: return EnlaceComercialPro.Modulos.Inventarios.Datos.ProductosImportDatos.Limpiar(a);
            case 218: return EnlaceComercialPro.Modulos.Inventarios.Datos.ProductosMasivosDatos.CampoPrecio(a);
            case 219: return EnlaceComercialPro.Modulos.Inventarios.Servicios.ReglasCatalogoProductos.PatronBusqueda(a);
            case 220: return EnlaceComercialPro.Modulos.Inventarios.Servicios.ReglasProductosAyudas.CodigoValido(a);
            case 221: return EnlaceComercialPro.Modulos.Inventarios.Servicios.ReglasProductosAyudas.ProductoValido(a);
            case 222: return EnlaceComercialPro.Modulos.Inventarios.Datos.ProductosMasivosDatos.BaseDeDatos(a);
            case 223: return EnlaceComercialPro.Modulos.Inventarios.Servicios.ImportExcelReglas.NombreNormal(a);
            case 224: return EnlaceComercialPro.Modulos.Finanzas.Servicios.CfdiCadenaOriginal.Norm(a);
            case 225: return SynoBex.Modulos.Finanzas.Servicios.ReglasContraReciboCorreo.MsgTipoNoPermitido(a);
            case 226: return SynoBex.Modulos.Finanzas.Servicios.ReglasContraReciboCorreo.MsgNoCoincide(a);
            case 227: return SynoBex.Modulos.Finanzas.Servicios.ReglasContraReciboFormato.LlavePlanta(a);
            case 228: return EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago.MpCobroService.Recortar(a);
            case 229: return EnlaceComercialPro.Modulos.Finanzas.Servicios.MercadoPago.MpRegistroCobro.FormaPorMetodo(a);
            case 230: return EnlaceComercialPro.Modulos.Finanzas.Datos.FinanzasSql.TotalExigibleFactura(a);
            case 231: return EnlaceComercialPro.Modulos.Finanzas.Datos.FinanzasSql.PagosVivosFactura(a);
            case 232: return EnlaceComercialPro.Modulos.Finanzas.Servicios.ComprobantePagoPdf.Limpiar(a);
            case 233: return SynoBex.Modulos.Finanzas.Servicios.ReglasContraReciboCorreo.ErrorDestino(a);
            case 234: return EnlaceComercialPro.Modulos.Finanzas.Controllers.FinanzasController.cfjo(a);
            case 235: return EnlaceComercialPro.Modulos.Finanzas.Controllers.FinanzasController.cfjp(a);
            case 236: return EnlaceComercialPro.Modulos.Finanzas.Controllers.FinanzasController.cfjr(a);
            case 237: return EnlaceComercialPro.Modulos.Finanzas.Controllers.FinanzasController.cfjn(a);
            case 238: return EnlaceComercialPro.Modulos.Finanzas.Controllers.FinanzasController.cfjq(a);
            case 239: return EnlaceComercialPro.Modulos.Facturacion.Servicios.RepXmlReconstruido.FechaIso(a);
            case 240: return EnlaceComercialPro.Modulos.Facturacion.Servicios.RepXmlReconstruido.Codigo(a);
            case 241: return EnlaceComercialPro.Modulos.Facturacion.Datos.FacturacionDatos.NombreBase(a);
            // PagosSDKController.cjgw: the module copy is out of the build and the built older copy holds no such rule; compile-only.
            case 242: return "";
            case 243: return EnlaceComercialPro.Modulos.Crm.Servicios.CrmJson.Camel(a);
            case 244: return EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat.WhatsAppChatService.TelCanonico(a);
            case 245: return EnlaceComercialPro.Modulos.Crm.Servicios.Empresas.SitioWebSaneo.Limpiar(a);
            case 246: return EnlaceComercialPro.Modulos.Soporte.Datos.SoporteReferenciasDatos.SqlEsTablaDeSoporte(a);
            case 247: return EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones.CotizacionPdfService.cnae(a);
            case 248: return EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones.CotizacionPdfService.cnaf(a);
            case 249: return EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones.CotizacionPdfService.cnah(a);
            case 250: return EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones.CotizacionPdfService.cnaa(a);
            case 251: return EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones.CotizacionPdfService.cnab(a);
            case 252: return EnlaceComercialPro.Modulos.Crm.Servicios.Auth.CrmTenantScope.SqlPropio(a);
            case 253: return EnlaceComercialPro.Modulos.Crm.Servicios.Auth.SanitizeInputActionFilter.Sanitize(a);
            case 254: return EnlaceComercialPro.Modulos.Contabilidad.Servicios.CodigoCuentaContabilidad.SinSeparadores(a);
            case 255: return EnlaceComercialPro.Modulos.Contabilidad.Servicios.ExpedienteFiscalServicio.ExtraerTextoPdf(a);
            case 256: return SynoBex.Modulos.Personal.Servicios.ImssBuzonService.Estatus(a);
            case 257: return EnlaceComercialPro.Modulos.Contabilidad.Servicios.ExpedienteFiscalServicio.RaizBoveda(a);
            case 258: return EnlaceComercialPro.Modulos.Contabilidad.Servicios.ClasificadorOpinionFiscal.EtiquetaEstatus(a);
            case 259: return EnlaceComercialPro.Modulos.Contabilidad.Servicios.FiscalContable.Slug(a);
            case 260: return EnlaceComercialPro.Modulos.Contabilidad.Datos.AddExploradorDatos.ConexionAdd(a);
            case 261: return EnlaceComercialPro.Modulos.Contabilidad.Datos.ReportesContablesDatos.ConexionInstancia(a);
            case 262: return EnlaceComercialPro.Modulos.Compras.Servicios.OcEnlacePublico.Hash(a);
            case 263: return EnlaceComercialPro.Modulos.Compras.Servicios.OrdenCompraPdfService.Esc(a);
            case 264: return EnlaceComercialPro.Modulos.Compras.Servicios.ReglasProveedorSdk.MsgRfcInvalido(a);
            case 265: return EnlaceComercialPro.Modulos.Compras.Servicios.ReglasProveedorSdk.Normalizar(a);
            case 266: return EnlaceComercialPro.Modulos.Compras.Servicios.ReglasProveedorSdk.Candado(a);
            case 267: return EnlaceComercialPro.Modulos.Compras.Servicios.ReglasProveedorSdk.ParaLog(a);
            case 268: return SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioCalculo.Clave(a);
            case 269: return SynoBex.Modulos.Compras.Servicios.Recetario.RecetarioCalculo.Unidad(a);
            // ComprasListadosDatos.cwby/cwbz: the class holds no string rule they could be; compile-only.
            case 270: return "";
            case 271: return "";
            case 272: return EnlaceComercialPro.Services.AddContenido.AXml(a);
            case 273: return EnlaceComercialPro.Modulos.Compras.Controllers.ComprasFlujoController.NormalizarTexto(a);
            case 274: return EnlaceComercialPro.Modulos.Compras.Controllers.ComprasFlujoController.PrimerSegmento(a);
            case 275: return EnlaceComercialPro.Modulos.Asistencia.Servicios.ActaFaltasFormato.Esc(a);
            case 276: return EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.SlugEmpresa(a);
            case 277: return EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaTexto.Diez(a);
            case 278: return EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaEnlace.Diez(a);
            case 279: return EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.Sha256Hex(a);
            case 280: return EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaTexto.PrimerNombre(a);
            case 281: return EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaTexto.Interpretar(a);
            case 282: return EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaWhatsAppService.Interpretar(a);
            case 283: return EnlaceComercialPro.Modulos.Asistencia.Servicios.ReglasMovilAsistencia.TipoPedido(a);
            case 284: return EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.TipoSiguiente(a);
            case 285: return EnlaceComercialPro.Modulos.Asistencia.Servicios.ReglasTabletaApp.NormalizarBloqueo(a);
            // Reverses percent-encoding: "a%20b%26c" gives "a b&c". A '+' is left as '+', so text
            // encoded by selector 157 does not fully round-trip through this one. Malformed
            // sequences stay as written, and a null input throws ArgumentNullException.
            case 286: return System.Uri.UnescapeDataString(a);
            case 287: return EnlaceComercialPro.Modulos.Asistencia.Servicios.RostroSolicitud.Carpeta(a);
            case 288: return EnlaceComercialPro.Modulos.Asistencia.Servicios.UbicacionChecada.Normalizar(a);
            // Selectors 289 and 290 reach ZonasHorarias, through DesdeIana and Nombre, as the
            // second-to-last pair of class neighbours in the table.
            case 289: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ZonasHorarias.DesdeIana(a);
            case 290: return EnlaceComercialPro.Modulos.Plataforma.Servicios.ZonasHorarias.Nombre(a);
            // UbicacionChecada is reached here through 299 and earlier through 288, through Texto
            // and Normalizar. They are two distinct members of one class.
            case 291: return EnlaceComercialPro.Modulos.Asistencia.Servicios.WhatsAppRelayClient.NormalizarUrlPublica(a);
            case 292: return EnlaceComercialPro.Modulos.Asistencia.Servicios.FitFormato.E(a);
            case 293: return EnlaceComercialPro.Modulos.Asistencia.Controllers.AsistenciaController.dcnn(a);
            case 294: return EnlaceComercialPro.Modulos.Asistencia.Controllers.AsistenciaController.dcnq(a);
            case 295: return EnlaceComercialPro.Modulos.Asistencia.Controllers.AsistenciaController.DiasXl(a);
            case 296: return EnlaceComercialPro.Modulos.Asistencia.Controllers.AsistenciaController.dcnm(a);
            case 297: return EnlaceComercialPro.Modulos.Asistencia.Controllers.AsistenciaController.dcnh(a);
            case 298: return EnlaceComercialPro.Modulos.Asistencia.Servicios.AsistenciaCalculo.TokenDeQr(a);
            case 299: return EnlaceComercialPro.Modulos.Asistencia.Servicios.UbicacionChecada.Texto(a);
            // Any selector outside 0 to 299, negative ones included, ends up here and gets the
            // same result as selector 0: -1 with "a b" gives "a%20b". An out-of-range number
            // therefore never raises an error, and a null input still throws
            // ArgumentNullException.
            default: return System.Uri.EscapeDataString(a);
        }
    }
}
