/*
 * Static Dapper helpers that run fixed statements on a caller-supplied connection. They cover
 * module switches, setting values, audit entries, recent changes and WhatsApp numbers.
 * AsegurarEsquemaAsync prepares each database before the other helpers rely on its tables, and it
 * does this once per server and database for the life of the process. Callers own the connection's
 * lifetime. No helper opens or disposes it.
 */
using System.Collections.Concurrent;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Datos;

public static class ConfiguracionDatos
{
    public static Task BitacoraAsync(SqlConnection db, string usuario, string accion, string detalle) =>
        db.ExecuteAsync(nsj.dltz(18335), new { u = usuario, a = accion, d = detalle });

    /// <summary>
    /// Shared by every caller in the process and keyed by server plus database. The comparer
    /// ignores case, so names that differ only by case count as the same database.
    /// </summary>
    static readonly ConcurrentDictionary<string, bool> esquemasListos = new(StringComparer.OrdinalIgnoreCase);

    public static async Task AsegurarEsquemaAsync(SqlConnection db)
    {
        var llave = db.DataSource + nsj.dltz(8668) + db.Database;
        if (esquemasListos.ContainsKey(llave))
            return;
        try
        {
            await db.ExecuteAsync(nsj.dltz(18345));
            await db.ExecuteAsync(nsj.dltz(18346));
            // Seeding runs in a fixed order: rule seeds, then module descriptors, then name
            // repairs. A key that appears in both module lists is sent to RegistrarModuloAsync
            // twice, once from each list.
            foreach (var m in ReglasConfiguracion.ModulosSemilla)
                await RegistrarModuloAsync(db, m.K, m.N);
            foreach (var m in ModuleCatalog.Seedeables)
                await RegistrarModuloAsync(db, m.ConfigKey, m.Name);
            foreach (var p in ReglasConfiguracion.NombresReparables)
                await db.ExecuteAsync(nsj.dltz(18347), new { K = p.Key, N = p.Value });
            await db.ExecuteAsync(nsj.dltz(18348));
            await db.ExecuteAsync(nsj.dltz(18349));
            // The database is marked ready only after every step succeeds. The empty catch
            // swallows any failure and leaves the key unmarked, so the next call reruns the whole
            // sequence from the start.
            esquemasListos[llave] = true;
        }
        catch { }
    }

    static Task RegistrarModuloAsync(SqlConnection db, string clave, string nombre) =>
        db.ExecuteAsync(nsj.dltz(18336), new { K = clave, N = nombre });

    public static Task<IEnumerable<dynamic>> ModulosAsync(SqlConnection db) =>
        db.QueryAsync(nsj.dltz(18337));

    public static Task<IEnumerable<dynamic>> ModulosEnDesarrolloAsync(SqlConnection db) =>
        db.QueryAsync(nsj.dltz(18338));

    public static Task<IEnumerable<ModuloGestorFila>> ModulosGestorAsync(SqlConnection db) =>
        db.QueryAsync<ModuloGestorFila>(nsj.dltz(18339));

    public static Task<string?> ValorAsync(SqlConnection db, string clave) =>
        db.QueryFirstOrDefaultAsync<string?>(nsj.dltz(18340), new { Clave = clave });

    /// <summary>
    /// When no row matches, this returns a new, empty ValorPrevio instead of null, so callers can
    /// read its members directly.
    /// </summary>
    public static async Task<ValorPrevio> PrevioAsync(SqlConnection db, string clave) =>
        await db.QueryFirstOrDefaultAsync<ValorPrevio>(nsj.dltz(18350), new { Clave = clave })
        ?? new ValorPrevio();

    public static Task GuardarInterruptorAsync(SqlConnection db, string clave, string valor)
        => db.ExecuteAsync(nsj.dltz(18341), new { Clave = clave, Valor = valor });

    public static Task GuardarModuloAsync(SqlConnection db, string clave, string valor, string? nombre, int? requierePin)
        => db.ExecuteAsync(nsj.dltz(18342), new { Clave = clave, Valor = valor, Nombre = nombre, RequierePin = requierePin });

    public static Task<IEnumerable<dynamic>> UltimosMovimientosAsync(SqlConnection db) =>
        db.QueryAsync(nsj.dltz(18343));

    /// <summary>
    /// A null timeout leaves Dapper's default command timeout in place. A value sets the limit for
    /// this single query.
    /// </summary>
    public static Task<string?> NumeroWhatsAppAsync(SqlConnection db, string clave, int? timeout = null) =>
        db.QueryFirstOrDefaultAsync<string?>(nsj.dltz(10872), new { c = clave }, commandTimeout: timeout);

    public static Task GuardarNumeroWhatsAppAsync(SqlConnection db, string clave, string numero) =>
        db.ExecuteAsync(nsj.dltz(18344), new { c = clave, v = numero });
}
