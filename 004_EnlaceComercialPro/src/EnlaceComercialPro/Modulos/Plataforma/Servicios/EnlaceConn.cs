/*
 * Written from its caller (MovilAdminServicio): the Enlace database's connection string, under the
 * name the module's other services read ("Enlace"); empty when it is not configured.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class EnlaceConn
{
    public static string ObtenerCadenaConexion(IConfiguration cfg) => cfg.GetConnectionString("Enlace") ?? "";
}
