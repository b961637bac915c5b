/*
 * The company's audit row for an action on its profile (ECP_LogAuditoria through Auditoria).
 * Written from its caller, LogoEmpresaPropia.
 */
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class PerfilRepositorio
{
    public static Task RegistrarAccionAsync(SqlConnection cn, string usuario, string accion, string detalle) =>
        Auditoria.RegistrarAsync(cn, usuario, accion, detalle, null);
}
