/*
 * Declares the integration API key lifecycle: creation hands back the secret once, listing and
 * revocation work on stored key data, and validation maps a presented key to an active key or
 * null.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Api;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Api;

/// <summary>Gestiona las API keys de integración: alta, listado, revocación y
/// validación del secreto presentado en una llamada.</summary>
public interface IApiKeyService
{
    /// <summary>Crea una key. Devuelve (id, prefijo, secreto). El secreto se muestra UNA
    /// sola vez — no se persiste, solo su hash.</summary>
    Task<(int id, string apiKeyPlano, string prefijo)> CrearAsync(string empresaId, string nombre, string scopes, string creadoPor);

    Task<IEnumerable<ApiKeyInfo>> ListarAsync();

    /// <summary>
    /// The bool lets the caller tell whether a key was revoked.
    /// </summary>
    Task<bool> RevocarAsync(int id);

    /// <summary>Valida el secreto presentado buscando por prefijo + hash. Null si no
    /// corresponde a una key activa.</summary>
    Task<ApiKeyValidada?> ValidarAsync(string presentedKey);
}
