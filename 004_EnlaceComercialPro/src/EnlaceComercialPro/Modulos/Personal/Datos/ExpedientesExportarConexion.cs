/*
 * Written from its caller (ExpedientesExportarBritevexController): on the payroll company's
 * connection, preparing the employee-file table (ExpedientesDatos.TablasAsync creates it when
 * missing and answers whether it stands) and the employer registration the payroll database holds
 * (ReciboNominaPdfDatos.RegistroPatronalAsync).
 */
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Personal.Datos;

namespace EnlaceComercialPro.Modulos.Personal;

internal static class ExpedientesExportarConexion
{
    public static Task<bool> TryPrepareExpedientesAsync(this SqlConnection db) => ExpedientesDatos.TablasAsync(db);

    public static Task<string?> ObtenerRegistroPatronalAsync(this SqlConnection db) =>
        EnlaceComercialPro.Modulos.Nomina.Datos.ReciboNominaPdfDatos.RegistroPatronalAsync(db);
}
