/*
 * Written from its caller (NominaBasePortal): applies the payroll portal's pending schema scripts
 * to a base (the module's PersonalSchema, which keeps its own journal).
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class NominaMigraciones
{
    public static void Aplicar(string db, string connString, ILogger? log) => PersonalSchema.Aplicar(db, connString, log);
}
