/*
 * The helpers AsistenciaEnlace delegates to, written from its callers: the phone's last ten digits
 * and the distance in metres (both as AsistenciaTexto computes them), and the hash under which a
 * link code is stored (SHA-256 in lowercase hex, as the program's other public links store theirs).
 */
using System.Security.Cryptography;
using System.Text;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class EnlaceVisitas
{
    public static string? Diez(string tel) => AsistenciaTexto.Diez(tel);

    public static string Hash(string cod) =>
        Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(cod ?? ""))).ToLowerInvariant();

    public static double MetrosEntre(double lat1, double lon1, double lat2, double lon2) =>
        AsistenciaTexto.Metros(lat1, lon1, lat2, lon2);
}
