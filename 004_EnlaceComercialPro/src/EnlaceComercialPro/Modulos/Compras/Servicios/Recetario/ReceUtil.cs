/*
 * Helpers of the recipe-book API: table and column checks, a transaction scope that the
 * connection helpers (RecetarioConexion) join, catalogue look-ups over the tables the recipe SQL
 * uses (Receta, RecetaInsumo, MenuSemanal, MenuSemanalDetalle, EsRecetaEquivalencia,
 * tblSapInsumos, VW_EQ_INSUMO_ESTANDAR, EsSal), SKU reading and the grouping of imported lines
 * into recipes. Every value goes to SQL as a parameter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario.Conexiones;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;

public static class ReceUtil
{
    /// <summary>Most ingredient rows one import may carry (the per-plant plan takes the same cap).</summary>
    public const int MaxInsumosEnMemoria = 100_000;

    static readonly ConditionalWeakTable<SqlConnection, SqlTransaction> Transacciones = new();

    internal static SqlTransaction? TransaccionDe(SqlConnection db)
        => Transacciones.TryGetValue(db, out var tx) ? tx : null;

    /// <summary>Transaction on the connection; rolled back on dispose unless committed.</summary>
    public sealed class Scope : IAsyncDisposable
    {
        readonly SqlConnection _db;
        readonly SqlTransaction _tx;
        bool _fin;
        internal Scope(SqlConnection db, SqlTransaction tx) { _db = db; _tx = tx; }
        public SqlTransaction Transaccion => _tx;
        public async Task CommitAsync()
        {
            await _tx.CommitAsync();
            _fin = true;
            Transacciones.Remove(_db);
        }
        public async ValueTask DisposeAsync()
        {
            if (!_fin)
            {
                Transacciones.Remove(_db);
                try { await _tx.RollbackAsync(); } catch (InvalidOperationException) { }
            }
            await _tx.DisposeAsync();
        }
    }

    public static async Task<Scope> BeginScopeAsync(SqlConnection db)
    {
        if (db.State != System.Data.ConnectionState.Open) await db.OpenAsync();
        var tx = (SqlTransaction)await db.BeginTransactionAsync();
        Transacciones.AddOrUpdate(db, tx);
        return new Scope(db, tx);
    }

    /// <summary>A statement bound to a connection, run later with its rows as dictionaries.</summary>
    public sealed class Consulta
    {
        readonly SqlConnection _db; readonly string _sql; readonly object? _param;
        internal Consulta(SqlConnection db, string sql, object? param) { _db = db; _sql = sql; _param = param; }
        public Task<List<T>> QueryAsync<T>(object? param, Func<Dictionary<string, object?>, T> transform)
            => _db.QueryAsync(_sql, param ?? _param, transform);
    }

    /// <summary>timeout: seconds, 0 for the connection's default.</summary>
    public static Consulta Con(SqlConnection db, string sql, object? param, int timeout = 0) => new(db, sql, param);

    public static void P(SqlCommand cmd, string nombre, object? valor)
        => cmd.Parameters.AddWithValue(nombre, valor ?? DBNull.Value);

    /// <summary>True when every named dbo table exists; an empty name is a table that is not known.</summary>
    public static async Task<bool> ExisteTablaRecetarioAsync(SqlConnection db, params string[] tablas)
    {
        foreach (var t in tablas)
        {
            if (string.IsNullOrWhiteSpace(t)) return false;
            var n = await db.QueryUnoAsync<int>(@"SELECT COUNT(1) FROM sys.tables t JOIN sys.schemas s ON s.schema_id=t.schema_id
WHERE s.name=N'dbo' AND t.name=@t", new { t });
            if (n == 0) return false;
        }
        return true;
    }

    public static async Task<bool> ExisteColEquivFlAsync(SqlConnection db, string columna)
        => await db.QueryUnoAsync<int?>("SELECT COL_LENGTH(N'dbo.EsRecetaEquivalencia', @c)", new { c = columna }) != null;

    public static Task<RecetarioMotor> CargarMotorAsync(SqlConnection db)
        => RecetarioMotor.CargarAsync(db, TransaccionDe(db));

    /// <summary>Per recipe: substitutes in all and those tied to a catalogue ingredient (ready).</summary>
    public static async Task<Dictionary<int, (int, int)>> TraerIndiceEquivalenciasPorRecetaAsync(SqlConnection db)
    {
        if (!await ExisteTablaRecetarioAsync(db, EsTablasRow.T.Equivalencia)) return new();
        var rows = await db.QueryAsync(@"SELECT IdReceta, COUNT(1) AS n, SUM(CASE WHEN IdInsumoAlt>0 THEN 1 ELSE 0 END) AS listo
 FROM dbo.EsRecetaEquivalencia WITH (NOLOCK) GROUP BY IdReceta",
            transform: r => (Id: Convert.ToInt32(r["IdReceta"]), N: Convert.ToInt32(r["n"]), L: Convert.ToInt32(r["listo"] ?? 0)));
        return rows.ToDictionary(x => x.Id, x => (x.N, x.L));
    }

    /// <summary>Per ingredient: o substitutes, p of them still without a catalogue ingredient.</summary>
    public static async Task<Dictionary<int, (int o, int p)>> TraerIndicePorInsumoAsync(SqlConnection db)
    {
        var rows = await db.QueryAsync(@"SELECT IdIngrediente, COUNT(1) AS o, SUM(CASE WHEN COALESCE(IdInsumoAlt,0)>0 THEN 0 ELSE 1 END) AS p
 FROM dbo.EsRecetaEquivalencia WITH (NOLOCK) GROUP BY IdIngrediente",
            transform: r => (Id: Convert.ToInt32(r["IdIngrediente"]), O: Convert.ToInt32(r["o"]), P: Convert.ToInt32(r["p"] ?? 0)));
        return rows.ToDictionary(x => x.Id, x => (x.O, x.P));
    }

    /// <summary>Rows keyed by one column; fc makes the keys case-insensitive.</summary>
    public static async Task<Dictionary<string, string>> CarHashAsync(SqlConnection db, string sql, string clave,
        Func<Dictionary<string, object?>, string?> valor, bool fc = false)
    {
        var d = new Dictionary<string, string>(fc ? StringComparer.OrdinalIgnoreCase : StringComparer.Ordinal);
        foreach (var r in await db.QueryAsync(sql))
        {
            var k = Convert.ToString(r[clave])?.Trim();
            if (!string.IsNullOrEmpty(k)) d.TryAdd(k, valor(r)!);
        }
        return d;
    }

    /// <summary>Menus already stored, by the id the import names.</summary>
    public static async Task<Dictionary<string, Dictionary<string, object?>>> MenusPorIdAsync(
        SqlConnection db, IEnumerable<string> ids, SqlTransaction? tx)
    {
        var d = new Dictionary<string, Dictionary<string, object?>>(StringComparer.OrdinalIgnoreCase);
        foreach (var id in ids.Distinct(StringComparer.OrdinalIgnoreCase))
        {
            if (!int.TryParse(id, out var n)) continue;
            var r = await db.QueryAsync(@"SELECT IdMenu, IdPlanta, Comensales, Activo FROM dbo.MenuSemanal WHERE IdMenu=@n", new { n });
            if (r.Count > 0) d[id] = r[0];
        }
        return d;
    }

    public static async Task<Dictionary<string, object?>?> TraerEnlaceIniAsync(SqlConnection db, string idMenu, string idReceta, SqlTransaction? tx)
    {
        if (!int.TryParse(idMenu, out var m) || !int.TryParse(idReceta, out var r)) return null;
        var f = await db.QueryAsync(@"SELECT TOP 1 IdRenglon, OrdenServicio, Platos FROM dbo.MenuSemanalDetalle
 WHERE IdMenu=@m AND IdReceta=@r", new { m, r });
        return f.Count > 0 ? f[0] : null;
    }

    public static async Task<Dictionary<ClavePar, Dictionary<string, object?>?>> IniciosPorClaveAsync(
        SqlConnection db, IEnumerable<ClavePar> claves, SqlTransaction? tx)
    {
        var d = new Dictionary<ClavePar, Dictionary<string, object?>?>();
        foreach (var c in claves.Distinct())
            if (c.IdMenu != null && c.IdReceta != null && !d.ContainsKey(c))
                d[c] = await TraerEnlaceIniAsync(db, c.IdMenu, c.IdReceta, tx);
        return d;
    }

    /// <summary>A SKU is a positive whole number; anything else has none.</summary>
    public static int? NumeroSku(int id) => id > 0 ? id : null;

    public static int? NumeroSku(string? s)
        => int.TryParse((s ?? "").Trim(), System.Globalization.NumberStyles.None,
            System.Globalization.CultureInfo.InvariantCulture, out var n) && n > 0 ? n : null;

    /// <summary>Supplier row code for a SKU: its whole part.</summary>
    public static int NumeroToleranciaScore(decimal sku) => (int)decimal.Truncate(sku);

    /// <summary>For each SKU, in the set's order: the SKU, whether EsSal has it and the caller's test on its row.</summary>
    public static async Task<List<(int, bool, bool)>> RefinarEquivalenciasAsync(SqlConnection db, bool soloDistintos,
        HashSet<int> skus, Func<Dictionary<string, object?>, bool> listo)
    {
        var res = new List<(int, bool, bool)>();
        foreach (var s in skus)
        {
            var f = await db.QueryAsync(@"SELECT TOP 1 s AS Sku, c AS SkuDestino FROM dbo.EsSal WITH (NOLOCK)
 WHERE s=@s" + (soloDistintos ? " AND c<>s" : ""), new { s });
            res.Add((s, f.Count > 0, f.Count > 0 && listo(f[0])));
        }
        return res;
    }

    public static Task<string?> SkuLinkDeInsumoAsync(SqlConnection db, int idInsumo)
        => db.QueryUnoAsync<string?>(@"SELECT TOP 1 CONVERT(nvarchar(40), idSAP) FROM dbo.VW_EQ_INSUMO_ESTANDAR WITH (NOLOCK)
 WHERE idInsumo=@id AND idSAP IS NOT NULL", new { id = idInsumo });

    /// <summary>Value written as a substitute's link: the chosen ingredient's id.</summary>
    public static string? CaminoEquivLink(int? idInsumoAlt) => idInsumoAlt is > 0 ? idInsumoAlt.Value.ToString() : null;

    /// <summary>Writes a substitute's link by id (IdInsumoPlanta) or by SKU (SkuLink).</summary>
    public static Task<int> SetFoldEquivEnTablaAsync(SqlConnection db, int idEquivalencia, string modo, string? valor)
        => db.ExecuteAsync(modo == "Id"
                ? "UPDATE dbo.EsRecetaEquivalencia SET IdInsumoPlanta=TRY_CONVERT(INT,@v) WHERE IdRecetaEquivalencia=@id"
                : "UPDATE dbo.EsRecetaEquivalencia SET SkuLink=@v WHERE IdRecetaEquivalencia=@id",
            new { v = valor, id = idEquivalencia });

    /// <summary>
    /// Kept for the price flow: the source holds no statement for the supplier back-up it names,
    /// so nothing is written.
    /// </summary>
    public static Task BackupProveedoresEqueUmbralAsync(SqlConnection db, string sku) => Task.CompletedTask;

    /// <summary>Next id of a recipe-book table (Receta), read under lock inside the caller's scope.</summary>
    public static Task<int> NuevoIdAsync(SqlConnection db, string tabla, string origen)
    {
        if (tabla != "Receta") throw new ArgumentException($"Tabla sin identificador conocido: {tabla}.");
        return db.QueryUnoAsync<int>("SELECT ISNULL(MAX(IdReceta),0)+1 FROM dbo.Receta WITH (UPDLOCK, HOLDLOCK)");
    }

    /// <summary>Lower-case search text: the recipe name, then each ingredient and its category, at most 4000 characters.</summary>
    public static string TextoBusqueda(string nombre, IEnumerable<(string Insumo, string CategoriaPlanta)> insumos)
    {
        var t = string.Join(" ", new[] { nombre }.Concat(insumos.SelectMany(i => new[] { i.Insumo, i.CategoriaPlanta }))
            .Where(s => !string.IsNullOrWhiteSpace(s)).Select(s => s.Trim()).Distinct(StringComparer.OrdinalIgnoreCase))
            .ToLowerInvariant();
        return t.Length <= 4000 ? t : t[..4000];
    }

    /// <summary>Search text without control characters or LIKE wildcards.</summary>
    public static string TextoLimpio(string s)
    {
        var sb = new StringBuilder();
        foreach (var ch in s.Normalize(NormalizationForm.FormC))
            if (!char.IsControl(ch) && ch != '%' && ch != '_' && ch != '[' && ch != ']') sb.Append(ch);
        return sb.ToString();
    }

    /// <summary>An imported recipe: its id, first sheet line, category code and lines.</summary>
    public sealed record RecetaImportada(string Id, string Nombre, int Linea, string? Codigo, Categoria Cat,
        List<RecetasFlujoExcel.Editable> Lineas);
    public sealed record Categoria(string? Codigo, bool Valido);

    /// <summary>
    /// Groups the flat lines into recipes in sheet order. A recipe's category is its first line's;
    /// it is valid when every line names the same one. The second result lists the cell errors.
    /// </summary>
    public static (List<RecetaImportada>, List<string>) Agrupar(
        List<(string Id, RecetasFlujoExcel.Editable Ed, Dictionary<string, string> Col)> filas)
    {
        var recs = new List<RecetaImportada>();
        var errores = new List<string>();
        int n = 0;
        foreach (var g in filas.Select(f => (f, i: ++n)).GroupBy(x => x.f.Id, StringComparer.OrdinalIgnoreCase))
        {
            var lin = g.Select(x => x.f.Ed).ToList();
            var cod = lin.Select(l => l.CategoriaPlanta).FirstOrDefault(c => c != null);
            bool valido = cod != null && lin.All(l => string.Equals(l.CategoriaPlanta, cod, StringComparison.OrdinalIgnoreCase));
            recs.Add(new RecetaImportada(g.Key, g.Key, g.First().i, cod, new Categoria(cod, valido), lin));
            foreach (var x in g)
                foreach (var e in x.f.Col.Where(c => c.Value != null))
                    errores.Add($"Receta {g.Key}, línea {x.f.Ed.Consecutivo}: {e.Value}");
        }
        return (recs, errores);
    }
}
