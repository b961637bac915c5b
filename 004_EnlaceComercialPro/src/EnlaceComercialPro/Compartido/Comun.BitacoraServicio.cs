/*
 * The shared audit log as ConfiguracionServicio calls it (Comun.Modulos.Bitacora.BitacoraServicio):
 * joined to ConfiguracionDatos.BitacoraAsync, which writes the same entry on the caller's connection.
 */
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Comun.Modulos.Bitacora;

public static class BitacoraServicio
{
    public static Task RegistrarAsync(SqlConnection db, string usuario, string accion, string detalle) =>
        ConfiguracionDatos.BitacoraAsync(db, usuario, accion, detalle);
}
