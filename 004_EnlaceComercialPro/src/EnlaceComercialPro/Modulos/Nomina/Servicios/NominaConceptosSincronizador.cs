/*
 * Compile-only stand-in for the concept numbers NominaRolesConcepto names (the two perception
 * concepts ISR can use, and the highest concept number the payroll product accepts). Their values
 * are not in the source: every member is 0, so the ISR concept and the number check of
 * NominaRolesConcepto do not give real answers here.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

public static class NominaConceptosSincronizador
{
    public enum Percepciones
    {
        Normal = 0,
        IsrModelo = 0,
    }
}

public static class Syncronizador
{
    public const int MaxNumeroConcepto = 0;
}
