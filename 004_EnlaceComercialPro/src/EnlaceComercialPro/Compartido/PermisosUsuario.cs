/*
 * Stand-in for the module-licence check PermisosUsuario.UsuarioTieneModuloAsync, written from its
 * caller (ComprasFlujoController.PresupuestoDisponible.cs). No source of module licences is built in this program
 * and a licence check may not pass here: it refuses every module, so the caller answers as for a
 * company without the module.
 */
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.RoleLogin;

public static class PermisosUsuario
{
    public static Task<bool> UsuarioTieneModuloAsync(SqlConnection con, string modulo) => Task.FromResult(false);
}
