/*
 * Compile-only stand-in for the statements of the incidence requests and of their link to a payroll
 * movement (read by AsistenciaController.CambiosExpediente.cs through AsistenciaController.CambiosExpedienteDatos.cs). Their contents
 * are not in the source: every statement answers "" and the link-table check answers false, so
 * cancelling an incidence does not run here and no payroll movement is reverted.
 */
using System.Data;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

internal static class IncidenciasSql
{
    internal static Task<bool> TablaVinculo(IDbConnection db) => Task.FromResult(false);
    internal static string Solicitud => "";
    internal static string Cancelar => "";
    internal static string Vinculo => "";
    internal static string Desvincular => "";
    internal static string EliminarMovimiento => "";
}
