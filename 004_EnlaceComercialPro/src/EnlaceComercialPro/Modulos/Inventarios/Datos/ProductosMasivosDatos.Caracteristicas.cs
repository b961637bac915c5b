/*
 * Bulk-edits product characteristic columns and keeps a per-column before/after record so that a
 * batch can be undone column by column. PreviewCaractAsync and ConteosCaractAsync report how many
 * products a filter touches, how many of them appear in packages, and how many sales movements
 * involve products whose sensitive values would change. EjecutarCaractAsync uses the same lock,
 * token, validation and recount sequence as the price path. It then runs the caller's SET and
 * spreads the OUTPUT into one ECP_MasivoCaractDetalle row per product and column.
 * DeshacerCaractAsync restores each column only where it still holds the value the batch left,
 * then resets related flags.
 */
using System.Text;
using Dapper;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using SynoBex.Modulos.Inventarios.Modelos;
using Microsoft.Data.SqlClient;
namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

/// <summary>
/// Características del masivo: previews, conteos de paquetes y de
/// movimientos, valores ANTES/DESPUÉS por COLUMNA (multi-asignación) y
/// deshacer que restaura solo la característica tocada y sus flags de aviso.
/// </summary>
public static partial class ProductosMasivosDatos
{
    /// <summary>
    /// Yields 1 only when both lot tables exist as user tables; if either is missing it yields 0.
    /// </summary>
    private const string SqlTablasCaractExisten = "SELECT CASE WHEN OBJECT_ID('dbo.ECP_MasivoCaractDetalle','U') IS NULL OR OBJECT_ID('dbo.ECP_MasivoCaractLote','U') IS NULL THEN 0 ELSE 1 END";

    /// <summary>Indica si existen las tablas de lotes de características.</summary>
    public static async Task<bool> TablasLoteCaractExistenAsync(string cs)
    {
        using var db = new SqlConnection(cs);
        return await db.ExecuteScalarAsync<int>(SqlTablasCaractExisten) != 0;
    }

    private static DynamicParameters Parametros(object whereArgs, object extra)
    {
        var p = new DynamicParameters();
        p.AddDynamicParams(whereArgs);
        p.AddDynamicParams(extra);
        return p;
    }

    /// <summary>Preview de características: valida antes de consultar y
    /// devuelve el total del filtro y hasta <paramref name="limit"/> filas
    /// con las columnas pedidas.</summary>
    public static async Task<(string? Error, int Total, IEnumerable<dynamic>? Filas)> PreviewCaractAsync(
        string cs, string where, object whereArgs, string colsPreview, int limit,
        Func<SqlConnection, Task<string?>> validar)
    {
        using var db = new SqlConnection(cs);
        // Validation runs before any query; a non-null message returns at once with a zero total
        // and no rows.
        string? error = await validar(db);
        if (error != null)
            return (error, 0, null);
        int total = await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM Ecp_Productos WHERE " + where, whereArgs);
        // ClaveProducto is always selected, and the requested columns are appended only when
        // colsPreview has text.
        IEnumerable<dynamic> filas = await db.QueryAsync<dynamic>(
            $"SELECT TOP (@limit) ClaveProducto{(string.IsNullOrWhiteSpace(colsPreview) ? "" : ", " + colsPreview)} FROM Ecp_Productos WHERE {where} ORDER BY ClaveProducto",
            Parametros(whereArgs, new { limit }));
        return (null, total, filas);
    }

    /// <summary>Conteos de los cambios sensibles: si se pide, los productos
    /// del filtro que forman parte de paquetes; si no hay, los movimientos
    /// comerciales (Normal+restaurados) de los productos cuyo valor sensible
    /// cambiaría.</summary>
    public static async Task<(int Paquetes, int Movimientos)>
        ConteosCaractAsync(SqlConnection db,
            SqlTransaction? tx, string where, object whereArgs,
            IReadOnlyList<(string Campo, object Nuevo)> sensibles,
            bool revisarPaquetes)
    {
        // Each sensitive field becomes a condition of the form "v.Campo <> @sN" with its own
        // parameter, so two fields give @s0 and @s1; a product whose current value is NULL does
        // not satisfy <>, so it is not counted as changing.
        var sub = new List<string>();
        var p = new DynamicParameters();
        p.AddDynamicParams(whereArgs);
        int i = 0;
        foreach ((string Campo, object Valor) in sensibles)
        {
            sub.Add(
                "v." + Campo + " <> @s" + i);
            p.Add("@s" + i, Valor);
            i += 1;
        }

        // With no sensitive changes nothing is queried and both counts are zero.
        if (sub.Count == 0)
            return (0, 0);
        if (revisarPaquetes)
        {
            // The filter runs against Ecp_Productos under the alias v, so the caller's where must
            // fit that alias; if any filtered product appears as a Valor in Ecp_Paquetes, the
            // method returns that count and skips counting movements.
            int paquetes = await db.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM Ecp_Productos v WHERE " + where
                + " AND EXISTS (SELECT 1 FROM dbo.Ecp_Paquetes x WHERE x.Valor = v.ClaveProducto)", p, tx);
            if (paquetes > 0)
                return (paquetes, 0);
        }
        // Counts movement detail rows, not products, from headers whose status is Normal or begins
        // with Restaurada, limited to filtered products where at least one sensitive field would
        // change.
        int num3 = await db.ExecuteScalarAsync<int>(
            "\r\n                       SELECT COUNT(1)\r\n                        FROM Ecp_VentasMovimientosDetalle d\r\n                       INNER JOIN Ecp_VentasMovimientosEncabezado e ON e.ClaveRegistroVenta = d.ClaveRegistroVenta\r\n                        WHERE (e.Estatus = 'Normal' OR e.Estatus LIKE 'Restaurada%') AND d.ClaveProducto IN \r\n                            (SELECT ClaveProducto FROM Ecp_Productos v WHERE " + where + " AND (" + string.Join(" OR ", sub) + "))",
            p, tx);
        return (0, num3);
    }

    /// <summary>Aplica el SET en una transacción con bloqueo, token
    /// idempotente y revalidación; guarda el lote con los valores
    /// ANTES/DESPUÉS de cada columna y registra el evento.</summary>
    public static async Task<MasivoEjecutado> EjecutarCaractAsync(
        string cs, string setSql,
        DynamicParameters args, IReadOnlyList<string> colsSnap,
        string where, object whereArgs,
        string usuario, string cambiosJson, string? filtroJson,
        Func<int?> consumirToken,
        Func<SqlConnection, SqlTransaction?, Task<string?>> validar)
    {
        var r = new MasivoEjecutado();
        using var db = new SqlConnection(cs);
        await db.OpenAsync();
        using var tx = (SqlTransaction)await db.BeginTransactionAsync();
        try
        {
            if (await db.ExecuteScalarAsync<int>(
                    "SELECT COUNT(1) FROM Ecp_Productos WITH (UPDLOCK, HOLDLOCK)", null, tx) < 0)
            {
                await tx.RollbackAsync();
                r.Resultado = ResultadoMasivo.Ocupado;
                return r;
            }
            int? num = consumirToken();
            if (!num.HasValue)
            {
                await tx.RollbackAsync();
                r.Resultado = ResultadoMasivo.TokenInvalido;
                return r;
            }

            r.Esperado = num.Value;
            // Validation runs inside the transaction after the lock, so it sees the same data the
            // update will; a message ends the attempt as ErrorValidacion, with the text in
            // r.Error.
            string? str = await validar(db, tx);
            if (str != null)
            {
                await tx.RollbackAsync();
                r.Resultado = ResultadoMasivo.ErrorValidacion;
                r.Error = str;
                return r;
            }

            // Unlike the price path, the recount uses the plain filter, and it must equal the
            // token's number or the attempt ends as Cambiaron.
            r.Ahora = await db.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM Ecp_Productos WHERE " + where, whereArgs, tx);
            if (r.Ahora != r.Esperado)
            {
                await tx.RollbackAsync();
                r.Resultado = ResultadoMasivo.Cambiaron;
                return r;
            }

            int num4 = await db.ExecuteScalarAsync<int>(
                "INSERT INTO dbo.ECP_MasivoCaractLote\r\n                           (Fecha, Usuario, FiltroJson, Cambios, Afectados, Estado)\r\n                         VALUES\r\n                           (GETDATE(), @usuario, @filtro, @cambios, 0, 'aplicado'); SELECT CAST(SCOPE_IDENTITY() AS INT)",
                new
                {
                    usuario,
                    cambios = cambiosJson,
                    filtro = filtroJson
                }, tx);
            // Each snapshot column i gets a before column a{i} and an after column d{i}, both
            // NVARCHAR(400), so columns of any type fit one table; colsSnap [ClaveMarca,
            // ClaveClasificacion] gives a0, d0, a1, d1.
            string tipos = string.Join(", ",
                colsSnap.Select((c, i) => $"a{i} NVARCHAR(400), d{i} NVARCHAR(400)"));
            // The OUTPUT list must keep the same column order as tipos, because it fills @t by
            // position after ClaveProducto.
            string salida = string.Join(", ",
                colsSnap.Select(c => $"CAST(deleted.{c} AS NVARCHAR(400)), CAST(inserted.{c} AS NVARCHAR(400))"));
            // Each snapshot column becomes one VALUES row with its name and its a/d pair, which
            // CROSS APPLY uses to turn one @t row into one detail row per column; 3 products with
            // 2 columns give 6 detail rows.
            string valores = string.Join(", ",
                colsSnap.Select((c, i) => $"(N'{c}', t.a{i}, t.d{i})"));
            // The SET parameters are copied into a fresh set, then the filter arguments and the
            // lot id are added, so one set serves the SET, the WHERE and the detail insert.
            var p = new DynamicParameters();
            foreach (string nombre in args.ParameterNames)
                p.Add(nombre, args.Get<object>(nombre));
            p.AddDynamicParams(whereArgs);
            p.Add("@idLote", num4);
            // @@ROWCOUNT is read right after the UPDATE, before the detail INSERT resets it, and
            // the final SELECT returns that number of updated products.
            string text = $@"DECLARE @t TABLE (ClaveProducto NVARCHAR(50), {tipos});
UPDATE Ecp_Productos SET {setSql}
OUTPUT inserted.ClaveProducto, {salida} INTO @t
WHERE {where};
DECLARE @n INT = @@ROWCOUNT;
INSERT INTO dbo.ECP_MasivoCaractDetalle (IdLote, ClaveProducto, Campo, Antes, Despues)
SELECT @idLote, t.ClaveProducto, x.Campo, x.Antes, x.Despues
FROM @t t CROSS APPLY (VALUES {valores}) x(Campo, Antes, Despues);
SELECT @n;";
            int num5 = await db.ExecuteScalarAsync<int>(text, p, tx);
            await db.ExecuteAsync(
                "UPDATE dbo.ECP_MasivoCaractLote SET Afectados = @afectados WHERE Id = @idLote;\r\n                         INSERT INTO dbo.ECP_Eventos\r\n                           (Tipo, FiltroJson, Valor, Afectados, Usuario)\r\n                         SELECT 'CARACT', FiltroJson, Cambios, Afectados, Usuario FROM dbo.ECP_MasivoCaractLote WHERE Id = @idLote",
                new
                {
                    afectados = num5,
                    idLote = num4
                }, tx);
            await tx.CommitAsync();
            r.Resultado = ResultadoMasivo.Ok;
            r.Afectados = num5;
            r.IdLote = num4;
        }
        catch
        {
            try
            {
                await tx.RollbackAsync();
            }
            catch
            {
            }

            throw;
        }

        return r;
    }

    /// <summary>
    /// Deshace un lote de caracteristicas: restaura por PERTENENCIA — cada
    /// columna toca solo a los productos que todavia tienen el valor que dejo
    /// el lote en esa columna. Si se restauran campos de catalogo se limpian
    /// sus flags de fuera de catalogo, y si se restaura la forma se recalcula
    /// el avaluo (CosPro). Devuelve los restaurados y el total del lote.
    /// </summary>
    public static async Task<(ResultadoDeshacer Resultado, int Restaurados,
        int Total)> DeshacerCaractAsync(string cs, int idLote, string usuario,
        Func<string, bool> campoPermitido)
    {
        using var db = new SqlConnection(cs);
        await db.OpenAsync();
        // Without the lot tables there is nothing to undo, which is reported as NoEncontrado
        // before any transaction starts.
        if (await db.ExecuteScalarAsync<int>(SqlTablasCaractExisten) == 0)
            return (ResultadoDeshacer.NoEncontrado, 0, 0);
        using var tx = (SqlTransaction)await db.BeginTransactionAsync();
        try
        {
            if (await db.ExecuteScalarAsync<int>(
                    "SELECT COUNT(1) FROM Ecp_Productos WITH (UPDLOCK, HOLDLOCK)", null, tx) < 0)
            {
                await tx.RollbackAsync();
                return (ResultadoDeshacer.Ocupado, 0, 0);
            }
            MasivoCaractLoteRow? sl = await db.QueryFirstOrDefaultAsync<MasivoCaractLoteRow>(
                "SELECT DeshechoEn, Cambios FROM dbo.ECP_MasivoCaractLote WITH (UPDLOCK, HOLDLOCK) WHERE Id = @idLote",
                new { idLote }, tx);
            if (sl == null)
            {
                await tx.RollbackAsync();
                return (ResultadoDeshacer.NoEncontrado, 0, 0);
            }
            if (sl.DeshechoEn.HasValue)
            {
                await tx.RollbackAsync();
                return (ResultadoDeshacer.YaDeshecho, 0, 0);
            }
            // Only columns present in the lot's detail are restored; rows labelled _snapshot are
            // left out of this list but still count toward the total below.
            List<string> list = (await db.QueryAsync<string>(
                "SELECT DISTINCT Campo FROM dbo.ECP_MasivoCaractDetalle WHERE IdLote = @idLote AND Campo <> '_snapshot'",
                new { idLote }, tx)).ToList();
            // Every column name must pass campoPermitido before it is written into SQL text; a
            // single unknown name rejects the whole undo as CampoNoReconocido.
            if (list.Any(c => !campoPermitido(c)))
            {
                await tx.RollbackAsync();
                return (ResultadoDeshacer.CampoNoReconocido, 0, 0);
            }
            // Products are counted once each, however many columns the lot recorded for them.
            int total = await db.ExecuteScalarAsync<int>(
                "SELECT COUNT(DISTINCT ClaveProducto) FROM dbo.ECP_MasivoCaractDetalle WHERE IdLote = @idLote",
                new { idLote }, tx);
            var sql = new StringBuilder();
            sql.AppendLine("DECLARE @r TABLE (ClaveProducto NVARCHAR(50), Campo NVARCHAR(128));");
            foreach (string c in list)
            {
                // This first pass only records which product and column pairs still hold the
                // batch's value, before anything is updated; EXISTS with INTERSECT treats NULL as
                // equal to NULL, and the cast matches the NVARCHAR(400) form in which Despues was
                // stored.
                sql.AppendLine($"INSERT INTO @r (ClaveProducto, Campo) SELECT d.ClaveProducto, d.Campo FROM dbo.ECP_MasivoCaractDetalle d JOIN dbo.Ecp_Productos p ON p.ClaveProducto = d.ClaveProducto WHERE d.IdLote = @idLote AND d.Campo = N'{c}' AND EXISTS (SELECT CAST(p.{c} AS NVARCHAR(400)) INTERSECT SELECT d.Despues);");
            }
            // If any catalog key is among the columns, every matched product has all four
            // fueraCatalogo flags cleared, even when only one of its columns matched.
            if (list.Any(c =>
                    string.Equals(c, "ClaveFormaPrenda", StringComparison.OrdinalIgnoreCase)
                    || string.Equals(c, "ClaveMarca", StringComparison.OrdinalIgnoreCase)
                    || string.Equals(c, "ClaveClasificacion", StringComparison.OrdinalIgnoreCase)
                    || string.Equals(c, "ClaveSubClasificacion", StringComparison.OrdinalIgnoreCase)))
            {
                sql.AppendLine("UPDATE p SET p.fueraCatalogoForma = 0, p.fueraCatalogoMarca = 0, p.fueraCatalogoClasif = 0, p.fueraCatalogoSubClasif = 0 FROM dbo.Ecp_Productos p WHERE p.ClaveProducto IN (SELECT ClaveProducto FROM @r);");
            }
            if (list.Contains("ClaveFormaPrenda"))
            {
                // CosPro is recomputed from the current Precio1 for every matched product, so a
                // Precio1 of 100 gives 70.0000 under decimal(10,4).
                sql.AppendLine("UPDATE p SET p.CosPro = CAST(p.Precio1 * 0.70 AS decimal(10,4)) FROM dbo.Ecp_Productos p WHERE p.ClaveProducto IN (SELECT ClaveProducto FROM @r);");
            }
            foreach (string c in list)
            {
                // The second pass writes Antes back only for the pairs recorded in @r; Antes is
                // text, so SQL Server converts it to the column's type on assignment.
                sql.AppendLine($"UPDATE p SET p.{c} = d.Antes FROM dbo.Ecp_Productos p JOIN @r r ON r.ClaveProducto = p.ClaveProducto AND r.Campo = N'{c}' JOIN dbo.ECP_MasivoCaractDetalle d ON d.IdLote = @idLote AND d.ClaveProducto = r.ClaveProducto AND d.Campo = r.Campo;");
            }
            // Restaurados counts distinct products with at least one restored column, so it never
            // exceeds total.
            sql.AppendLine("SELECT COUNT(DISTINCT ClaveProducto) FROM @r;");
            int restaurados = await db.ExecuteScalarAsync<int>(sql.ToString(), new { idLote }, tx);
            // The lot is marked undone even when no product was restored, and the event keeps the
            // lot's change description as its value.
            await db.ExecuteAsync(
                "UPDATE dbo.ECP_MasivoCaractLote SET DeshechoEn=GETDATE(), Estado='deshecho' WHERE Id=@idLote;\r\n                                   INSERT INTO dbo.ECP_Eventos (Tipo, FiltroJson, Valor, Afectados, Usuario) VALUES ('DESHACER', '{\"lote\":' + CAST(@idLote AS VARCHAR(20)) + N'}', (SELECT Cambios FROM dbo.ECP_MasivoCaractLote WHERE Id = @idLote), @restaurados, @usuario)",
                new { usuario, restaurados, idLote }, tx);
            await tx.CommitAsync();
            return (ResultadoDeshacer.Ok, restaurados, total);
        }
        catch
        {
            try
            {
                await tx.RollbackAsync();
            }
            catch
            {
            }

            throw;
        }
    }
}
