/*
 * Backs the report editor: it reads the curated source catalogue through
 * EnlaceCatalogoDatosService, ranks entries against a prompt and renders them as numbered lines
 * for the AI, filters them for the source administrator, reports how many lack descriptions and
 * saves user annotations. A query is parsed with ScriptDom and accepted only as one SELECT in one
 * batch that then passes a token check, a write-detection visitor and an object visitor. Helpers
 * clamp row limits and timeouts, build a non-pooled connection string from the company connection,
 * escape bracketed names, hash text and convert raw parameter values. Each catalogue call creates
 * its own catalogue service from the injected accessor.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

using Microsoft.Data.SqlClient;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using SynoBex.Services;
using EnlaceComercialPro.Services;
using System.Collections.Concurrent;
using System.Text;
using System.Security.Cryptography;
using System.Globalization;
using System.Text.RegularExpressions;

/// <summary>
/// Editor analítico (sección "Editor" del módulo Reportes): el cliente escribe
/// UNA consulta SELECT de T-SQL contra el catálogo de fuentes y el backend la
/// valida (<see cref="Validar"/>) antes de ejecutarla.
///
/// El catálogo se arma desde el GLOSARIO de la plataforma
/// (<see cref="EnlaceCatalogoDatosService"/>). El usuario puede editar una
/// descripción y guardarla como guía de validación
/// (<see cref="GuardarDescripcionAsync"/>).
///
/// SEGURIDAD (defensa en profundidad):
///   P1 — la conexión corre sin pooling, con timeout y límite de filas acotados.
///   P2 — solo se acepta un lote con una única instrucción SELECT.
///   P3 — la tabla interna de reportes y las tablas del sistema/seguridad
///        están EXCLUIDAS del catálogo.
///   P4 — al usuario de ejecución <c>ecp_studio_ro</c> se le deniega SELECT
///        sobre tablas y columnas sensibles.
/// </summary>
public partial class EnlaceStudioReportService
{
    // -------- Catálogo de fuentes ------------------------------------------------
    private static readonly HashSet<string> HiddenNames = new(StringComparer.OrdinalIgnoreCase) {
        "ECP_StudioReport", "ECP_StudioReportAudit",
        "ECP_ImssRegistroPatronal", "ECP_ImssLote", "ECP_ImssMovimiento", "ECP_ImssAsociacionPatronal"
    };
    private readonly IConnectionStringAccessor _conn;
    private readonly ILogger<EnlaceStudioReportService> _log;
    private static readonly string[] ExcludePrefixes = { "ECP_Usuario", "ECP_Sesion", "ECP_CrmApiKey", "ECP_Configuracion", "ECP_EmailAccount", "ECRMP_EmailAccount", "UsuariosWeb", "SmtpEmailAccount", "ECP_SatFiel", "ECP_Studio_ReportRun", "engUser", "engUserMailConfig" };

    /// <summary>
    /// Upper and lower bounds applied by AcotarFilas and AcotarTimeout; a caller's value outside
    /// these ranges is pulled to the nearest bound rather than rejected.
    /// </summary>
    public const int MaxRowsTope = 50000;
    public const int MaxRowsMin = 1;
    public const int TimeoutMsTope = 60000;
    public const int TimeoutMsMin = 1000;
    /// <summary>
    /// Database principal that the DENY script targets; the script text also names it directly.
    /// </summary>
    private const string UsuarioLector = "ecp_studio_ro";
    public const string MsgSinMigracion = "El módulo de reportes necesita actualizar la base de datos de la empresa; vuelve a seleccionar la empresa.";

    private static readonly ConcurrentDictionary<string, DateTime> UltimaRestriccion;

    // Deniega al lector SELECT sobre tablas internas/sensibles y sobre columnas
    // con secretos (contraseñas, tokens, llaves, etc.).
    private const string SqlDenegarSensibles = "\nDECLARE @lector int = DATABASE_PRINCIPAL_ID('ecp_studio_ro');\nIF @lector IS NULL RETURN;\nDECLARE @s nvarchar(max) = N'';\nSELECT @s = @s + N'DENY SELECT ON ' + QUOTENAME(SCHEMA_NAME(t.schema_id)) + N'.' + QUOTENAME(t.name) + N' TO ecp_studio_ro;'\nFROM sys.tables t\nWHERE t.is_ms_shipped = 0\n  AND t.name IN (N'ECP_Usuarios', N'ECP_Sesiones', N'ECP_CrmApiKeys', N'ECP_Configuracion', N'ECP_EmailAccounts',\n                 N'ECRMP_EmailAccounts', N'UsuariosWeb', N'SmtpEmailAccounts', N'ECP_SatFiel', N'ECP_Studio_ReportRun',\n                 N'engUser', N'engUserMailConfig', N'ECP_ImssMovimiento', N'ECP_ImssLote', N'ECP_EmpleadoExpediente', N'ECP_EmpleadoDocumento', N'ECP_NominaReciboCfdi')   -- [1.4.387/1.4.401/1.4.402] NSS/CURP de trabajadores\n  AND NOT EXISTS (SELECT 1 FROM sys.database_permissions p WHERE p.grantee_principal_id = @lector AND p.major_id = t.object_id\n                  AND p.minor_id = 0 AND p.permission_name = 'SELECT' AND p.state = 'D');\nSELECT @s = @s + N'DENY SELECT ON ' + QUOTENAME(SCHEMA_NAME(t.schema_id)) + N'.' + QUOTENAME(t.name) + N' (' + QUOTENAME(c.name) + N') TO ecp_studio_ro;'\nFROM sys.columns c\nJOIN sys.tables t ON t.object_id = c.object_id\nJOIN sys.types ty ON ty.user_type_id = c.user_type_id\nWHERE t.is_ms_shipped = 0\n  AND ty.name IN ('char','varchar','nchar','nvarchar','text','ntext','binary','varbinary','image','xml')\n  AND (c.name LIKE '%password%' OR c.name LIKE '%passwd%' OR c.name LIKE '%contrasen%' OR c.name LIKE '%secret%'\n       OR c.name LIKE '%token%' OR c.name LIKE '%apikey%' OR c.name LIKE '%api[_]key%' OR c.name LIKE '%totp%'\n       OR c.name LIKE '%securitystamp%' OR c.name LIKE '%keyhash%' OR c.name LIKE '%hashunico%' OR c.name LIKE '%llave%'\n       OR c.name LIKE '%cifrad%' OR c.name LIKE '%encrypt%' OR c.name LIKE '%filekey%' OR c.name LIKE '%privatekey%'\n       OR c.name LIKE '%backupcode%' OR c.name IN ('Pin','PinHash','Cvv','SqlHash'))\n  AND NOT EXISTS (SELECT 1 FROM sys.database_permissions p WHERE p.grantee_principal_id = @lector AND p.major_id = t.object_id\n                  AND p.minor_id IN (0, c.column_id) AND p.permission_name = 'SELECT' AND p.state = 'D');\nIF LEN(@s) > 0 EXEC (@s);";

    private const int MaxLongitudTexto = 32768;

    private static readonly HashSet<string> NombresInternos;
    private static readonly HashSet<string> PalabrasBloqueadas;
    private static readonly HashSet<string> FuncionesBloqueadas;
    private static readonly HashSet<TableHintKind> HintsPermitidos;

    private bool _restringirLector = true;

    /// <summary>
    /// Keeps the connection accessor and the logger. The catalogue methods use the accessor to
    /// build a new EnlaceCatalogoDatosService on every call.
    /// </summary>
    public EnlaceStudioReportService(IConnectionStringAccessor conn, IConfiguration config, ILogger<EnlaceStudioReportService> log)
    { _conn = conn; _log = log; }

    /// Texto sin tildes y en minúsculas para comparar sin importar mayúsculas ni acentos.
    private static string Normalizar(string? s)
    {
        if (string.IsNullOrWhiteSpace(s)) return "";
        // FormD splits an accented letter into its base letter plus a combining mark, and the loop
        // drops the marks. For example, "Educación" becomes "educacion", so accents never block a
        // match. Null or blank input gives an empty result, which ListarCatalogoAsync treats as
        // "no text filter".
        var d = s.Normalize(NormalizationForm.FormD);
        var sb = new StringBuilder(d.Length);
        foreach (var ch in d)
            if (CharUnicodeInfo.GetUnicodeCategory(ch) != UnicodeCategory.NonSpacingMark) sb.Append(ch);
        return sb.ToString().Normalize(NormalizationForm.FormC).ToLowerInvariant();
    }

    // ===========================================================================
    // Catálogo
    // ===========================================================================
    // El catálogo es el VIEW-LAYER del glosario: lo CURADO lo decide el bot
    // durante la instalación/actualización de la plataforma, y el usuario puede
    // corregir una descripción y guardarla.

    /// Catálogo curado (bot + descripciones del cliente).
    private Task<List<CatalogoFuente>> CatalogoCuradoAsync(bool soloHabilitadasConDesc) =>
        new EnlaceCatalogoDatosService(_conn).ListarAsync(soloHabilitadasConDesc);

    /// Resumen del catálogo curado para que la IA RESUELVA la consulta: las
    /// fuentes relacionadas con el prompt, con etiqueta, marca de destacada,
    /// descripción, campos de agrupación y métricas. Omite los campos de alias.
    public async Task<string> CatalogoParaPromptAsync(string prompt, int max = 16)
    {
        // Returns an empty string when nothing scores above zero, so the AI receives no candidate
        // sources instead of a guessed one.
        var rows = await BuscarRelacionadasConPromptAsync(prompt, max).ConfigureAwait(false);
        // Los nombres se entrecomillan con [ ].
        return string.Join("\n", rows.Select((r, i) => (i + 1) + ". " + Bracket(r.TableName)
            + (r.Label != r.TableName ? " — " + r.Label : "")
            + (r.Destacado ? " [DESTACADA]" : "")
            + (string.IsNullOrWhiteSpace(r.Description) ? "" : ": " + r.Description)
            + (string.IsNullOrWhiteSpace(r.CampoGrupoNombres) ? "" : " | agrupa por: " + CatalogoDaxService.DesmenuzarVariantes(r.CampoGrupoNombres!))
            + (string.IsNullOrWhiteSpace(r.MetricaNombres) ? "" : " | metrica: " + CatalogoDaxService.DesmenuzarVariantes(r.MetricaNombres!))));
    }

    /// Listado para el administrador de fuentes: filtros por texto/categoría y
    /// "por llenar" primero — faltantes al frente.
    public async Task<List<CatalogoFuente>> ListarCatalogoAsync(string? q, string? categoria, bool soloFaltantes)
    {
        // Reads the full catalogue, including disabled entries and entries without a description,
        // because the administrator has to see and fill those in.
        var all = await CatalogoCuradoAsync(false).ConfigureAwait(false);
        IEnumerable<CatalogoFuente> e = all;
        // El buscador encuentra la fuente por nombre, etiqueta, campo, sinónimo
        // o alias, sin importar mayúsculas o tildes (comparación normalizada).
        var qn = Normalizar(q);
        // Text, category and missing-description filters combine with AND; any filter given as
        // null or blank is skipped.
        if (!string.IsNullOrWhiteSpace(qn))
            e = e.Where(f => Normalizar(f.TableName).Contains(qn)
                  || Normalizar(f.Label).Contains(qn)
                  || (f.CampoNombres != null && Normalizar(f.CampoNombres).Contains(qn))
                  || (f.SinonimoNombres != null && Normalizar(f.SinonimoNombres).Contains(qn))
                  || (f.AliasNombres != null && Normalizar(f.AliasNombres).Contains(qn)));
        if (!string.IsNullOrWhiteSpace(categoria))
            e = e.Where(f => string.Equals(f.Category, categoria, StringComparison.OrdinalIgnoreCase));
        if (soloFaltantes) e = e.Where(f => string.IsNullOrWhiteSpace(f.Description));
        // Rows with a blank description sort as 0 and come before described rows (1); within each
        // group rows sort by table name.
        return e.OrderBy(f => string.IsNullOrWhiteSpace(f.Description) ? 0 : 1)
                .ThenBy(f => f.TableName).ToList();
    }

    /// <summary>Puntaje de afinidad entre una fuente y el prompt del usuario:
    /// por cada término del prompt que aparece en el nombre (3 puntos) o en la
    /// descripción, categoría, campos o sinónimos de la fuente (2 puntos).</summary>
    private static int Afinidad(CatalogoFuente f, string[] terms)
    {
        // Normalizar turns a null TableName into an empty string, so such a source earns no name
        // points.
        var nombre = Normalizar(f.TableName ?? "");
        var desc = Normalizar((f.Description ?? "") + " " + (f.Category ?? "") + " "
            + (f.CampoNombres ?? "") + " " + (f.SinonimoNombres ?? ""));
        int s = 0;
        foreach (var w in terms)
        {
            // A term can score on both tests. For example, the term "alumno" against table
            // "ECP_Alumnos" with description "alumnos inscritos" scores 3 + 2 = 5. Because the
            // tests use Contains, one term is counted at most once per field.
            if (nombre.Contains(w)) s += 3;
            if (desc.Contains(w)) s += 2;
        }
        return s;
    }

    /// Términos de búsqueda del prompt en español, SIN importar mayúsculas,
    /// tildes o número (singular/plural): "alumnos" busca igual que "ALUMNO".
    /// Solo palabras de 3 letras o más; los términos repetidos se quitan para
    /// no inflar el puntaje.
    private static string[] TokenizarPrompt(string? prompt) => Regex.Replace(
        ((prompt ?? "").Normalize(System.Text.NormalizationForm.FormD))
            .Where(ch => CharUnicodeInfo.GetUnicodeCategory(ch) != System.Globalization.UnicodeCategory.NonSpacingMark)
            .Aggregate(new System.Text.StringBuilder(), (a, ch) => a.Append(ch))
            .ToString().ToLowerInvariant(), @"[^a-z0-9_ñ]+", " ")
            .Split(' ', StringSplitOptions.RemoveEmptyEntries)
            .Where(w => w.Length >= 3)
            .Select(w => w.EndsWith("es") && w.Length > 4 ? w[..^2] : (w.EndsWith("s") && w.Length > 3 ? w[..^1] : w))
            .Distinct().ToArray();

    /// Top fuentes relacionadas con el prompt, ordenadas por afinidad (sobre el
    /// catálogo ya curado: habilitado + descripción).
    /// Sin ninguna fuente relacionada devuelve vacío — el llamador NUNCA inventa
    /// la fuente.
    private async Task<List<CatalogoFuente>> BuscarRelacionadasConPromptAsync(string? prompt, int max)
    {
        // Uses only entries that are enabled and have a description, so the AI sees curated
        // sources only.
        var all = await CatalogoCuradoAsync(true).ConfigureAwait(false);
        if (all.Count == 0) return new();
        var terms = TokenizarPrompt(prompt);
        // A prompt with no word of 3 or more letters yields no terms and therefore an empty list.
        if (terms.Length == 0) return new();
        // Sources scoring 0 are dropped. Ties in score put highlighted sources first (true sorts
        // above false when descending), then sort by table name. At most max entries are kept.
        return all
            .Select(f => new { F = f, A = Afinidad(f, terms) })
            .Where(x => x.A > 0)
            .OrderByDescending(x => x.A)
            .ThenByDescending(x => x.F.Destacado)
            .ThenBy(x => x.F.TableName)
            .Take(max)
            .Select(x => x.F)
            .ToList();
    }

    /// Estado del catálogo para el banner del administrador: indica si hace
    /// falta actualizar las fuentes de datos.
    public async Task<EstadoCatalogo> EstadoCatalogoAsync()
    {
        var all = await CatalogoCuradoAsync(false).ConfigureAwait(false);
        var adhoc = new EnlaceCatalogoDatosService(_conn);
        DateTime? ult = null;
        // Any failure while reading the last validation leaves the date null, so the banner still
        // shows the counts.
        try { ult = await adhoc.UltimaValidacionAsync().ConfigureAwait(false); }
        catch { /* tabla de bitácora inalcanzable */ }
        var faltantes = all.Where(f => string.IsNullOrWhiteSpace(f.Description)).ToList();
        // The count covers every missing description, but only the first 12 names are listed for
        // the banner.
        return new EstadoCatalogo(all.Count, faltantes.Count, ult, faltantes.Take(12).Select(f => f.TableName).ToList());
    }

    /// El usuario corrige/escribe la descripción de una fuente y la guarda como
    /// guía de validación: el bot la usa cuando menciona el dataset y no la
    /// sobrescribe al actualizar.
    public async Task<bool> GuardarDescripcionAsync(string fuente, string? descripcion, bool? habilitado, bool? destacado, int? userId)
    {
        // Any exception, including one from building the catalogue service, is reported as false.
        // The nullable arguments are passed unchanged to AnotarAsync.
        try
        {
            var adhoc = new EnlaceCatalogoDatosService(_conn);
            return await adhoc.AnotarAsync(fuente, descripcion, habilitado, destacado, userId).ConfigureAwait(false);
        }
        catch { return false; }
    }

    // ===========================================================================
    // Conexión y utilidades
    // ===========================================================================

    private string ObtenerCadenaConexion()
    {
        // Throws when the company has no connection string, so every query path fails before
        // opening a connection.
        var cs = _conn.GetConexionIBC();
        if (string.IsNullOrWhiteSpace(cs))
            throw new InvalidOperationException("No hay una conexión configurada para la empresa.");
        return cs;
    }

    /// Límite de filas acotado a [MaxRowsMin, MaxRowsTope]; sin valor, el de omisión.
    private static int AcotarFilas(int v)
    {
        // Zero or negative means "no value" and gives 100. Otherwise 20 stays 20 and 70000 becomes
        // 50000.
        if (v <= 0) return 100;
        return Math.Min(Math.Max(v, MaxRowsMin), MaxRowsTope);
    }

    /// Timeout acotado a [TimeoutMsMin, TimeoutMsTope]; sin valor, el de omisión.
    private static int AcotarTimeout(int v)
    {
        // Zero or negative gives 15000 ms. Otherwise 500 becomes 1000 and 90000 becomes 60000.
        if (v <= 0) return 15000;
        return Math.Min(Math.Max(v, TimeoutMsMin), TimeoutMsTope);
    }

    /// <summary>
    /// Pooling is turned off, so each open creates a new physical connection and no session state
    /// is reused between queries. ApplicationName labels the session on the server.
    /// </summary>
    private string CadenaConexionEstudio() =>
        new SqlConnectionStringBuilder(ObtenerCadenaConexion()) { Pooling = false, ApplicationName = "SynoBex Studio" }.ConnectionString;

    /// <summary>
    /// Returns the SHA-256 digest of the UTF-8 bytes as 64 lowercase hex characters; null is hashed
    /// as an empty string.
    /// </summary>
    private static string Hash(string? s)
    {
        using var sha = SHA256.Create();
        return Convert.ToHexString(sha.ComputeHash(Encoding.UTF8.GetBytes(s ?? ""))).ToLowerInvariant();
    }

    // Delimita un nombre interpolado con corchetes ESCAPANDO el cierre: un
    // nombre normal no cambia, pero uno malicioso ("]; DROP TABLE x; --") ya no
    // puede romper el texto.
    private static string Bracket(string? s) => "[" + (s ?? "").Replace("]", "]]") + "]";

    /// <summary>
    /// Writes one audit entry for a validation result by delegating to AuditarAsync with the full
    /// SQL. The status code passed depends on ok, and a rejection adds its reason after the fixed
    /// prefix.
    /// </summary>
    public Task AuditarValidacionAsync(string sql, bool ok, string? razon, int? userId) =>
        AuditarAsync(null, userId, 0, false, ok ? 5 : 3, ok ? null : "Validación rechazada: " + razon, sql);

    /// Convierte el valor crudo de un parámetro a su tipo de dato; lo que no se
    /// puede convertir queda como DBNull.
    private static object ConvertirValor(byte dataType, string? raw)
    {
        // Each numeric code selects a parser, and any value that fails to parse becomes DBNull.
        // Code 1 uses int.TryParse with the current culture. Code 2 uses decimal with any number
        // style and the invariant culture, so "1,234.5" parses as 1234.5. Codes 3 and 4 use
        // DateTime with the invariant culture. Code 6 accepts "true" or "false" as bool. Any other
        // code passes the raw string through, or DBNull when it is null.
        switch (dataType)
        {
            case 1:
                return int.TryParse(raw, out var i) ? i : DBNull.Value;
            case 2:
                return decimal.TryParse(raw, NumberStyles.Any, CultureInfo.InvariantCulture, out var d) ? d : DBNull.Value;
            case 3:
            case 4:
                return DateTime.TryParse(raw, CultureInfo.InvariantCulture, DateTimeStyles.None, out var f) ? f : DBNull.Value;
            case 6:
                return bool.TryParse(raw, out var b) ? b : DBNull.Value;
            default:
                return (object?)raw ?? DBNull.Value;
        }
    }

    // ===========================================================================
    // Validación de la consulta
    // ===========================================================================

    /// Acepta solo UN lote con UNA instrucción SELECT, sin procedimientos del
    /// sistema, sin palabras vetadas, sin escritura y solo sobre objetos permitidos.
    public (bool Ok, string Mensaje) Validar(string sql)
    {
        if (string.IsNullOrWhiteSpace(sql)) return (false, "La consulta está vacía.");
        // The constructor flag turns on quoted identifiers, so double-quoted text is read as a
        // name and not as a string literal.
        var parser = new TSql160Parser(true);
        using var reader = new StringReader(sql);
        var fragment = parser.Parse(reader, out IList<ParseError> errores);
        // Only the first parse error is reported, even when there are several.
        if (errores.Count > 0) return (false, "Error de sintaxis: " + errores[0].Message);
        // The structural checks run in order: one batch, one statement, and that statement is a
        // SELECT. This means the tree visitors below only ever walk a single SELECT.
        if (fragment is not TSqlScript script || script.Batches.Count != 1)
            return (false, "Solo se permite un lote.");
        if (script.Batches[0].Statements.Count != 1)
            return (false, "Solo se permite una instrucción.");
        if (script.Batches[0].Statements[0] is not SelectStatement)
            return (false, "Solo se permite SELECT (se recibió " + script.Batches[0].Statements[0].GetType().Name + ").");
        // Scans every lexical token, including names inside comments and string literals. It
        // lowercases each token before testing it, so "SP_who" is rejected just like "sp_who".
        foreach (var token in script.ScriptTokenStream)
        {
            var t = (token.Text ?? string.Empty).ToLowerInvariant();
            if (t.StartsWith("xp_") || t.StartsWith("sp_") || ExcludePrefixes.Any(p => t.StartsWith(p, StringComparison.OrdinalIgnoreCase)))
                return (false, "Elemento no permitido: " + token.Text);
        }
        // The write check runs before the object check, so a query that both writes and touches a
        // disallowed object reports the write.
        var escritura = new DetectorEscrituraVisitor();
        script.Accept(escritura);
        if (escritura.Detectado)
            return (false, "La consulta no puede modificar datos (" + escritura.Nodo + ").");
        var objetos = new ValidadorObjetosVisitor();
        script.Accept(objetos);
        if (objetos.Error != null) return (false, objetos.Error);
        return (true, "OK");
    }

    /// <summary>
    /// Compares case-insensitively against "sys" and "INFORMATION_SCHEMA"; a null schema returns
    /// false.
    /// </summary>
    private static bool EsEsquemaSistema(string? esquema)
    {
        if (string.Equals(esquema, "sys", StringComparison.OrdinalIgnoreCase)) return true;
        return string.Equals(esquema, "INFORMATION_SCHEMA", StringComparison.OrdinalIgnoreCase);
    }
}
