/*
 * Written from its caller (NominaBasePortal): once a payroll base's portal tables moved, what this
 * process remembers of that base (PersonalSchema's "already checked" gate) is dropped, so the next
 * use checks the schema where it now is.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class NominaCache
{
    public static void Invalidar(string db) => PersonalSchema.Olvidar(db);
}
