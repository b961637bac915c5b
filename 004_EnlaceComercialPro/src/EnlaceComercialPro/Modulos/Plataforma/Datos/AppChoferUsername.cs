/*
 * The driver-app user name of a phone number: its digits, the last ten when a country code comes
 * first, or "" when fewer than eight digits remain. Written from its caller, AccesoAppChofer.
 */
namespace EnlaceComercialPro.Data;

public static class AppChoferUsername
{
    public static string Normalizar(string? telefono)
    {
        var digitos = new string((telefono ?? "").Where(char.IsDigit).ToArray());
        if (digitos.Length > 10) digitos = digitos[^10..];
        return digitos.Length < 8 ? "" : EnlaceComercialPro.Modulos.Plataforma.Servicios.AppChoferMensajes.ConstPrefijoUser + digitos;
    }
}
