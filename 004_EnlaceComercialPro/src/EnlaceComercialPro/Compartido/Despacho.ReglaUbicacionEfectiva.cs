/*
 * Piece of Despacho written from its caller (AsistenciaUbicacionController), found in no Despacho file: an
 * employee's effective location rule (UbicacionChecada). The selector is hidden; the one target its
 * call shows is called directly.
 */
internal static partial class Despacho
{
    internal static EnlaceComercialPro.Modulos.Asistencia.Servicios.UbicacionChecada.Efectiva ReglaUbicacionEfectiva(string? a, EnlaceComercialPro.Modulos.Asistencia.Servicios.UbicacionChecada.ReglasEmpresa b, int c) => EnlaceComercialPro.Modulos.Asistencia.Servicios.UbicacionChecada.Regla(a, b);
}
