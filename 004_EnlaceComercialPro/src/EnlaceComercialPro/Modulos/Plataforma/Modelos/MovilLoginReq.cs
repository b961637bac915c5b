/*
 * Login request body: the credentials are non-nullable but not initialised, while the
 * second-factor code and device details may be absent.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public class MovilLoginReq
{
    public string Usuario { get; set; }

    public string Password { get; set; }

    public string? Codigo2fa { get; set; }

    public string? Modelo { get; set; }

    public string? AppVersion { get; set; }

    public string? DispositivoUid { get; set; }
}
