/*
 * Audit entries of the tax-compliance file. Written from its caller (ExpedienteFiscalServicio):
 * the entry goes to the log through ExpedienteFiscalDatos.BitacoraAsync.
 */
using SynoBex.Modulos.Contabilidad.Datos;

namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios;

public static class BitacoraServicio
{
    public static Task RegistrarAsync(string connectionString, string? usuario, string accion, string detalle, string? ip)
        => ExpedienteFiscalDatos.BitacoraAsync(connectionString, usuario, accion, detalle, ip);
}
