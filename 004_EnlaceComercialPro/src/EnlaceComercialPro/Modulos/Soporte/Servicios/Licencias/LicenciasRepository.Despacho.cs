/*
 * Compile-only piece for the two hidden-name members the dispatcher Despacho.DispatchString (selectors 81
 * and 82) names on LicenciasRepository. Two helpers of the class have their shape and nothing shows
 * which is which, so both answer the empty value.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Licencias;

public partial class LicenciasRepository
{
    internal static string bbft(string? a) => "";

    internal static string bbfu(string? a) => "";
}
