/*
 * The worker-app accounts AppTrabajadorService creates, links, counts and switches off, in the
 * central database that AppEmpleadoDatos keeps (capa_negocio.usuario_usuario and
 * capa_plataforma.app_empleado_cuenta). Written from its callers.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;

namespace EnlaceComercialPro.Modulos.Personal.Datos;

public static class TrabajadorPanelDatos
{
    public static Task<int> ContarActivosAsync(IDbConnection central, string rol, IDbTransaction? tx)
        => AppEmpleadoDatos.CuentasActivasAsync(central, rol, tx);

    public static Task<int> CrearEsclavoAsync(IDbConnection central, IDbTransaction tx, string telefono, string pin, string nombre, string rol, string empresa)
        => AppEmpleadoDatos.CrearUsuarioAsync(central, tx, telefono, pin, nombre, rol, empresa);

    public static Task VincularAsync(IDbConnection central, IDbTransaction tx, int idUsuario, string empresa, int expedienteId, string quien)
        => AppEmpleadoDatos.LigarAsync(central, tx, idUsuario, empresa, expedienteId, quien);

    public static Task<List<int>> EsclavosDeExpedienteAsync(IDbConnection central, string empresa, int expedienteId)
        => AppEmpleadoDatos.UsuariosDeExpedienteAsync(central, empresa, expedienteId);

    /// <summary>Apaga la cuenta de la app del usuario (la liga con el expediente se conserva).</summary>
    public static Task<int> DesactivarAsync(IDbConnection central, int idUsuario, string rol, string quien)
        => central.ExecuteAsync("""
            UPDATE capa_plataforma.app_empleado_cuenta SET activo = 0, modificado_por = @yo, modificado_en = now()
            WHERE id_usuario = @id
            """, new { id = idUsuario, yo = quien });
}
