/*
 * Written from its caller (MovimientosImssController): whether the movements table the IMSS
 * controller reads exists in the connected database; the check is MovilPersonalDatos's.
 */
using EnlaceComercialPro.Modulos.Personal.Datos;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Administracion.Servicios;

public static class HistorialAltaBajaService
{
    public static Task<bool> TablasExistentesAsync(SqlConnection db) => MovilPersonalDatos.TablaMovimientosImssAsync(db);
}
