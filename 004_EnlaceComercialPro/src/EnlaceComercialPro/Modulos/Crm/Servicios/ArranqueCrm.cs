/*
 * Runs once at startup inside a scope: first ensures the CRM schema, then checks the back-office
 * bridge. Any exception from either step is printed as a console warning and never rethrown, so
 * startup continues.
 */
using EnlaceComercialPro.Services.Crm;
using System;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.DependencyInjection;

namespace EnlaceComercialPro.Modulos.Crm.Servicios;

/// <summary>
/// Pre-arranque del CRM: corre UNA VEZ al boot y deja la BD lista.
///
///   1) La estructura propia (CRM_*) se garantiza sobre el contexto del CRM.
///   2) "Bridge" verifica la conexión con el Pro.
///   3) El arranque NUNCA mata la app: si el Pro aún no está disponible
///      al boot, se avisa en consola y se sigue.
/// </summary>
public static class ArranqueCrm
{
    public static void Ejecutar(IServiceProvider servicios)
    {
        try
        {
            // The scope bounds the lifetime of the scoped context and registry used by both steps.
            using var scope = servicios.CreateScope();

            var db = scope.ServiceProvider.GetRequiredService<ICrmDbContext>();
            db.AsegurarEsquema(Log);

            var pool = scope.ServiceProvider.GetRequiredService<BridgePoolRegistry>();
            // This runs only if AsegurarEsquema returned; an exception there skips the bridge
            // check.
            db.VerificarBridge(pool, Log);
        }
        catch (Exception ex)
        {
            Console.ForegroundColor = ConsoleColor.DarkYellow;
            Console.WriteLine("[CRM] Aviso arranque: " + ex.Message +
                              " (la estructura local quedó lista; el Pro se reintenta al primer uso)");
            Console.ResetColor();
        }
    }

    /// <summary>
    /// Passed as the callback to both steps. It prints each message in dark cyan, then restores the
    /// console color.
    /// </summary>
    private static void Log(string msg)
    {
        Console.ForegroundColor = ConsoleColor.DarkCyan;
        Console.WriteLine(msg);
        Console.ResetColor();
    }
}
