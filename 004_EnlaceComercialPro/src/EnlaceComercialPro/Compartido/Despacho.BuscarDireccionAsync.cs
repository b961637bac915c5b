/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file:
 * address search (Geocodificador). The selector is hidden; the one target its call shows is called
 * directly.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.IReadOnlyList<EnlaceComercialPro.Modulos.Plataforma.Servicios.Geocodificador.Lugar>> BuscarDireccionAsync(System.Net.Http.IHttpClientFactory a, string b, System.Threading.CancellationToken c, int d) => EnlaceComercialPro.Modulos.Plataforma.Servicios.Geocodificador.BuscarAsync(a, b, c);
}
