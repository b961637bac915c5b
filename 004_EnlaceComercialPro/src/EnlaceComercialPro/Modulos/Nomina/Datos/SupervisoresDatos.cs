/*
 * Reads and changes who each employee's direct supervisor is, all through Dapper queries on the
 * caller's open connection. The department summary, the candidate list and the per-department
 * staff list only read active employees (estatus = 1). The candidate list marks leadership with
 * the shared title pattern. Before assigning, ids can be checked for existence, and AsignarAsync
 * and LimpiarAsync both require a transaction the caller owns and commits.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Nomina.Modelos;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

/// <summary>Consultas del campo supervised_by_user_id (jefe directo).</summary>
public static class SupervisoresDatos
{
    // Clasificación compartida por departamentos y candidatos: título de puesto que sugiere liderazgo.
    private const string SqlEsLider = @"(pu.descripcion LIKE '%SUPERVISOR%' OR pu.descripcion LIKE '%JEFE%'
            OR pu.descripcion LIKE '%COORDINAD%' OR pu.descripcion LIKE '%GERENTE%' OR pu.descripcion LIKE '%ENCARGAD%'
            OR pu.descripcion LIKE '%DIRECTOR%' OR pu.descripcion LIKE '%LIDER%' OR pu.descripcion LIKE '%L_DER%')";

    /// <summary>
    /// Inner join plus grouping means a department appears only if it has at least one active
    /// employee; e.g. 5 active employees with 2 lacking a supervisor give Total 5, SinSupervisor 2.
    /// </summary>
    public static async Task<List<SupervisorDepartamento>> DepartamentosAsync(IDbConnection db)
        => (await db.QueryAsync<SupervisorDepartamento>(@"
        SELECT d.id_departamento AS Id, d.nombre AS Nombre,
               COUNT(e.id_empleado) AS Total,
               SUM(CASE WHEN e.supervised_by_user_id IS NULL THEN 1 ELSE 0 END) AS SinSupervisor
        FROM RH_Empleados e
        INNER JOIN RH_Departamentos d ON d.id_departamento = e.id_departamento
        WHERE e.estatus = 1
        GROUP BY d.id_departamento, d.nombre
        ORDER BY d.nombre;")).ToList();

    /// <summary>Candidatos: empleados activos cuyo puesto es de liderazgo.</summary>
    public static async Task<List<SupervisorCandidato>> CandidatosAsync(IDbConnection db)
        => (await db.QueryAsync<SupervisorCandidato>(@"
SELECT id_empleado AS Id, ClaveInterna AS Clave,
       COALESCE(NULLIF(NombreCompleto,''), CONCAT_WS(' ',Nombres,ApellidoPaterno,ApellidoMaterno)) AS Nombre,
       Puesto, Departamento, Nivel, Ingreso, BajaNotaIMSS, FolioSUA, SinSupervisor
FROM (
SELECT e.id_empleado, e.clave_interna AS ClaveInterna, e.apellido_paterno AS ApellidoPaterno,
       e.apellido_materno AS ApellidoMaterno, e.nombres AS Nombres,
       CONCAT_WS(' ', NULLIF(e.nombres,''), NULLIF(e.apellido_paterno,''), NULLIF(e.apellido_materno,'')) AS NombreCompleto,
       pu.descripcion AS Puesto, d.nombre AS Departamento, CASE WHEN " + SqlEsLider + @" THEN 1 ELSE 0 END AS Nivel,
       e.fecha_ingreso AS Ingreso, e.imss_baja_movimiento AS BajaNotaIMSS, e.fut_folio_sua AS FolioSUA,
       CASE WHEN e.supervised_by_user_id IS NULL THEN 1 ELSE 0 END AS SinSupervisor
FROM RH_Empleados e
INNER JOIN RH_Departamentos d ON d.id_departamento = e.id_departamento
LEFT JOIN (SELECT id_puesto, descripcion FROM RH_Puestos) pu ON pu.id_puesto = e.id_puesto
WHERE e.estatus = 1 AND " + SqlEsLider + @"
) t
ORDER BY Departamento, Nombre;")).ToList();

    /// <summary>Todos los activos de un depto: supervisados y el posible supervisor actual.</summary>
    public static async Task<List<SupervisorEmpleado>> EmpleadosAsync(IDbConnection db, int dep)
        => (await db.QueryAsync<SupervisorEmpleado>(@"
SELECT id_empleado AS Id, ClaveInterna AS Clave,
       COALESCE(NULLIF(NombreCompleto,''), CONCAT_WS(' ',Nombres,ApellidoPaterno,ApellidoMaterno)) AS Nombre,
       Puesto, Departamento, SupervisorId, SupervisorNombre
FROM (
SELECT e.id_empleado, e.clave_interna AS ClaveInterna, e.apellido_paterno AS ApellidoPaterno,
       e.apellido_materno AS ApellidoMaterno, e.nombres AS Nombres,
       CONCAT_WS(' ', NULLIF(e.nombres,''), NULLIF(e.apellido_paterno,''), NULLIF(e.apellido_materno,'')) AS NombreCompleto,
       pu.descripcion AS Puesto, d.nombre AS Departamento, e.supervised_by_user_id AS SupervisorId,
       CONCAT_WS(' ', NULLIF(s.nombres,''), NULLIF(s.apellido_paterno,''), NULLIF(s.apellido_materno,'')) AS SupervisorNombre
FROM RH_Empleados e
INNER JOIN RH_Departamentos d ON d.id_departamento = e.id_departamento
LEFT JOIN (SELECT id_puesto, descripcion FROM RH_Puestos) pu ON pu.id_puesto = e.id_puesto
LEFT JOIN RH_Empleados s ON s.id_empleado = e.supervised_by_user_id
WHERE e.estatus = 1 AND e.id_departamento = @dep
) t
ORDER BY Nombre;",
        new { dep = dep })).ToList();

    /// <summary>IDs de líderes que no existen como empleados.</summary>
    public static async Task<List<int>> LideresInexistentesAsync(IDbConnection db, IReadOnlyCollection<int> ids, IDbTransaction? tx = null)
    {
        // An empty input returns an empty list without querying the database.
        if (ids.Count == 0) return new List<int>();
        // Dapper expands the collection into an IN list; this checks existence regardless of
        // estatus, so inactive employees still count as existing.
        var existen = (await db.QueryAsync<int>(@"SELECT id_empleado FROM RH_Empleados WHERE id_empleado IN @ids;",
            new { ids }, tx)).ToHashSet();
        // Keeps input order and duplicates; for ids {4, 7, 9} with 4 and 9 found, the result is
        // [7].
        return ids.Where(i => !existen.Contains(i)).ToList();
    }

    /// <summary>
    /// Sets the supervisor and then stamps the update time for one employee, both inside the
    /// caller's transaction.
    /// </summary>
    public static async Task<int> AsignarAsync(IDbConnection db, IDbTransaction tx, int idEmpleado, int idLider)
    {
        // The row count comes from this statement only, so 0 means no employee had that id; the
        // leader id itself is not checked here.
        var filas = await db.ExecuteAsync(@"
        UPDATE RH_Empleados SET supervised_by_user_id = @l
        WHERE id_empleado = @e;",
            new { l = idLider, e = idEmpleado }, tx);
        // This statement's result is discarded and does not affect the returned count.
        await db.ExecuteAsync(@"
        UPDATE RH_Empleados SET fecha_ultima_actualizacion = SYSUTCDATETIME()
        WHERE id_empleado = @e;",
            new { l = idLider, e = idEmpleado }, tx);
        return filas;
    }

    /// <summary>
    /// Removes every supervisor assignment in the table at once, not per department.
    /// </summary>
    public static async Task<int> LimpiarAsync(IDbConnection db, IDbTransaction tx)
    {
        // The timestamp must be written first, because its WHERE clause depends on
        // supervised_by_user_id still being set; after the next statement it would match nothing.
        var filas = await db.ExecuteAsync(@"
        UPDATE RH_Empleados SET fecha_ultima_actualizacion = SYSUTCDATETIME()
        WHERE supervised_by_user_id IS NOT NULL;", null, tx);
        // Matches the same rows the previous statement stamped, as both run in one transaction.
        await db.ExecuteAsync(@"
        UPDATE RH_Empleados SET supervised_by_user_id = NULL
        WHERE supervised_by_user_id IS NOT NULL;", null, tx);
        // Returns the number of employees that had a supervisor before clearing, as counted by the
        // timestamp update.
        return filas;
    }
}
