/*
 * Holds a cookie string for the quoting client, with its origin, its last update time in UTC, and
 * whether it is held in memory.
 */
namespace EnlaceComercialPro.Modulos.Integraciones.Servicios;

public interface ICotizadorCookieStore
{
    string GetCookie();
    void SetCookie(string cookie, string? origen = null);
    bool TieneCookieEnMemoria { get; }
    DateTime? UltimaActualizacionUtc { get; }
    string? Origen { get; }
}
