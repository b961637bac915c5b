/*
 * Scores a prospect from 0 to 100, stores the score and its category on the prospect row, and
 * returns the reasons behind it. CalcularYGuardarAsync reads the prospect and the cached rule
 * catalog. It then scores with the catalog rules, or with a fixed heuristic when the catalog is
 * empty or cannot be read, before applying the overrides for closed stages. Catalog rules may read
 * activity, quote and inactivity counts from the CRM database, and the customer's invoice history
 * from the company database. The two bulk methods call CalcularYGuardarAsync once per prospect,
 * and each call opens its own connection.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Services.Crm;
using System.Globalization;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Modelos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;

public partial class LeadScoringService : ILeadScoringService
{
    /// <summary>
    /// Supplies every CRM connection, and its DatabaseName scopes the cached rule catalog per
    /// database.
    /// </summary>
    private readonly ICrmDbContext _db;
    // Opcional: da acceso a la BD de la empresa para leer el historial de
    // facturación del cliente ligado al prospecto (reglas EMPRESA_*).
    private readonly ICompanyContext? _company;

    /// <summary>
    /// Shared by ObtenerReglasAsync, which fills this entry, and InvalidarCacheReglas, which
    /// removes it, so both address the same cached catalog.
    /// </summary>
    public const string CacheKeyReglas = "scoring:reglas";

    /// <summary>Tipos de regla que entiende el motor de scoring.</summary>
    public static readonly IReadOnlyList<string> TiposSoportados = new[]
    {
        "SERVICE_TAGS",
        "RFC_FORMATO",
        "CP_REGIME",
        "NOMBRE_SIN_APELLIDOS",
        "INCREMENTO_MENSUAL",
        "ORIGEN_LEAD",
        "ETAPA",
        "ACTIVIDADES_RECIENTES",
        "COTIZACIONES",
        "DIAS_INACTIVO_ALTO",
        "EMPRESA_CORPORATIVO",
        "EMPRESA_GRANDE",
        "EMPRESA_SERVICIO",
        "EMPRESA_RECURRENTE",
    };

    /// <summary>
    /// The company context is optional; without it every EMPRESA_* rule sees billing data marked as
    /// not available and adds nothing.
    /// </summary>
    public LeadScoringService(ICrmDbContext db, ICompanyContext? company = null)
    {
        _db = db;
        _company = company;
    }

    // Invalidar la caché de reglas de scoring.
    public void InvalidarCacheReglas() => CrmCache.Invalidar(_db.DatabaseName, CacheKeyReglas);

    /// <summary>
    /// An unknown id returns a DTO carrying only the id, with no score and no database write.
    /// </summary>
    public async Task<LeadScoreDto> CalcularYGuardarAsync(int idProspecto)
    {
        using var c = _db.OpenConnection();
        var p = await c.QueryFirstOrDefaultAsync<dynamic>(
            "SELECT * FROM ProspectoCRM WHERE IdProspecto=@id", new { id = idProspecto });
        if (p is null) return new LeadScoreDto { IdProspecto = idProspecto };

        var reglas = await ObtenerReglasAsync(c);
        var razones = new List<string>();
        int score;

        // The three counting queries run here only for the heuristic; with rules,
        // CalcularConReglasAsync runs just the queries its rule types need.
        if (reglas.Count == 0)
        {
            // Sin catálogo de reglas: heurística por defecto.
            var act7 = await ContarActividadesAsync(c, idProspecto, 7);
            var cot = await ContarCotizacionesAsync(c, idProspecto);
            var dias = await DiasInactivoAsync(c, idProspecto);
            score = CalcularPorDefecto((object)p, act7, cot, dias, razones);
        }
        else
        {
            score = await CalcularConReglasAsync(c, idProspecto, (object)p, reglas, razones);
        }

        // Un prospecto cerrado tiene puntuación fija.
        string etapa = (string)p.Etapa ?? "";
        // The stage override runs after either scoring path, so a won or lost prospect ends at 100
        // or 0 whatever its rules added. The reasons those rules produced are kept, and the
        // override reason is appended after them.
        if (etapa == "PERDIDO")
        {
            score = 0;
            razones.Add("Prospecto perdido");
        }
        else if (etapa == "GANADO")
        {
            score = 100;
            razones.Add("Prospecto ganado");
        }

        // Rule points can push the sum past either end; for example, 130 is stored as 100 and -10
        // as 0.
        if (score < 0) score = 0;
        if (score > 100) score = 100;

        // Inclusive cutoffs: 75 and above is high, 45 to 74 is medium, and anything lower is low;
        // a score of 60 becomes Media.
        var categoria = score >= 75 ? CategoriaScoring.AltaProbabilidad
                      : score >= 45 ? CategoriaScoring.Media
                      : CategoriaScoring.Baja;

        await c.ExecuteAsync(
            "UPDATE ProspectoCRM SET LeadScore=@s, Categoria=@cat, FechaCalculoScore=SYSDATETIME() WHERE IdProspecto=@id",
            new { id = idProspecto, s = score, cat = categoria });

        return new LeadScoreDto { IdProspecto = idProspecto, Score = score, Categoria = categoria, Razones = razones };
    }

    /// <summary>
    /// Rescores every prospect, closed ones included. There is no catch, so the first failing
    /// prospect stops the run with an exception. The returned count covers only the prospects that
    /// finished.
    /// </summary>
    public async Task<int> RecalcularTodosAsync()
    {
        using var c = _db.OpenConnection();
        var ids = await c.QueryAsync<int>("SELECT IdProspecto FROM ProspectoCRM");
        int n = 0;
        foreach (var id in ids)
        {
            await CalcularYGuardarAsync(id);
            n++;
        }
        return n;
    }

    /// <summary>Recalcula los prospectos abiertos por lotes, paginando por IdProspecto (de la empresa indicada, o null = todas).</summary>
    public async Task<int> RecalcularAbiertosAsync(string? empresaId = null, CancellationToken ct = default)
    {
        // Keyset paging: each batch fetches ids greater than the last id of the previous batch, so
        // rows saved meanwhile do not shift later pages.
        int ultimoId = 0;
        int n = 0;
        while (!ct.IsCancellationRequested)
        {
            List<int> ids;
            // The paging connection is disposed before scoring starts, so no connection stays open
            // while the batch is processed.
            using (var c = _db.OpenConnection())
            {
                ids = (await c.QueryAsync<int>(
                    "SELECT TOP (@lote) IdProspecto FROM ProspectoCRM WHERE IdProspecto>@ultimoId AND ISNULL(Etapa,'') NOT IN ('GANADO','PERDIDO') AND (@empresaId IS NULL OR BaseDatosEmpresa = @empresaId) ORDER BY IdProspecto",
                    new { lote = 500, ultimoId, empresaId })).ToList();
            }
            if (ids.Count == 0) break;

            foreach (var id in ids)
            {
                // Cancellation is checked between prospects, so the current prospect always
                // finishes and then the outer loop exits.
                if (ct.IsCancellationRequested) break;
                try
                {
                    // n counts only successful saves; failures are swallowed and skipped.
                    await CalcularYGuardarAsync(id);
                    n++;
                }
                catch
                {
                    // Un prospecto con error no detiene el lote.
                }
            }

            ultimoId = ids[ids.Count - 1];
            // A batch shorter than the page size of 500 means no ids remain, which saves one empty
            // query.
            if (ids.Count < 500) break;
        }
        return n;
    }

    // ─────────────────────────────────────────────────────────────
    //  Scoring por reglas del catálogo
    // ─────────────────────────────────────────────────────────────

    private async Task<int> CalcularConReglasAsync(System.Data.IDbConnection c, int idProspecto, dynamic p,
        List<ReglaScoring> reglas, List<string> razones)
    {
        // The count fields stay null until a rule needs them, so each counting query runs at most
        // once per prospect even when several rules share a type.
        int score = 0;
        int? act = null;
        int? cot = null;
        int? dias = null;
        DatosFiscales? fiscal = null;

        // The company database is queried only when at least one EMPRESA rule exists, whatever
        // letter case its type uses.
        if (reglas.Any(r => r.Tipo.StartsWith("EMPRESA", StringComparison.OrdinalIgnoreCase)))
            fiscal = await ObtenerFiscalProspectoAsync((object)p, c, idProspecto);

        // Tipos escalonados: de cada grupo solo cuenta la regla de mayor umbral que se cumpla.
        var escalonados = new[] { "INCREMENTO_MENSUAL", "EMPRESA_GRANDE", "ACTIVIDADES_RECIENTES" };
        var aplicables = new List<ReglaScoring>();
        // Types are grouped in upper case, so differently cased entries of the same type fall into
        // one group.
        foreach (var g in reglas.GroupBy(r => r.Tipo.ToUpperInvariant()))
        {
            if (!escalonados.Contains(g.Key))
            {
                aplicables.AddRange(g);
                continue;
            }

            // Example: INCREMENTO_MENSUAL rules with thresholds 50000 (20 points) and 20000 (15
            // points), and an increment of 30000. The 50000 rule fails, the 20000 rule passes, and
            // the loop breaks, so only +15 is counted. If no rule in the group passes, the group
            // adds nothing.
            foreach (var r in g.OrderByDescending(x => UmbralRegla(x)).ToList())
            {
                if (await AplicaReglaAsync(c, idProspecto, (object)p, r, fiscal))
                {
                    aplicables.Add(r);
                    break;
                }
            }
        }

        // Every surviving rule is checked again by its own case below. A rule type missing from
        // this switch contributes no points.
        foreach (var r in aplicables)
        {
            int pts = r.Puntos;
            switch (r.Tipo.ToUpperInvariant())
            {
                // The four data-completeness rules only test that the field is not blank; their
                // names imply no format check.
                case "SERVICE_TAGS":
                    if (!string.IsNullOrWhiteSpace((string)p.ServiceTags)) Sumar(ref score, pts, r.Nombre, razones);
                    break;
                case "RFC_FORMATO":
                    if (!string.IsNullOrWhiteSpace((string)p.Rfc)) Sumar(ref score, pts, r.Nombre, razones);
                    break;
                case "CP_REGIME":
                    if (!string.IsNullOrWhiteSpace((string)p.RazonSocial)) Sumar(ref score, pts, r.Nombre, razones);
                    break;
                case "NOMBRE_SIN_APELLIDOS":
                    if (!string.IsNullOrWhiteSpace((string)p.Contacto)) Sumar(ref score, pts, r.Nombre, razones);
                    break;
                case "INCREMENTO_MENSUAL":
                {
                    decimal? incremento = (decimal?)p.IncrementoMensual;
                    // A null increment never scores, and a blank or unparseable parameter becomes
                    // a threshold of 0.
                    if (incremento.HasValue && incremento.Value >= ParseDecimal(r.Parametro, 0))
                        Sumar(ref score, pts, r.Nombre, razones);
                    break;
                }
                case "ORIGEN_LEAD":
                    // Only the prospect's origin is trimmed. The match against the parameter is
                    // exact and case-sensitive, so "web" does not match a parameter of "WEB".
                    if (((string)p.CORIGENLEAD ?? "").Trim() == r.Parametro) Sumar(ref score, pts, r.Nombre, razones);
                    break;
                case "ETAPA":
                {
                    var n = ((string)p.Etapa ?? "").Trim();
                    // Unlike the origin rule, the stage compare trims both sides and ignores case;
                    // a blank parameter never matches.
                    if (!string.IsNullOrWhiteSpace(r.Parametro) && n.Equals(r.Parametro.Trim(), StringComparison.OrdinalIgnoreCase))
                        Sumar(ref score, pts, r.Nombre, razones);
                    break;
                }
                case "ACTIVIDADES_RECIENTES":
                    // The points are added without a test because AplicaReglaAsync already kept
                    // only the highest passing threshold. The count shown is taken over the day
                    // window of this surviving rule.
                    act ??= await ContarActividadesAsync(c, idProspecto, (int)PrimerDecimal(r.Parametro));
                    Sumar(ref score, pts, $"{r.Nombre} ({act})", razones);
                    break;
                case "COTIZACIONES":
                    cot ??= await ContarCotizacionesAsync(c, idProspecto);
                    // Only whether any quote exists matters; one quote or twenty earn the same
                    // points.
                    if (cot.Value >= 1) Sumar(ref score, pts, $"{r.Nombre} ({cot})", razones);
                    break;
                case "DIAS_INACTIVO_ALTO":
                    dias ??= await DiasInactivoAsync(c, idProspecto);
                    // The comparison is strict and defaults to 365 days, so exactly 365 days of
                    // inactivity does not trigger the rule. This rule type would typically carry
                    // negative points.
                    if (dias.Value > ParseDecimal(r.Parametro, 365)) Sumar(ref score, pts, $"{r.Nombre} ({dias} días)", razones);
                    break;
                case "EMPRESA_CORPORATIVO":
                    // Any invoice at all satisfies this rule once the billing data was read.
                    if (fiscal is not null && fiscal.Disponible && fiscal.Unidades > 0)
                        Sumar(ref score, pts, $"{r.Nombre} ({fiscal.Unidades} documentos)", razones);
                    break;
                case "EMPRESA_GRANDE":
                    if (fiscal is not null && fiscal.Disponible && fiscal.ValorAjustado >= ParseDecimal(r.Parametro, 0))
                        Sumar(ref score, pts, $"{r.Nombre} (valor {fiscal.ValorAjustado:0.0})", razones);
                    break;
                case "EMPRESA_SERVICIO":
                    // A customer invoiced 30 days ago meets a blank parameter's default of 90
                    // days. When the data is not available, the rule is skipped before its default
                    // of 9999 days is compared.
                    if (fiscal is not null && fiscal.Disponible && fiscal.DiasDesdeUltima <= ParseDecimal(r.Parametro, 90))
                        Sumar(ref score, pts, $"{r.Nombre} (hace {fiscal.DiasDesdeUltima} días)", razones);
                    break;
                case "EMPRESA_RECURRENTE":
                    if (fiscal is not null && fiscal.Disponible && fiscal.ValorPromedio >= ParseDecimal(r.Parametro, 0))
                        Sumar(ref score, pts, $"{r.Nombre} (promedio {fiscal.ValorPromedio:0.0})", razones);
                    break;
            }
        }

        return score;
    }

    /// <summary>
    /// Determina si una regla de un tipo escalonado se cumple para el prospecto.
    /// Los demás tipos siempre aplican.
    /// </summary>
    private static async Task<bool> AplicaReglaAsync(System.Data.IDbConnection c, int idProspecto, dynamic p,
        ReglaScoring r, DatosFiscales? fiscal)
    {
        // This switch must test the same conditions as the matching cases in
        // CalcularConReglasAsync, or a threshold chosen here could fail there.
        switch (r.Tipo.ToUpperInvariant())
        {
            case "INCREMENTO_MENSUAL":
                decimal? incremento = (decimal?)p.IncrementoMensual;
                return incremento.HasValue && incremento.Value >= ParseDecimal(r.Parametro, 0);
            case "EMPRESA_GRANDE":
                return fiscal is not null && fiscal.Disponible && fiscal.ValorAjustado >= ParseDecimal(r.Parametro, 0);
            case "ACTIVIDADES_RECIENTES":
                // The parameter reads as days;minimum. For example, "14;3" counts activity over 14
                // days and passes at 3 or more. Each rule tested runs its own count query.
                return await ContarActividadesAsync(c, idProspecto, (int)PrimerDecimal(r.Parametro)) >= SegundoDecimal(r.Parametro);
            default:
                return true;
        }
    }

    // ─────────────────────────────────────────────────────────────
    //  Heurística por defecto (sin catálogo de reglas)
    // ─────────────────────────────────────────────────────────────

    private static int CalcularPorDefecto(dynamic p, int actividades7d, int cotizaciones, int diasInactivo, List<string> razones)
    {
        // The most a prospect can reach is 95: 35 for the four filled fields, 20 for the
        // increment, 15 for origin, 15 for activity and 10 for quotes. The least is -10, which the
        // caller stores as 0.
        int score = 0;

        if (!string.IsNullOrWhiteSpace((string)p.ServiceTags))
        {
            score += 10;
            razones.Add("Tiene etiquetas de servicio");
        }
        if (!string.IsNullOrWhiteSpace((string)p.Rfc))
        {
            score += 10;
            razones.Add("Tiene RFC");
        }
        if (!string.IsNullOrWhiteSpace((string)p.RazonSocial))
        {
            score += 5;
            razones.Add("Tiene razón social");
        }
        if (!string.IsNullOrWhiteSpace((string)p.Contacto))
        {
            score += 10;
            razones.Add("Tiene contacto");
        }

        decimal? incremento = (decimal?)p.IncrementoMensual;
        if (incremento.HasValue)
        {
            // The tiers are tested from the top down, so only one applies; an increment below
            // 5000, or a null one, adds nothing.
            if (incremento.Value >= 50000m)
            {
                score += 20;
                razones.Add("Incremento mensual alto");
            }
            else if (incremento.Value >= 20000m)
            {
                score += 15;
                razones.Add("Incremento mensual medio");
            }
            else if (incremento.Value >= 5000m)
            {
                score += 8;
                razones.Add("Incremento mensual bajo");
            }
        }

        // Origins other than these three add nothing, and the letter case is ignored.
        var origen = (string)p.CORIGENLEAD ?? "";
        if (origen.Equals("REFERIDO", StringComparison.OrdinalIgnoreCase))
        {
            score += 15;
            razones.Add("Origen: referido");
        }
        else if (origen.Equals("WEB", StringComparison.OrdinalIgnoreCase))
        {
            score += 8;
            razones.Add("Origen: web");
        }
        else if (origen.Equals("EVENTO", StringComparison.OrdinalIgnoreCase))
        {
            score += 10;
            razones.Add("Origen: evento");
        }

        if (actividades7d >= 3)
        {
            score += 15;
            razones.Add($"Actividad alta ({actividades7d} en 7 días)");
        }
        else if (actividades7d >= 1)
        {
            score += 8;
            razones.Add($"Actividad reciente ({actividades7d} en 7 días)");
        }

        if (cotizaciones >= 1)
        {
            score += 10;
            razones.Add($"Tiene cotizaciones ({cotizaciones})");
        }

        // This is the only deduction in the heuristic, and it needs more than a full year without
        // activity.
        if (diasInactivo > 365)
        {
            score -= 10;
            razones.Add($"Inactivo ({diasInactivo} días)");
        }

        return score;
    }

    // ─────────────────────────────────────────────────────────────
    //  Datos de facturación del cliente ligado al prospecto
    // ─────────────────────────────────────────────────────────────

    private sealed class DatosFiscales
    {
        /// <summary>
        /// Set only when a billing summary row was read; every EMPRESA rule checks it before
        /// reading any other field.
        /// </summary>
        public bool Disponible { get; set; }
        public int Unidades { get; set; }
        public decimal ValorAjustado { get; set; }
        public decimal ValorPromedio { get; set; }
        /// <summary>
        /// Stays 9999 whenever no invoice row was read.
        /// </summary>
        public int DiasDesdeUltima { get; set; } = 9999;
    }

    /// <summary>
    /// Lee el historial de facturación del cliente del prospecto en la BD de la empresa.
    /// Si no hay contexto de empresa, cliente ligado o datos, devuelve datos no disponibles.
    /// </summary>
    private async Task<DatosFiscales> ObtenerFiscalProspectoAsync(dynamic p, System.Data.IDbConnection c, int idProspecto)
    {
        var fiscal = new DatosFiscales();
        // An object returned early keeps Disponible false, so the caller can treat every failed
        // path alike.
        if (_company is null) return fiscal;

        int? beid = null;
        try
        {
            // Any failure reading the link on the dynamic row leaves beid null, as does an empty
            // value.
            beid = (int?)p.IdClienteErp;
        }
        catch
        {
        }
        // Zero or a negative id counts as no linked customer.
        if (!beid.HasValue || beid.Value <= 0) return fiscal;

        string? baseDatos = null;
        // The database name is looked up on the prospect only when no current company is set.
        // Otherwise baseDatos stays null when the connection string is requested.
        if (string.IsNullOrEmpty(_company.EmpresaActual))
        {
            try
            {
                baseDatos = await c.ExecuteScalarAsync<string>(
                    "SELECT BaseDatosEmpresa FROM ProspectoCRM WHERE IdProspecto=@id", new { id = idProspecto });
            }
            catch
            {
            }
            if (string.IsNullOrWhiteSpace(baseDatos)) return fiscal;
        }

        try
        {
            using var db = new Microsoft.Data.SqlClient.SqlConnection(_company.GetConnectionStringFor(baseDatos));
            await db.OpenAsync();

            // The name of the customer column in Facturas is looked up once and cached per
            // database, falling back to IdCliente when neither candidate exists. The name is then
            // written straight into the query text, while the customer id travels as a parameter.
            var columna = await CrmCache.GetOrAddMetadataAsync<string>(db.Database, "ColumnaClienteFacturas",
                async () => await db.QueryFirstOrDefaultAsync<string>(
                    "SELECT TOP 1 name FROM sys.columns WHERE object_id = OBJECT_ID(N'Facturas') AND name IN (N'IdCliente', N'IdClienteErp') ORDER BY column_id"))
                ?? "IdCliente";

            // With GROUP BY and no invoices the query returns no row, so a customer without
            // invoices stays not available rather than being read as zeros.
            var fila = await db.QueryFirstOrDefaultAsync<dynamic>(
                $"SELECT COUNT(1) AS Unidades, COALESCE(SUM(Total),0) AS ValorAjustado, COALESCE(AVG(Total),0) AS ValorPromedio, DATEDIFF(DAY,MAX(Fecha),SYSDATETIME()) AS DiasDesdeUltima FROM Facturas WHERE {columna}=@beid GROUP BY {columna}",
                new { beid = beid.Value });

            if (fila != null)
            {
                fiscal.Disponible = true;
                fiscal.Unidades = (int)fila.Unidades;
                fiscal.ValorAjustado = (decimal)fila.ValorAjustado;
                fiscal.ValorPromedio = (decimal)fila.ValorPromedio;
                fiscal.DiasDesdeUltima = (int)fila.DiasDesdeUltima;
            }
        }
        catch
        {
            // Any connection or query error, including a row cast failing, leaves the billing data
            // marked as not available, so scoring continues without it.
            fiscal.Disponible = false;
        }

        return fiscal;
    }

    // ─────────────────────────────────────────────────────────────
    //  Consultas y helpers
    // ─────────────────────────────────────────────────────────────

    private sealed class ReglaScoring
    {
        /// <summary>
        /// Filled from CatScoringLead columns of the same names. Parametro means different things
        /// per type: a threshold, an origin, a stage, or days;minimum.
        /// </summary>
        public string Codigo { get; set; } = "";
        public string Nombre { get; set; } = "";
        public string Tipo { get; set; } = "";
        public string? Parametro { get; set; }
        public int Puntos { get; set; }
    }

    private async Task<List<ReglaScoring>> ObtenerReglasAsync(System.Data.IDbConnection c)
    {
        try
        {
            // A null cache result or any failure yields an empty list, and an empty list sends the
            // caller to the heuristic.
            return await CrmCache.GetOrAddCatalogoAsync<List<ReglaScoring>>(_db.DatabaseName, CacheKeyReglas,
                       async () => (await c.QueryAsync<ReglaScoring>("SELECT * FROM CatScoringLead")).ToList())
                   ?? new List<ReglaScoring>();
        }
        catch
        {
            return new List<ReglaScoring>();
        }
    }

    /// <summary>
    /// The window counts back from the current UTC time; with dias 7, only activities created
    /// within the last seven days count.
    /// </summary>
    private static Task<int> ContarActividadesAsync(System.Data.IDbConnection c, int id, int dias = 7)
        => c.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM ActividadCRM WHERE Lead=@id AND FechaCreacion>=DATEADD(DAY,-@dias,SYSUTCDATETIME())",
            new { id, dias });

    private static Task<int> ContarCotizacionesAsync(System.Data.IDbConnection c, int id)
        => c.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM Cotizaciones WHERE Lead=@id", new { id });

    // Días desde la última actividad (o desde la última modificación del lead si no hay actividades).
    private static Task<int> DiasInactivoAsync(System.Data.IDbConnection c, int id)
        => c.ExecuteScalarAsync<int>(
            "SELECT COALESCE(DATEDIFF(DAY,MAX(FechaCreacion),SYSDATETIME()),(SELECT DATEDIFF(DAY,FechaUltimaMod,SYSDATETIME()) FROM ProspectoCRM WHERE IdProspecto=@id)) FROM ActividadCRM WHERE Lead=@id",
            new { id });

    /// <summary>Umbral por el que se ordenan las reglas de un tipo escalonado.</summary>
    private static decimal UmbralRegla(ReglaScoring r)
    {
        // Activity rules are ranked by their minimum count, the second value, not by their day
        // window.
        if (r.Tipo.Equals("ACTIVIDADES_RECIENTES", StringComparison.OrdinalIgnoreCase))
            return SegundoDecimal(r.Parametro);
        return ParseDecimal(r.Parametro, 0);
    }

    /// <summary>Primer valor del parámetro separado por ';' (por defecto 7).</summary>
    private static decimal PrimerDecimal(string? s)
    {
        // Split always returns at least one element, so null, blank or unparseable input resolves
        // to 7; "14;2" gives 14.
        var partes = (s ?? "").Split(';');
        return ParseDecimal(partes.Length > 0 ? partes[0] : null, 7m);
    }

    /// <summary>Segundo valor del parámetro separado por ';' (por defecto 1).</summary>
    private static decimal SegundoDecimal(string? s)
    {
        var partes = (s ?? "").Split(';');
        // "7" or a missing second value gives 1, and "7;abc" also falls back to 1.
        if (partes.Length <= 1) return 1m;
        return ParseDecimal(partes[1], 1m);
    }

    private static void Sumar(ref int score, int pts, string nombre, List<string> razones)
    {
        score += pts;
        // Negative points already carry their sign, so a reason reads like "+15 Referido" or "-10
        // Inactivo".
        razones.Add($"{(pts >= 0 ? "+" : "")}{pts} {nombre}");
    }

    /// <summary>
    /// NumberStyles.Any under the invariant culture also accepts thousands separators, so "20,000"
    /// parses as 20000; text that cannot be parsed returns the default.
    /// </summary>
    private static decimal ParseDecimal(string? s, decimal porDefecto = 0)
        => decimal.TryParse((s ?? "").Trim(), NumberStyles.Any, CultureInfo.InvariantCulture, out var d) ? d : porDefecto;
}
