/*
 * The licence question the face check asks, written from its caller (RostroVerificacion). The
 * licence lists its modules by keys the source does not hold for the face module, so no licence
 * enables it here and the check keeps answering no: the face step is skipped, the punch goes on.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

internal static class Licencia
{
    internal static bool ModuloRostroActivo() => false;
}
