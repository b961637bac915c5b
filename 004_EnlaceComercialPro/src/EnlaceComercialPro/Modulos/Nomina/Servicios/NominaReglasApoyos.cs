/*
 * Payroll helpers that AsistenciaController.ReglasYPermutas.cs calls, written from that caller: the module's
 * settings JSON (NominaConfig Id=1, RegionalAutoJson, the same row that piece reads), and two steps that
 * show no logic anywhere in the source (compile-only): whether a rule table is the servers' one and
 * the payroll event log.
 */
using System.Data;
using Dapper;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

internal static class NominaReglasApply
{
    /// <summary>JSON de configuración del módulo (NominaConfig Id=1); "{}" si no hay.</summary>
    public static async Task<string> RaModulo(IDbConnection db)
        => await db.QueryFirstOrDefaultAsync<string>("SELECT RegionalAutoJson FROM NominaConfig WHERE Id=1;") ?? "{}";
}

internal static class CalculoServiciosRules
{
    /// <summary>Compile-only: which rule table is the servers' one is not in the source.</summary>
    public static bool EsServidores(string? tabla) => false;
}

internal static class NominaSyvalixGuard
{
    /// <summary>Compile-only: the payroll event log's store is not in the source.</summary>
    public static Task AppendEventoAsync(object clientes, object tenant, string modulo, int id, string tipo,
        string texto, object datos, string usuario) => Task.CompletedTask;
}
