/*
 * The parts registry's normalisation of a part number, in the namespace its caller
 * (BuzonOCService.ConciliarLineasAsync, which compares it with PartsNumberClean) names; written from
 * that call: letters and digits only, upper case.
 */
namespace EnlaceComercialPro.Modulos.Administracion.Servicios;

public static class CatalogoPiezasService
{
    public static string Norm(string s) => new string((s ?? "").Where(char.IsLetterOrDigit).ToArray()).ToUpperInvariant();
}
