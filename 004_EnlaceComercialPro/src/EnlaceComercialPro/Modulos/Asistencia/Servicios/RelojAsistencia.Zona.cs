/*
 * The zone note of the registration by link, written from its call: the phone's zone against the
 * centre's, through VerificadorHora.NotaCelular.
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class RelojAsistencia
{
    public static string? AlertaZona(string? zonaCentro, string? zonaCelular) =>
        VerificadorHora.NotaCelular(zonaCentro!, zonaCelular!);
}
