/*
 * Recipe-book web API under api/recetario. It serves summary cards, an .xlsx importer for recipes,
 * menus and ingredient lines, the ingredient catalogue (edits, substitutes, supplier prices,
 * suggestions), article search, plants and their managers, weekly menus and recipe maintenance.
 * Each action opens its own connection through Db() and first checks through ReceUtil that the
 * tables it needs exist, answering 503 through SinTabla or Extra.Sql when one is missing. Menu
 * persistence is handed to RecetarioMenus and the change log to RecetarioAudit. Multi-step writes
 * run inside a ReceUtil.BeginScopeAsync scope and commit only after every step has run.
 * ArgumentException becomes 400 where it is caught, and any other exception is logged and answered
 * with a generic 500.
 */
using System;
using System.IO;
using MiniExcelLibs;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using System.Linq;
using System.Collections.Generic;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario.Conexiones;
using SynoBex.Modulos.Compras.Servicios.Recetario;
using EnlaceComercialPro.Modulos.Compras.Modelos;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    /// <summary>
    /// Recetario: importador de recetas, dimensiones y estructura de grupos, y el árbol de
    /// insumos (grupo→submenú→insumo). Cambios de datos en bodega CON bitácora de auditoría.
    /// Reusa RecetarioMotor (resolución) y RecetarioAudit (bitácora).
    /// </summary>
    [ApiController]
    [Route("api/recetario")]
    [Authorize(Policy = "Interno")]
    [RequiresPermission("ComprasFlujo.Recetario")]
    public partial class RecetarioController : ControllerBase
    {
        /// <summary>
        /// Connection-string accessor; Db() reads its Current value on every call, so each request
        /// uses whatever connection string is current at that moment.
        /// </summary>
        private readonly IConnectionStringAccessor _cs;
        private readonly ILogger<RecetarioController> _log;
        /// <summary>
        /// Generic text returned with every 500 so exception details stay in the log and never
        /// reach the client.
        /// </summary>
        private const string MsgError = "Ocurrió un error al procesar la solicitud.";

        /// <summary>
        /// Both dependencies arrive through ASP.NET Core dependency injection; the controller keeps
        /// no other state between requests.
        /// </summary>
        public RecetarioController(IConnectionStringAccessor cs, ILogger<RecetarioController> log)
        {
            _cs = cs;
            _log = log;
        }

        /// <summary>
        /// Returns a new, unopened connection each time; the caller owns it and disposes it with
        /// await using. Actions that build raw commands open it themselves first.
        /// </summary>
        private SqlConnection Db() => new(_cs.Current);
        /// <summary>
        /// Name written to audit entries and Usuario columns; falls back to "app" when the identity
        /// carries no name.
        /// </summary>
        private string Usuario => User.Identity?.Name ?? "app";
        /// <summary>
        /// Any one of the three role names is enough to count as administrator.
        /// </summary>
        private bool EsAdmin => User.IsInRole("Admin") || User.IsInRole("Administrador") || User.IsInRole("SuperAdmin");

        // === Existencia de la tabla (ADAPTACIÓN: mientras no se corra el SQL, aviso claro) ===
        private static Task<bool> TablaAsync(SqlConnection db)
            => ReceUtil.ExisteTablaRecetarioAsync(db, EsTablasRow.T.Receta);

        /// <summary>
        /// 503 rather than 500 lets the client tell "table not yet created" apart from a real
        /// failure and show the table name.
        /// </summary>
        private IActionResult SinTabla() => StatusCode(503, new {
            mensaje = $"El recetario no está disponible todavía. Aplica primero el SQL: {EsTablasRow.T.Receta}." });

        /// <summary>
        /// Trims, normalises to Unicode form C so composed and decomposed accents store the same,
        /// then maps empty to null and cuts to max characters. Example: "  Tomate " with max 3
        /// gives "Tom"; "   " gives null, which the update endpoints read as "leave unchanged".
        /// </summary>
        private static string? Limpio(string? s, int max)
        {
            s = (s ?? "").Trim().Normalize(System.Text.NormalizationForm.FormC);
            if (s.Length == 0) return null;
            return s.Length <= max ? s : s[..max];
        }

        private static Task<RecetarioMotor> CargarMotorAsync(SqlConnection db)
            => ReceUtil.CargarMotorAsync(db);

        // === 2.8 Resumen para uso diario (cards) ===
        [HttpGet("resumen")]
        public async Task<IActionResult> Resumen()
        {
            // Builds the dashboard cards: global counts, the first eight recipes with their
            // substitute status and the eight newest menus.
            try
            {
                await using var db = Db();
                // Three existence flags: r for recipes, me for weekly menus, es for the substitute
                // table; each decides whether its part is filled or left empty or null.
                bool r = await TablaAsync(db), me = await TablaMenusAsync(db);
                bool es = await ReceUtil.ExisteTablaRecetarioAsync(db, EsTablasRow.T.Equivalencia);
                await using var cmd = db.CreateCommand();
                // A missing recipe or menu table makes the code append " AND 1=0", forcing that
                // count to zero; the ingredient count always runs unconditionally.
                cmd.CommandText = @"
SELECT
 (SELECT COUNT(1) FROM dbo.Receta        WITH (NOLOCK) WHERE Activo=1" + (r  ? "" : " AND 1=0") + @") AS nRec,
 (SELECT COUNT(1) FROM dbo.MenuSemanal   WITH (NOLOCK) WHERE Activo=1" + (me ? "" : " AND 1=0") + @") AS nMen,
 (SELECT COUNT(1) FROM tblSapInsumos WITH (NOLOCK) WHERE Activo=1"
       + @") AS nIns";
                // One row with three counts is expected; CargarTablaAsync loads it into a table
                // whose rows are column-name dictionaries.
                var t = await (await cmd.ExecuteReaderAsync())
                              .CargarTablaAsync();
                var f = t.Filas.Count > 0 ? t.Filas[0] : new Dictionary<string, object?>();
                // Per-recipe index of (total substitutes, ready substitutes); a recipe not in the
                // index defaults to (0, 0).
                var ier = await ReceUtil.TraerIndiceEquivalenciasPorRecetaAsync(db);
                // Active recipes, alphabetical, at most eight, each with its ingredient-line
                // count; the transform adds the two substitute fields.
                var rr = r ? await db.QueryAsync(
                        @"SELECT TOP (8) IdReceta AS Id, Nombre, CategoriaPlanta AS Categoria,
 (SELECT COUNT(1) FROM dbo.RecetaInsumo i WITH (NOLOCK) WHERE i.IdReceta=r.IdReceta) AS Ingredientes
 FROM dbo.Receta r WITH (NOLOCK) WHERE r.Activo=1 ORDER BY r.Nombre",
                        transform: row =>
                        {
                            var d = new Dictionary<string, object?>
                            {
                                ["id"] = row["Id"], ["nombre"] = row["Nombre"], ["categoria"] = row["Categoria"],
                                ["ingredientes"] = row["Ingredientes"]
                            };
                            (int n, int equiv) = ier.GetValueOrDefault((int)row["Id"]!, (0, 0));
                            // Null rather than 0 when the substitute table is missing, so the
                            // client can tell "not tracked" from "nothing pending". Example: n=5,
                            // equiv=3 gives equivPend 2; n=2, equiv=4 gives 0 through Math.Max.
                            d["equivEs"] = es ? equiv : null;
                            d["equivPend"] = es ? Math.Max(0, n - equiv) : null;
                            return d;
                        })
                    : new List<Dictionary<string, object?>>();
                // Newest eight active menus by start date; the plant name prefers NombreMostrar
                // and falls back to Nombre.
                var menus = me ? await db.QueryAsync(
                        @"SELECT TOP (8) m.IdMenu AS Id, m.FechaInicio, m.FechaFin, m.Comensales, m.Dias,
 COALESCE(p.NombreMostrar,p.Nombre) AS Planta
 FROM dbo.MenuSemanal m WITH (NOLOCK) JOIN dbo.EsPlantas p ON p.IdPlanta=m.IdPlanta
 WHERE m.Activo=1 ORDER BY m.FechaInicio DESC")
                    : new List<Dictionary<string, object?>>();
                // The equivPend total sums only the eight recipes listed above, not every recipe.
                // COUNT comes back as int, which the direct casts rely on.
                return Ok(new { ok = true, totales = new {
                    recetas = (int)f["nRec"]!,
                    equivPend = r ? rr.Sum(x => (int?)x["equivPend"] ?? 0) : 0,
                    menus   = (int)f["nMen"]!, insumos = (int)f["nIns"]! }, recetas = rr, menus });
            }
            catch (Exception ex) { _log.LogError(ex, "Resumen recetario"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }
        // === Importador ===
        private static Dictionary<string, object?> Fila(object row) => row is System.Data.IDataRecord rd
            ? Enumerable.Range(0, rd.FieldCount).ToDictionary(i => rd.GetName(i), i => rd.IsDBNull(i) ? null : (object?)rd.GetValue(i), StringComparer.OrdinalIgnoreCase) :
            ((IDictionary<string, object?>)row).ToDictionary(
                k => (k.Key ?? "").Trim(), v => v.Value,
                StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Exact key lookup first, then a case-insensitive scan; returns null when the column is
        /// absent, so a missing column reads the same as an empty cell.
        /// </summary>
        private static object? Celda(Dictionary<string, object?> f, string col)
        {
            if (f.TryGetValue(col, out var v)) return v;
            var kv = f.FirstOrDefault(k => string.Equals(k.Key, col, StringComparison.OrdinalIgnoreCase));
            return kv.Value;
        }
        /// <summary>
        /// Converts with the invariant culture, so a numeric cell 2.5 reads "2.5" whatever the
        /// server culture; blank or whitespace-only gives null.
        /// </summary>
        private static string? Txt(Dictionary<string, object?> f, string col)
        {
            var v = Convert.ToString(Celda(f, col), System.Globalization.CultureInfo.InvariantCulture)?.Trim();
            return string.IsNullOrEmpty(v) ? null : v;
        }
        /// <summary>
        /// Numeric cell types pass straight through; NaN and infinities become null. Text is parsed
        /// with the invariant culture and NumberStyles.Number, so "1,234.5" reads 1234.5 and text
        /// that fails to parse gives null.
        /// </summary>
        private static decimal? Num(Dictionary<string, object?> f, string col)
        {
            object? v = Celda(f, col);
            if (v == null) return null;
            if (v is double d)
                return double.IsNaN(d) || double.IsInfinity(d) ? null : (decimal)d;
            if (v is decimal m) return m;
            if (v is int i) return i;
            if (v is long l) return l;
            return decimal.TryParse(Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture),
                System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, out var x) ? x : null;
        }
        /// <summary>
        /// Only positive whole numbers that fit an int: 3.0 gives 3, while 2.5, 0 and -4 give null.
        /// </summary>
        private static int? Ent(Dictionary<string, object?> f, string col)
            => Num(f, col) is decimal n && n == decimal.Truncate(n) && n > 0 && n <= int.MaxValue ? (int)n : null;
        /// <summary>
        /// Rewinds the shared stream before each sheet, since one MemoryStream serves all three
        /// reads. The first row is the header, and ToList materialises the rows before the stream
        /// is rewound again.
        /// </summary>
        private static List<Dictionary<string, object?>> Hoja(MemoryStream ms, string nombre)
        {
            ms.Position = 0;
            return ms.Query(true, nombre, ExcelType.UNKNOWN)
                     .Select(r => (Dictionary<string, object?>)Fila(r)).ToList();
        }

        /// <summary>
        /// Import is limited to the three admin roles on top of the controller policy and
        /// permission, needs the antiforgery token and caps the request body at 20,000,000 bytes.
        /// </summary>
        [HttpPost("importar"), Authorize(Roles = "Admin,Administrador,SuperAdmin"), ValidateAntiForgeryToken,
         RequestSizeLimit(20_000_000)]
        public async Task<IActionResult> Importar(IFormFile? archivo, [FromForm] bool reemplazar = false)
        {
            try
            {
                // Every validation failure here throws ArgumentException, which the catch at the
                // end turns into a 400 carrying the message.
                if (archivo == null || archivo.Length == 0) throw new ArgumentException("Falta el archivo.");
                // Checked again on the form file itself against the same 20,000,000-byte limit as
                // the request cap.
                if (archivo.Length > 20_000_000) throw new ArgumentException("El archivo supera el límite de 20 MB.");
                if (!Path.GetExtension(archivo.FileName).Equals(".xlsx", StringComparison.OrdinalIgnoreCase))
                    throw new ArgumentException("El archivo debe ser .xlsx.");

                // All three sheets must be present; names compare case-insensitively and every
                // missing name is reported in one message.
                var hojas = new[] { "Recetas", "Preparaciones", "Ingredientes" };
                var datos = new Dictionary<string, List<Dictionary<string, object?>>>(StringComparer.OrdinalIgnoreCase);
                // The whole upload is buffered in memory so each sheet can be read from the start
                // of the same stream.
                await using (var m = new MemoryStream())
                {
                    await archivo.CopyToAsync(m);
                    var sheets = m.GetSheetNames() ?? new List<string>();
                    var falta = hojas.Where(h => !sheets.Any(s => s.Equals(h, StringComparison.OrdinalIgnoreCase))).ToList();
                    if (falta.Count > 0)
                        throw new ArgumentException($"Faltan las hojas: {string.Join(", ", falta)}. Descarga la plantilla.");
                    foreach (var h in hojas) datos[h] = Hoja(m, h);
                }
                // The ingredient row cap is checked after parsing and before any database work.
                if (datos["Ingredientes"].Count > ReceUtil.MaxInsumosEnMemoria)
                    throw new ArgumentException("La hoja Ingredientes excede el límite soportado.");

                await using var db = Db();
                // The per-plant diner table is required up front, so the import never starts
                // without it.
                if (!await ReceUtil.ExisteTablaRecetarioAsync(db, EsTablasRow.T.ComensalPlanta))
                    throw new ArgumentException(
                        $"Falta aplicar el SQL: tabla {EsTablasRow.T.ComensalPlanta} (plan diario por planta).");
                // Category list from dbo.EsTablas, handed to the recipe insert as the known
                // categories.
                var cat = await ReceUtil.Con(db, @"SELECT Categoria FROM dbo.EsTablas WITH (NOLOCK)", null, 0)
                    .QueryAsync(null, x => x["Categoria"] as string);

                // ----- 1) parsear y validar (todo antes de abrir transacción) -----
                var ing = datos["Ingredientes"];
                // Each entry is the recipe id, the parsed line and a column-to-error map in which
                // null means the column is valid.
                var rows = new List<(string Id, RecetasFlujoExcel.Editable Ed, Dictionary<string, string> Col)>();
                var avisos = new List<string>();
                // Grouping by IdReceta is case-insensitive, so "R1" and "r1" are one recipe. Rows
                // without an id are counted into a single warning and left out.
                foreach (var g in ing.GroupBy(r => Txt(r, "IdReceta"), StringComparer.OrdinalIgnoreCase))
                {
                    if (string.IsNullOrWhiteSpace(g.Key)) { avisos.Add($"{g.Count()} ingrediente(s) sin IdReceta"); continue; }
                    int linea = 0;
                    foreach (var r in g)
                    {
                        linea++;
                        // The raw Stock cell is kept to detect a spreadsheet that turned the value
                        // into a DateTime.
                        object? sv = Celda(r, "Stock");
                        string? sTxt = Txt(r, "Stock");
                        // Stock text is invalid when, after commas are removed, it is not a number
                        // or is negative. "1,500" reads 1500 and passes; "abc" or "-2" set stkBad,
                        // store null and record an error.
                        bool stkBad = sTxt != null && (!decimal.TryParse(sTxt.Replace(",", "").Trim(),
                            System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture,
                            out var sn) || sn < 0);
                        // Besides the line values, the error map flags empty category, insumo or
                        // medida, a missing or non-positive quantity, negative cost or stock, and
                        // a Comentarios value only when it reads as a negative number (free text
                        // parses to null and passes). Pasos is flagged when the Stock cell came
                        // back as a DateTime and Pasos is empty.
                        rows.Add((g.Key!, new()
                        {
                            Consecutivo = linea,
                            CategoriaPlanta = Txt(r, "CategoriaPlanta"),
                            Insumo = Txt(r, "Insumo"),
                            Cantidad = Num(r, "Cantidad"),
                            Medida = Txt(r, "Medida"),
                            CostoUnidad = Num(r, "CostoUnidad"),
                            Comentarios = Txt(r, "Comentarios"),
                            Stock = stkBad ? null : Num(r, "Stock"),
                            Pasos = Txt(r, "Pasos")
                        }, new()
                        {
                            ["CategoriaPlanta"] = Txt(r, "CategoriaPlanta") == null ? "Categoría de planta está vacía" : null,
                            ["Insumo"] = Txt(r, "Insumo") == null ? "Insumo está vacío" : null,
                            ["Cantidad"] = Num(r, "Cantidad") == null ? "Cantidad no es un número" : Num(r, "Cantidad") <= 0 ? "Cantidad debe ser mayor que 0" : null,
                            ["Medida"] = Txt(r, "Medida") == null ? "Medida está vacía" : null,
                            ["CostoUnidad"] = Num(r, "CostoUnidad") is decimal vc && vc < 0 ? "Costo por unidad debe ser cero o positivo" : null,
                            ["Comentarios"] = Num(r, "Comentarios") is decimal vd && vd < 0 ? "Comentarios debe ser un número cero o positivo" : null,
                            ["Stock"] = sTxt != null && stkBad ? "Stock debe ser un número cero o positivo"
                                      : Num(r, "Stock") is decimal ve && ve < 0 ? "Stock debe ser cero o positivo" : null,
                            ["Pasos"] = sv is DateTime && Txt(r, "Pasos") == null ? "Pasos es una fecha en vez de un número (la planilla la convirtió). Descarga la plantilla y vuelve a importar." : null,
                        }));
                    }
                }
                // ReceUtil.Agrupar turns the flat lines into recipe records; its second result is
                // discarded.
                var (recs, _) = ReceUtil.Agrupar(rows);
                // A recipe with an invalid category only adds a warning; it stays in recs and is
                // still written.
                foreach (var rc in recs)
                    if (!rc.Cat.Valido)
                        avisos.Add($"Receta «{rc.Nombre}» (fila {rc.Linea})" + (rc.Codigo == null
                            ? " no tiene código JDE"
                            : $" en categoría desconocida «{rc.Codigo}»"));

                // Menu rows need an IdMenu. Platos, Porciones and Menu go through Ent, so blank,
                // zero, negative or fractional values become null.
                var menBrutas = datos["Preparaciones"]
                    .Select(r => new ImpMenu(Txt(r, "IdMenu"), Txt(r, "IdReceta"), Ent(r, "Platos"),
                        Ent(r, "Porciones"), Ent(r, "Menu"), Txt(r, "Planta")))
                    .Where(m => m.IdMenu != null).ToList();
                // Links are built lazily from every Preparaciones row, including those without an
                // IdMenu; filtering happens once the link table is known.
                var enlacesBrutos = datos["Preparaciones"]
                    .Select(r => new ImpMenuRecetaLink(Txt(r, "IdMenu"), Txt(r, "IdReceta"), Ent(r, "OrdenServicio")));

                // ----- 2) transacción grande: recetas, menús, enlaces, auditoría -----
                await using var scope = await ReceUtil.BeginScopeAsync(db);
                // Opens a load record for the file name; its id links the closing summary entry to
                // this load.
                long idLoad = await RecetarioAudit.AbrirCargaAsync(db, archivo.FileName, Usuario);
                // Table flags are read again inside the scope, just before the writes that depend
                // on them.
                bool tR = await TablaAsync(db);
                bool tM = await ReceUtil.ExisteTablaRecetarioAsync(db, EsTablasRow.T.Menu);
                bool tL = await ReceUtil.ExisteTablaRecetarioAsync(db, EsTablasRow.T.MenuReceta);
                // Plant codes from dbo.EsPlantas; the value selector always returns null, so the
                // dictionary serves as a set of codes.
                var planteles = await ReceUtil.CarHashAsync(db, @"
SELECT Codigo FROM dbo.EsPlantas WITH (NOLOCK)", "Codigo", x => null);
                // cal has one true element when dbo.EsUnidadesMedida exists and is empty
                // otherwise; unidadesConocidas and the later checks depend on it.
                var cal = await ReceUtil.Con(db, @"SELECT CAST(1 AS bit) AS Anda
 FROM sys.tables t JOIN sys.schemas s ON s.schema_id=t.schema_id
 WHERE s.name=N'dbo' AND t.name=N'EsUnidadesMedida'", null, 0).QueryAsync(null, x => x["Anda"] is true);
                bool unidadesConocidas = cal.Count > 0 && cal[0];
                // With the menu table, a menu needs an IdReceta and a plant that is blank or
                // known. The plant test applies only when some plant codes exist. Example: codes
                // {"P01"}: "P09" is dropped, "" is kept; with no codes all are kept.
                List<ImpMenu> menus = tM
                    ? menBrutas.Where(m => m.IdReceta != null && !(planteles.Count > 0 && (!string.IsNullOrEmpty(m.Planta) && !planteles.ContainsKey(m.Planta)))).ToList()
                    : menBrutas;
                // With the link table present, only links whose Id is non-null are written.
                List<ImpMenuRecetaLink> enlaces = tL
                    ? enlacesBrutos.Where(l => l.Id != null).ToList()
                    : enlacesBrutos.ToList();
                // Existing menus and links are fetched before writing, so the counters can tell
                // created rows from changed ones.
                var menIni = await ReceUtil.MenusPorIdAsync(db, menus.Select(m => m.IdMenu!), null);
                var iniEnlace = await ReceUtil.IniciosPorClaveAsync(db, enlaces.Select(l => new ClavePar(l.IdMenu, l.IdReceta)), null);
                // Recipes are written only when the recipe table exists; reemplazar chooses
                // replace or merge inside the shared insert.
                if (tR) await RecetaLogicaSharedAsync_Insert(db, recs, reemplazar, Usuario, cat, unidadesConocidas);

                int menCreados = 0, menCambiados = 0, linCreadas = 0, linCambiadas = 0;
                if (tM)
                {
                    // Every kept menu is written; a menu already present counts as changed only
                    // when dbo.EsUnidadesMedida exists, otherwise it adds to neither counter.
                    foreach (var m in menus)
                    {
                        var ini = menIni.GetValueOrDefault(m.IdMenu!);
                        await RecetaLogicaSharedAsync_EscribirMenu(db, m, Usuario);
                        bool refresco = cal.Count > 0 && cal[0] && ini != null;
                        if (ini == null) menCreados++;
                        else if (refresco) menCambiados++;
                    }
                }
                if (tL)
                {
                    foreach (var l in enlaces)
                    {
                        // The bulk lookup is tried first, then one fetch for this pair; a null
                        // start state afterwards counts the link as created.
                        var ini = iniEnlace.GetValueOrDefault(new(l.IdMenu!, l.IdReceta!));
                        ini ??= await ReceUtil.TraerEnlaceIniAsync(db, l.IdMenu!, l.IdReceta!, null);
                        // The plant value passed is the null value stored for a known code, or ""
                        // for an unknown one. The last argument is true when dbo.EsUnidadesMedida
                        // is missing.
                        await RecetaLogicaSharedAsync_EscribirEnlaceMenu(db, l, Usuario,
                            planteles.ContainsKey(l.Planta ?? "")
                                ? planteles[l.Planta ?? ""] : "",
                            !(cal.Count > 0 && cal[0]));
                        if (ini == null) linCreadas++; else linCambiadas++;
                    }
                    // Without the unit table the link step is reported as incomplete, even though
                    // the links above were written.
                    if (!unidadesConocidas) avisos.Add($"El enlace menú–receta no se completó: construye el menú–receta en la pestaña Menús y vuelve a aplicar.");
                }

                // (comensales por planta que trae el Excel; en blanco = lo que trae la plantilla)
                var planWrite = datos["Preparaciones"].Select(r => new { id = Txt(r, "IdMenu"), v = Num(r, "Platos") })
                    .Where(x => x.id != null && x.v != null).Select(x => new { idMenu = x.id!, comensales = (int)x.v!.Value });
                // planWrite takes Preparaciones rows that have an IdMenu and a numeric Platos.
                // Platos comes from Num, not Ent, and the int cast truncates, so 12.7 writes 12
                // and 0 or negatives pass through.
                int plComensales = 0, plLeidos = 0;
                // Same table check as at the start, repeated inside the transaction before writing
                // the per-plant plan.
                if (await ReceUtil.ExisteTablaRecetarioAsync(db, EsTablasRow.T.ComensalPlanta))
                {
                    // Applies the per-menu plates with a 100,000 limit and appends its own
                    // warnings to avisos; it returns the rows written and the rows read.
                    var rl = await RecetarioComensalPersistencia.AplicarPlatosPorMenuActivoAsync(db, tR, tM,
                        planWrite.Select(x => (x.idMenu, x.comensales)), planteles, enlaces,
                        Usuario, 100_000, avisos);
                    plComensales = rl.escritos;
                    plLeidos = rl.filasLeidas;
                }

                // One audit entry sums up the import: lines, recipes, inferred times (lines with
                // TiempoInf), menus created and changed, links and plan rows, tied to the load id.
                int idAudit = await RecetarioAudit.RegistrarAsync(db, null, "Receta", 0,
                    (reemplazar ? "Importador (reemplazar)" : "Importador (combinar)") + $": {recs.Sum(r => r.Lineas.Count)} línea(s)",
                    $"Recetas {recs.Count}; tiempos infer. {recs.Sum(r => r.Lineas.Where(l2 => l2.TiempoInf).Count())}; Menús {menCreados} imp./{menCambiados} act.; Líneas {linCreadas}/{linCambiadas}; Platos/plan {plComensales} (leídos {plLeidos})",
                    idLoad);
                // Nothing above is committed until this point; an exception earlier skips the
                // commit and ends in the catch blocks.
                await scope.CommitAsync();

                // The warning count adds one extra entry when menus were filtered out. Example: 10
                // menu rows with 7 kept adds "omitidos 3", so 2 warnings are reported as 3. Only
                // counts are returned, not the warning texts.
                return Ok(new
                {
                    ok = true,
                    mensaje = $"Recetas: {recs.Count}; líneas {recs.Sum(r => r.Lineas.Count)}; menús {menCreados}+{menCambiados}; {avisos.Concat(menBrutas.Count > menus.Count ? new[] { $"omitidos {menBrutas.Count - menus.Count} menú(s) no enlazables" } : Array.Empty<string>()).ToList().Count} aviso(s).",
                    aviso = $"Platos por planta (hoja Preparaciones): {plComensales} ({plLeidos} valorados). {avisos.Concat(menBrutas.Count > menus.Count ? new[] { $"Se omitieron {menBrutas.Count - menus.Count} menú(s) de la hoja Preparaciones (receta o planta no encontrada)." } : Array.Empty<string>()).ToList().Count} aviso(s)."
                });
            }
            catch (ArgumentException ex) { return BadRequest(new { ok = false, mensaje = ex.Message }); }
            catch (Exception ex) { _log.LogError(ex, "Importador recetario"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        // === 1.2·1.4 Árbol de insumos (grupo → submenú → insumo) ===
        [HttpGet("insumos")]
        public async Task<IActionResult> Insumos([FromQuery] string? q, [FromQuery] string? filtro)
        {
            // Lists active ingredients in category, submenu, name order so the client can build
            // the group, submenu and ingredient tree, with optional search and substitute filters.
            try
            {
                await using var db = Db();
                bool r = await TablaAsync(db);
                bool es = await ReceUtil.ExisteTablaRecetarioAsync(db, EsTablasRow.T.Equivalencia);
                // Per-ingredient substitute index with counters o and p, loaded only when the
                // substitute table exists.
                var idx = es ? await ReceUtil.TraerIndicePorInsumoAsync(db) : null;
                q = string.IsNullOrWhiteSpace(q) ? null : q.Trim();
                // Without the substitute table the two filters that need the index are dropped,
                // giving the full list instead of an empty one.
                if (!es && (filtro == "sineq" || filtro == "pend")) filtro = null;
                var rows = await db.QueryAsync(
                @"SELECT CategoriaPlanta AS Categoria, Submenu, IdInsumo AS Id, Nombre, UnidadMedida AS Medida, CostoUnitario
  FROM dbo.tblSapInsumos WITH (NOLOCK) WHERE Activo=1 ORDER BY Categoria, Submenu, Nombre",
                transform: row => new
                {
                    categoria = row["Categoria"],
                    submenu = row["Submenu"],
                    id = row["Id"], nombre = row["Nombre"], medida = row["Medida"],
                    costo = row["CostoUnitario"], usos = 0
                });
                // The name search runs in memory, case-insensitive and by substring, after the
                // full list has been read.
                if (q != null) rows = rows.Where(i => (i.nombre?.ToString() ?? "").Contains(q, StringComparison.OrdinalIgnoreCase)).ToList();
                // "sineq" keeps ingredients with no index entry or with o equal to 0.
                if (filtro == "sineq") rows = rows.Where(i => idx == null || !idx.TryGetValue((int)i.id!, out var t) || t.o == 0).ToList();
                // "pend" keeps ingredients whose index entry has both o and p greater than 0.
                if (filtro == "pend") rows = rows.Where(i => idx != null && idx.TryGetValue((int)i.id!, out var t) && t.o > 0 && t.p > 0).ToList();

                // === stock sincronizado con Enlace desde consultas personalizadas (stock por planta del insumo, SKU) ===
                var ncStk = await ReceUtil.Con(db, @"
SELECT COUNT(1) AS n FROM sys.tables t JOIN sys.schemas s ON s.schema_id=t.schema_id
WHERE s.name=N'dbo' AND t.name=N'tblSapInsumosStockPlanta'", null, 0).QueryAsync(null, x => (int)x["n"]!);
                // Map from code to plant for active rows with a non-empty code, read only when
                // dbo.tblSapInsumosStockPlanta exists; otherwise an empty map gives stockPlanta
                // null for every row.
                System.Collections.Generic.Dictionary<string, string> stkPlanta = ncStk[0] > 0
                    ? await ReceUtil.CarHashAsync(db, @"
SELECT Codigo, Planta FROM dbo.tblSapInsumosStockPlanta WITH (NOLOCK)
WHERE Activo=1 AND Codigo <> N''", "Codigo", x => (string)x["Planta"]!, fc: true)
                    : new();

                // Usos desde VW: el total real de un insumo (todos los usos en todas las plantas, sin isvigente),
                // para advertir antes de borrar (p.ej. «está usado en 12 recetas»).
                var u = await ReceUtil.Con(db, @"SELECT IdInsumoPlanta AS IdInsumo, COUNT(1) AS Usos
  FROM dbo.VW_LISTADO_RECETAS_ESTANDAR WITH (NOLOCK)
  WHERE IdInsumoPlanta IS NOT NULL GROUP BY IdInsumoPlanta", null, 0)
                    .QueryAsync(null, x => new { IdInsumo = (int)x["IdInsumo"]!, Usos = (int)x["Usos"]! });
                // Use count per ingredient across every row of the standard-recipe view;
                // ingredients that never appear get 0 through GetValueOrDefault.
                var porInsumo = u.ToDictionary(x => x.IdInsumo, x => x.Usos);

                // Pairs each ingredient id with ReceUtil.NumeroSku of that id, keeping only ids
                // for which it returns a value.
                var sku = rows.Select(x => x.id is int k ? k : (int?)null).Where(x => x != null).Cast<int>()
                    .Select(k => (k, ReceUtil.NumeroSku(k))).Where(x => x.Item2 != null).Select(x => (k: x.k, s: x.Item2!.Value)).ToList();
                // No query runs when no id produced a SKU.
                var equiv = sku.Count == 0
                    ? new List<(int, bool, bool)>()
                    : await ReceUtil.RefinarEquivalenciasAsync(db, false,
                        sku.Select(x => x.s).ToHashSet(), x => (int?)x["SkuDestino"] != null);
                // Matches SKUs to results by position, so both lists must keep the same order; Zip
                // stops at the shorter one. Duplicate ids keep their first match.
                var eqOf = sku.Zip(equiv).GroupBy(p => p.First.k).ToDictionary(k => k.Key, k => new { SkuDestino = k.First().Second.Item1 });
                // vinculado means the id yields a SKU; listo additionally needs a match in eqOf
                // with a non-null destination.
                var listo = rows.Select(x => new
                {
                    vinculado = ReceUtil.NumeroSku((int)x.id!) != null,
                    listo = ReceUtil.NumeroSku((int)x.id!) is int k && eqOf.TryGetValue(k, out var e) && e.SkuDestino != null
                });

                // rows and listo are built from the same list in the same order, so Zip lines each
                // row up with its own flags.
                var dto = rows.Zip(listo, (x, l) => (object)new
                {
                    categoria = x.categoria,
                    submenu = x.submenu,
                    id = x.id, nombre = x.nombre, medida = x.medida, costo = x.costo, usos = porInsumo.GetValueOrDefault((int)x.id!, 0),
                    stockPlanta = stkPlanta.TryGetValue(x.id is int k0 ? k0.ToString() : "", out var psp) ? psp : null,
                    vinculado = l.vinculado,
                    listo = l.listo
                }).ToList();
                // eqLoad tells the client whether the substitute filters were in effect.
                return Ok(new { ok = true, eqLoad = es, insumos = dto, total = dto.Count });
            }
            catch (Exception ex) { _log.LogError(ex, "Insumos recetario"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        [HttpGet("insumos/{id:int}")]
        public async Task<IActionResult> Insumo(int id)
        {
            // Reads one ingredient and its barcode units in one round trip.
            try
            {
                await using var db = Db();
                if (!await TablaAsync(db)) return SinTabla();
                // Opened here because a raw command is executed instead of a helper that opens the
                // connection itself.
                if (db.State != System.Data.ConnectionState.Open) await db.OpenAsync();
                await using var cmd = db.CreateCommand();
                // Two result sets: the ingredient row, then one row per unit of measure with its
                // factors summed.
                cmd.CommandText = @"SELECT CategoriaPlanta AS Categoria, Submenu, IdInsumo AS Id, Nombre, UnidadMedida AS Medida, CostoUnitario FROM dbo.tblSapInsumos WHERE IdInsumo=@id;"
                                + @"SELECT CAST(UoM AS VARCHAR(50)) AS UoM, CAST(SUM(Factor) AS DECIMAL(18,8)) AS Factor FROM dbo.tblSapInsumosCodigoBarra WHERE IdInsumo=@id GROUP BY UoM";
                ReceUtil.P(cmd, "@id", id);
                await using var rd = await cmd.ExecuteReaderAsync();
                Dictionary<string, object?>? fila = null;
                // Only the first row of the first set is used.
                if (await rd.ReadAsync()) fila = Fila(rd);
                // Moves to the second set so the unit rows can be read, even when no ingredient
                // row was found.
                await rd.NextResultAsync();
                var alt = new List<Dictionary<string, object?>>();
                while (await rd.ReadAsync()) alt.Add(Fila(rd));
                // 404 only when the ingredient is missing; an empty units list is still a valid
                // answer.
                return fila == null ? NotFound(new { ok = false, mensaje = "Insumo no encontrado." })
                                    : Ok(new { ok = true, insumo = fila, equivalencias = alt });
            }
            catch (Exception ex) { _log.LogError(ex, "Insumo recetario"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        /// <summary>
        /// Null fields mean "keep the current value"; the update applies only NuevoNombre,
        /// NuevaUnidad and CostoUnitario.
        /// </summary>
        public record InsumoReq(int IdInsumo, decimal? CostoUnitario, string? Medida,
            string? Categoria, string? Submenu, string? NuevoNombre, string? NuevaUnidad);

        [HttpPost("insumos/guardar"), ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarInsumo([FromBody] InsumoReq req)
        {
            try
            {
                // A negative cost is rejected; a null cost is allowed and keeps the stored cost.
                if (req.CostoUnitario is decimal cv && cv < 0) return BadRequest(new { ok = false, mensaje = "El costo unitario debe ser cero o positivo, o vacío para no cambiarlo." });
                await using var db = Db();
                if (!await TablaAsync(db)) return SinTabla();
                // The same query runs before and after the update to produce the before-and-after
                // audit text.
                const string sql = @"SELECT Nombre, UnidadMedida, CostoUnitario FROM dbo.tblSapInsumos WHERE IdInsumo=@id";
                var ant = await db.QueryAsync(sql, req.IdInsumo, transform: Fila);
                if (ant.Count == 0) return NotFound(new { ok = false, mensaje = "Insumo no encontrado." });

                // Blank names or units become null through Limpio, so sending "  " leaves Nombre
                // untouched instead of clearing it.
                var nn = Limpio(req.NuevoNombre, 260);
                var nu = Limpio(req.NuevaUnidad, 60);
                // Each CASE keeps the column when its parameter is null, so one statement covers
                // any mix of changed fields.
                var upd = await db.ExecuteAsync(@"
UPDATE dbo.tblSapInsumos SET
 Nombre = CASE WHEN @nn IS NULL THEN Nombre ELSE @nn END,
 UnidadMedida = CASE WHEN @nu IS NULL THEN UnidadMedida ELSE @nu END,
 CostoUnitario = CASE WHEN @co IS NULL THEN CostoUnitario ELSE @co END
WHERE IdInsumo=@id",
                    new { nn, nu, co = req.CostoUnitario, id = req.IdInsumo });
                // Zero rows updated means the ingredient vanished between the read and the update.
                if (upd == 0) return NotFound(new { ok = false, mensaje = "Insumo no encontrado." });
                var res = await db.QueryAsync(sql, req.IdInsumo, transform: Fila);
                var cn = ant[0]["Nombre"]?.ToString();
                var cu = ant[0]["UnidadMedida"]?.ToString();
                var cc = ant[0]["CostoUnitario"] is decimal d ? d : (decimal?)null;
                var q2 = res.Count == 0 ? null : res[0]["Nombre"]?.ToString();
                var u2 = res.Count == 0 ? null : res[0]["UnidadMedida"]?.ToString();
                var c2 = res.Count == 0 || res[0]["CostoUnitario"] is not decimal cx ? (decimal?)null : cx;
                // The summary lists only fields that were sent and differ. Example: cost 10 to 12
                // with the name unchanged gives "Insumo 7: costo 10 → 12". The detail line always
                // shows all three before and after values.
                int idA1 = await RecetarioAudit.RegistrarAsyncContexto(
                    db, null, "Insumo", req.IdInsumo, "EditarInsumo",
                    $"Insumo {req.IdInsumo}: " + string.Join("; ",
                        new[] {
                            nn == null || cn == nn ? null : $"nombre '{cn}' → '{nn}'",
                            nu == null || cu == nu ? null : $"unidad '{cu}' → '{nu}'",
                            req.CostoUnitario == null || cc == c2 ? null : $"costo {cc} → {c2}"
                        }.Where(s => s != null)),
                    $"Nombre: '{cn}' → '{q2}'; Unidad: '{cu}' → '{u2}'; Costo: {cc} → {c2}");
                return Ok(new { ok = true, mensaje = "Insumo actualizado." });
            }
            catch (Exception ex) { _log.LogError(ex, "Editar insumo"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        public record EquivReq(string Nombre, decimal Cantidad, string? Unidad, int? IdInsumoAlt,
            decimal? CostoUnitario, string? Observacion);

        [HttpPost("insumos/{id:int}/equivalencia"), ValidateAntiForgeryToken]
        public async Task<IActionResult> Equivalencia(int id, [FromBody] EquivReq req)
        {
            // Adds a substitute to an ingredient, optionally linked to another active ingredient
            // by id or by SKU when those columns exist.
            try
            {
                if (string.IsNullOrWhiteSpace(req.Nombre)) return BadRequest(new { ok = false, mensaje = "El nombre de la equivalencia es obligatorio." });
                // "Conteo en bodega" is reserved; the check runs after Limpio and ignores case, so
                // "  conteo EN bodega " is rejected too.
                if (string.Equals(Limpio(req.Nombre, 260), "Conteo en bodega", StringComparison.OrdinalIgnoreCase)) return BadRequest(new { ok = false, mensaje = "El nombre «Conteo en bodega» está reservado al conteo físico de bodega y no puede asignarse a una equivalencia." });
                if (req.Cantidad <= 0) return BadRequest(new { ok = false, mensaje = "La cantidad debe ser mayor que 0." });
                if (req.CostoUnitario is decimal costoAlt && costoAlt < 0) return BadRequest(new { ok = false, mensaje = "El costo de la equivalencia debe ser cero o positivo." });
                await using var db = Db();
                if (!await TablaAsync(db)) return SinTabla();
                if (!await ReceUtil.ExisteTablaRecetarioAsync(db, EsTablasRow.T.Equivalencia)) return Extra.Sql(this, EsTablasRow.T.Equivalencia);

                // Equivalencia configurable desde Enlace: insumo SAP de destino opcional y enlace por SKU.
                bool eqInsPlant = await ReceUtil.ExisteColEquivFlAsync(db, "IdInsumoPlanta");
                // Optional columns on the substitute table; each link kind applies only when its
                // column exists.
                bool eqSku = await ReceUtil.ExisteColEquivFlAsync(db, "SkuLink");
                // The alternative ingredient must exist with Activo true, checked only when the
                // IdInsumoPlanta column exists.
                if (req.IdInsumoAlt is int idAlt && eqInsPlant)
                {
                    const string sqlIa = @"SELECT TOP 1 Activo FROM dbo.tblSapInsumos WITH (NOLOCK) WHERE IdInsumo=@id";
                    if (!((await db.QueryAsync(sqlIa, idAlt, x => x["Activo"])).FirstOrDefault() is bool tiA && tiA))
                        return BadRequest(new { ok = false, mensaje = "El insumo elegido de la otra planta no existe o no está activo." });
                }
                int idAplicar = req.IdInsumoAlt is int ia && eqInsPlant ? ia : 0;
                // The SKU link comes from ReceUtil for the chosen ingredient, falling back to the
                // ingredient id as text.
                string? skuLinkAplicar = eqSku && req.IdInsumoAlt is int exL
                    ? await ReceUtil.SkuLinkDeInsumoAsync(db, exL) ?? exL.ToString() : null;
                // A link is stored when an id applies or a non-blank SKU link exists.
                bool hayEnlace = idAplicar > 0 || (eqSku && !string.IsNullOrWhiteSpace(skuLinkAplicar));

                var eqLink = ReceUtil.CaminoEquivLink(req.IdInsumoAlt);

                // IdReceta and IdIngrediente both take the ingredient id; SCOPE_IDENTITY returns
                // the new row's id in the same batch.
                const string sql = @"
INSERT INTO dbo.EsRecetaEquivalencia
 (IdReceta, IdIngrediente, Nombre, Cantidad, Unidad, IdInsumoAlt, CostoUnitario, Observacion, Usuario)
VALUES (@id, @id, @n, @cant, @u, @a, @c, @obs, @usr);
SELECT CAST(SCOPE_IDENTITY() AS INT) AS Id";
                var ni = await db.ExecuteScalarAsync<int>(sql, new
                {
                    id, n = Limpio(req.Nombre, 260), cant = req.Cantidad, u = Limpio(req.Unidad, 20),
                    a = req.IdInsumoAlt, c = req.CostoUnitario, obs = Limpio(req.Observacion, 500), usr = Usuario
                });
                // The link is written by "Id" when an ingredient id applies, otherwise by "Sku".
                if (hayEnlace) await ReceUtil.SetFoldEquivEnTablaAsync(db, ni, idAplicar > 0 ? "Id" : "Sku", eqLink);
                int idAu = await RecetarioAudit.RegistrarAsyncContexto(
                    db, null, "Equivalencia", ni, "AgregarEquivalencia", $"Equivalencia en insumo {id}: «{Limpio(req.Nombre, 260)}»",
                    $"Cantidad {req.Cantidad} {Limpio(req.Unidad, 20) ?? ""}; alt {req.IdInsumoAlt?.ToString() ?? "—"}; costo alt {req.CostoUnitario?.ToString() ?? "—"}");
                return Ok(new { ok = true, mensaje = "Equivalencia agregada." });
            }
            catch (Exception ex) { _log.LogError(ex, "Agregar equivalencia"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        // === precios por proveedor a nivel insumo (SAP) — lo comparte integrador ===
        public record CotReq(int IdProveedor, decimal Precio, string? Unidad, int? Siguientes,
            string? SKU, string? Observacion);

        [HttpPost("insumos/{id:int}/cotizacion"), ValidateAntiForgeryToken]
        public async Task<IActionResult> Cotizacion(int id, [FromBody] CotReq req)
        {
            // Saves a supplier price for an ingredient, keeps a price history row and ties the
            // supplier to the compared SKU.
            try
            {
                if (req.IdProveedor <= 0) return BadRequest(new { ok = false, mensaje = "Debe elegir un proveedor." });
                if (req.Precio <= 0) return BadRequest(new { ok = false, mensaje = "El precio debe ser mayor que 0." });
                // "is > 0" is false for null, so a missing number of days is rejected like zero or
                // negative.
                if (!(req.Siguientes is > 0)) return BadRequest(new { ok = false, mensaje = "Indica cuántos días tarda la siguiente compra (mayor que 0)." });
                await using var db = Db();
                if (!await TablaAsync(db)) return SinTabla();
                if (!await ReceUtil.ExisteTablaRecetarioAsync(db, EsTablasRow.T.InsumoCotizacion))
                    return Extra.Sql(this, EsTablasRow.T.InsumoCotizacion);
                // The supplier must exist with Vi equal to "S"; a missing supplier yields null and
                // fails the same test.
                if ((await db.QueryAsync(@"SELECT TOP 1 Vi FROM dbo.EsProveedores WITH (NOLOCK)
WHERE IdProveedor=@id", req.IdProveedor, x => (string)x["Vi"])).FirstOrDefault() != "S")
                    return BadRequest(new { ok = false, mensaje = "El proveedor no existe o no está activo." });

                // Un único SKU a comparar; no se acepta nada si no está en EsSal (conexión catálogo).
                var norm = ReceUtil.NumeroSku(req.SKU) is int k ? k.ToString() : null;
                // Without a SKU that ReceUtil.NumeroSku can read, the request is rejected before
                // any write.
                if (norm == null) return BadRequest(new { ok = false, mensaje = "Elige el producto equivalente (SKU) a comparar." });
                // The SKU must exist in dbo.EsSal with s and c both equal to it; no row yields 0
                // from FirstOrDefault, which differs from the parsed SKU and gives 400.
                if ((await db.QueryAsync(@"SELECT TOP 1 c FROM dbo.EsSal WITH (NOLOCK) WHERE s=TRY_CONVERT(INT,@sku) AND c=TRY_CONVERT(INT,@sku)",
                    new { sku = norm }, x => (int)x["c"])).FirstOrDefault() != int.Parse(norm))
                    return BadRequest(new { ok = false, mensaje = $"El SKU {req.SKU} no está en EsSal." });

                // Price, history, supplier update and audit share this scope and commit together.
                await using var scope = await ReceUtil.BeginScopeAsync(db);
                // Updates the ingredient-supplier price, inserting it when no row matched; the
                // audit entry below treats a result of 0 as a new row.
                var up = await db.ExecuteAsync(@"
UPDATE dbo.EsRecetaCotizacionInsumo SET Precio=@p, Observacion=@o, Usuario=@usr, Actualizado=SYSUTCDATETIME()
WHERE IdInsumo=@i AND IdProveedor=@id;
IF @@ROWCOUNT = 0
  INSERT INTO dbo.EsRecetaCotizacionInsumo
   (IdInsumo, IdProveedor, Precio, Observacion, Usuario)
  VALUES (@i, @id, @p, @o, @usr);",
                    new { i = id, id = req.IdProveedor, p = req.Precio,
                        o = Limpio(req.Observacion, 300), usr = Usuario });
                // A history row is added on every call; newlines are flattened so the statement is
                // one line, and the SKU is cut to 40 characters.
                await db.ExecuteAsync(@"
INSERT INTO dbo.EsRecetaCotizacionFuentes (IdInsumo, IdProveedor, Precio, Unidad, SKU, Observacion, Usuario)
VALUES (@i,@id,@p, @u,@s,@o,@usr)".Replace("\n", " "),
                    new { i = id, id = req.IdProveedor, p = req.Precio, u = Limpio(req.Unidad, 20),
                        s = req.SKU == null ? null : norm.Length > 40 ? norm[..40] : norm,
                        o = Limpio(req.Observacion, 300), usr = Usuario });
                await ReceUtil.BackupProveedoresEqueUmbralAsync(db, norm);
                int q2 = await db.QueryUnoAsync<int>(@"
SELECT TOP 1 SkuIdCot FROM dbo.tblSapProveedores
WHERE Codigo=(SELECT TOP 1 idpr FROM dbo.tblSapProveedores WHERE IdProveedor=@p) ORDER BY Esc DESC, Consecutivo",
                    new { p = req.IdProveedor });
                // The two-statement batch runs only when q2 is 0; cd comes from
                // ReceUtil.NumeroToleranciaScore of the SKU.
                if (q2 == 0) await db.ExecuteAsync(@"
UPDATE dbo.tblSapProveedores SET SkuIdCot=TRY_CONVERT(INT,@sku), IdProveedor=@id
WHERE Codigo=(SELECT TOP 1 idpr FROM dbo.tblSapProveedores WHERE IdProveedor=@id)
AND (SkuIdCot IS NULL OR SkuIdCot=0) AND Dang=1 AND Esc=(SELECT MIN(Esc) FROM dbo.tblSapProveedores WHERE Codigo=@cd);
UPDATE dbo.EsRecetaCotizacionInsumo SET NumeroSiguiente=@ds WHERE IdInsumo=@i AND IdProveedor=@id",
                    new { sku = norm, cd = ReceUtil.NumeroToleranciaScore(decimal.Parse(norm)), id = req.IdProveedor,
                        ds = req.Siguientes, i = id });
                int idAu = await RecetarioAudit.RegistrarAsyncContexto(
                    db, scope, "Insumo", id, "PrecioProveedor", $"Precio insumo {id}, proveedor {req.IdProveedor}: {req.Precio}",
                    $"Quería {req.SKU ?? "—"}; precio {req.Precio}; {req.Siguientes} días entrega; resultado {(up == 0 ? "Creada" : "Actualizada")}");
                await scope.CommitAsync();

                // Runs after the commit on every call, so NumeroSiguiente is set even when the
                // batch above was skipped.
                await db.ExecuteAsync(@"
UPDATE dbo.EsRecetaCotizacionInsumo SET NumeroSiguiente=@d WHERE IdInsumo=@i AND IdProveedor=@id",
                    new { i=id, id=req.IdProveedor, d=req.Siguientes });
                return Ok(new { ok = true, mensaje = "Precio guardado." });
            }
            catch (Exception ex) { _log.LogError(ex, "Precio proveedor"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        public record SugerirReq(int IdInsumo, string Nombre, decimal? Cantidad, string? Unidad,
            int? IdCategoria, string? Observacion);

        [HttpPost("insumos/sugerir"), ValidateAntiForgeryToken]
        public async Task<IActionResult> Sugerir([FromBody] SugerirReq req)
        {
            // Stores a substitute suggestion for an ingredient, with an optional proposed
            // category.
            try
            {
                if (string.IsNullOrWhiteSpace(req.Nombre)) return BadRequest(new { ok = false, mensaje = "El nombre de la alternativa es obligatorio." });
                await using var db = Db();
                if (!await TablaAsync(db)) return SinTabla();
                if (!await ReceUtil.ExisteTablaRecetarioAsync(db, EsTablasRow.T.EquivalenciaSugerencia)) return Extra.Sql(this, EsTablasRow.T.EquivalenciaSugerencia);
                object? iidCat = null;
                // The proposed category id is checked against dbo.tblSapInsumos by IdInsumo; no
                // row gives 400, otherwise the id is stored as given.
                if (req.IdCategoria is int cj)
                {
                    const string primeroCat = @"SELECT TOP 1 Categoria FROM dbo.tblSapInsumos WITH (NOLOCK) WHERE IdInsumo=@id";
                    var fb = await db.QueryAsync(primeroCat, new { id = cj }, x => x["Categoria"]);
                    if (fb.Count == 0) return BadRequest(new { ok = false, mensaje = "La categoría propuesta no existe." });
                    iidCat = cj;
                }
                await using var scope = await ReceUtil.BeginScopeAsync(db);
                // IdReceta and IdIngrediente both take the ingredient id; the new id comes back as
                // BIGINT.
                const string sql = @"
INSERT INTO dbo.EsRecetaEquivalenciaSugerencia
 (IdReceta, IdIngrediente, Usuario_Mando, Nombre_Libre, Cantidad, Unidad, IdCategoria_Sugerida, Observacion)
VALUES (@id, @id, @m, @n, @c, @u, @ic, @o);
SELECT CAST(SCOPE_IDENTITY() AS BIGINT) AS Id";
                var ns = await db.ExecuteScalarAsync<long>(sql, new { id = req.IdInsumo, m = Usuario,
                    n = Limpio(Limpio(req.Nombre, 260), 260), c = req.Cantidad, u = Limpio(req.Unidad, 20),
                    ic = iidCat, o = Limpio(req.Observacion, 500) });
                // The BIGINT id is narrowed to int for the audit entry.
                int idSug = (int)ns;
                int idAu = await RecetarioAudit.RegistrarAsyncContexto(
                    db, scope, "Sugerencia", idSug, "Sugerencia", $"Sugerencia de equivalencia del insumo {req.IdInsumo}: {Limpio(req.Nombre, 260)}",
                    $"Cariaba {Limpio(req.Nombre, 260)}; cantidad {req.Cantidad ?? 1} {Limpio(req.Unidad, 20) ?? ""}; categoria {req.IdCategoria?.ToString() ?? "—"}");
                await scope.CommitAsync();
                return Ok(new { ok = true, mensaje = "Sugerencia enviada." });
            }
            catch (Exception ex) { _log.LogError(ex, "Sugerencia equivalencia"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        // === Productos: buscar artículos en EsArt (sistema Enlace) para adoptarlos como insumo SAP ===
        [HttpGet("productos")]
        public async Task<IActionResult> Productos([FromQuery] string? q)
        {
            // Searches articles in dbo.EsArt to offer as catalogue ingredients.
            try
            {
                // An empty query returns an empty list without touching the database.
                if (string.IsNullOrWhiteSpace(q)) return Ok(new { ok = true, productos = Array.Empty<object>() });
                await using var db = Db();
                // When the article table is missing the answer is an empty list, not 503.
                if (!await ReceUtil.ExisteTablaRecetarioAsync(db, EsTablasRow.T.CategoriaCostoMapeo, "EsArt"))
                    return Ok(new { ok = true, productos = Array.Empty<object>() });
                q = ReceUtil.TextoLimpio(q!).Trim();
                // Up to 40 matches on code prefix or on description or auxiliary text containing
                // q. Exact code or description comes first, then description prefix, then the rest
                // by description. Example with "arroz": "Arroz", then "Arroz blanco", then "Harina
                // de arroz".
                var rows = await db.QueryAsync(@"
SELECT TOP (40) CAST(a1 AS nvarchar(20)) AS Codigo, CAST(a2 AS nvarchar(400)) AS Descripcion,
 CAST(a3 AS nvarchar(400)) AS Auxiliar, CAST(cA AS nvarchar(20)) AS Categoria,
 CAST(u3 AS nvarchar(30)) AS Inventario, CAST(u2 AS nvarchar(30)) AS Clasificacion
 FROM dbo.EsArt WITH (NOLOCK)
 WHERE CONVERT(nvarchar(20),a1) LIKE @pref OR a2 LIKE @like OR a3 LIKE @like
 ORDER BY CASE WHEN CONVERT(nvarchar(20),a1)=@ref OR a2=@ref THEN 0 WHEN a2 LIKE @pref THEN 1 ELSE 2 END, a2",
                    new { pref = q + "%", like = "%" + q + "%", @ref = q });
                return Ok(new { ok = true, productos = rows });
            }
            catch (Exception ex) { _log.LogError(ex, "Productos"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        /// <summary>
        /// Administrators or the Mando role; passed to RecetarioMenus as the elevated-rights flag.
        /// </summary>
        private bool EsMando => EsAdmin || User.IsInRole("Mando");

        // === Menús: plantas, árboles y totales ===
        private static Task<bool> TablaMenusAsync(SqlConnection db)
            => ReceUtil.ExisteTablaRecetarioAsync(db, EsTablasRow.T.Menu);

        // Costo por receta con el motor completo.
        private static Task<Dictionary<int, (string Planta, int Comensales, RecetarioCalculo.CostoReceta Costo)>?>
            CostosRecetasAsync(SqlConnection db, RecetarioMotor mot, IEnumerable<int> ids)
            => mot.CostosRecetasAsync(db, ids, null);

        /// <summary>
        /// Lines with no cost count as 0. Sale is price × diners × days only when the price is
        /// positive. Example: cost 12,000, 100 diners, 5 days, price 30 gives 120 per diner, 24 per
        /// diner-day, sale 15,000, margin 3,000 and 20.0 %. Zero diners or days make those ratios
        /// null, and parciales counts lines with pending substitutes.
        /// </summary>
        private static object Totales(MenuRow m, IEnumerable<(DetRow D, decimal? Costo, int EqPend)> det)
        {
            // Materialised once because the lines are enumerated several times.
            var lin = det.ToList();
            decimal costo = lin.Sum(x => x.Costo ?? 0);
            decimal? venta = m.PrecioVenta > 0 ? m.PrecioVenta * m.Comensales * m.Dias : null;
            return new
            {
                total = Math.Round(costo, 2),
                porComensal = m.Comensales <= 0 ? null : (decimal?)Math.Round(costo / m.Comensales, 2),
                porComensalDia = m.Comensales <= 0 || m.Dias <= 0 ? null : (decimal?)Math.Round(costo / m.Comensales / m.Dias, 2),
                venta = venta.HasValue ? Math.Round(venta.Value, 2) : (decimal?)null,
                margen = venta.HasValue ? Math.Round(venta.Value - costo, 2) : (decimal?)null,
                margenPct = venta > 0 ? Math.Round((venta.Value - costo) * 100 / venta.Value, 1) : (decimal?)null,
                platillos = lin.Count, parciales = lin.Count(x => x.EqPend > 0)
            };
        }

        [HttpGet("plantas")]
        public async Task<IActionResult> Plantas()
        {
            try
            {
                await using var db = Db();
                // The manager columns are selected only when the menu table exists.
                bool mt = await TablaMenusAsync(db);
                var rows = await db.QueryAsync(
                    mt ? @"SELECT IdPlanta, Codigo, Nombre, NombreMostrar, EncargadoNombre, EncargadoEmail FROM dbo.EsPlantas WITH (NOLOCK) WHERE Activa=1 ORDER BY Nombre"
                      : @"SELECT IdPlanta, Codigo, Nombre, NombreMostrar FROM dbo.EsPlantas WITH (NOLOCK) WHERE Activa=1 ORDER BY Nombre",
                    transform: r => new
                    {
                        id = r["IdPlanta"], codigo = r["Codigo"],
                        nombre = r["NombreMostrar"] ?? r["Nombre"],
                        encargado = r["EncargadoNombre"], email = r["EncargadoEmail"]
                    });
                // nombre prefers NombreMostrar when that column is not null.
                return Ok(new { ok = true, plantas = rows });
            }
            catch (Exception ex) { _log.LogError(ex, "Plantas"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        /// <summary>
        /// Batch of plant-manager assignments.
        /// </summary>
        public record EncargadosReq(IList<EncargadoReq>? Encargados);
        public record EncargadoReq(int IdPlanta, string? Email);

        [HttpPost("plantas/encargados"), ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarEncargados([FromBody] EncargadosReq req)
        {
            try
            {
                // Sets manager e-mails per plant; each entry is saved as soon as it is checked.
                if (req.Encargados == null) return BadRequest(new { ok = false, mensaje = "Falta la lista de encargados." });
                await using var db = Db();
                if (!await TablaMenusAsync(db)) return SinTabla();
                // No transaction: an invalid e-mail midway returns 400 after earlier entries have
                // already been saved.
                foreach (var e in req.Encargados)
                {
                    // A blank e-mail becomes null, which clears the plant's manager.
                    var em = Limpio(e.Email, 200);
                    if (em != null)
                    {
                        // A non-blank e-mail must belong to an active web user.
                        int? n = await db.QuerySoloAsync<int?>(
                            @"SELECT TOP 1 IdUsuario FROM dbo.EsUsuariosWeb WHERE Email=@em AND Activo=1", new { em });
                        if (n == null)
                            return BadRequest(new { ok = false, mensaje = $"No hay un usuario activo con el correo «{em}»." });
                    }
                    // The plant id is not looked up first; an unknown id simply updates no row.
                    await db.ExecuteAsync(
                        @"UPDATE dbo.EsPlantas SET EncargadoEmail=@em WHERE IdPlanta=@id",
                        new { em, id = e.IdPlanta });
                }
                return Ok(new { ok = true, mensaje = "Encargados guardados." });
            }
            catch (Exception ex) { _log.LogError(ex, "Encargados"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        [HttpGet("menus")]
        public async Task<IActionResult> Menus([FromQuery] int? idPlanta)
        {
            try
            {
                await using var db = Db();
                if (!await TablaMenusAsync(db)) return SinTabla();
                // The plant filter is added only for a positive id; the parameter is always sent
                // and is 0 otherwise.
                var rows = await db.QueryAsync(@"
SELECT m.IdMenu, m.IdPlanta, m.FechaInicio, m.FechaFin, m.Comensales, m.Dias, m.Observacion,
 m.Desayuno, m.Comida, m.Cena, m.ComidaEsp, m.Merienda, m.Promocional, m.PrecioTiempo, m.Activo
 FROM dbo.MenuSemanal m WITH (NOLOCK) " + (idPlanta is int ip && ip > 0 ? "WHERE m.IdPlanta=@ip" : "") + @"
 ORDER BY m.FechaInicio DESC, m.IdPlanta ASC",
                    transform: r => RecetarioMenus.MenuDto(r), param: new { ip = idPlanta ?? 0 });
                return Ok(new { ok = true, menus = rows });
            }
            catch (Exception ex) { _log.LogError(ex, "Menús"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        [HttpGet("menus/{id:int}")]
        public async Task<IActionResult> Menu(int id)
        {
            try
            {
                await using var db = Db();
                if (!await TablaMenusAsync(db)) return SinTabla();
                if (db.State != System.Data.ConnectionState.Open) await db.OpenAsync();
                await using var cmd = db.CreateCommand();
                // Two result sets: the menu header, then its lines with recipe name and codes. The
                // CASE keeps service orders 0–4 as they are and puts every other value last.
                cmd.CommandText = @"
SELECT m.IdMenu, m.IdPlanta, m.FechaInicio, m.FechaFin, m.Comensales, m.Dias, m.Observacion,
 m.Desayuno, m.Comida, m.Cena, m.ComidaEsp, m.Merienda, m.Promocional, m.PrecioTiempo, m.Activo
 FROM dbo.MenuSemanal m WITH (NOLOCK) WHERE m.IdMenu=@id;
SELECT d.IdRenglon, d.MenuSeccion, d.OrdenServicio, d.OrdenDia, d.IdReceta,
  CAST(r.Nombre AS nvarchar(260)) AS RecetaNombre, d.Platos, d.HoraServicio,
  d.Observacion, r.CodigoMaterialSapRaw AS CodigoSapCatalo, r.ActivoSku
 FROM dbo.MenuSemanalDetalle d WITH (NOLOCK)
 LEFT JOIN dbo.Receta r WITH (NOLOCK) ON r.IdReceta = d.IdReceta
 WHERE d.IdMenu=@id
 ORDER BY CASE d.OrdenServicio WHEN 0 THEN 0 WHEN 1 THEN 1 WHEN 2 THEN 2 WHEN 3 THEN 3 WHEN 4 THEN 4 ELSE 5 END,
  OrdenDia, Platos, IdRenglon";
                ReceUtil.P(cmd, "@id", id);
                await using var rd = await cmd.ExecuteReaderAsync();
                // No header row means 404, and the line set is never read.
                if (!await rd.ReadAsync()) return NotFound(new { ok = false, mensaje = "Menú no encontrado." });
                var menu = RecetarioMenus.MenuDto(Fila(rd));
                await rd.NextResultAsync();
                var det = new List<Dictionary<string, object?>>(); while (await rd.ReadAsync()) det.Add(Fila(rd));
                // tiposServicio gives the client the catalogue of service types alongside the
                // menu.
                return Ok(new { ok = true, menu, renglones = det, tiposServicio = RecetarioMenus.TipoServicioDto() });
            }
            catch (Exception ex) { _log.LogError(ex, "Menú"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        [HttpPost("menus/guardar"), ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarMenu([FromBody] MenuReq req)
        {
            try
            {
                await using var db = Db();
                if (!await TablaMenusAsync(db)) return SinTabla();
                // Validation and persistence live in RecetarioMenus; its ArgumentException
                // messages come back as 400.
                var r = await RecetarioMenus.GuardarMenuEstructuraAsync(db, req, Usuario, EsMando);
                return Ok(new { ok = true, id = r.id, renglones = r.renglones, mensaje = $"Guardado · {r.renglones} preparaciones." });
            }
            catch (ArgumentException ex) { return BadRequest(new { ok = false, mensaje = ex.Message }); }
            catch (Exception ex) { _log.LogError(ex, "Guardar menú"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        // No clona metadatos JDE (cuentas, centro de costo) ni enlaces importados.
        [HttpPost("menus/{id:int}/duplicar"), ValidateAntiForgeryToken]
        public async Task<IActionResult> DuplicarMenu(int id, [FromBody] DuplicarReq req)
        {
            try
            {
                await using var db = Db();
                if (!await TablaMenusAsync(db)) return SinTabla();
                // Both dates are required; .Date drops any time part before they are passed on.
                if (req.FechaInicio == null || req.FechaFin == null) return BadRequest(new { ok = false, mensaje = "Indica las fechas del nuevo menú." });
                int nid = await RecetarioMenus.DuplicarMenuAsync(db, id, req.FechaInicio.Value.Date, req.FechaFin.Value.Date, req.Comensales, req.Dias, req.Observacion, Usuario);
                return Ok(new { ok = true, id = nid, mensaje = "Duplicado." });
            }
            catch (ArgumentException ex) { return BadRequest(new { ok = false, mensaje = ex.Message }); }
            catch (Exception ex) { _log.LogError(ex, "Duplicar menú"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        // Activo = la "versión publicada" de ese menú/planta: viene en la consulta personalizada en Enlace.
        [HttpPost("menus/{id:int}/activo"), ValidateAntiForgeryToken]
        public async Task<IActionResult> MenuActivo(int id, [FromBody] ActivoReq req)
        {
            try
            {
                await using var db = Db();
                if (!await TablaMenusAsync(db)) return SinTabla();
                // Returns the resulting state as computed by RecetarioMenus, which also receives
                // the elevated-rights flag.
                bool activo = await RecetarioMenus.SetMenuActivoConexoAsync(db, id, req.Activo, Usuario, EsMando);
                return Ok(new { ok = true, activo, mensaje = activo ? "Menú activado: ya se usa en Operaciones (conteo de bodega)." : "Menú desactivado: ya no se usa en Operaciones." });
            }
            catch (ArgumentException ex) { return BadRequest(new { ok = false, mensaje = ex.Message }); }
            catch (Exception ex) { _log.LogError(ex, "Menú activo"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        /// <summary>
        /// Optional groups to include and an optional weekly stock snapshot for the requisition.
        /// </summary>
        public record GenerarReq(IList<string>? Grupos, MenuStockSemana? StockSemana);

        [HttpPost("menus/{id:int}/requisicion"), ValidateAntiForgeryToken]
        public async Task<IActionResult> GenerarRequisicion(int id, [FromBody] GenerarReq req)
        {
            try
            {
                await using var db = Db();
                if (!await TablaMenusAsync(db)) return SinTabla();
                // Creates the requisition from the menu and returns its new id.
                int nid = await RecetarioMenus.GenerarRequisicionAsync(db, id, Usuario, req.Grupos, req.StockSemana, EsMando);
                return Ok(new { ok = true, id = nid, mensaje = "Requisición creada (estado ABIERTA)." });
            }
            catch (ArgumentException ex) { return BadRequest(new { ok = false, mensaje = ex.Message }); }
            catch (Exception ex) { _log.LogError(ex, "Generar requisición"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        // === Recetas (2.11) ===
        [HttpGet("recetas")]
        public async Task<IActionResult> Recetas([FromQuery] string? q, [FromQuery] string? categoria, [FromQuery] bool inactivas = false)
        {
            // Lists recipes with usage counts, last date offered and substitute progress; inactive
            // recipes are dropped unless inactivas is set.
            try
            {
                await using var db = Db();
                await using var cmd = db.CreateCommand();
                // At most 800 rows in name order; a null @cat or @q turns that filter off, and the
                // search is a substring match on Texto_Busqueda.
                cmd.CommandText = @"
SELECT TOP (800) r.IdReceta AS Id, r.Nombre, r.CategoriaPlanta AS Categoria,
 (SELECT COUNT(1) FROM dbo.RecetaInsumo i WITH (NOLOCK) WHERE i.IdReceta=r.IdReceta) AS Ingredientes,
 (SELECT COUNT(1) FROM dbo.MenuSemanalDetalle d WITH (NOLOCK) WHERE d.IdReceta=r.IdReceta) AS UsosEnMenu,
 (SELECT TOP (1) CAST(m.FechaInicio AS DATE) FROM dbo.MenuSemanalDetalle d WITH (NOLOCK) JOIN dbo.MenuSemanal m WITH (NOLOCK) ON m.IdMenu=d.IdMenu WHERE d.IdReceta=r.IdReceta ORDER BY m.FechaInicio DESC) AS UltimaOferta,
 r.CodigoJde AS CodigoJde, r.Activo AS Activo
 FROM dbo.Receta r WITH (NOLOCK)
 WHERE (1 = 1)
  AND (@cat IS NULL OR r.CategoriaPlanta=@cat)
  AND (@q IS NULL OR r.Texto_Busqueda LIKE '%'+@q+'%')
 ORDER BY r.Nombre";
                ReceUtil.P(cmd, "@cat", string.IsNullOrWhiteSpace(categoria) ? null : categoria.Trim());
                ReceUtil.P(cmd, "@q", string.IsNullOrWhiteSpace(q) ? null : q.Trim());
                // Active ids are read separately and applied in memory, after TOP (800), so fewer
                // than 800 rows can come back.
                var akt = await ReceUtil.Con(db, @"SELECT IdReceta AS Id FROM dbo.Receta WITH (NOLOCK) WHERE Activo=1", null, 0)
                    .QueryAsync(null, x => (int)x["Id"]!);
                var ier = await ReceUtil.TraerIndiceEquivalenciasPorRecetaAsync(db);
                var rows = new List<Dictionary<string, object?>>();
                await using (var rd = await cmd.ExecuteReaderAsync())
                    while (await rd.ReadAsync())
                    {
                        var fil = Fila(rd);
                        if (!inactivas && !akt.Contains(Convert.ToInt32(fil["Id"]))) continue;
                        (int n, int equiv) = ier.GetValueOrDefault(Convert.ToInt32(fil["Id"]), (0, 0));
                        fil["equivTotal"] = n;
                        fil["equivListo"] = equiv;
                        // Example: 4 substitutes with 1 ready gives equivTotal 4, equivListo 1 and
                        // equivPend 3; more ready than total floors at 0.
                        fil["equivPend"] = Math.Max(0, n - equiv);
                        rows.Add(fil);
                    }
                return Ok(new { ok = true, recetas = rows });
            }
            catch (Exception ex) { _log.LogError(ex, "Recetas recetario"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        [HttpGet("recetas/{id:int}")]
        public async Task<IActionResult> Receta(int id)
        {
            try
            {
                // Returns one recipe with its lines, substitutes and directly resolved
                // ingredients.
                await using var db = Db();
                const string sql = @"SELECT IdReceta AS Id, Nombre, CategoriaPlanta AS Categoria, Comentarios, ComentariosAyuda,
 Texto_Busqueda, Usuario_Creador, FechaCreacion, IdFuenteOrdenRelacionado, CodigoJde AS CodigoJde, Activo AS Activo
 FROM dbo.Receta WITH (NOLOCK) WHERE IdReceta=@id";
                // 404 before any other query runs.
                var rec = await db.QueryAsync(sql, id, transform: Fila);
                if (rec.Count == 0) return NotFound(new { ok = false, mensaje = "Receta no encontrada." });
                await using var ingCmd = db.CreateCommand();
                // Lines come back in Consecutivo order, the order GuardarReceta writes them.
                ingCmd.CommandText = @"SELECT Consecutivo, CategoriaPlanta, Insumo, Cantidad, Medida, CostoUnidad, Comentarios,
  Pasos FROM dbo.RecetaInsumo WITH (NOLOCK) WHERE IdReceta=@id ORDER BY Consecutivo";
                ReceUtil.P(ingCmd, "@id", id);
                var ing = new List<Dictionary<string, object?>>();
                await using (var rd = await ingCmd.ExecuteReaderAsync()) while (await rd.ReadAsync()) ing.Add(Fila(rd));
                await using var eqCmd = db.CreateCommand();
                // Only substitutes whose IdIngrediente equals IdReceta. The alternative's name,
                // plant, cost and unit come from the standard view when IdInsumoAlt is positive.
                eqCmd.CommandText = @"SELECT e.IdRecetaEquivalencia AS Id, e.IdIngrediente,
    e.Nombre, e.Cantidad, e.Unidad, e.IdInsumoAlt, e.CostoUnitario, e.Usuario,
    CASE WHEN e.IdInsumoAlt>0 THEN ins.Nombre ELSE e.Nombre END AS InsumoAltNombre,
    CASE WHEN e.IdInsumoAlt>0 THEN ins.CategoriaPlanta ELSE NULL END AS InsumoAltPlanta,
    COALESCE(ins.CostoBaseSistema,ins.CostoBaseDb) AS InsumoAltCosto,
    COALESCE(ins.UnidadBase,e.Unidad) AS InsumoAltMedida
 FROM dbo.EsRecetaEquivalencia e WITH (NOLOCK)
 LEFT JOIN dbo.VW_EQ_INSUMO_ESTANDAR ins WITH (NOLOCK) ON ins.IdInsumo=e.IdInsumoAlt
 WHERE e.IdReceta=@id AND e.IdIngrediente=e.IdReceta ORDER BY InsumoAltNombre, e.Nombre, e.Cantidad";
                ReceUtil.P(eqCmd, "@id", id);
                var alt = new List<Dictionary<string, object?>>();
                await using (var rd2 = await eqCmd.ExecuteReaderAsync())
                    while (await rd2.ReadAsync())
                        alt.Add(Fila(rd2));

                // Ingredientes directos (sin equivalencia): toma el insumo del catálogo por código o por nombre.
                var ec = await ReceUtil.Con(db, @"
SELECT COALESCE(ins.CategoriaPlanta,r.CategoriaPlanta) AS CategoriaPlanta, COALESCE(ins.Nombre,SUBSTRING(ri.Insumo,3,LEN(ri.Insumo))) AS Nombre,
 ri.Cantidad, ri.Medida, ri.Pasos, COALESCE(ins.CostoBaseSistema,ins.CostoBaseDb) AS CostoUnitario
 FROM dbo.RecetaInsumo ri WITH (NOLOCK)
 JOIN dbo.Receta r WITH (NOLOCK) ON r.IdReceta=ri.IdReceta
 LEFT JOIN dbo.VW_EQ_INSUMO_ESTANDAR ins WITH (NOLOCK) ON ins.IdInsumo=COALESCE(
   CASE WHEN ico.n=1 THEN (SELECT MIN(s.idInsumo) FROM dbo.VW_EQ_INSUMO_ESTANDAR s WITH (NOLOCK) WHERE REPLICATE('0',13-LEN(s.idSAP))+CONVERT(nvarchar(13),s.idSAP)=LEFT(ri.Insumo,13) AND COALESCE(s.CostoBaseSistema,s.CostoBaseDb)>0) END,
   (SELECT TOP (1) s.idInsumo FROM dbo.VW_EQ_INSUMO_ESTANDAR s WITH (NOLOCK)
     WHERE NULLIF(s.descripcion,N'')=NULLIF(SUBSTRING(ri.Insumo,3,LEN(ri.Insumo)),N'') AND COALESCE(s.CostoBaseSistema,s.CostoBaseDb)>0 ORDER BY s.idInsumo))
 CROSS JOIN (SELECT COUNT(DISTINCT REPLICATE('0',13-LEN(idSAP))+CONVERT(nvarchar(13),idSAP)) AS n FROM dbo.VW_EQ_INSUMO_ESTANDAR WITH (NOLOCK) WHERE idSAP IS NOT NULL AND idSAP<>'') ico
 WHERE ri.IdReceta=@id AND (NOT EXISTS(SELECT 1 FROM dbo.EsRecetaEquivalencia e WITH (NOLOCK)
   WHERE e.IdReceta=ri.IdReceta AND e.IdIngrediente=ri.IdIngrediente)
   OR COALESCE(ins.CostoBaseSistema,ins.CostoBaseDb)>0)
 ORDER BY ri.Consecutivo", new { id }).QueryAsync(null, x => Fila(x));
                // ec resolves each line to the view. When the view holds exactly one distinct
                // 13-digit zero-padded code, it matches the first 13 characters of Insumo;
                // otherwise it takes the lowest id whose description equals Insumo from its third
                // character, always among rows with a positive cost. A line is kept when it has no
                // substitute or resolved to a positive cost.
                return Ok(new { ok = true, receta = rec[0], ingredientes = ing, ec, equivalencias = alt });
            }
            catch (Exception ex) { _log.LogError(ex, "Receta recetario"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        /// <summary>
        /// A recipe line as sent by the client; its Consecutivo is ignored on save.
        /// </summary>
        public record EcReq(int Consecutivo, string CategoriaPlanta, string Insumo,
            decimal? Cantidad, string? Medida, string? Pasos);
        public record RecetaReq(int? IdReceta, string Nombre, string? Categoria, string? Comentarios,
            string? Ayuda,
            IList<EcReq>? Ingredientes);

        [HttpPost("recetas/guardar"), ValidateAntiForgeryToken]
        public async Task<IActionResult> GuardarReceta([FromBody] RecetaReq req)
        {
            try
            {
                // The help text may be up to 9000 characters and is cleaned before validation.
                var ayudaLimp = Limpio(req.Ayuda, 9000);
                if (string.IsNullOrWhiteSpace(req.Nombre)) return BadRequest(new { ok = false, mensaje = "El nombre de la receta es obligatorio." });
                if (string.IsNullOrWhiteSpace(req.Categoria)) return BadRequest(new { ok = false, mensaje = "La categoría de planta es obligatoria." });
                if (req.Ingredientes == null || req.Ingredientes.Count == 0) return BadRequest(new { ok = false, mensaje = "La receta debe tener al menos un ingrediente." });
                // A missing quantity is accepted; only zero or negative is rejected.
                if (req.Ingredientes.Any(i => string.IsNullOrWhiteSpace(i.Insumo) || i.Cantidad is decimal q && q <= 0))
                    return BadRequest(new { ok = false, mensaje = "Un ingrediente no tiene insumo o cantidad." });
                await using var db = Db();
                if (!await TablaAsync(db)) return SinTabla();

                // Header, lines, substitute deletion and audit commit together.
                await using var scope = await ReceUtil.BeginScopeAsync(db);
                // A missing or non-positive id makes ReceUtil.NuevoIdAsync assign a new one.
                int id = req.IdReceta is int r0 && r0 > 0 ? r0 : await ReceUtil.NuevoIdAsync(db, "Receta", "IN");
                var textoIng = ReceUtil.TextoBusqueda(req.Nombre!, req.Ingredientes.Select(i => (i.Insumo, i.CategoriaPlanta)));
                const string sqlExiste = @"SELECT TOP 1 CategoriaPlanta AS Categoria,
  Texto_Busqueda AS TextoBusqueda, Activo AS Activo FROM dbo.Receta WITH (NOLOCK) WHERE IdReceta=@id";
                // The existing row decides between insert and edit; its category and search text
                // feed the change audit.
                var viejoFila = await db.QueryAsync(sqlExiste, id, transform: Fila);
                var vCategoria = viejoFila.Count == 0 ? null : (viejoFila[0]["Categoria"] as string);
                var vTextoBusqueda = viejoFila.Count == 0 ? null : (viejoFila[0]["TextoBusqueda"] as string);
                var vActivo = viejoFila.Count == 0 ? null : viejoFila[0]["Activo"];
                if (viejoFila.Count == 0)
                {
                    await db.ExecuteAsync(@"
INSERT INTO dbo.Receta (IdReceta, IdIngrediente, Nombre, CategoriaPlanta, Comentarios,
    ComentariosAyuda,
 Texto_Busqueda, Usuario_Creador, FechaCreacion, Activo)
VALUES (@id, @id, @n, @c, @com, @ay, @t, @usr, SYSUTCDATETIME(), 1)",
                        new { id, n = Limpio(req.Nombre, 270), c = Limpio(req.Categoria, 180),
                            com = Limpio(req.Comentarios, 1000), ay = ayudaLimp, t = textoIng, usr = Usuario });
                }
                else
                {
                    // A change to the search text or category writes an extra edit entry in
                    // addition to the closing one.
                    var busquedaDistinta = textoIng != vTextoBusqueda;
                    var categoriaDistinta = vCategoria != req.Categoria;
                    if (busquedaDistinta || categoriaDistinta)
                        await RecetarioAudit.RegistrarAsyncContexto(db, scope, "Receta", id, "EditarReceta",
                            $"Receta {(categoriaDistinta ? $"N.°{id},  categoria" : "Receta N.° " + id + ", ")}".Trim(),
                            $"Cargo: ts={(busquedaDistinta ? "sí" : "no")} categ={ (categoriaDistinta ? vCategoria + " → " + req.Categoria : "igual")}");
                }

                // Saving an inactive recipe makes it active again.
                if (vActivo is bool act0 && !act0) await db.ExecuteAsync(@"
UPDATE dbo.Receta SET Activo=1 WHERE IdReceta=@id AND Activo=0", new { id=id });
                // Lines and recipe-level substitutes are deleted and rewritten, so Consecutivo is
                // renumbered 1..n in request order. Example: lines sent as 5, 2, 9 are stored as
                // 1, 2, 3.
                await db.ExecuteAsync(@"DELETE FROM dbo.RecetaInsumo WHERE IdReceta=@id", new { id });
                await db.ExecuteAsync(@"DELETE FROM dbo.EsRecetaEquivalencia WHERE IdReceta=@id AND IdIngrediente=@id", new { id });
                int n = 0;
                foreach (var ic in req.Ingredientes!)
                {
                    n++;
                    // CostoUnidad and Comentarios are always stored as null from this endpoint.
                    await db.ExecuteAsync(@"
INSERT INTO dbo.RecetaInsumo (IdReceta, IdIngrediente, Consecutivo, CategoriaPlanta,
 Insumo, Cantidad, Medida, CostoUnidad, Comentarios, Pasos)
VALUES (@id, @id, @k, @cat, @ins, @qty, @med, @cu, @com, @pas)",
                        new { id, k = n, cat = Limpio(ic.CategoriaPlanta, 180), ins = Limpio(ic.Insumo, 260),
                            qty = ic.Cantidad, med = Limpio(ic.Medida, 50), cu = (decimal?)null,
                            com = (decimal?)null, pas = Limpio(ic.Pasos, 2000) });
                }

                // Create or edit is judged by whether the request carried an id, not by whether
                // the row existed.
                int idAu = await RecetarioAudit.RegistrarAsyncContexto(
                    db, scope, "Receta", id, req.IdReceta is int ? "EditarReceta" : "CrearReceta",
                    (req.IdReceta is int ? $"Receta {id} editada" : $"Receta {id} creada") + $" ({n} ingredientes)",
                    $"Nombre «{Limpio(req.Nombre, 270)}»; categoría {Limpio(req.Categoria, 180)}; ingredientes {n}"
                        + (viejoFila.Count == 0 ? null : $"; prep. antes: '{Limpio(vCategoria, 180) ?? "—"}' bsq anterio: '{vTextoBusqueda ?? "—"}'"));
                await scope.CommitAsync();
                return Ok(new { ok = true, id, mensaje = $"Receta guardada ({n} ingredientes)." });
            }
            catch (Exception ex) { _log.LogError(ex, "Guardar receta"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }

        /// <summary>Cambia si la receta está activa para uso o se desactiva. Una receta inactiva no aparece en los menús.</summary>
        [HttpPost("recetas/{id:int}/activo"), ValidateAntiForgeryToken]
        public async Task<IActionResult> RecetaActivo(int id, [FromBody] ActivoReq req)
        {
            try
            {
                await using var db = Db();
                if (!await TablaAsync(db)) return SinTabla();
                const string sql = @"SELECT Nombre, Activo AS Activo FROM dbo.Receta WITH (NOLOCK) WHERE IdReceta=@id";
                var ant = await db.QueryAsync(sql, id, transform: Fila);
                if (ant.Count == 0) return NotFound(new { ok = false, mensaje = "Receta no encontrada." });
                // A null Activo is treated as active.
                var act = ant[0]["Activo"] is bool n0 ? n0 : true;
                // Asking for the state already in place returns success with no write and no audit
                // entry.
                if (act == req.Activo) return Ok(new { ok = true, activo = req.Activo, mensaje = req.Activo ? "Ya está activa." : "Ya está desactivada." });
                await db.ExecuteAsync(@"UPDATE dbo.Receta SET Activo=@a WHERE IdReceta=@id", new { id, a = req.Activo ? 1 : 0 });
                // The audit entry is written after the update outside any scope, recording the
                // previous and new state.
                int idAu = await RecetarioAudit.RegistrarAsyncContexto(
                    db, null, "Receta", id, "EstadoReceta",
                    $"Receta «{ant[0]["Nombre"]}»  ({ (req.Activo ? "Activada" : "Desactivada")})",
                    $"Estado: {(act ? "Activada" : "Desactivada")} → {(req.Activo ? "Activada" : "Desactivada")}");
                return Ok(new { ok = true, activo = req.Activo, mensaje = "Listo." });
            }
            catch (Exception ex) { _log.LogError(ex, "Estado receta"); return StatusCode(500, new { ok = false, mensaje = MsgError }); }
        }
    }
}
