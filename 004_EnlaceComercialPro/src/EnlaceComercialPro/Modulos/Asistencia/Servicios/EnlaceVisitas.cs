/*
 * The helpers AsistenciaEnlace delegates to, written from its callers: the phone's last ten digits
 * and the distance in metres (both as AsistenciaTexto computes them).
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class EnlaceVisitas
{
    public static string? Diez(string tel) => AsistenciaTexto.Diez(tel);

    public static double MetrosEntre(double lat1, double lon1, double lat2, double lon2) =>
        AsistenciaTexto.Metros(lat1, lon1, lat2, lon2);
}
