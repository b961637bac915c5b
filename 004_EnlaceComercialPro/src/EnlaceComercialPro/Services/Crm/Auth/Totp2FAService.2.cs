/*
 * Declares a token signer that wraps a payload with an optional lifetime and later checks it.
 * Alongside it is a per-user TOTP two-factor contract covering setup, confirmation, code checks,
 * backup-code checks and disabling.
 */
using System;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Services.Crm.Auth;

public interface ISignedTokenService
{
    string Generar(string payload, TimeSpan? vigencia = null);
    /// <summary>
    /// Success comes back as the bool, and the recovered payload comes back in the out parameter.
    /// </summary>
    bool Validar(string token, out string payload);
}

public interface ITotp2FAService
{
    Task<(string secreto, string uriQr, string[] codigosBackup)> IniciarSetupAsync(string usuario, string emisor = "EnlaceComercialPro");
    Task<bool> ConfirmarSetupAsync(string usuario, string codigo);
    Task<bool> ValidarCodigoAsync(string usuario, string codigo);
    Task<bool> ValidarBackupAsync(string usuario, string codigoBackup);
    Task DesactivarAsync(string usuario);
    Task<bool> EstaHabilitadoAsync(string usuario);
    Task<(string secreto, string uriQr)?> ObtenerSetupPendienteAsync(string usuario, string emisor = "EnlaceComercialPro");
}
