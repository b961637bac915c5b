/*
 * Holds only string constants, with no logic. It has two screens outside any area, the eight group
 * names, then screen names laid out by area with blank lines between areas. Each value is text
 * AyudaCatalogo uses, so editing one changes every place there that uses that constant. Because
 * they are const, the values are copied into the code that uses them at compile time, so a change
 * takes effect only after that code is rebuilt.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Group names, screen names and menu identifiers of the help catalogue (written from their caller,
/// AyudaCatalogo). A constant that AyudaCatalogo also uses as a screen's MenuActivo holds that menu
/// identifier: the one its help key shows with dots for hyphens, else one word without accents.
/// </summary>
public static class ReglasAyuda
{
    public const string PantallaSinIdentificar = "Pantalla sin identificar";
    public const string PantallaResumen = "Resumen";

    /// <summary>
    /// Group names are display text with spaces and accents, such as Instalación and Barra de
    /// estado, unlike the compact identifiers further down.
    /// </summary>
    public const string GrupoComercial = "Comercial";
    public const string GrupoInstalacion = "Instalación";
    public const string GrupoStatusBar = "Barra de estado";
    public const string GrupoEjecucion = "Ejecución";
    public const string GrupoPlantilla = "Plantilla";
    public const string GrupoSistema = "Sistema";
    public const string GrupoTercero = "Terceros";
    public const string GrupoDif = "DIF";

    /// <summary>
    /// One of eight dotted values, Area.Name with no spaces. The others shaped the same way are
    /// PantallaInforme, PantallaStatusBar, PantallaUsuariosTecnicos, PantallaActivarEmpresa,
    /// PantallaCorreoConfigurar, PantallaErpNotificaciones and PantallaDifSedes.
    /// </summary>
    public const string PantallaSql = "Plataforma.Sql";
    public const string PantallaClientes = "Clientes";
    public const string PantallaSedes = "Sedes";
    public const string PantallaCoordinadorLlamadas = "Coordinador de llamadas";
    public const string PantallaImportar = "Importar clientes";
    public const string PantallaPlantilla = "Plantilla de importación";
    public const string PantallaMisPlantillas = "Mis plantillas";
    public const string PantallaImportacion = "Importación lista";
    public const string PantallaProductos = "Productos";
    public const string PantallaCotizaciones = "Cotizaciones";

    /// <summary>
    /// The value does not follow from the constant's name: PantallaInforme holds
    /// Instalacion.Edicion, written without the accent that GrupoInstalacion carries.
    /// </summary>
    public const string PantallaInforme = "Instalacion.Edicion";
    public const string PantallaFicha = "Ficha del cliente";
    public const string PantallaNuevoCliente = "Nuevo cliente";
    public const string PantallaRenovar = "Renovar";
    public const string PantallaDesinstalar = "Desinstalar";
    public const string PantallaMisInstalados = "Mis instalados";

    public const string PantallaStatusBar = "Instalacion.StatusBarPro";
    public const string PantallaFichaStatus = "Ficha de estado";
    public const string PantallaEstadoExternoStatus = "Estado externo";
    public const string PantallaBotonStatus = "Botón de estado";
    public const string PantallaAppsStatus = "Aplicaciones de la bandeja";
    /// <summary>
    /// A value run together as one word with no space, like TurnoEmpleado, RedesSoluciones and
    /// ErpInstalador further down.
    /// </summary>
    public const string PantallaDashboardStatus = "TableroStatus";

    public const string PantallaActualizaciones = "Actualizaciones";
    public const string PantallaActualizacionesTercero = "Actualizaciones de terceros";
    public const string PantallaProcesarActualizaciones = "Procesar actualizaciones";
    public const string PantallaTipoAlmacenamiento = "Tipo de almacenamiento";
    public const string PantallaRevisarAlmacenamiento = "Revisar almacenamiento";
    public const string PantallaEvacuarAlmacenamiento = "Evacuar almacenamiento";
    public const string PantallaUsuariosTecnicos = "Usuarios.Permisos";
    public const string PantallaGestionarAyuda = "Gestionar ayuda";
    public const string PantallaAcerca = "Acerca de";

    public const string PantallaCinta = "Cinta";
    public const string PantallaTurnoEmpleado = "TurnoEmpleado";

    public const string PantallaTemas = "Temas";
    /// <summary>
    /// Posicion has no accent, and neither does Diagnostico below, while titles such as Difusión
    /// visual and Ayuda rápida keep theirs. Each value is used exactly as written.
    /// </summary>
    public const string PantallaPosicion = "Posicion";
    public const string PantallaOpacidad = "Opacidad";
    public const string PantallaModoContenido = "Modo de contenido";
    public const string PantallaVentanas = "Ventanas";
    public const string PantallaActivarEmpresa = "Enlace.ActivarEmpresa";

    public const string PantallaActivaciones = "Activaciones";
    public const string PantallaAyudaRapida = "Ayuda rápida";
    public const string PantallaDiagnostico = "Diagnostico";
    public const string PantallaRespaldos = "Respaldos";
    public const string PantallaCorreos = "Entregas de correo";
    public const string PantallaCorreoConfigurar = "Correo.Configurar";
    public const string PantallaCorreoPregunta = "Preguntas por correo";
    public const string PantallaAplicacionesHerramientas = "Aplicaciones";
    public const string PantallaRedesSoluciones = "RedesSoluciones";
    public const string PantallaCorreosAvanzado = "Correo avanzado";
    public const string PantallaParchadorNetSuite = "Parchador NetSuite";
    public const string PantallaCorreosAccesos = "Accesos de correo";
    public const string PantallaAlmacenados = "Procedimientos almacenados";

    public const string PantallaAlarmas = "Alarmas";
    public const string PantallaDifusionVisual = "Difusión visual";
    public const string PantallaDocker = "Docker";
    public const string PantallaTercero = "Aplicaciones de terceros";

    public const string PantallaErpInstalador = "ErpInstalador";
    public const string PantallaErpAtendidos = "Atendidos";
    public const string PantallaErpPlataformas = "Plataformas";
    public const string PantallaErpVentanas = "Ventanas del ERP";
    public const string PantallaErpNotificaciones = "Erp.Notificaciones";

    public const string PantallaDifInicio = "Inicio DIF";
    public const string PantallaDifNinos = "Niños";
    public const string PantallaDifTerapeutas = "Terapeutas";
    public const string PantallaDifTerapias = "Terapias";
    public const string PantallaDifSedes = "Dif.SedesDif";
    public const string PantallaDifPortalVisible = "Portal visible";
    public const string PantallaDifReportes = "Reportes DIF";
}
