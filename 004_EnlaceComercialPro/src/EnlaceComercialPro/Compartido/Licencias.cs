/*
 * Stand-in for EnlaceComercialPro.Seguridad.Licencias.NegocioAsync, the licence check that
 * SincBritevexController runs before a manual sync review (null = allowed, else the refusal).
 * The check is not in the source; as every licence check here, this stand-in refuses.
 */
namespace EnlaceComercialPro.Seguridad;

public static class Licencias
{
    public static Task<string?> NegocioAsync(string conexion)
        => Task.FromResult<string?>("La licencia no permite esta operación.");
}
