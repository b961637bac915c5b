/*
 * The members ExpedientesAppTrabajadorController calls on AppTrabajadorService under this
 * generation's names: activation and revocation per worker (ActivarAsync, RevocarAsync), the account
 * and the workers with access (AppEmpleadoDatos), and the seat count the licence limit is held against.
 */
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static partial class AppTrabajadorService
{
    public static Task<Resultado> ActivarPorTrabajadorAsync(SqlConnection central, AppTrabajadorDatos.Exp e, string empresa, string quien, int? cupo)
        => ActivarAsync(central, e, empresa, quien, cupo);

    public static Task<int> AlternarPorTrabajadorAsync(SqlConnection central, string empresa, int expedienteId, string quien)
        => RevocarAsync(central, empresa, expedienteId, quien);

    public static Task<AppEmpleadoDatos.Cuenta?> CuentaParaTrabajadorAsync(SqlConnection central, string empresa, int expedienteId)
        => AppEmpleadoDatos.CuentaAsync(central, empresa, expedienteId);

    public static Task<HashSet<int>> TrabajadoresConAccesoAsync(SqlConnection central, string empresa)
        => AppEmpleadoDatos.ExpedientesConAppAsync(central, empresa);

    public static Task<int> ContarAccesosAsync(SqlConnection central) => TrabajadorPanelDatos.ContarActivosAsync(central, "APP", null);
}
