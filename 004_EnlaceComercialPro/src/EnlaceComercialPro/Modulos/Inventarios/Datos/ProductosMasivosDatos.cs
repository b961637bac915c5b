/*
 * Reads and changes one of three price columns of Ecp_Productos in bulk, with a preview, an apply
 * and an undo. PreviewPreciosAsync counts and samples the rows a filter would touch.
 * EjecutarPreciosAsync locks the table, calls the token callback, checks that the validated count
 * still equals the number the token returns, then updates the prices and writes one before/after
 * row per product under a new ECP_MasivoLote header. DeshacerPreciosAsync reads that header and
 * its detail back, restores only values that have not changed since, and marks the batch as
 * undone.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using SynoBex.Modulos.Inventarios.Modelos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

/// <summary>
/// Acceso a datos del asistente masivo de precios/costos de productos
/// (modo inventario > modo productos masivos). El WHERE y las expresiones
/// llegan ya validados por el caller; los valores van parametrizados.
/// </summary>
public static partial class ProductosMasivosDatos
{
    /// <summary>Nombre de la BD conectada (informativo, no sensible).</summary>
    public static string BaseDeDatos(string cs)
    {
        // A connection string that cannot be parsed yields an empty string instead of an
        // exception, so this informative label never fails its caller.
        try
        {
            return new SqlConnectionStringBuilder(cs).InitialCatalog ?? "";
        }
        catch
        {
            return "";
        }
    }

    /// <summary>
    /// Normaliza el campo de precio a una de las 3 columnas conocidas.
    /// Solo acepta esas 3 opciones (jamás interpolar input libre).
    /// </summary>
    public static string CampoPrecio(string campo)
    {
        // Matching ignores case and surrounding blanks and returns the canonical spelling, so "
        // precio1 " gives "Precio1"; null becomes empty and, like any other text, reaches the
        // exception.
        string c = (campo ?? "").Trim();
        if (string.Equals(c, "Precio1", StringComparison.OrdinalIgnoreCase))
            return "Precio1";
        if (string.Equals(c, "PrecioVenta1", StringComparison.OrdinalIgnoreCase))
            return "PrecioVenta1";
        if (string.Equals(c, "CostoPromedio", StringComparison.OrdinalIgnoreCase))
            return "CostoPromedio";
        throw new ArgumentException("Campo masivo inválido.");
    }

    /// <summary>Conteos y muestra de filas que cambiarían (modo precios):
    /// total del filtro, total del filtro validado y hasta
    /// <paramref name="limit"/> filas con el valor actual de <paramref name="campo"/> y el nuevo.
    /// <paramref name="exprEscrita"/> es la expresión ya escrita por el
    /// caller con el placeholder @v.</summary>
    public static async Task<(int Afectados, int Validos, IEnumerable<dynamic> Filas)> PreviewPreciosAsync(
        string cs, string where, string whereValido, string campo, string exprEscrita,
        object args, decimal valor, int limit)
    {
        // The connection is left closed, so Dapper opens and closes it around each query and the
        // three queries do not run in one transaction.
        using var db = new SqlConnection(cs);
        var p = new DynamicParameters(args);
        p.Add("@v", valor);
        // Afectados counts everything the raw filter matches and Validos only what the validated
        // filter keeps; both reuse p so either filter can refer to @v as well as to the caller's
        // arguments.
        int afectados = await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM Ecp_Productos WHERE " + where, p);
        int validos = await db.ExecuteScalarAsync<int>(
            "SELECT COUNT(1) FROM Ecp_Productos WHERE " + whereValido, p);
        var q = new DynamicParameters(args);
        q.Add("@v", valor);
        q.Add("@limit", limit);
        // Sample rows pair the current value of the target column, aliased Precio1, with the
        // computed value aliased Precio2, ordered by ClaveProducto and capped by @limit.
        IEnumerable<dynamic> filas = await db.QueryAsync<dynamic>(
            $"SELECT TOP (@limit) ClaveProducto, {campo} AS Precio1, {exprEscrita} AS Precio2 FROM Ecp_Productos WHERE {whereValido} ORDER BY ClaveProducto",
            q);
        return (afectados, validos, filas);
    }

    /// <summary>
    /// Aplica el cambio de precio en 1 transacción con bloqueo, token de
    /// confirmación y revalidación del conteo; guarda el lote con los valores
    /// ANTES/DESPUÉS de cada producto y registra el evento.
    /// </summary>
    public static async Task<MasivoEjecutado> EjecutarPreciosAsync(
        string cs, string campo, string whereValido, string exprEscrita,
        object args, decimal valor, string usuario, string operacion,
        string? filtroJson, Func<int?> consumirToken)
    {
        var r = new MasivoEjecutado();
        // The field is checked before anything opens, so an unknown field throws ArgumentException
        // without touching the database.
        string columna = CampoPrecio(campo);
        using var db = new SqlConnection(cs);
        await db.OpenAsync();
        using var tx = (SqlTransaction)await db.BeginTransactionAsync();
        try
        {
            // UPDLOCK with HOLDLOCK over the whole table keeps those locks until commit or
            // rollback, so another batch or undo issuing the same statement waits here and
            // products cannot change between the recount and the UPDATE.
            if (await db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM Ecp_Productos WITH (UPDLOCK, HOLDLOCK)", null, tx) < 0)
            {
                await tx.RollbackAsync();
                r.Resultado = ResultadoMasivo.Ocupado;
                return r;
            }
            // The token callback runs only once the lock is held; its number is the count the
            // caller confirmed, and null ends the attempt as TokenInvalido with nothing written.
            int? num = consumirToken();
            if (!num.HasValue)
            {
                await tx.RollbackAsync();
                r.Resultado = ResultadoMasivo.TokenInvalido;
                return r;
            }
            r.Esperado = num.Value;
            var p = new DynamicParameters(args);
            p.Add("@v", valor);
            // The count is repeated under the lock with the same filter and parameters; if 120 was
            // confirmed but 118 match now, the result is Cambiaron, with both numbers left in r.
            r.Ahora = await db.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM Ecp_Productos WHERE " + whereValido, p, tx);
            if (r.Ahora != r.Esperado)
            {
                await tx.RollbackAsync();
                r.Resultado = ResultadoMasivo.Cambiaron;
                return r;
            }
            // The header is inserted with Afectados 0 so that its identity can tag every detail
            // row; the raw campo text is stored, not the normalized column, and undo normalizes it
            // again.
            int idLote = await db.ExecuteScalarAsync<int>("INSERT INTO dbo.ECP_MasivoLote\r\n                           (Fecha, Usuario, Operacion, FiltroJson, Campo, ValorPersona, Afectados, Estado)\r\n                         VALUES\r\n                           (GETDATE(), @usuario, @operacion, @filtro, @campo, @valorLote, 0, 'aplicado'); SELECT CAST(SCOPE_IDENTITY() AS INT)",
                new
                {
                    usuario,
                    campo,
                    operacion,
                    valorLote = valor,
                    filtro = filtroJson
                }, tx);
            p.Add("@idLote", idLote);
            // A single statement changes the prices and, through OUTPUT INTO, records each
            // product's old (deleted) and new (inserted) value under the lot id, so the detail
            // always matches what was updated.
            string sql = $"UPDATE Ecp_Productos SET {columna} = {exprEscrita} OUTPUT @idLote, inserted.ClaveProducto, deleted.{columna}, inserted.{columna} INTO dbo.ECP_MasivoDetalle (IdLote, ClaveProducto, Antes, Despues) WHERE {whereValido}";
            int afectados = await db.ExecuteAsync(sql, p, tx);
            // The real count is written back to the header, and the event row is copied from that
            // header so both carry the same field, filter, value and count.
            await db.ExecuteAsync("UPDATE dbo.ECP_MasivoLote SET Afectados = @afectados WHERE Id = @idLote;\r\n                         INSERT INTO dbo.ECP_Eventos\r\n                           (Tipo, FiltroJson, Valor, Afectados, Usuario)\r\n                         SELECT Campo, FiltroJson, ValorPersona, Afectados, Usuario FROM dbo.ECP_MasivoLote WHERE Id = @idLote",
                new
                {
                    afectados,
                    idLote
                }, tx);
            await tx.CommitAsync();
            r.Resultado = ResultadoMasivo.Ok;
            r.Afectados = afectados;
            r.IdLote = idLote;
        }
        catch
        {
            // A failure during rollback is swallowed so that the exception rethrown is the
            // original one.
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
    /// Deshace un lote de precios restaurando el valor ANTES solo en los
    /// productos que aún conservan el valor que dejó el lote; marca el lote
    /// como deshecho y registra el evento. Devuelve los restaurados y el
    /// total de productos del lote.
    /// </summary>
    public static async Task<(ResultadoDeshacer Resultado, int Restaurados, int Total)>
        DeshacerPreciosAsync(string cs, int idLote, string usuario)
    {
        using var db = new SqlConnection(cs);
        await db.OpenAsync();
        using var tx = (SqlTransaction)await db.BeginTransactionAsync();
        try
        {
            if (await db.ExecuteScalarAsync<int>("SELECT COUNT(1) FROM Ecp_Productos WITH (UPDLOCK, HOLDLOCK)", null, tx) < 0)
            {
                await tx.RollbackAsync();
                return (ResultadoDeshacer.Ocupado, 0, 0);
            }
            // The lot row is locked too, so two undos of the same lot run one after the other and
            // the second one sees DeshechoEn set.
            dynamic lote = await db.QueryFirstOrDefaultAsync<dynamic>(
                "SELECT Campo, DeshechoEn FROM dbo.ECP_MasivoLote WITH (UPDLOCK, HOLDLOCK) WHERE Id = @idLote",
                new { idLote }, tx);
            if (lote == null)
            {
                await tx.RollbackAsync();
                return (ResultadoDeshacer.NoEncontrado, 0, 0);
            }
            if (lote.DeshechoEn != null)
            {
                await tx.RollbackAsync();
                return (ResultadoDeshacer.YaDeshecho, 0, 0);
            }
            // The stored field is normalized again before it goes into SQL text; an unrecognized
            // value throws, and the catch below rolls back.
            string campo = CampoPrecio((string)lote.Campo);
            int total = await db.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM dbo.ECP_MasivoDetalle WHERE IdLote = @idLote",
                new { idLote }, tx);
            // A product is restored only if its current value still equals what the batch wrote,
            // with NULL matching NULL; a price set to 110 and later edited to 115 is left alone,
            // so Restaurados can be less than Total.
            int restaurados = await db.ExecuteAsync(
                $"UPDATE p SET p.{campo} = d.Antes FROM dbo.Ecp_Productos p JOIN dbo.ECP_MasivoDetalle d ON d.ClaveProducto = p.ClaveProducto AND d.IdLote = @idLote WHERE (p.{campo} = d.Despues OR (p.{campo} IS NULL AND d.Despues IS NULL))",
                new { idLote }, tx);
            // The lot is marked undone even when nothing was restored, so it can be undone only
            // once; the event stores a small JSON text with the lot id and the number actually
            // restored.
            await db.ExecuteAsync("UPDATE dbo.ECP_MasivoLote SET DeshechoEn=GETDATE(), Estado='deshecho' WHERE Id=@idLote;\r\n                                   INSERT INTO dbo.ECP_Eventos (Tipo, FiltroJson, Valor, Afectados, Usuario) VALUES (\r\n                                   'DESHACER', '{\"lote\":' + CAST(@idLote AS VARCHAR(20)) + N'}',\r\n                                   (SELECT ValorPersona FROM dbo.ECP_MasivoLote WHERE Id = @idLote),\r\n                                   @restaurados, @usuario)",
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
