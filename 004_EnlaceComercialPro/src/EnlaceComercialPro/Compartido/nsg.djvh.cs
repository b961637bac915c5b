/*
 * Piece of nsg written from its callers (Personal's SincroniaPersonal), found in no nsg file: a
 * dispatcher chosen by a hidden selector whose rule is not in the source, so it answers the empty value.
 */
internal static partial class nsg
{
    internal static global::EnlaceComercialPro.Modulos.Personal.Servicios.EmisionImss djvh(System.IO.Stream a, string b, int c)
        => new global::EnlaceComercialPro.Modulos.Personal.Servicios.EmisionImss();
}
