/*
 * Piece of Despacho written from its callers (Personal's SincroniaPersonal), found in no Despacho file: a
 * dispatcher chosen by a hidden selector whose rule is not in the source, so it answers the empty value.
 */
internal static partial class Despacho
{
    internal static global::EnlaceComercialPro.Modulos.Personal.Servicios.EmisionImss LeerEmisionImss(System.IO.Stream a, string b, int c)
        => new global::EnlaceComercialPro.Modulos.Personal.Servicios.EmisionImss();
}
