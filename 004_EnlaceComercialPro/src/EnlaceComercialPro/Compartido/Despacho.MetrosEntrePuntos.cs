/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file:
 * metres between two coordinates (UbicacionChecada). The selector is hidden; the one target its
 * call shows is called directly.
 */
internal static partial class Despacho
{
    internal static double MetrosEntrePuntos(double a, double b, double c, double d, int e) => EnlaceComercialPro.Modulos.Asistencia.Servicios.UbicacionChecada.Metros(a, b, c, d);
}
