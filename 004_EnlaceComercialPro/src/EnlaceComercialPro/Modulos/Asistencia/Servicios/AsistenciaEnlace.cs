/*
 * Looks up an employee record by phone, issues random clock-in codes stored only as hashes, and
 * resolves incoming tokens back to a company database and link row. A token from CrearAsync is
 * split by Partir, and ValidarAsync uses the company part to pick a connection string and the
 * hashed code part to find the link. Phone normalization, hashing and distance are delegated to
 * EnlaceVisitas, and location rules come from Config values with fallbacks.
 */
using System.ComponentModel.DataAnnotations;
using System.Security.Cryptography;
using Dapper;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>
/// Enlaces de checada desde afuera: el token viaja como <c>empresa-código</c> y en
/// la base sólo se guarda el hash del código.
/// </summary>
public static class AsistenciaEnlace
{
    /// <summary>
    /// Indica si las tablas de enlaces ya existen en esta base.
    /// </summary>
    public static async Task<bool> TablasAsync(System.Data.IDbConnection db)
    {
        // A null result or any value other than 1 reads as false.
        return await db.ExecuteScalarAsync<int?>(EnlaceComercialPro.Shared.Dapper.Sql.GaSql.XIW) == 1;
    }

    /// <summary>
    /// Quita lada y signos: la decisión práctica ya la tomó EnlaceVisitas.Diez.
    /// </summary>
    public static string Diez(string tel) =>
        global::EnlaceComercialPro.Modulos.Asistencia.Servicios.EnlaceVisitas.Diez(tel);

    /// <summary>
    /// Busca el expediente cuyo teléfono coincide en sus últimos 10 dígitos con el
    /// dado; sólo responde si hay exactamente una coincidencia.
    /// </summary>
    /// <remarks>
    /// `nombre` cae a `identidad` del mismo registro y, si está vacía, a su nombre.
    /// </remarks>
    public static async Task<(int expedienteId, string nombre, int? empleadoId)?> EmpleadoPorTelefonoAsync(
        System.Data.IDbConnection db, string telefono)
    {
        var diez = Diez(telefono);
        if (diez == null) return null;
        // Se traen los registros cuyo teléfono contiene los últimos 4 dígitos y se
        // empata por los 10 dígitos en C#.
        var filas = await db.QueryAsync<(int ExpedienteID, string Nombre, string Identidad, string Telefono, int? EmpleadoID)>(EnlaceComercialPro.Shared.Dapper.Sql.GaSql.XIY,
            new { like = "%" + diez[^4..] + "%" });
        // The LIKE filter only narrows the rows, so each stored phone is normalized the same way
        // and compared exactly.
        var match = filas.Where(x => Diez(x.Telefono) == diez).ToList();
        // Zero matches, or two records sharing the same ten digits, both return null rather than
        // picking one.
        if (match.Count != 1) return null;
        var f = match[0];
        return (f.ExpedienteID, !string.IsNullOrWhiteSpace(f.Identidad) ? f.Identidad.Trim() : f.Nombre ?? "", f.EmpleadoID);
    }

    public static async Task<string> CrearAsync(System.Data.IDbConnection db, string empresa, int expedienteId, string tipo, string telefono, int minutos, string origen = null, string creadoPor = null)
    {
        // This yields 64 lowercase hex characters, which is exactly what the regex in Partir
        // accepts.
        var cod = RandomNumberGenerator.GetHexString(64, true);
        await db.ExecuteAsync(
            EnlaceComercialPro.Shared.Dapper.Sql.GaSql.XJA,
            new { h = AsistenciaCalculo.Sha256Hex(cod), exp = expedienteId, tipo, tel = Diez(telefono) != null ? telefono : null, min = Math.Clamp(minutos, 1, 365) });
        // Origin and creator are written in later updates keyed by the same hash, each only when
        // its check query returns true.
        if (origen != null && await db.ExecuteScalarAsync<bool>(EnlaceComercialPro.Shared.Dapper.Sql.GaSql.XJB))
            await db.ExecuteAsync(EnlaceComercialPro.Shared.Dapper.Sql.GaSql.XJC, new { o = origen, h = AsistenciaCalculo.Sha256Hex(cod) });
        if (!string.IsNullOrWhiteSpace(creadoPor) && await db.ExecuteScalarAsync<bool>(EnlaceComercialPro.Shared.Dapper.Sql.GaSql.XJD))
            await db.ExecuteAsync(EnlaceComercialPro.Shared.Dapper.Sql.GaSql.XJE, new { c = creadoPor.Length > 255 ? creadoPor[..255] : creadoPor, h = AsistenciaCalculo.Sha256Hex(cod) });
        // Only the hash stays in the database, so this returned token is the sole copy of the
        // code.
        return empresa + "-" + cod;
    }

    public static (string empresa, string cod)? Partir(string token)
    {
        token = (token ?? "").Trim();
        // The last hyphen is used, so a company containing hyphens survives: "a-b-" plus 64 hex
        // characters splits into "a-b" and the code.
        var i = token.LastIndexOf('-');
        // This rejects an empty company (hyphen at index 0), an empty code (trailing hyphen) and
        // tokens over 200 characters.
        if (i <= 0 || i == token.Length - 1 || token.Length > 200) return null;
        var cod = token[(i + 1)..];
        return System.Text.RegularExpressions.Regex.IsMatch(cod, "^[a-f0-9]{64}$") ? (token[..i], cod) : null;
    }

    public static async Task<(string empresa, string db, EnlaceChecada enlace)?> ValidarAsync(IServiceProvider sp, string token)
    {
        var parte = Partir(token);
        if (!parte.HasValue) return null;
        string db;
        try { db = sp.GetRequiredService<Plataforma.Servicios.PersonalBases>().ConnectionStringFor(parte.Value.empresa, true); }
        catch (Plataforma.Servicios.NominaEnMantenimientoException) { throw; }
        catch { return null; }
        if (db == null) return null;
        using var sql = new Microsoft.Data.SqlClient.SqlConnection(db);
        // A database without the link tables is treated as an unknown token, not as an error.
        if (!await TablasAsync(sql)) return null;
        var l = await sql.QueryFirstOrDefaultAsync<EnlaceChecada>(EnlaceComercialPro.Shared.Dapper.Sql.GaSql.XJF, new { h = AsistenciaCalculo.Sha256Hex(parte.Value.cod) });
        // The connection string is returned too, so callers can keep working in the same company
        // database.
        return l == null ? null : (parte.Value.empresa, db, l);
    }

    public static double Metros(double lat1, double lon1, double lat2, double lon2) =>
        global::EnlaceComercialPro.Modulos.Asistencia.Servicios.EnlaceVisitas.MetrosEntre(lat1, lon1, lat2, lon2);

    /// <summary>Un valor de Config; <c>null</c> si no está.</summary>
    public static async Task<string> ConfigAsync(System.Data.IDbConnection db, string clave) =>
        await db.ExecuteScalarAsync<string>(EnlaceComercialPro.Shared.Dapper.Sql.GaSql.XJG, new { clave });

    /// <summary>
    /// Las perillas de ReglasUbicacionChecada leídas de Config, con sus propios
    /// defaults para cuando la fila no exista o venga vacía.
    /// </summary>
    public static async Task<UbicacionChecada.ReglasEmpresa> ReglasUbicacionAsync(System.Data.IDbConnection db)
    {
        // A missing or unparsable value leaves the flag false.
        bool.TryParse(await ConfigAsync(db, "ChecadaUbicacionForzar") ?? "False", out var forzar);
        bool.TryParse(await ConfigAsync(db, "ChecadaUbicacionEnVivo") ?? "False", out var enVivo);
        int.TryParse(await ConfigAsync(db, "ChecadaUbicacionFrescuraS") ?? "", out var frescura);
        // A missing, non-numeric, zero or negative value falls back to 60.
        if (frescura <= 0) frescura = 60;
        int.TryParse(await ConfigAsync(db, "ChecadaUbicacionCadaMinutos") ?? "", out var cadaMin);
        // The same fallback applies here with 30.
        if (cadaMin <= 0) cadaMin = 30;
        return new(forzar, enVivo, frescura, cadaMin);
    }
}
