/*
 * Joins the pieces of the report studio. The pieces come from three generations and name the same
 * helper differently (Cs/CadenaConexionEmpresa/CadenaConexionSistema for the company connection, LeerCelda and
 * ColValueWindowsAsync for LeerValorAsync, RegistrarLog/RegistrarEjecucionAsync for AuditarAsync,
 * ...): each such name is joined here to the member that does the work. The members the controller
 * and EstudioIaServicio call and no piece declares are written from those callers.
 * TablasPrincipales and the blocked function and hint lists (FuncionesSistemaProhibidas, HintsProhibidos) are not in the source:
 * they stay empty.
 */
using System.Collections.Concurrent;
using System.Text.RegularExpressions;
using Dapper;
using Microsoft.Data.SqlClient;
using Microsoft.SqlServer.TransactSql.ScriptDom;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public partial class EnlaceStudioReportService
{
    public partial class CatalogoFuente
    {
        /// <summary>
        /// Routes every alias to one implementing member, so a change of behaviour belongs in the
        /// target (ObtenerCadenaConexion, AcotarFilas, AcotarTimeout, ConvertirValor,
        /// LeerValorAsync, AuditarAsync and others), not in the alias. The public entry points near
        /// the end adapt the caller's shapes before delegating: a null argument map becomes empty,
        /// and preview seconds become milliseconds. EliminarAsync and GenerarDescripcionesAsync do
        /// their own work. Two T-SQL syntax-tree visitors check a parsed script: one flags
        /// statements that write, the other combines the object checks with detection of names that
        /// reach another database. The static fields are shared by every instance of the service.
        /// </summary>
        private string? _label;
        public string TableName { get => Fuente; set => Fuente = value; }
        public string Description { get => Descripcion; set => Descripcion = value; }
        public string Category { get => Categoria; set => Categoria = value; }
        /// <summary>
        /// The getter falls back to Fuente while no label has been set, and assigning null brings
        /// that fallback back.
        /// </summary>
        public string? Label { get => _label ?? Fuente; set => _label = value; }
        public string? CampoNombres { get; set; }
        public string? SinonimoNombres { get; set; }
        public string? AliasNombres { get; set; }
        public string? CampoGrupoNombres { get; set; }
        public string? MetricaNombres { get; set; }
    }

    public partial class EstadoCatalogo
    {
        public EstadoCatalogo() { }

        /// <summary>
        /// ConDescripcion is derived rather than passed, so it always equals total minus faltantes:
        /// 40 sources with 12 missing give 28.
        /// </summary>
        public EstadoCatalogo(int total, int faltantes, DateTime? ultimaValidacion, List<string> fuentesFaltantes)
        {
            Total = total;
            Faltantes = faltantes;
            ConDescripcion = total - faltantes;
            UltimaValidacion = ultimaValidacion;
            FuentesFaltantes = fuentesFaltantes;
        }

        public DateTime? UltimaValidacion { get; set; }
        public List<string> FuentesFaltantes { get; set; } = new();
    }

    public partial class ResultadoReporte
    {
        /// <summary>
        /// Equivalent to Error, so a rejected call and a failed run produce results of the same
        /// shape.
        /// </summary>
        public static ResultadoReporte Llamado(string m) => Error(m);
    }

    private sealed class ReporteRow
    {
        public int ReportId { get; set; }
        public string Nombre { get; set; } = "";
        public object? DBConnectionIndex { get; set; }
        public object? Framework { get; set; }
        public string SourceText { get; set; } = "";
        public int TimeoutMs { get; set; }
        public int MaxRows { get; set; }
    }

    private sealed class RequiereEsquemaPersonalizadoException : Exception
    {
        public RequiereEsquemaPersonalizadoException() : base(MsgSinMigracion) { }
    }

    private sealed class EjecucionReporteException : Exception { }

    private sealed class ValidacionFallida : Exception { }

    private sealed partial class DetectorExternoVisitor
    {
        public bool Detectado;
        public string? Objeto;
    }

    /// <summary>Rejects what writes: INSERT/UPDATE/DELETE/MERGE, SELECT ... INTO and EXEC.</summary>
    private sealed class DetectorEscrituraVisitor : TSqlFragmentVisitor
    {
        public bool Detectado;
        public string? Nodo;

        /// <summary>
        /// Only the first offending node is recorded; later matches keep Detectado true but leave
        /// Nodo unchanged.
        /// </summary>
        private void Marcar(TSqlFragment n) { if (!Detectado) { Detectado = true; Nodo = n.GetType().Name; } }

        /// <summary>
        /// Each override calls base.Visit, so the walk continues into child fragments after a
        /// match. A write nested inside a query is still reached, although only the first one found
        /// is named.
        /// </summary>
        public override void Visit(DataModificationSpecification node) { Marcar(node); base.Visit(node); }
        public override void Visit(ExecuteSpecification node) { Marcar(node); base.Visit(node); }
        /// <summary>
        /// A SELECT counts only when it has an INTO target, because that form creates a table.
        /// </summary>
        public override void Visit(SelectStatement node) { if (node.Into != null) Marcar(node); base.Visit(node); }
    }

    /// <summary>The object checks of CustomVisitor, then names that reach another database or server (DetectorExternoVisitor).</summary>
    private sealed class ValidadorObjetosVisitor : TSqlFragmentVisitor
    {
        private readonly CustomVisitor _objetos = new();
        private readonly DetectorExternoVisitor _externos = new();

        /// <summary>
        /// An object violation takes priority. The cross-database message appears only when
        /// CustomVisitor found nothing, and Error is null when both checks pass.
        /// </summary>
        public string? Error => _objetos.Violation
            ?? (_externos.Detectado ? "No se permite consultar otra base de datos o servidor: '" + _externos.Objeto + "'." : null);

        /// <summary>
        /// This override does not call the base method, so this visitor does not descend itself;
        /// the two inner visitors each walk the whole script. The checks run only when it is
        /// accepted on a TSqlScript.
        /// </summary>
        public override void ExplicitVisit(TSqlScript node)
        {
            node.Accept(_objetos);
            node.Accept(_externos);
        }
    }

    /// <summary>
    /// These statics belong to the type and are shared by every service instance and request, so
    /// the concurrent dictionary is the one fit for parallel access.
    /// </summary>
    private static readonly ConcurrentDictionary<string, DateTime> _esquemaVerificado = new();
    /// <summary>
    /// Reads go through CatalogoDisponible. EnriquecerRecomendacionesAsync and CambiarEstadoAsync
    /// return early while it is false.
    /// </summary>
    private static bool _catalogoDisponible = true;
    private static readonly List<string> TablasPrincipales = new();
    private static readonly HashSet<string> FuncionesSistemaProhibidas = new(StringComparer.OrdinalIgnoreCase);
    private static readonly HashSet<TableHintKind> HintsProhibidos = new();
    /// <summary>
    /// Built with the default comparer, so membership is case-sensitive: "LIKE" matches and "like"
    /// does not.
    /// </summary>
    private static readonly HashSet<string> OperadoresSql = new() { "=", "<>", "!=", ">", ">=", "<", "<=", "LIKE", "NOT LIKE" };
    internal const int CatalogoCompactoMax = 16;

    private ILogger _logger => _log;
    private ILogger RegistroLog => _log;
    private bool CatalogoDisponible => _catalogoDisponible;

    private static bool IsBlockedSchema(string? esquema) => EsEsquemaSistema(esquema);

    private string Cs() => ObtenerCadenaConexion();
    private string CadenaConexionEmpresa() => ObtenerCadenaConexion();
    private string CadenaConexionSistema() => ObtenerCadenaConexion();
    private string ConexionEnlaceStudioConfigurada() => ObtenerCadenaConexion();
    private string ConexionEsquemaPersonalizado() => CadenaConexionEstudio();
    private Task<SqlConnection> AbrirConexionAsync() => AbrirEsquemaPersonalizadoAsync();
    private Task<SqlConnection> AbrirConexionAlmacenAsync() => AbrirEsquemaPersonalizadoAsync();

    private static int MaximoFilasConfigurado(int v) => AcotarFilas(v);
    /// <summary>
    /// A null limit is passed on as 0, so AcotarFilas alone decides what an unset row limit
    /// becomes.
    /// </summary>
    private static int FilasMaximas(int? v) => AcotarFilas(v ?? 0);
    private static int TimeoutConfigurado(int v) => AcotarTimeout(v);
    private static int ParseTimeoutMs(int v) => AcotarTimeout(v);
    private static int TimeoutAcotado(int v) => AcotarTimeout(v);

    private static object ConvertirArgumento(byte dataType, string? raw) => ConvertirValor(dataType, raw);
    private static object WindowsAdoNetProvider(byte dataType, string? raw) => ConvertirValor(dataType, raw);
    private static Task<object?> LeerCelda(SqlDataReader rd, int i) => LeerValorAsync(rd, i);
    private static Task<object?> ColValueWindowsAsync(SqlDataReader rd, int i) => LeerValorAsync(rd, i);

    private static string CalcularHashSql(string s) => Hash(s);
    /// <summary>
    /// Keeps at most the first 500 characters. A 1200-character statement is cut to 500; null stays
    /// null.
    /// </summary>
    private static string? FragmentoSql(string? s) => s == null ? null : s.Length > 500 ? s[..500] : s;

    /// <summary>
    /// The numbers are SQL Server error codes: -2 is the client timeout, 229 and 230 are permission
    /// denials, and 207 and 208 are unknown column and unknown object. Any other code is echoed, so
    /// error 547 reads "...(error SQL 547)."
    /// </summary>
    private static string MensajeErrorSql(SqlException ex) => ex.Number switch
    {
        -2 => "La consulta excedió el tiempo de espera.",
        229 or 230 => "Sin permiso para leer alguno de los objetos de la consulta.",
        207 => "La consulta nombra una columna que no existe.",
        208 => "La consulta nombra una tabla o vista que no existe.",
        _ => "No se pudo ejecutar el reporte (error SQL " + ex.Number + ")."
    };
    private static string MensajeSqlUsuario(SqlException ex) => MensajeErrorSql(ex);

    /// <summary>
    /// All three audit aliases move sqlText from last to first, and overload resolution then picks
    /// the AuditarAsync that takes the text first.
    /// </summary>
    private Task AuditarAsync(int? reportId, int? userId, int rows, bool trunc, int status, string? error, string? sqlText) =>
        AuditarAsync(sqlText, reportId, userId, rows, trunc, status, error);
    private Task RegistrarLog(int? reportId, int? userId, int rows, bool trunc, int status, string? error, string? sqlText) =>
        AuditarAsync(sqlText, reportId, userId, rows, trunc, status, error);
    private Task RegistrarEjecucionAsync(int? reportId, int? userId, int rows, bool trunc, int status, string? error, string? sqlText) =>
        AuditarAsync(sqlText, reportId, userId, rows, trunc, status, error);

    private static ResultadoReporte ResultadoRechazado(string m) => ResultadoReporte.Error(m);
    private Task<DefinicionReporte?> ResolverFuente(string appKey) => ObtenerReportePorAppKeyAsync(appKey);
    private Task<List<CatalogoFuente>> CatalogoFuentes(bool soloHabilitadasConDesc) => ListarCatalogoAsync(soloHabilitadasConDesc);
    private Task<List<CatalogoFuente>> ObtenerCatalogo(bool soloHabilitadasConDesc) => ListarCatalogoAsync(soloHabilitadasConDesc);
    private static string[] Tokens(string? prompt) => TokenizarPrompt(prompt);
    private static int Score(CatalogoFuente c, string[] tokens) => Afinidad(c, tokens);

    /// <summary>A source is a table or view name, bare or schema-qualified, that is neither a system
    /// schema nor one of the hidden or excluded tables.</summary>
    private static bool FuenteValidaPublica(string? fuente)
    {
        // Allows one identifier or two joined by a dot. "dbo.Clientes" passes, while "a.b.c", "1x"
        // and "x y" fail before any lookup.
        if (string.IsNullOrWhiteSpace(fuente) || !Regex.IsMatch(fuente, @"^[A-Za-z_][A-Za-z0-9_]*(\.[A-Za-z_][A-Za-z0-9_]*)?$")) return false;
        var partes = fuente.Split('.');
        // The hidden-name and prefix checks test only the last part, so "ventas.Clientes" and
        // "Clientes" are judged alike.
        var tabla = partes[^1];
        // The schema is checked only when one is given, and it is rejected when EsEsquemaSistema
        // accepts it.
        if (partes.Length == 2 && EsEsquemaSistema(partes[0])) return false;
        return !HiddenNames.Contains(tabla) && !ExcludePrefixes.Any(p => tabla.StartsWith(p, StringComparison.OrdinalIgnoreCase));
    }

    /// <summary>Brackets each part of a (schema-qualified) name.</summary>
    private static string Q(string nombre) => string.Join(".", nombre.Split('.').Select(Bracket));

    internal static string ExtraerSql(string raw)
    {
        // Takes the first fenced block, tagged sql or not; without a fence the whole text is used.
        // A null input becomes "".
        var m = Regex.Match(raw ?? "", @"```(?:sql)?\s*(.*?)```", RegexOptions.Singleline | RegexOptions.IgnoreCase);
        // TrimEnd removes every trailing semicolon, and the next Trim removes the space left
        // before them. For example, "```sql\nSELECT 1;\n```" yields "SELECT 1".
        return (m.Success ? m.Groups[1].Value : raw ?? "").Trim().TrimEnd(';').Trim();
    }

    // ===== Llamadas del controlador y de EstudioIaServicio =====

    public Task<List<ReporteResumen>> ListarAsync() => ListarReportesAsync();

    /// <summary>
    /// Copies the arguments into a new map, so the callee can change values without touching the
    /// caller's map. The copy uses the default case-sensitive comparer, whatever comparer the
    /// caller used.
    /// </summary>
    public Task<ResultadoReporte> EjecutarAsync(string appKey, Dictionary<string, string>? args, int? userId) =>
        EjecutarPorNombre(appKey, userId, new Dictionary<string, string?>(args ?? new Dictionary<string, string>()));

    /// <summary>
    /// The service works in milliseconds, so a 30-second preview becomes 30000.
    /// </summary>
    public Task<ResultadoReporte> PreviewAsync(string sourceText, List<Parametro>? pars, Dictionary<string, string> args, int maxRows, int timeoutSegundos, int? userId) =>
        EjecutarReporteAsync(sourceText, userId, maxRows, timeoutSegundos * 1000, pars, args);

    public Task<object?> ObtenerDefinicionAsync(string appKey) => ObtenerReporteAsync(appKey);

    public Task<(bool ok, string msg, string appKey)> GuardarAsync(GuardarReporteDto dto, int? userId) => GuardarReporteAsync(dto, userId);

    /// <summary>Deletes the report of appKey with its columns and parameters.</summary>
    public async Task<bool> EliminarAsync(string appKey)
    {
        // A blank key returns false without opening a connection.
        if (string.IsNullOrWhiteSpace(appKey)) return false;
        using var con = new SqlConnection(ConexionEnlaceStudioConfigurada());
        await con.OpenAsync();
        using var tx = con.BeginTransaction();
        var id = await con.QueryFirstOrDefaultAsync<int?>("SELECT TOP 1 ReportId FROM dbo.EnlaceStudioReport WHERE AppKey = @appKey", new { appKey }, tx);
        // When no report matches, the method returns without committing, and disposing the
        // transaction discards it.
        if (id == null) return false;
        // Columns and parameters are deleted before the header they point to, all in one
        // transaction, so a failure leaves the report intact.
        await con.ExecuteAsync("DELETE FROM dbo.EnlaceStudioReportColumn WHERE ReportId = @id", new { id }, tx);
        await con.ExecuteAsync("DELETE FROM dbo.EnlaceStudioReportParameter WHERE ReportId = @id", new { id }, tx);
        var n = await con.ExecuteAsync("DELETE FROM dbo.EnlaceStudioReport WHERE ReportId = @id", new { id }, tx);
        tx.Commit();
        // True only when the header row itself was deleted.
        return n > 0;
    }

    public Task<List<object>> ListarFuentesAsync(string? q) => BuscarObjetosAsync(q);

    public Task<List<ColumnaInfo>> ColumnasDeFuenteAsync(string fuente) => ListarColumnas(fuente);

    public Task<(bool Ok, string Mensaje, string Sql, List<Parametro> Parametros)> ConstruirAsync(ConstruirReporteDto m) => ConstruirReporte(m);

    public Task<List<string>> NombresFuentesAsync(int max) => ListarTablasAsync(max);

    /// <summary>Writes the missing source descriptions with the AI; reports how many were written
    /// and how many are still missing.</summary>
    public async Task<(int generadas, int restantes, string? error)> GenerarDescripcionesAsync(IAIService ai, int max, int? userId)
    {
        var (_, enriquecidos, error) = await EnriquecerRecomendacionesAsync(ai, max, userId);
        // The state is read after enrichment, so the remaining count already reflects the
        // descriptions just written.
        var estado = await ObtenerEstado();
        // The error from enrichment is null whenever at least one source was evaluated.
        return (enriquecidos, estado.Faltantes, error);
    }
}
