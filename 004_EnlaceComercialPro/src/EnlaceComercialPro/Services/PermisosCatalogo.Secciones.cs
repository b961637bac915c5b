/*
 * Holds a fixed, ordered catalogue of matrix sections, each with subgroups of pages (label plus
 * token) and optional whole-section permissions that list implied tokens. It also holds a set of
 * internal-only tokens. EsSoloInterno checks a token against that set, using either the whole
 * token or the part before its first dot. ParaVista walks the catalogue in order and turns it into
 * anonymous view objects, marking each row's internal and switched-off state. While it does this
 * it records every token it has emitted, and then adds a trailing "Sin menú" section for catalogue
 * keys that no section mentioned.
 */
namespace EnlaceComercialPro.Services;

/// <summary>
/// Fuente ÚNICA de verdad de las páginas que aparecen en la matriz de permisos.
/// Cada sección agrupa sus páginas (etiqueta → token) en subgrupos y puede
/// declarar permisos completos que implican otros tokens.
///
/// Si se retoca el orden o se añaden páginas, hay que retocarlo también aquí y
/// en los tokens que usan las páginas.
/// </summary>
public static partial class PermisosCatalogo
{
    public const string Acceso = "Login.Acceso";
    /// <summary>
    /// The order here is the order of sections, subgroups and rows in the matrix, because ParaVista
    /// projects this list without sorting. Tokens are compared ordinally against the catalogue keys
    /// and SoloInternos, so a token must match its key exactly, including accents, spaces and "
    /// &gt; " separators; otherwise the page also shows up under "Sin menú". Sections that pass
    /// null as their last argument have no whole-section permissions, and ParaVista treats that as
    /// empty. One token may appear in more than one section ("Trámites &gt; Cesiones &gt; Horas" is
    /// listed under both Cesiones and Agenda de horas), which gives two rows sharing one token.
    /// </summary>
    public static readonly IReadOnlyList<PermSeccion> Secciones = new List<PermSeccion>
    {
        // ══ ACCESO / AUTENTICACIÓN ══
        new("Acceso", "Acceso / Autenticación", "fa-solid fa-user-lock", "Páginas de acceso, registro y recuperación de contraseña.",
            new[]
            {
                Sub(null, Pg("Login", "Login", "Pantalla de inicio de sesión.")),
                Sub("Recuperación de contraseña",
                    Pg("Olvido de contraseña", "Login.OlvidoPass", "Pide el correo y abre la sesión de recuperación"),
                    Pg("Introducir código", "Login.CodigoAcceso", "Verifica el código recibido por correo"),
                    Pg("Nueva contraseña", "Login.CambioPass"),
                    Pg("Contraseña cambiada", "Login.PassCambiada")),
                Sub("Registro",
                    Pg("Regístrate", "Login.Registro", "Formulario público para solicitar una cuenta nueva", sinEfecto: true))
            },
            new[] { new PermCompleto("Login.Pantalla", "Ver pantalla de inicio de sesión", new[] { "Login.Acceso" }) }),

        // ══ CONFIGURACIÓN DEL SISTEMA ══
        new("Configuración del sistema", "Config. del Sistema",
            "fa-solid fa-grip", "Seis grupos de ajustes del sistema: servicios, usuarios, calendario, catálogo, clientes e informes.",
            new[]
            {
                Sub("Servicios",
                    Pg("Lista de servicios", "Config. del Sistema > Servicios > Lista de servicios"),
                    Pg("Alta/Modif. Serv.", "Config. del Sistema > Servicios > Alta/Modif. Serv."),
                    Pg("Calendario", "Config. del Sistema > Servicios > Notificaciones")
                ),

                Sub("Configuración de Usuarios",
                    Pg("Solicitudes", "Config. del Sistema > Configuración de Usuarios > Solicitudes", "Solicitudes de alta, baja o modificación de cuentas de la plataforma"),
                    Pg("Roles y permisos", "Config. del Sistema > Configuración de Usuarios > Configuración de Usuarios"),
                    Pg("Zonas de trabajo", "Config. del Sistema > Configuración de Usuarios > Zonas trabajo"),
                    Pg("Validación de horas", "Config. del Sistema > Configuración de Usuarios > Validación de horas"),
                    Pg("Historial de horas", "Config. del Sistema > Configuración de Usuarios > Historial de horas"),
                    Pg("Registro. Solicitudes", "Config. del Sistema > Configuración de Usuarios > Registro. Solicitudes")
                ),

                Sub("Calendario laboral",
                    Pg("Eventos. Festivos", "Config. del Sistema > Calendario > Eventos. Festivos"),
                    Pg("Política calendario", "Config. del Sistema > Calendario > Política calendario"),
                    Pg("Gestión festivos", "Config. del Sistema > Calendario > Gestión festivos")
                ),

                Sub("Pestaña Catálogo",
                    Pg("Tipo. Información", "Config. del Sistema > Pestaña Catálogo > Tipo. Información", "Categorías y etiquetas de la gestión de información"),
                    Pg("Tablón de anuncios", "Config. del Sistema > Pestaña Catálogo > Tablón de anuncios"),
                    Pg("APIs y Claves", "Config. del Sistema > Pestaña Catálogo > APIs y Claves", "Claves de proveedores de IA")
                ),

                Sub("Pestaña clientes",
                    Pg("Clientes potenciales", "Config. del Sistema > Pestaña clientes > Clientes potenciales"),
                    Pg("Administrador correo", "Config. del Sistema > Pestaña clientes > Administrador correo"),
                    Pg("TemplAgentesIA", "Config. del Sistema > Pestaña clientes > TemplAgentesIA"),
                    Pg("Chequeo de madurez", "Config. del Sistema > Pestaña clientes > Chequeo de madurez")
                ),

                Sub("Informes y Ofertas",
                    Pg("Seguimiento", "Config. del Sistema > Informes y Ofertas > Seguimiento", "Seguimiento de clientes para los agentes de IA"),
                    Pg("Acciones > Seguimiento", "Config. del Sistema > Informes y Ofertas > Acciones > Seguimiento"),
                    Pg("Estructura Informes", "Config. del Sistema > Informes y Ofertas > Estructura Informes"),
                    Pg("Estructura Oferta", "Config. del Sistema > Informes y Ofertas > Estructura Oferta"),
                    Pg("Informes agentes IA", "Config. del Sistema > Informes y Ofertas > Informes agentes IA"),
                    Pg("Contrato de Confidencialidad", "Config. del Sistema > Informes y Ofertas > Contrato de Confidencialidad")
                )
            },
            new[]
            {
                new PermCompleto("Config. del Sistema", "Controlar quién abre Configuración del Sistema", new[] { "Config. del Sistema > Configuración de Usuarios" }),
                new PermCompleto("Config. del Sistema.Pestaña Catálogo", "Controlar quién abre la Pestaña Catálogo", new[] { "Config. del Sistema > Pestaña Catálogo" }),
                new PermCompleto("Config. del Sistema.Informes y Ofertas", "Controlar quién abre Informes y Ofertas", new[] { "Config. del Sistema > Informes y Ofertas" })
            }),

        // ══ P. TRÁMITES ══
        new("Tramitación de proyectos y expedientes", "P. Trámites > Cesiones",
            "fa-solid fa-folder-tree", "Tramitación, propuesta de valor, ACPs y llave CesAcp.",
            new[]
            {
                Sub("Cesiones (ACP0)",
                    Pg("Revisión de ofertas (ACP0)", "Trámites > Cesiones > Revisión ACP0"),
                    Pg("Reasignar cesión", "Trámites > Cesiones > Reasignar"),
                    Pg("Bandeja de cesiones", "Cesiones (ACP0)")
                ),
                Sub("Propuesta de valor",
                    Pg("Recomendación de servicios", "Trámites > Cesiones > Propuesta de Valor"),
                    Pg("Verificación ACP", "Trámites > Cesiones > Verificación ACP"),
                    Pg("Gestión de ACPs", "Trámites > Cesiones > Gestión de ACP"),
                    Pg("Configuración ACP > Tipo servicio/ACP", "Trámites > Cesiones > ConfigACP"),
                    Pg("Nivel madurez ACP", "Trámites > Cesiones > NivelMadurezACP"),
                    Pg("Ofertas/Plazos/Garantías", "Trámites > Cesiones > Ofertas/Plazos/Garantías", "Ofertas, plazos y garantías asociadas a las cesiones", sinEfecto: true)
                ),
                Sub("Intervinientes",
                    Pg("Gestionar intervinientes", "Trámites > Cesiones > Intervinientes")
                ),
                Sub("Subtareas y Gantt de la cesión",
                    Pg("Subtareas", "Trámites > Cesiones > Subtareas", "Subtareas del contrato de la cesión"),
                    Pg("Gantt gráfico", "Trámites > Cesiones > Subtareas > Gantt", padre: "Trámites > Cesiones > Subtareas"),
                    Pg("Hitos", "Trámites > Cesiones > Subtareas > Hitos", padre: "Trámites > Cesiones > Subtareas"),
                    Pg("Horas de la cesión", "Trámites > Cesiones > Horas", "Horas imputadas a la cesión por el equipo")
                ),
                Sub("Datos ACP",
                    Pg("Datos ACP & informe cesión AI", "Trámites > Cesiones > Datos ACP & InformeCesionAI", "Asistente de 8 pasos para cesión tecnología a la administración"),
                    Pg("Datos ACP & oferta PRE/adm.púb", "Trámites > Cesiones > Datos ACP & OfertaeHAT")
                ),
                Sub("ConfigPPT",
                    Pg("ConfigPPT > Plantilla CesAcpPPT", "Trámites > Cesiones > ConfigPPT > Plantilla CesAcpPPT", "Plantilla PPT de la cesión de tecnología PRE/adm.pública"),
                    Pg("ConfigPPT > Plantilla ofertaeHATPPT", "Trámites > Cesiones > ConfigPPT > Plantilla ofertaeHATPPT"),
                    Pg("ConfigPPT > Logos", "ConfigPPT > Logos"),
                    Pg("ConfigPPT > Diapositivas", "Trámites > Cesiones > ConfigPPT > Diapositivas", "Orden y contenido de las diapositivas"),
                    Pg("Configuración PPT", "ConfigPPT"),
                    Pg("ConfigPPT > Fuentes", "Trámites > Cesiones > ConfigPPT > Fuentes"),
                    Pg("ConfigPPT > Colores", "Trámites > Cesiones > ConfigPPT > Colores")
                ),
                Sub("Otras páginas",
                    Pg("Historial de envíos", "Trámites > Cesiones > Historial de envíos"),
                    Pg("Asistente general de ofertas", "Trámites > Cesiones > Asistente de ofertas", "Reza, razona, escribe, redacta y presenta"),
                    Pg("Cronograma de servicios", "Trámites > Cesiones > Cronograma", "Cálculo de horas de cada servicio"),
                    Pg("Ofertas", "Trámites > Cesiones > Ofertas"),
                    Pg("Plazos", "Trámites > Cesiones > Plazos"),
                    Pg("Garantías", "Trámites > Cesiones > Garantías"),
                    Pg("Presupuestos", "Trámites > Cesiones > Presupuestos"),
                    Pg("Facturación", "Trámites > Cesiones > Facturación"),
                    Pg("Contratos", "Trámites > Cesiones > Contratos"),
                    Pg("Informe de cesión", "Trámites > Cesiones > Informe de cesión", "Informe final de la cesión para el cliente"),
                    Pg("Cesiones archivadas", "Trámites > Cesiones > Archivadas")
                ),
                Sub("Reportes de revisión",
                    Pg("Reportar una revisión incorrecta", "Trámites > Cesiones > Reportes", "Devolver hasta 3 preguntas sobre un resultado del agente combinado"),
                    Pg("Preguntas del reporte", "Trámites > Cesiones > Reportes > Preguntas", padre: "Trámites > Cesiones > Reportes"),
                    Pg("Respuestas del reporte", "Trámites > Cesiones > Reportes > Respuestas", padre: "Trámites > Cesiones > Reportes")
                )
            },
            new[]
            {
                new PermCompleto("Propuesta de valor", "Controlar quién abre Propuesta de valor", new[] { "Trámites > Cesiones.Propuesta de valor" }),
                new PermCompleto("Trámites > Cesiones", "Controlar quién abre la sección de trámites", new[] { "Trámites > Cesiones.Tramitación de proyectos y expedientes" })
            }),

        // ══ CESIONES ══
        new("Cesiones", "P. Tramites > Cesiones > Cesiones (ACP0) > Revisión de ofertas (ACP0)",
            "fa-solid fa-clipboard-check",
            "Página suelta propia de cada usuario: las ofertas asignadas con su código ACP0, detalle, historial y avisos.",
            new[]
            {
                Sub(null, Pg("Bandeja de ofertas (ACP0)", "Cesiones"))
            },
            null),

        // ══ P. GENERAL ══
        new("General", "P. General", "fa-solid fa-house", "Página de inicio y todos los ajustes propios del usuario o empresa.",
            new[]
            {
                Sub("Panel interno",
                    Pg("Resumen interno", "P. General > Panel interno > Resumen"),
                    Pg("Tema y paleta", "P. General > Panel interno > Tema", "Modo claro/azul/oscuro y paleta automática"),
                    Pg("Alias y horas visibles", "P. General > Panel interno > Alias")),
                Sub("Ajustes",
                    Pg("Idiomas (tú)", "P. General > Ajustes > Idiomas"),
                    Pg("Fecha y Hora (tú)", "P. General > Ajustes > FormatoFecha"),
                    Pg("Visibilidad Análisis", "P. General > Ajustes > Visibilidad Análisis"),
                    Pg("Zona horaria", "P. General > Ajustes > Zona horaria"),
                    Pg("Notificaciones", "P. General > Ajustes > Notificaciones"),
                    Pg("Accesibilidad", "P. General > Ajustes > Accesibilidad")),
                Sub("Perfil",
                    Pg("Mi perfil", "P. General > Perfil")),
                Sub("Mensajes",
                    Pg("Mensajería interna", "P. General > Mensajes")),
                Sub("Análisis",
                    Pg("Estadísticas por cliente", "Análisis > Estadísticas por cliente"),
                    Pg("Análisis horas trabajadas", "Análisis > Horas trabajadas")),
                Sub("Documentación",
                    Pg("Árbol directorio-archivo", "Documentación > Árbol directorio-archivo"),
                    Pg("Log de cambios", "Documentación > Log de cambios"),
                    Pg("Manual de usuario web", "Documentación > Manual de usuario web", "Acceso controlado por Documentación"),
                    Pg("Recursos", "Documentación > Recursos", "Acceso controlado por Documentación")),
                Sub("Contacto",
                    Pg("Contacto", "P. General > Contacto"))
            },
            new[]
            {
                new PermCompleto("Panel interno", "Controlar quién abre el panel interno", new[] { "P. General.Panel interno" }),
                new PermCompleto("Análisis", "Controlar quién abre el apartado Análisis", new[] { "Análisis > Resumen" }),
                new PermCompleto("P. General.Ajustes", "Controlar quién abre la página de ajustes", new[] { "P. General > Ajustes" })
            }),

        // ══ USUARIO CLAVES ══
        new("Claves", "Usuario claves", "fa-solid fa-key", "Ver y borrar claves, roles y permisos (permiso específico).",
            new[]
            {
                Sub(null, Pg("Usuario claves", "UsuarioClaves"))
            },
            null),

        // ══ AGENTES DE IA ══
        new("Agentes de IA", "Agentes de IA > Inteligencia y gestor de informes",
            "fa-solid fa-eye", "Agentes de IA (reza), gestor de informes (procesa) y agente de propuesta de valor.",
            new[]
            {
                Sub("Inteligencia de documentos (reza)",
                    Pg("Extracción", "Agentes de IA > Reza > Extracción", "Extrae los valores seleccionados de cada documento"),
                    Pg("Plantilla de extracción", "Agentes de IA > Reza > Plantilla", "Campos que el agente busca en los documentos"),
                    Pg("Proveedor y modelo", "Agentes de IA > Reza > Modelo", "Proveedor y modelo de IA en uso"),
                    Pg("Claves del proveedor", "Agentes de IA > Reza > Claves", "Claves configuradas en Config. del Sistema"),
                    Pg("Paso A.0", "Agentes de IA > Reza > Paso A.0", "Botón del paso A.0 del asistente"),
                    Pg("Bitácora anti-desvío", "Agentes de IA > Reza > Bitácora", "Registro de desvíos del agente"),
                    Pg("Valor por capacidad", "Agentes de IA > Reza > Capacidad", "Valor seleccionado por capacidad")),
                Sub("Gestor de informes (procesa)",
                    Pg("Redactar informe", "Agentes de IA > Procesa > Redactar", "Redacta un informe a partir de un fichero"),
                    Pg("Renombrar o complementar", "Agentes de IA > Procesa > Complementar")),
                Sub("Agente de propuesta",
                    Pg("Recomendación automática", "Agentes de IA > Propuesta > Recomendación", "Propone servicios a partir de la gestión de información"),
                    Pg("Cronograma automático", "Agentes de IA > Propuesta > Cronograma"),
                    Pg("Resumen para el cliente", "Agentes de IA > Propuesta > Resumen")),
                Sub("Historial de agentes",
                    Pg("Ejecuciones", "Agentes de IA > Historial > Ejecuciones"),
                    Pg("Errores", "Agentes de IA > Historial > Errores"),
                    Pg("Consumo", "Agentes de IA > Historial > Consumo"))
            },
            new[]
            {
                new PermCompleto("Agentes de IA", "Controlar quién abre la sección de agentes", new[] { "Agentes de IA.Reza", "Agentes de IA.Procesa" }),
                new PermCompleto("Agentes de IA.Gestor", "Controlar quién abre el gestor de informes", new[] { "Agentes de IA.Procesa" }),
                new PermCompleto("Agentes de IA.Agente propuesta", "Controlar quién abre el agente de propuesta", new[] { "Agentes de IA.Propuesta" })
            }),

        // ══ AGENDA DE HORAS ══
        new("Agenda de horas", "Agenda de horas (/Calendario)",
            "fa-solid fa-calendar-days", "Seguimiento de horas, nóminas y fichajes.",
            new[]
            {
                Sub("Calendario",
                    Pg("Revisión horas finalizadas", "Agenda de horas > Revisión horas finalizadas", "Imputar y terminar horas; cerrar jornada"),
                    Pg("Nóminas", "Agenda de horas > Nóminas"),
                    Pg("Fichajes", "Agenda de horas > Fichajes")),
                Sub("Horas por cesión",
                    Pg("Imputar horas a cesiones", "Trámites > Cesiones > Horas", "Horas de cada cesión desde la agenda"))
            },
            new[]
            {
                new PermCompleto("Calendario", "Controlar quién abre la agenda de horas", new[] { "Agenda de horas.Calendario" })
            }),

        // ══ CIERRE DEL PROYECTO ══
        new("Cierre del proyecto", "P. Trámites > Cierre del proyecto",
            "fa-solid fa-file-export", "Página suelta propia de cada usuario: generar el documento de cierre del proyecto en PDF y enviarlo a cada interesado.",
            new[]
            {
                Sub(null, Pg("Cierre", "Proyectos > Cierre"))
            },
            null),

        // ══ ADMINISTRADOR ══
        new("Administrador", "Administrador (solo admin)", "fa-solid fa-shield-halved", "Solo el administrador.",
            new[]
            {
                Sub(null, Pg("Panel de administración", "Administrador"))
            },
            null),

        // ══ GESTIÓN DE INFORMACIÓN ══
        new("Gestión de información", "P. Trámites > Gestión info. & documentos",
            "fa-solid fa-folder-open", "Documentos del cliente, categorías, filtros y contratos de servicios.",
            new[]
            {
                Sub("Gestión info. & documentos",
                    Pg("Documentos del cliente", "Gestión info. > Documentos"),
                    Pg("Categorías", "Gestión info. > Categorías"),
                    Pg("Filtros", "Gestión info. > Filtros"),
                    Pg("Descargar", "Gestión info. > Descargar"),
                    Pg("Subir documentos", "Gestión info. > Subir"),
                    Pg("Etiquetas", "Gestión info. > Etiquetas"),
                    Pg("Papelera", "Gestión info. > Papelera")),
                Sub("Contratos de servicios",
                    Pg("Empresa de confianza / Nueva empresa", "Contratos de servicios > Empresa"))
            },
            null)
    };

    /// <summary>Tokens reservados al uso interno. <see cref="EsSoloInterno"/>
    /// los consulta por el token entero y por su primer segmento.</summary>
    public static readonly HashSet<string> SoloInternos = new(StringComparer.Ordinal)
    {
        "Administrador", "Cesiones",
        "Agentes de IA", "Agentes de IA.Gestor", "Agentes de IA.Agente propuesta",
        "Panel interno", "Análisis",
        "Trámites > Cesiones > Archivadas", "Trámites > Cesiones > Historial de envíos",
        "Proyectos > Cierre", "UsuarioClaves",
        "Trámites > Cesiones > Ofertas/Plazos/Garantías",
        "ConfigPPT", "Trámites > Cesiones > ConfigPPT > Diapositivas", "ConfigPPT > Logos",
        "Trámites > Cesiones > Subtareas", "Trámites > Cesiones > Subtareas > Gantt",
        "Trámites > Cesiones > Subtareas > Hitos",
        "Trámites > Cesiones > Datos ACP & InformeCesionAI",
        "Trámites > Cesiones > Gestión de ACP", "Trámites > Cesiones > ConfigACP",
        "Trámites > Cesiones > NivelMadurezACP",
        "Trámites > Cesiones > ConfigPPT > Plantilla CesAcpPPT",
        "Trámites > Cesiones > Revisión ACP0", "Trámites > Cesiones > Reasignar",
        "Config. del Sistema", "Config. del Sistema.Pestaña Catálogo",
        "Config. del Sistema > Pestaña Catálogo > APIs y Claves",
        "Config. del Sistema.Informes y Ofertas",
        "Config. del Sistema > Informes y Ofertas > Contrato de Confidencialidad",
        "Trámites > Cesiones > Reportes", "Trámites > Cesiones > Reportes > Preguntas",
        "Trámites > Cesiones > Reportes > Respuestas",
        "Trámites > Cesiones > Datos ACP & OfertaeHAT",
        "Trámites > Cesiones",
    };

    /// <summary>
    /// Because of params, pages can be listed inline after the title. A null title makes an
    /// untitled subgroup, which is used by single-page sections such as Login or Administrador.
    /// </summary>
    static PermSubgrupo Sub(string titulo, params PermPagina[] p) => new(titulo, p);

    /// <summary>Página de la matriz; <paramref name="padre"/> indica, si viene,
    /// la página de la que depende.</summary>
    static PermPagina Pg(string etiqueta, string token, string ayuda = null, string padre = null, bool sinEfecto = false)
        => new(etiqueta, token, ayuda, padre, sinEfecto);

    /// <summary>Indica si el token, o su primer segmento, está reservado al uso interno.</summary>
    public static bool EsSoloInterno(string token)
    {
        // This guard returns false for null or empty input before Split runs, so such a token is
        // never treated as internal.
        if (string.IsNullOrEmpty(token))
            return false;
        // The first check matches the exact token and the second matches only the part before the
        // first dot. "Agentes de IA.Reza" is internal because "Agentes de IA" is in the set.
        // "Trámites > Cesiones.Propuesta de valor" is internal through "Trámites > Cesiones". A
        // token with no dot, such as "Trámites > Cesiones > Revisión ACP0", splits into itself, so
        // only the exact entry counts. "Config. del Sistema > Servicios > Lista de servicios"
        // splits to "Config", which is not in the set.
        return SoloInternos.Contains(token)
            || SoloInternos.Contains(token.Split('.')[0]);
    }

    /// <summary>Vista para la matriz: cada sección con sus permisos completos y
    /// sus subgrupos de páginas. Las páginas del catálogo que no aparecen en
    /// ninguna sección se añaden en una sección aparte.</summary>
    /// <param name="apagados">Si viene, cada fila lleva ya su estado apagado
    /// (por el token entero o por su primer segmento).</param>
    public static List<object> ParaVista(IDictionary<string, string> catalogo,
        ISet<string> apagados = null)
    {
        // This uses the same whole-token-or-first-segment rule as EsSoloInterno, but checks it
        // against the caller's set. When apagados is null, every row is on. For example, with
        // apagados = {"Agentes de IA"}, "Agentes de IA.Procesa" is off, while "Agentes de IA >
        // Reza > Extracción" has no dot, so it is compared whole, is not found, and stays on.
        bool Apagado(string t) => apagados != null
            && (apagados.Contains(t)
                || apagados.Contains(t.Split('.')[0]));

        // This set collects every token emitted for a section row or a whole-section permission.
        // Both Pagina and the completos projection below write to it. The sobrantes step reads it
        // afterwards to find catalogue keys without a menu place. The comparison is ordinal,
        // matching how tokens are compared elsewhere in the class.
        var usados = new HashSet<string>(StringComparer.Ordinal);
        // This builds one matrix row and, as a side effect, registers its token as used. Every
        // page row goes through it, including the rows built for the "Sin menú" section, so all
        // rows share the same shape and the same soloInterno/apagado logic.
        object Pagina(PermPagina p)
        {
            // Add is a no-op for a token already seen, so a token that appears in two sections is
            // recorded once. The repeat still produces its own row.
            usados.Add(p.Token);
            // These property names are what the matrix view receives. Renaming one changes the
            // row's shape for every section, because the "Sin menú" rows are built by this same
            // function. soloInterno and apagado are computed here for each row, not stored in the
            // catalogue.
            return new
            {
                etiqueta = p.Etiqueta,
                token = p.Token,
                ayuda = p.Ayuda,
                padre = p.Padre,
                sinEfecto = p.SinEfecto,
                soloInterno = EsSoloInterno(p.Token),
                apagado = Apagado(p.Token)
            };
        }

        // The cast to object is needed so that the trailing "Sin menú" section, whose anonymous
        // type differs, can be added to the same list. ToList runs the whole projection
        // immediately, including the nested completos and subgrupos lists. That fills usados
        // before sobrantes is computed. If the projection were deferred, or sobrantes were
        // computed first, usados would be empty and every catalogue key would land in "Sin menú".
        var secciones = Secciones.Select(s => (object)new
        {
            // clave, titulo, icono and descripcion are copied unchanged from the catalogue entry.
            clave = s.Clave,
            titulo = s.Titulo,
            icono = s.Icono,
            descripcion = s.Descripcion,
            completos = (s.Completos ?? System.Array.Empty<PermCompleto>()).Select(c =>
            {
                // Whole-section permission tokens also count as used, so a catalogue key such as
                // "Config. del Sistema" or "Login.Pantalla" does not reappear under "Sin menú".
                usados.Add(c.Token);
                // These rows carry no soloInterno flag, unlike page rows. implica is passed on as
                // the same token array declared in the catalogue, and apagado uses the same dot
                // rule as page rows.
                return new
                {
                    token = c.Token,
                    etiqueta = c.Etiqueta,
                    implica = c.Implica,
                    apagado = Apagado(c.Token)
                };
            }).ToList(),
            subgrupos = s.Subgrupos.Select(g => new
            {
                titulo = g.Titulo,
                paginas = g.Paginas.Select(Pagina).ToList()
            }).ToList()
        }).ToList();

        // Páginas del catálogo que no figuran en ninguna sección.
        var sobrantes = catalogo.Keys.Where(k => !usados.Contains(k)).ToList();
        // A catalogue that is empty, or whose keys all appear in some section, produces no extra
        // section. Any number of leftovers, even one, adds exactly one section at the end.
        if (sobrantes.Count > 0)
        {
            // completos is an empty List<object> because nothing in the catalogue dictionary
            // describes whole-section permissions. subgrupos holds a single untitled subgroup so
            // the view can render it like the one-page sections above.
            secciones.Add(new
            {
                clave = "(sin menú)",
                titulo = "Sin menú",
                icono = "fa-solid fa-circle-question",
                descripcion = "Páginas con token que no aparecen en el menú.",
                completos = new List<object>(),
                subgrupos = new[]
                {
                    new
                    {
                        // The cast gives the property a string type so it can hold null, matching
                        // how Sub(null, ...) marks an untitled subgroup. Each leftover row takes
                        // its label from the catalogue value and its token from the key. It has no
                        // help text or parent, and sinEfecto is false. Rows follow the
                        // dictionary's enumeration order.
                        titulo = (string)null,
                        paginas = sobrantes.Select(k => Pagina(new PermPagina(catalogo[k], k, null, null, false)))
                            .ToList()
                    }
                }.ToList()
            });
        }

        // The result holds one entry per catalogue section, in declaration order, optionally
        // followed by the "Sin menú" section. Each call builds new objects and a new usados set,
        // so separate calls do not share state.
        return secciones;
    }
}
