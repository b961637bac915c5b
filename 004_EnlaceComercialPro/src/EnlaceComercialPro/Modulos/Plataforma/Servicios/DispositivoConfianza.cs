/*
 * "Remember this device" of the second factor, written from its callers (CuentaServicio through
 * Despacho). Dias is the LoginSeguridad:DiasRecordar setting (0 = off). The store of remembered devices
 * (BD.Login2FA of AccountTotpController) is declared nowhere, so no device counts as trusted and the
 * second factor is always asked for.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static partial class DispositivoConfianza
{
    public static int Dias(IConfiguration cfg) => int.TryParse(cfg["LoginSeguridad:DiasRecordar"], out var d) && d > 0 ? d : 0;

    public static Task<bool> EsConfiableAsync(string cadena, HttpRequest request, string usuario, string huellaClave) => Task.FromResult(false);
}
