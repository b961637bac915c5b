/*
 * Records and removes employee sign-offs on a period closing, keyed by closing id and employee id.
 * TablaAsync hands the connection to FirmasSql.Tabla, and the other methods run FirmasSql
 * statements with short parameter names.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>Firmas de conformidad. Auto-provisiona la tabla.</summary>
public static class FirmasDatos
{
    public static Task<bool> TablaAsync(IDbConnection db) => FirmasSql.Tabla(db);

    public static async Task<Dictionary<int, (int ExpedienteId, string Estado, string? Nota, string? Usuario, DateTime Cuando)>>
        DeCierreAsync(IDbConnection db, int cierreId)
    {
        var r = await db.QueryAsync<(int ExpedienteId, string Estado, string? Nota, string? Usuario, DateTime Cuando)>(
            FirmasSql.DeCierre, new { id = cierreId });
        // Keyed by ExpedienteId, so two rows for one employee make ToDictionary throw
        // ArgumentException; an empty result gives an empty dictionary.
        return r.ToDictionary(x => x.ExpedienteId);
    }

    public static Task QuitarAsync(IDbConnection db, int cierreId, int expedienteId)
        => db.ExecuteAsync(FirmasSql.Quitar, new { id = cierreId, e = expedienteId });

    public static Task GuardarAsync(IDbConnection db, int cierreId, int expedienteId, string estado, string? nota, string? usuario)
        => db.ExecuteAsync(FirmasSql.Guardar, new { id = cierreId, e = expedienteId, est = estado, nota, u = usuario });
}
