/*
 * Validates identifiers, connection-string parts and credentials for adding and removing companies
 * in the bridge pool, confines a derived folder to a root, and builds the fixed and parameterized
 * texts the endpoint returns. All members are static and keep no state, so the endpoint can call
 * them in any order. Typically it runs the Es/Son checks on the input, resolves a folder with
 * TryCanonicalizarBajoRaiz, and then picks a message from the outcome flags.
 */
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>
/// Validaciones y mensajes de BridgePoolAdmin, pasados a funciones PURAS (sin DI):
/// toda regla de seguridad testeable vive acá. El endpoint orquesta y delega las decisiones.
/// </summary>
public static class ReglasBridgePoolAdmin
{
    public const string StateRoot = @"C:\ProgramData\EnlaceComercialPro_Data\state";
    /// <summary>
    /// Length cap checked by EsIdentValido; null or blank input has already failed at
    /// IsNullOrWhiteSpace.
    /// </summary>
    public const int MaxIdent = 96;

    /// <summary>Identificador de BD/empresa en alta-listar-baja: alfanumérico + .+_-, sin vacío, máx 96, no solo puntos.</summary>
    public static bool EsIdentValido(string? s)
        => !string.IsNullOrWhiteSpace(s) && s.Length <= MaxIdent && RegexIdent.IsMatch(s) && s.Trim('.').Length > 0;

    /// <summary>DataSource para el connstr de AltaEmpresa: <c>"</c>/;/saltos de línea son inyección lateral; máx 128.</summary>
    public static bool EsDataSourceValido(string dataSource)
        => dataSource.Length <= 128 && dataSource.IndexOfAny(new[] { '"', '\'', ';', '\n', '\r' }) < 0;

    /// <summary>
    /// Usuario is capped at 128 and may not contain quotes, semicolons or line breaks; the password
    /// is capped at 256 and only line breaks are rejected. Length is read directly, so both
    /// arguments must be non-null.
    /// </summary>
    public static bool SonCredencialesValidas(string usuario, string password)
        => usuario.Length <= 128 && usuario.IndexOfAny(new[] { '"', '\'', ';', '\n', '\r' }) < 0
           && password.Length <= 256 && password.IndexOfAny(new[] { '\n', '\r' }) < 0;

    /// <summary>
    /// El canonical debe quedar ESTRICTAMENTE dentro de <paramref name="root"/>: a la raíz se le
    /// agrega el separador antes de comparar, así un hermano con el mismo prefijo no pasa.
    /// </summary>
    public static bool TryCanonicalizarBajoRaiz(string root, string subdir, out string canonical)
    {
        // Set first so that every false return, including the exception path, leaves canonical
        // empty.
        canonical = "";
        try
        {
            // Resolving after combining collapses ".." segments, and a rooted subdir replaces root
            // in Path.Combine; the prefix test below catches both cases.
            var full = Path.GetFullPath(Path.Combine(root, subdir));
            var raizConSeparador = Path.GetFullPath(root);
            // With the separator added, root C:\data\state becomes C:\data\state\, so a sibling
            // such as C:\data\state2 fails. An empty subdir also fails, because it resolves to the
            // root itself without a trailing separator.
            if (!raizConSeparador.EndsWith(Path.DirectorySeparatorChar.ToString(), StringComparison.Ordinal))
                raizConSeparador += Path.DirectorySeparatorChar;
            // Compared ignoring case, so c:\DATA\state\x counts as inside C:\data\state\.
            if (!full.StartsWith(raizConSeparador, StringComparison.OrdinalIgnoreCase)) return false;
            canonical = full;
            return true;
        }
        catch
        {
            // Exceptions from path resolution, such as illegal characters, become false instead of
            // propagating.
            return false;
        }
    }

    public const string MsgInstanciaNoPermitida =
        "La instancia SQL debe ser de este servidor, una ya registrada en el pool o una autorizada en la configuración.";
    public const string MsgDbReprovisionInvalida = "DbName invalido o vacio (alfanum, ., _, -, max 96)";
    public const string MsgCredsInvalidas = "SqlUser/SqlPassword invalidos";
    public const string MsgSinConexionIbc =
        "ConexionIBC no configurada en Persistent.json y no enviaste SqlUser/SqlPassword en el body";
    public const string MsgConnBaseInvalida = "Conn string base invalida (ver logs)";
    public const string MsgNoSeVerificoBd = "No se pudo verificar existencia de la BD (ver logs server)";
    public const string MsgFaltanDatosAlta = "DbName y DataSource requeridos";
    public const string MsgDbInvalida = "DbName invalido (alfanum, ., _, -, max 96)";
    public const string MsgEmpresaIdInvalida = "EmpresaId invalido (alfanum, ., _, -, max 96)";
    public const string MsgDataSourceInvalido = "DataSource invalido (max 128, sin quotes/semicolon/newline)";
    public const string MsgNombreLargo = "DisplayName demasiado largo (max 96)";
    public const string MsgErrorAlta = "Error agregando empresa (ver logs server)";
    public const string MsgDbBajaInvalida = "DbName invalido (alfanum, ., _, -, max 96, no solo puntos)";
    public const string MsgSinPrivilegios = "Portal no corre con privilegios suficientes (necesita LocalSystem)";
    public const string MsgNoSeQuitoDelPool =
        "No se pudo quitar la entry del pool (ver logs server). Sistema sin cambios.";
    public const string MsgErrorBaja = "Error quitando empresa (ver logs server)";
    public const string MsgDisponiblesError = "No se pudieron leer las empresas de BriteVex Comercial con la conexión del portal.";
    public const string CredsPortal = "ecp_app (Portal ConexionIBC)";

    public static string MsgNoRegistrada(string db) => $"La BD {db} ya tiene una empresa registrada.";
    public static string MsgBdNoExiste(string db) => $"La BD {db} no existe en esta instancia.";
    public static string MsgDbUpFallo(string creds) =>
        $"No pude aplicar los scripts bridge sobre la BD copiada (probé {creds}).";
    public static string MsgNoEstaEnPool(string db) => $"{db} no esta en el pool.";

    /// <summary>
    /// CredsWizard and CredsPortal produce the label that MsgDbUpFallo inserts; for example,
    /// "admin" gives "admin (wizard)".
    /// </summary>
    public static string CredsWizard(string usuario) => $"{usuario} (wizard)";


    /// <summary>
    /// Prefixes the database name; for example, "EMP01" yields "ECP_Bridge_EMP01".
    /// </summary>
    public static string NombreServicio(string db) => $"ECP_Bridge_{db}";

    /// <summary>
    /// yaEstaba is tested first, so when it is true tablasListas is ignored and the no-changes text
    /// is returned.
    /// </summary>
    public static string MensajeAlta(bool yaEstaba, bool tablasListas)
        => yaEstaba ? "La empresa ya estaba en el pool; no se hicieron cambios."
            : tablasListas ? "Empresa agregada al pool; sus tablas bridge ya están listas."
                           : "Empresa agregada al pool; las tablas bridge se crean al iniciar su servicio.";

    /// <summary>
    /// The plain text is returned only when both cleanups succeed; otherwise one failure is named.
    /// (true, false) names the state folder, while (false, true) and (false, false) both name the
    /// service.
    /// </summary>
    public static string MensajeBaja(string db, bool serviceCleanup, bool stateDirCleanup)
        => serviceCleanup && stateDirCleanup
            ? $"Empresa {db} quitada del pool."
            : $"Empresa {db} quitada del pool, pero no se pudo borrar {(serviceCleanup ? "su carpeta de estado" : "su servicio")} (ver logs server).";

    /// <summary>
    /// The service name appears only in the failure text; success always reads "Servicio: borrado".
    /// </summary>
    public static string PasoServicioBorrado(string servicio, bool ok)
        => "Servicio: " + (ok ? "borrado" : $"no se pudo borrar {servicio} (ver logs server)");

    /// <summary>
    /// Anchored at both ends, so the whole string must be 1 to 96 letters, digits, dots, underscores
    /// or hyphens; compiled once as a static field.
    /// </summary>
    private static readonly Regex RegexIdent = new(@"^[A-Za-z0-9._-]{1,96}$", RegexOptions.Compiled);
}
