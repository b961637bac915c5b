/*
 * Piece of nsg written from its caller (AsistenciaUbicacionController), found in no nsg file: an
 * employee's effective location rule (UbicacionChecada). The selector is hidden; the one target its
 * call shows is called directly.
 */
internal static partial class nsg
{
    internal static EnlaceComercialPro.Modulos.Asistencia.Servicios.UbicacionChecada.Efectiva dlky(string? a, EnlaceComercialPro.Modulos.Asistencia.Servicios.UbicacionChecada.ReglasEmpresa b, int c) => EnlaceComercialPro.Modulos.Asistencia.Servicios.UbicacionChecada.Regla(a, b);
}
