namespace EnlaceComercialPro.Modulos.Plataforma.Modelos
{
    /// <summary>
    /// Resultado de validar la conexion con Google Drive (OAuth refresh token vigente + email del titular).
    /// </summary>
    public sealed record ConexionDrive(bool Ok, string Email = "", bool SinRefreshToken = false, string? CuerpoGoogle = null);
}
