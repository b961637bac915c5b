/*
 * Compile-only stand-ins for the statement holders of the attendance data classes (FestivosSql read by
 * FestivosDatos, FirmasSql by FirmasDatos, HorasExtraSql by HorasExtraDatos, AsistenciaDatosSql by
 * AsistenciaDatos, NominaDatos and the attendance controller). Their contents are not in the source:
 * every statement answers "" and every check answers false, so holidays, closing signatures, overtime
 * authorisations, the shift list with its rotations, an employee's shift history and the department
 * catalogue are not read or written here.
 */
using System.Data;

namespace EnlaceComercialPro.Modulos.Asistencia.Datos;

internal static class FestivosSql
{
    internal static string RangoAsync => "";
    internal static string AnioAsync => "";
    internal static string Eliminar => "";
    internal static string Guardar => "";
}

internal static class FirmasSql
{
    internal static Task<bool> Tabla(IDbConnection db) => Task.FromResult(false);
    internal static string DeCierre => "";
    internal static string Quitar => "";
    internal static string Guardar => "";
}

internal static class HorasExtraSql
{
    internal static string Rango => "";
    internal static string Guardar => "";
}

internal static class AsistenciaDatosSql
{
    internal static string TurnosListar => "";
    internal static string HistorialEmpleado => "";
    internal static string Atractiva => "";
    internal static Task<bool> ConNomina(IDbConnection db) => Task.FromResult(false);
    internal static Task<bool> TablasIncidencias(IDbConnection db) => Task.FromResult(false);
    internal static string CatalogoClave => "";
    internal static string UsuariosSinEncuadramiento => "";
}
