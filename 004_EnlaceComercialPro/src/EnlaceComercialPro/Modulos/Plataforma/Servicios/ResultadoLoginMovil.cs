using EnlaceComercialPro.Services.Movil;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Resultado de un login desde la app móvil.</summary>
public sealed record ResultadoLoginMovil(
    bool Ok,
    string? Mensaje,
    bool Requiere2fa,
    string? Token,
    MovilUsuarioInfo? Info)
{
    /// <summary>Atajo para resultados fallidos.</summary>
    public static ResultadoLoginMovil Falla(string mensaje, bool requiere2fa = false) =>
        new(false, mensaje, requiere2fa, null, null);

    public static ResultadoLoginMovil Error(string mensaje, bool requiere2fa = false) => Falla(mensaje, requiere2fa);

    /// <summary>Atajo para login exitoso con JWT.</summary>
    public static ResultadoLoginMovil Exito(string token, MovilUsuarioInfo info) =>
        new(true, "", false, token, info);
}
