/*
 * Manages which users are encargados of each centre in dbo.EncargadoCentro, where links are never
 * deleted but toggled through Activo. The readers return only active rows, while ReemplazarAsync
 * switches a centre's whole set inside one transaction.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>
/// <b>Persistencia de EncargadoCentro</b>, la relación directa
/// Encargado→Centro.
///
/// Reemplazar los encargados de un centro es transaccional para que un
/// fallo a mitad no deje al centro con un subconjunto de lo que se le
/// quiso quitar y otro de lo que se le quiso agregar.
/// </summary>
public static class EncargadosDatos
{
    /// <summary>
    /// Ids de los centros que tiene asignados el usuario.
    /// </summary>
    public static async Task<HashSet<int>> CentrosDeAsync(IDbConnection db, string usuario)
    {
        // DISTINCT and the HashSet both collapse repeated rows, and a user with no active centre
        // gets an empty set.
        var filas = await db.QueryAsync<int>("""
            SELECT DISTINCT CentroId FROM dbo.EncargadoCentro
            WHERE Usuario = @u AND Activo = 1;
            """, new { u = usuario });
        return filas.ToHashSet();
    }

    /// <summary>
    /// Todos los pares (centro, usuario) activos, en una sola consulta.
    /// </summary>
    public static async Task<List<(int CentroId, string Usuario)>> TodosAsync(IDbConnection db)
    {
        var filas = await db.QueryAsync<(int CentroId, string Usuario)>("""
            SELECT CentroId, Usuario
            FROM dbo.EncargadoCentro
            WHERE Activo = 1;
            """);
        return filas.ToList();
    }

    /// <summary>
    /// Pares (usuario, área) de los centros activos; lista vacía si la
    /// tabla aún no existe.
    /// </summary>
    public static async Task<List<(string Usuario, string Area)>> PorNombreDeCentroAsync(IDbConnection db)
    {
        // A missing table yields an empty list rather than a query failure. An empty Area comes
        // back as '(sin área)'.
        if (!await db.ExisteTablaAsync("dbo.EncargadoCentro")) return [];
        var filas = await db.QueryAsync<(string Usuario, string Area)>("""
            SELECT DISTINCT c.Usuario, IIF(c.Area = '', '(sin área)', c.Area) AS [Area]
            FROM dbo.EncargadoCentro c
            WHERE c.Activo = 1;
            """);
        return filas.ToList();
    }

    /// <summary>
    /// Reemplazo atómico de los encargados de un centro: primero se dan
    /// de baja (soft) todos los que ya tenía, luego se agregan los
    /// indicados. Si un usuario ya tenía el vínculo, se reactiva en lugar
    /// de insertar uno nuevo.
    /// </summary>
    public static async Task ReemplazarAsync(IDbConnection db, int centroId,
        IEnumerable<string> usuarios, string alta)
    {
        // BeginTransaction needs an open connection, and every command below must receive tx. If
        // one throws before Commit, disposing tx rolls back the deactivation too, so the centre
        // keeps its old encargados.
        using var tx = db.BeginTransaction();
        // Deactivating first means an empty usuarios leaves the centre with no active encargado.
        await db.ExecuteAsync("UPDATE dbo.EncargadoCentro SET Activo = 0 WHERE CentroId = @c AND Activo = 1;",
            new { c = centroId }, tx);
        // Any existing row for the pair, active or not, is reactivated with the new Alta, and only
        // unseen users are inserted. A name repeated in usuarios just updates the same row again.
        foreach (var u in usuarios)
            await db.ExecuteAsync("""
                IF EXISTS (SELECT 1 FROM dbo.EncargadoCentro WHERE CentroId = @c AND Usuario = @u)
                    UPDATE dbo.EncargadoCentro SET Activo = 1, Alta = @alta
                    WHERE CentroId = @c AND Usuario = @u;
                ELSE
                    INSERT INTO dbo.EncargadoCentro (CentroId, Usuario, Alta, Activo)
                    VALUES (@c, @u, @alta, 1);
                """, new { c = centroId, u, alta }, tx);
        tx.Commit();
    }
}
