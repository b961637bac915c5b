/*
 * Compile-only piece for the member the dispatcher Despacho.DispatchString (selector 120) names on
 * DispositivoConfianza, written from that call. How the trusted-device cookie is named is not in
 * the source, so NombreCookie answers "".
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static partial class DispositivoConfianza
{
    public static string NombreCookie(string a) => "";
}
