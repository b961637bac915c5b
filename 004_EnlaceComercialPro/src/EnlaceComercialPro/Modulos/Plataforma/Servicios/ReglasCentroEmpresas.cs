/*
 * Supplies the rules and texts for the company dashboard: the SQL Server size cap by edition, the
 * displayed payroll state, pending-script counts, error trimming, and the length of the release
 * window. It also decides which SQL sessions count as the portal's and which may be closed, and it
 * builds the user messages for activation, release and registration. The pieces are meant to be
 * combined; for example, AvisoComercial's result goes into MsgComercial as aviso, and the Acciones
 * arrays name the action keys for each company type.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Reglas puras del dashboard "Centro de empresas": listado de empresas de nómina del
/// portal (lectura), switch ACTIVA↔INACTIVA y "Liberar para actualizar" (kill de sesiones del
/// portal en BriteVex de esa BD).
/// </summary>
public static class ReglasCentroEmpresas
{
    public const string MsgError = "Ocurrió un error al procesar la solicitud.";
    public const string MsgNoNomina = "No existe esa empresa en BriteVex Nóminas.";
    public const string MsgNoComercial = "No existe esa empresa en BriteVex Comercial.";
    public const string MsgNoContabilidad = "No existe esa empresa en BriteVex Contabilidad.";
    public const string MsgFaltaEmpresa = "Falta la empresa.";
    public const string MsgSoloActiva = "Solo se puede actualizar una empresa de nómina activa. Actívala primero.";
    public const string MsgSinMantenimiento = "Esa empresa no está en mantenimiento.";
    public const string MsgEnMantenimiento = "La empresa está en mantenimiento. Termínalo primero.";
    public const string MsgSinSql = "El portal no tiene conexión a SQL Server configurada.";
    /// <summary>
    /// EstadoNomina falls back to SinActivar or Inactiva when no state is registered.
    /// </summary>
    public const string SinActivar = "SIN_ACTIVAR";
    public const string Activa = "ACTIVA";
    public const string Inactiva = "INACTIVA";

    /// <summary>Tope de tamaño de BD en SQL Server Express, en MB.</summary>
    public const int LimiteExpressMb = 10240;

    /// <summary>Tope de longitud del error persistido.</summary>
    public const int MaxError = 900;

    /// <summary>Minutos por defecto de "Liberar para actualizar".</summary>
    public const int MinutosLiberarDefault = 15;

    public const int MaxLigaDto = 200;

    /// <summary>
    /// The Extra texts begin with a space so they can be appended straight onto another message.
    /// </summary>
    public const string MsgTerminado = "Listo: el portal vuelve a usar esa empresa de nómina.";
    public const string ExtraSinAtajos = " No se pudieron revisar los atajos a BriteVex: revisa el registro del portal.";
    public const string ExtraReenviar =
        " Si restauraste un respaldo, revisa en Asistencia → Cierre de nómina si alguna semana enviada pide «Volver a enviar».";

    /// <summary>Límite en MB según la edición de SQL Server: solo Express tiene tope.</summary>
    public static int? LimiteMb(string edicion)
        => edicion.Contains("express", StringComparison.OrdinalIgnoreCase) ? LimiteExpressMb : null;

    /// <summary>
    /// A registered state is returned unchanged whenever it is non-null. Otherwise the result is
    /// SIN_ACTIVAR when hayRegistro is true or no script was applied, and INACTIVA in the remaining
    /// case. For example, (null, false, 3) gives INACTIVA and (null, true, 3) gives SIN_ACTIVAR.
    /// </summary>
    public static string EstadoNomina(string? registrado, bool hayRegistro, int scriptsAplicados)
        => registrado ?? (hayRegistro || scriptsAplicados <= 0 ? SinActivar : Inactiva);

    /// <summary>
    /// Counts every entry of scripts that is missing from aplicados, so a duplicated name counts
    /// twice. For example, scripts a, b, c with aplicados a gives 2.
    /// </summary>
    public static int Pendientes(IEnumerable<string> scripts, ICollection<string> aplicados)
        => scripts.Count(s => !aplicados.Contains(s));

    /// <summary>
    /// Keeps the first MaxError characters: a 1000-character error is cut to 900, and shorter ones
    /// are returned as they are.
    /// </summary>
    public static string Recortar(string mensaje)
        => mensaje.Length <= MaxError ? mensaje : mensaje[..MaxError];

    /// <summary>
    /// Zero or a negative value falls back to 15 minutes; 30 stays 30.
    /// </summary>
    public static int MinutosLiberar(int minutos) => minutos <= 0 ? MinutosLiberarDefault : minutos;

    /// <summary>
    /// Sesión abierta por el portal (su connstr lleva el app-name) o por el checador.
    /// </summary>
    public static bool EsDelPortal(EnlaceComercialPro.Modulos.Plataforma.Modelos.SesionSql s, string appName)
        => (s.Programa ?? "").StartsWith(appName, StringComparison.OrdinalIgnoreCase)
            || (s.Programa ?? "").StartsWith("PortalChecadorZK", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Sesión que puede cerrar el liberador: solo las abiertas con el app-name del portal.
    /// </summary>
    public static bool CerrableAlLiberar(EnlaceComercialPro.Modulos.Plataforma.Modelos.SesionSql s, string appName)
        => (s.Programa ?? "").StartsWith(appName, StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Builds an anonymous object with lower-case property names. Portal and checador sessions show
    /// as "Este portal", and a null Programa shows "—". Ultima uses the "u" format or stays null.
    /// portal is true for checador sessions too, even though CerrableAlLiberar would not close
    /// them.
    /// </summary>
    public static object SesionVista(EnlaceComercialPro.Modulos.Plataforma.Modelos.SesionSql s, string appName) => new
    {
        programa = EsDelPortal(s, appName) ? "Este portal" : s.Programa ?? "—",
        equipo = s.Equipo,
        usuario = s.Usuario,
        estado = s.Estado,
        ultima = s.Ultima?.ToString("u"),
        portal = EsDelPortal(s, appName)
    };

    public static string MsgDesactivada(string nombre)
        => $"{nombre} queda inactiva; el portal ya no opera esa BD. La puedes reactivar cuando quieras.";

    /// <summary>
    /// Only the action "completo" gets the initialized text; any other action, including an unknown
    /// one, gets the existing-configuration text.
    /// </summary>
    public static string MsgNominaLista(string accion, string nombre)
        => accion == "completo"
            ? $"{nombre} lista como activa e inicializada."
            : $"{nombre} lista como activa; su configuración ya existía.";

    public static string MsgNominaFallo(string accion)
        => $"No pude completar la acción {accion}. Revisa el portal y reintenta.";

    /// <summary>
    /// A null otrasConexiones gives a text without the name, and 0 gives the name and the time. A
    /// positive count omits the time and reports the other programs' connections. hasta prints as
    /// 24-hour HH:mm.
    /// </summary>
    public static string MsgLiberada(string nombre, DateTime hasta, int? otrasConexiones)
        => otrasConexiones is null
            ? $"Lista para actualizar hasta {hasta:HH:mm}."
            : otrasConexiones == 0
                ? $"{nombre} lista para actualizar hasta {hasta:HH:mm}."
                : $"Se cerraron las conexiones del portal, pero siguen abiertas {otrasConexiones} conexión(es) de otros programas.";

    public static string ExtraTablasViejas(int n)
        => $" Hay {n} tabla(s) sin uso del checador (las conexiones viejas del Register de BriteVex ya no arrancan); la instalación del toolkit de BriteVex se encarga en cuanto reinicie el servicio y luego guardas la empresa.";

    public static string ExtraLiga(int n)
        => $" {n} conexión(es) del checador siguen abiertas y vuelven en el próximo sondeo: BriteVex las trae abiertas; la instalación del toolkit de BriteVex las cierra al reiniciar el servicio.";

    /// <summary>
    /// aviso is appended as it is, so it must carry its own leading space, as the texts from
    /// AvisoComercial do.
    /// </summary>
    public static string MsgComercial(bool yaEstaba, string nombre, string aviso)
        => (yaEstaba ? $"{nombre} ya estaba registrada." : $"{nombre} registrada.") + aviso;

    public static string AvisoComercial(bool servicioCorriendo, string serviceName, string? errorTablas)
    {
        // A stopped service takes precedence: errorTablas is only looked at when the service is
        // running.
        if (!servicioCorriendo)
            return $" Para que entre en operación, reinicia {serviceName}.";
        if (errorTablas is not null)
            return " BriteVex no creó las tablas del checador al reiniciar (siguen sin aparecer). Reinicia ECP_Portal, vuelve a dar de alta y usa \"Ya lista en BriteVex\".";
        return "";
    }

    public static string MsgContabilidad(string nombre, bool activar)
        => $"{nombre} {(activar ? "activada" : "desactivada")}.";

    /// <summary>
    /// "completo" appears in all three lists; "reparar" is absent from AccionesBasePropia, and
    /// "migrar" appears only there.
    /// </summary>
    public static readonly string[] AccionesNomina = ["completo", "reparar", "ya-lista"];
    public static readonly string[] AccionesBasePropia = ["migrar", "completo", "ya-lista"];
    public static readonly string[] AccionesContabilidad = ["completo", "reparar"];
}
