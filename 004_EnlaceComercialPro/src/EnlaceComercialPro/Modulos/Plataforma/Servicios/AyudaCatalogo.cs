/*
 * Maps each screen's active-menu identifier to a help key, a display name and a group, all from
 * one fixed list. ClavePara and NombrePara look up a menu ignoring case and fall back to the
 * identifier itself. PorGrupo groups the list for display, and ClaveValida checks a key's length
 * and characters. The list is built once in the static initialiser and never changes after that.
 * Its order decides which entry wins a lookup and the order in which groups appear.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Catálogo maestro de ayuda contextual.</summary>
public static class AyudaCatalogo
{
    public static string ClavePara(string menuActivo)
    {
        // Null, empty or whitespace input returns NucleoNavegacion.MenuDesconocido without a
        // lookup.
        if (string.IsNullOrWhiteSpace(menuActivo)) return NucleoNavegacion.MenuDesconocido;
        // Matching ignores case and takes the first hit, and an unmatched menu returns itself as
        // the key. For example, "clientes.importar" gives "Clientes-Importar", "clientes.editar"
        // gives "Clientes.Editar" because that entry has no explicit key, and "Ventas.Nueva" comes
        // back unchanged.
        return Pantallas.FirstOrDefault(x => x.MenuActivo.Equals(menuActivo, StringComparison.OrdinalIgnoreCase))?.Clave
            ?? menuActivo;
    }
    public static string NombrePara(string menuActivo)
    {
        // The blank-input fallback here is ReglasAyuda.PantallaSinIdentificar, not the
        // unknown-menu value that ClavePara uses.
        if (string.IsNullOrWhiteSpace(menuActivo)) return ReglasAyuda.PantallaSinIdentificar;
        // The lookup is the same as in ClavePara but returns the display name. An unmatched menu
        // returns its identifier, so any non-blank input yields non-empty text.
        return Pantallas.FirstOrDefault(x => x.MenuActivo.Equals(menuActivo, StringComparison.OrdinalIgnoreCase))?.Nombre
            ?? menuActivo;
    }
    /// <summary>
    /// GroupBy orders groups by their first appearance in Pantallas and keeps list order within
    /// each group, so reordering the list reorders the grouped help. The first entry's group,
    /// ReglasAyuda.PantallaSinIdentificar, therefore comes first.
    /// </summary>
    public static IEnumerable<IGrouping<string, Pantalla>> PorGrupo() => Pantallas.GroupBy(p => p.Grupo);
    /// <summary>
    /// A key passes only when it is non-blank, no longer than TamanoMaximoClave, and made only of
    /// ASCII letters, digits and hyphens. For example, "Dif-Ninos" passes, while "Clientes.Editar"
    /// fails on the dot and "Niños" fails on the ñ.
    /// </summary>
    public static bool ClaveValida(string? clave) => !string.IsNullOrWhiteSpace(clave)
        && clave.Length <= ReglasValidacionAyudaUsuario.TamanoMaximoClave
        && clave.All(c => char.IsAsciiLetterOrDigit(c) || c == '-');

    /// <summary>
    /// Takes its arguments in the order group, menu, name, then key. When no key is given, the menu
    /// identifier becomes the key, so ClavePara returns the same text it received for such a
    /// screen.
    /// </summary>
    private static Pantalla P(string grupo, string menuActivo, string nombre, string? clave = null)
        => new(MenuActivo: menuActivo, Clave: clave ?? menuActivo, Nombre: nombre, Grupo: grupo);

    /// <summary>
    /// Several entries reuse one ReglasAyuda constant as menu identifier, name and group at once.
    /// For example, PantallaCinta, PantallaAlarmas and PantallaErpInstalador each name a group
    /// whose first screen is that same value. If two entries shared a MenuActivo that differed only
    /// in case, lookups would always return the earlier one.
    /// </summary>
    public static readonly IReadOnlyList<Pantalla> Pantallas =
    [
        P(ReglasAyuda.PantallaSinIdentificar, "Plataforma.Bienvenida", ReglasAyuda.PantallaResumen, "Plataforma-Bienvenida"),
        P(ReglasAyuda.GrupoComercial, ReglasAyuda.PantallaSql, ReglasAyuda.PantallaSql, "Plataforma-Sql"),
        P(ReglasAyuda.GrupoComercial, "Clientes.Editar", ReglasAyuda.PantallaClientes),
        P(ReglasAyuda.GrupoComercial, "Clientes.SedesTodos", ReglasAyuda.PantallaSedes),
        P(ReglasAyuda.GrupoComercial, "Clientes.CoordinadorLlamadas", ReglasAyuda.PantallaCoordinadorLlamadas),
        P(ReglasAyuda.GrupoComercial, "Clientes.Importar", ReglasAyuda.PantallaImportar, "Clientes-Importar"),
        P(ReglasAyuda.GrupoComercial, "Clientes.Plantilla", ReglasAyuda.PantallaPlantilla, "Clientes-Plantilla"),
        P(ReglasAyuda.GrupoComercial, "Clientes.ImportarMisPlantillas", ReglasAyuda.PantallaMisPlantillas),
        P(ReglasAyuda.GrupoComercial, "Clientes.ImportarListo", ReglasAyuda.PantallaImportacion),
        P(ReglasAyuda.GrupoComercial, "Catalogo.Productos", ReglasAyuda.PantallaProductos, "Catalogo.Productos"),
        P(ReglasAyuda.GrupoComercial, "Presupuestos.Lista", ReglasAyuda.PantallaCotizaciones),
        P(ReglasAyuda.GrupoInstalacion, ReglasAyuda.PantallaInforme, ReglasAyuda.PantallaInforme, "Instalacion-Edicion"),
        P(ReglasAyuda.GrupoInstalacion, "Instalacion.FichaCliente", ReglasAyuda.PantallaFicha, "Instalacion-Ficha"),
        P(ReglasAyuda.GrupoInstalacion, "Instalacion.NuevoCliente", ReglasAyuda.PantallaNuevoCliente),
        P(ReglasAyuda.GrupoInstalacion, "Instalacion.Renovar", ReglasAyuda.PantallaRenovar, "Instalacion-Renovar"),
        P(ReglasAyuda.GrupoInstalacion, "Instalacion.Desinstalar", ReglasAyuda.PantallaDesinstalar),
        P(ReglasAyuda.GrupoInstalacion, "Instalacion.MisInstalados", ReglasAyuda.PantallaMisInstalados),
        P(ReglasAyuda.GrupoStatusBar, ReglasAyuda.PantallaStatusBar, ReglasAyuda.PantallaStatusBar, "Instalacion-StatusBarPro"),
        P(ReglasAyuda.GrupoStatusBar, "Instalacion.StatusBarPro.FichaStatus", ReglasAyuda.PantallaFichaStatus),
        P(ReglasAyuda.GrupoStatusBar, "Instalacion.StatusBarPro.FichaStatus.Externo", ReglasAyuda.PantallaEstadoExternoStatus, "Instalacion-StatusBarPro-Externo"),
        P(ReglasAyuda.GrupoStatusBar, "Instalacion.StatusBarPro.Boton", ReglasAyuda.PantallaBotonStatus),
        P(ReglasAyuda.GrupoStatusBar, "Instalacion.StatusBarPro.AppsTray", ReglasAyuda.PantallaAppsStatus),
        P(ReglasAyuda.GrupoStatusBar, ReglasAyuda.PantallaDashboardStatus, ReglasAyuda.PantallaDashboardStatus),
        P(ReglasAyuda.GrupoEjecucion, "Operacion.Panel", ReglasAyuda.GrupoEjecucion),
        P(ReglasAyuda.GrupoEjecucion, "Actualizaciones.Ejecutables", ReglasAyuda.PantallaActualizaciones),
        P(ReglasAyuda.GrupoEjecucion, "Actualizaciones.TerceroSql", ReglasAyuda.PantallaActualizacionesTercero),
        P(ReglasAyuda.GrupoEjecucion, "Actualizaciones.Procesar", ReglasAyuda.PantallaProcesarActualizaciones),
        P(ReglasAyuda.GrupoEjecucion, "Almacenamiento.Tipo", ReglasAyuda.PantallaTipoAlmacenamiento),
        P(ReglasAyuda.GrupoEjecucion, "Almacenamiento.Revisar", ReglasAyuda.PantallaRevisarAlmacenamiento),
        P(ReglasAyuda.GrupoEjecucion, "Almacenamiento.Evacuar", ReglasAyuda.PantallaEvacuarAlmacenamiento),
        P(ReglasAyuda.GrupoEjecucion, ReglasAyuda.PantallaUsuariosTecnicos, ReglasAyuda.PantallaUsuariosTecnicos, "Usuarios-Permisos"),
        P(ReglasAyuda.GrupoEjecucion, "Ayuda.Gestionar", ReglasAyuda.PantallaGestionarAyuda),
        P(ReglasAyuda.GrupoEjecucion, "Enlace.AcercaDe", ReglasAyuda.PantallaAcerca),
        P(ReglasAyuda.PantallaCinta, ReglasAyuda.PantallaCinta, ReglasAyuda.PantallaCinta),
        P(ReglasAyuda.PantallaCinta, ReglasAyuda.PantallaTurnoEmpleado, ReglasAyuda.PantallaTurnoEmpleado),
        P(ReglasAyuda.GrupoPlantilla, ReglasAyuda.PantallaTemas, ReglasAyuda.PantallaTemas),
        P(ReglasAyuda.GrupoPlantilla, ReglasAyuda.PantallaPosicion, ReglasAyuda.PantallaPosicion),
        P(ReglasAyuda.GrupoPlantilla, "Enlace.Opacidad", ReglasAyuda.PantallaOpacidad, "Enlace-Opacidad"),
        P(ReglasAyuda.GrupoPlantilla, "Enlace.ModoContenido", ReglasAyuda.PantallaModoContenido),
        P(ReglasAyuda.GrupoPlantilla, "Enlace.Ventanas", ReglasAyuda.PantallaVentanas),
        P(ReglasAyuda.GrupoPlantilla, ReglasAyuda.PantallaActivarEmpresa, ReglasAyuda.PantallaActivarEmpresa, "Enlace-ActivarEmpresa"),
        P(ReglasAyuda.GrupoSistema, "Enlace.Activaciones", ReglasAyuda.PantallaActivaciones),
        P(ReglasAyuda.GrupoSistema, "Soporte.AyudaRapida", ReglasAyuda.PantallaAyudaRapida),
        P(ReglasAyuda.GrupoSistema, ReglasAyuda.PantallaDiagnostico, ReglasAyuda.PantallaDiagnostico),
        P(ReglasAyuda.GrupoSistema, "Datos.Respaldos", ReglasAyuda.PantallaRespaldos),
        P(ReglasAyuda.GrupoSistema, "Correo.Entregas", ReglasAyuda.PantallaCorreos),
        P(ReglasAyuda.GrupoSistema, ReglasAyuda.PantallaCorreoConfigurar, ReglasAyuda.PantallaCorreoConfigurar, "Correo-Configurar"),
        P(ReglasAyuda.GrupoSistema, "Correo.MenuPreguntas", ReglasAyuda.PantallaCorreoPregunta),
        P(ReglasAyuda.GrupoSistema, "Herramientas.Aplicaciones", ReglasAyuda.PantallaAplicacionesHerramientas),
        P(ReglasAyuda.GrupoSistema, ReglasAyuda.PantallaRedesSoluciones, ReglasAyuda.PantallaRedesSoluciones),
        P(ReglasAyuda.GrupoSistema, "Herramientas.CorreosAvanzado", ReglasAyuda.PantallaCorreosAvanzado),
        P(ReglasAyuda.GrupoSistema, "Herramientas.ParchadorNetSuite", ReglasAyuda.PantallaParchadorNetSuite),
        P(ReglasAyuda.GrupoSistema, "Herramientas.CorreosAccesos", ReglasAyuda.PantallaCorreosAccesos),
        P(ReglasAyuda.GrupoSistema, "Herramientas.Almacenados", ReglasAyuda.PantallaAlmacenados),
        P(ReglasAyuda.PantallaAlarmas, ReglasAyuda.PantallaAlarmas, ReglasAyuda.PantallaAlarmas),
        P(ReglasAyuda.PantallaAlarmas, "Herramientas.DifusionVisual", ReglasAyuda.PantallaDifusionVisual),
        P(ReglasAyuda.PantallaAlarmas, "Herramientas.Docker", ReglasAyuda.PantallaDocker),
        P(ReglasAyuda.GrupoTercero, "Aplicaciones.Tercero", ReglasAyuda.PantallaTercero),
        P(ReglasAyuda.PantallaErpInstalador, ReglasAyuda.PantallaErpInstalador, ReglasAyuda.PantallaErpInstalador),
        P(ReglasAyuda.PantallaErpInstalador, "Erp.Atendidos", ReglasAyuda.PantallaErpAtendidos),
        P(ReglasAyuda.GrupoDif, "Erp.Plataformas", ReglasAyuda.PantallaErpPlataformas, "Erp-Plataformas"),
        P(ReglasAyuda.GrupoDif, "Erp.Ventanas", ReglasAyuda.PantallaErpVentanas),
        P(ReglasAyuda.GrupoDif, ReglasAyuda.PantallaErpNotificaciones, ReglasAyuda.PantallaErpNotificaciones, "Erp-Notificaciones"),
        P(ReglasAyuda.GrupoDif, "Dif.Inicio", ReglasAyuda.PantallaDifInicio),
        P(ReglasAyuda.GrupoDif, "Dif.Ninos", ReglasAyuda.PantallaDifNinos, "Dif-Ninos"),
        P(ReglasAyuda.GrupoDif, "Dif.Terapeutas", ReglasAyuda.PantallaDifTerapeutas, "Dif-Terapeutas"),
        P(ReglasAyuda.GrupoDif, "Dif.Terapias", ReglasAyuda.PantallaDifTerapias),
        P(ReglasAyuda.GrupoDif, ReglasAyuda.PantallaDifSedes, ReglasAyuda.PantallaDifSedes, "Dif-SedesDif"),
        P(ReglasAyuda.GrupoDif, "Dif.PortalVisible", ReglasAyuda.PantallaDifPortalVisible, "Dif-PortalVisible"),
        P(ReglasAyuda.GrupoDif, "Dif.Reportes", ReglasAyuda.PantallaDifReportes, "Dif-Reportes")
    ];

    /// <summary>
    /// A positional record, so two entries with equal fields compare equal. ClavePara returns
    /// Clave, NombrePara returns Nombre, and PorGrupo groups on Grupo.
    /// </summary>
    public sealed record Pantalla(string MenuActivo, string Clave, string Nombre, string Grupo);
}
