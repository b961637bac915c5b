using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

/// <summary>
/// Usuarios internos que pueden enviarle notificaciones a un contratado.
/// Viven en la BASE CENTRAL (<c>ECP_Usuarios</c>); las contrataciones, en cada
/// empresa. Misma historia que la ruleta: no se ven entre sí, así que el
/// notificador se traduce por nombre, en la memoria del servidor.
/// </summary>
public static class UsuariosDatos
{
    /// <summary>
    /// Los que pueden notificar: todo el personal interno, y el resto solo si
    /// operan sobre esta nómina. Así un usuario que no administra la empresa
    /// no se cuela —y su Pendiente de esa empresa nunca incluye a quien no la
    /// toca—, pero los Admin y SuperAdmin —que no tienen fila en la tabla de
    /// vínculos— no desaparecen.
    /// </summary>
    private const string FiltroInternos =
        " AND (u.Rol IN ('Admin','SuperAdmin','Administrador')\n" +
        "                    OR (OBJECT_ID('dbo.ECP_UsuarioEmpresaNomina','U') IS NOT NULL AND EXISTS (SELECT 1 FROM ECP_UsuarioEmpresaNomina n WHERE n.IdUsuario = u.IdUsuario AND n.Db = @db)))";

    /// <summary>
    /// Usuario + nombre completo, sólo internos de esta empresa que no se
    /// hayan dado de baja.
    /// </summary>
    public static Task<IEnumerable<object>> InternosAsync(IDbConnection dbCentral, string nominaDb) =>
        dbCentral.QueryAsync(@"
SELECT u.NombreUsuario, u.Nombre
FROM ECP_Usuarios u
WHERE u.Activo = 1
  AND u.FechaBaja IS NULL" + FiltroInternos + @"
ORDER BY u.Nombre, u.NombreUsuario;", new { db = nominaDb });

    /// <summary>Nombre completo por usuario, para lo que se le lee al contratado.</summary>
    public static Task<IEnumerable<(string NombreUsuario, string Nombre)>> NombresAsync(
        IDbConnection dbCentral, List<string> usuarios) =>
        dbCentral.QueryAsync<(string NombreUsuario, string Nombre)>(
            "SELECT NombreUsuario, Nombre FROM ECP_Usuarios WHERE NombreUsuario IN @us;",
            new { us = usuarios });

    /// <summary>
    /// Cuántos de éstos siguen en el sistema y con permiso de notificar. El
    /// Pendiente se filtra por ellos antes de mostrarse: un usuario ya dado de
    /// baja, inactivo o sin visibilidad sobre esta empresa no puede responder,
    /// así que no es pendiente.
    /// </summary>
    public static Task<int> CuantosExistenAsync(IDbConnection dbCentral, List<string> usuarios, string nominaDb) =>
        dbCentral.ExecuteScalarAsync<int>(@"
SELECT COUNT_BIG(1)
FROM ECP_Usuarios u
WHERE u.NombreUsuario IN @us
  AND u.Activo = 1" + FiltroInternos + ";", new { us = usuarios, db = nominaDb });
}
