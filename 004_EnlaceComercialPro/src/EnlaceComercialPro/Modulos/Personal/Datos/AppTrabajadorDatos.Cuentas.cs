/*
 * The members AppTrabajadorService and ExpedientesAppTrabajadorController call on AppTrabajadorDatos:
 * the workers by id (ExpedientesAsync) and the worker-app account in the central database, which
 * AppEmpleadoDatos keeps (capa_negocio.usuario_usuario and capa_plataforma.app_empleado_cuenta).
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static partial class AppTrabajadorDatos
{
    public static Task<List<Exp>> ObtenerPorIdAsync(IDbConnection db, IEnumerable<int> ids) => ExpedientesAsync(db, ids);

    /// <summary>La cuenta central con ese número como usuario: (id, rol con que se creó, activa); (0, null, false) si no hay.</summary>
    public static Task<(int, string, bool)> EsclavoPorTelefonoAsync(IDbConnection central, string telefono, IDbTransaction tx)
        => central.QueryFirstOrDefaultAsync<(int, string, bool)>("""
            SELECT id_usuario AS "Id", rol AS "Rol", activo AS "Activo"
            FROM capa_negocio.usuario_usuario WHERE lower(usuario) = lower(@u) LIMIT 1;
            """, new { u = telefono }, tx);

    public static Task<(string, int)> DueñoEsclavoAsync(IDbConnection central, int idUsuario, IDbTransaction tx)
        => AppEmpleadoDatos.LigaAsync(central, idUsuario, tx);

    public static Task ReactivarAsync(IDbConnection central, IDbTransaction tx, int idUsuario, string pin, string nombre, string quien)
        => AppEmpleadoDatos.ReactivarAsync(central, tx, idUsuario, pin, nombre, quien);
}
