/*
 * The incident data layer's readiness check, written from its caller (AsistenciaController.AppEmpleado.cs,
 * TablasIncidenciasAsync): whether the incident tables are ready. The selector is hidden; the check
 * is the module's own (AsistenciaDatosSql.TablasIncidencias, compile-only).
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;

namespace SynoBex.Modulos.Asistencia.Datos;

internal static class AsistenciaIncidenciasDatos
{
    internal static Task<bool> TablasListasAsync(IDbConnection db, int selector) => AsistenciaDatosSql.TablasIncidencias(db);
}
