/*
 * Reads and writes a supplier tax-compliance file through Dapper, and each public method opens its
 * own SqlConnection from the given connection string and disposes it on return. An entity id of 0
 * selects the issuer's own record, and any other id selects a supplier's. Document replacement
 * runs its read, delete and insert on one transaction, so the previous paths are returned only
 * when all three succeed. The other writes are single statements. The compliance report picks its
 * SQL fragments at runtime from a configured list and a scalar probe, then binds year, month and
 * list as parameters.
 */
using System.Data;
using System.Text.RegularExpressions;
using Dapper;
using Microsoft.Data.SqlClient;

namespace SynoBex.Modulos.Contabilidad.Datos;

/// <summary>
/// Acceso a datos del expediente fiscal. El identificador es idProvee: 0 = constancia del
/// emisor; &gt;0 = expediente de un proveedor.
/// </summary>
public static class ExpedienteFiscalDatos
{
    /// <summary>
    /// The result is spliced straight into query text by the monthly and report methods, so any
    /// change here changes the SQL they run.
    /// </summary>
    private static string FragmentoSql(string nombre)
    {
        return $"{nombre}{nombre}{365}{nombre}{nombre}{nombre}";
    }

    /// <summary>
    /// RFC de la entidad: el emisor (idProvee=0) o el proveedor (idProvee&gt;0).
    /// </summary>
    public static async Task<string?> RfcEntidadAsync(string cs, int idProvee)
    {
        // Only 0 takes the issuer branch; any other id, negative included, reads the active ('A')
        // supplier row by movement id.
        var sql = idProvee == 0
            ? "SELECT Valor FROM Tareas.dbo.Parametro WITH (NOLOCK) WHERE Nombre='RfcEmisor'"
            : "SELECT RFC FROM [33-33].dbo.ProveedorMovimiento WITH (NOLOCK) WHERE MovimientoID=@idProvee AND Status='A'";
        await using var con = new SqlConnection(cs);
        var v = await con.QueryFirstOrDefaultAsync<string?>(sql, new { idProvee });
        // Null becomes empty, then the value is trimmed and upper-cased invariantly, so " abc123 "
        // becomes "ABC123".
        v = (v ?? "").Trim().ToUpperInvariant();
        // The value is returned only when it passes the pattern check, and anything else becomes
        // null, so callers test for null rather than for empty.
        return Regex.IsMatch(v, "") ? v : null;
    }

    /// <summary>Estado de cada documento del expediente de la entidad en el periodo.</summary>
    public static async Task<IEnumerable<object>> ExpedienteMensualAsync(string cs, int id, int anio, int mes)
    {
        string fragmento = ExpedienteFiscalDatos.FragmentoSql("");
        await using var con = new SqlConnection(cs);
        // id, anio and mes go in as bound parameters, not as spliced text.
        return await con.QueryAsync<object>($"{fragmento}{365}", new { id, anio, mes });
    }

    /// <summary>True si existe la entidad.</summary>
    public static async Task<bool> EntidadExisteAsync(string cs, int id)
    {
        var sql = "";
        await using var con = new SqlConnection(cs);
        // Any non-null first column counts as existing, even 0, while no row or a NULL value gives
        // false.
        return (await con.ExecuteScalarAsync<int?>(sql, new { id })).HasValue;
    }

    /// <summary>Guarda el documento del mes y desplaza lo que hubiera, atómico: todo en una
    /// transacción; devuelve las rutas previas no vacías.</summary>
    public static async Task<List<string>> ReemplazarDocumentoAsync(string cs, int idProvee, int anio, int mes, string tipo,
                                   string? fullPath, string? usuario, string estatus, string detalle, DateTime? fechaEmision)
    {
        await using var con = new SqlConnection(cs);
        // The connection must be open before BeginTransaction, and every command below passes trx
        // so all of them share it.
        await con.OpenAsync();
        using var trx = con.BeginTransaction();
        try
        {
            // Paths are read before the delete that follows, because afterwards they are gone.
            // Blank entries are dropped, so ["a.pdf", null, " "] gives ["a.pdf"].
            var removed = (await con.QueryAsync<string?>("",
                new { idProvee, anio, mes, tipo }, trx))
                .Where(r => !string.IsNullOrWhiteSpace(r))
                .ToList();
            await con.ExecuteAsync("",
                new { idProvee, anio, mes, tipo }, trx);
            await con.ExecuteAsync("",
                new { idProvee, anio, mes, tipo, fullPath, usuario, estatus, detalle, fechaEmision }, trx);
            // Commit happens only after all three commands succeed, so the returned paths always
            // match a completed replacement.
            trx.Commit();
            return removed!;
        }
        catch
        {
            try
            {
                // A failing rollback is swallowed so that it does not mask the original exception.
                trx.Rollback();
            }
            catch
            {
            }

            // A bare throw keeps the original stack trace.
            throw;
        }
    }

    /// <summary>Ruta absoluta de un documento del expediente por Id (descarga).</summary>
    public static async Task<string?> RutaArchivoAsync(string cs, int idExpediente)
    {
        await using var con = new SqlConnection(cs);
        // No matching row yields null, and the parameter is named id, not idExpediente.
        return await con.QueryFirstOrDefaultAsync<string>("", new { id = idExpediente });
    }

    /// <summary>Documento del periodo como diccionario de columnas, o nulo si no hay.</summary>
    public static async Task<IDictionary<string, object?>?> DocumentoDelPeriodoAsync(
        string cs, int idProvee, int anio, int mes, string tipo)
    {
        await using var con = new SqlConnection(cs);
        dynamic? r = await con.QueryFirstOrDefaultAsync("",
            new { idProvee, anio, mes, tipo });
        // Untyped Dapper rows implement IDictionary<string, object>, so column names become keys,
        // and a missing row stays null through the cast.
        return (IDictionary<string, object?>?)r;
    }

    /// <summary>Elimina del periodo un documento; devuelve las filas afectadas.</summary>
    public static async Task<int> EliminarDocumentoAsync(string cs, int idProvee, int anio, int mes, string tipo)
    {
        await using var con = new SqlConnection(cs);
        return await con.ExecuteAsync("",
            new { idProvee, anio, mes, tipo });
    }

    /// <summary>Estatus actual guardado (o nulo si no hay doc o aún no está determinado).</summary>
    public static async Task<(string? Estatus, string? Detalle)> EstatusGuardadoAsync(string cs, int idProvee, int anio, int mes, string tipo)
    {
        await using var con = new SqlConnection(cs);
        // With no row the default tuple comes back with both parts null, the same as a row holding
        // nulls.
        return await con.QueryFirstOrDefaultAsync<(string? Estatus, string? Detalle)>("",
            new { idProvee, anio, mes, tipo });
    }

    /// <summary>Actualiza el veredicto de una constancia (y su Detalle) y devuelve filas afectadas.</summary>
    public static async Task<int> ActualizarEstatusAsync(string cs, int idProvee, int anio, int mes, string tipo, string estatus, string? detalle)
    {
        await using var con = new SqlConnection(cs);
        // A result of 0 means no row matched the key.
        return await con.ExecuteAsync("",
            new { idProvee, anio, mes, tipo, estatus, detalle });
    }

    /// <summary>Bitácora de acciones del expediente (captura, reemplazo, borrado); Ip es el equipo de origen.</summary>
    public static async Task BitacoraAsync(string cs, string? usuario, string accion, string detalle, string? ip = null)
    {
        await using var con = new SqlConnection(cs);
        // The connection is disposed when this method returns, so the writer must finish with it
        // before then.
        await BitacoraDatos.EscribirAsync(con, usuario, accion, detalle, ip, null);
    }

    /// <summary>
    /// Cumplimiento de proveedores del ejercicio, opcionalmente acotado a un mes.
    /// </summary>
    public static async Task<IEnumerable<object>> CumplimientoProveedoresAsync(string cs, int anioActual, int? mes)
    {
        await using var con = new SqlConnection(cs);
        string? lista = await con.QueryFirstOrDefaultAsync<string>("");
        // "EFO, ,X" gives ["EFO","X"]. The length filter is still needed because whitespace-only
        // entries survive the split and only become empty after trimming.
        string[] sitBloq = (lista ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries)
            .Select(s => s.Trim())
            .Where(s => s.Length > 0)
            .ToArray();
        if (sitBloq.Length == 0)
        {
            // Without a configured list, two defaults keep the situation parameter non-empty.
            sitBloq = new[] { "EFO", "EXISTE" };
        }

        int? valor = await con.ExecuteScalarAsync<int?>("");
        // A non-null probe result makes the query read a real status column. Otherwise every row
        // reports the constant 'Exito' and the table column is NULL.
        bool conEstatus = valor.HasValue;
        string sufijo = conEstatus ? "?" : "";
        string columnaEstatus = conEstatus ? "RTRIM(Estatus)" : "'Exito'";
        string columnaTabla = conEstatus ? "@tab.Estatus" : "NULL";
        string fragmento = ExpedienteFiscalDatos.FragmentoSql("");
        // Only fixed fragments are spliced in here, and mes may be null to cover the whole year.
        string sql = $"{columnaTabla}{columnaEstatus}{fragmento}{sufijo}";
        return await con.QueryAsync<object>(sql, new
        {
            anioActual,
            mes,
            sitBloq
        });
    }
}
