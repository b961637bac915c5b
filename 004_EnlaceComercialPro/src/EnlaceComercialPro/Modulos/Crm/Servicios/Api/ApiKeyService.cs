/*
 * Issues API keys as "Api_" plus random hex and stores only a SHA-256 digest and a short prefix
 * through stored procedures. The plain key is returned once by CrearAsync and never stored.
 * ValidarAsync can only match a key because it hashes with the same Sha256Hex.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Api;
using EnlaceComercialPro.Services.Crm;
using System.Security.Cryptography;
using System.Text;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Api;

internal class ApiKeyService : IApiKeyService
{
    private readonly ICrmDbContext _db;
    public ApiKeyService(ICrmDbContext db) { _db = db; }

    private static string Sha256Hex(string s)
    {
        using var sha = SHA256.Create();
        // Produces 64 lowercase hex characters from the UTF-8 bytes; the lookup compares hashes
        // exactly, so the casing must stay identical to what was stored.
        return Convert.ToHexString(sha.ComputeHash(Encoding.UTF8.GetBytes(s))).ToLowerInvariant();
    }

    public async Task<(int id, string apiKeyPlano, string prefijo)> CrearAsync(
        string empresaId, string nombre, string scopes, string creadoPor)
    {
        // prefijo para indexado
        var rnd = Convert.ToHexString(RandomNumberGenerator.GetBytes(32)).ToLowerInvariant();
        // 32 random bytes become 64 hex characters, so the full key is "Api_" plus 64 characters,
        // 68 in all.
        var plano = "Api_" + rnd;
        // Keeps the first 6 hex characters, e.g. "Api_3fa9c1", to identify the key in lists.
        var prefijo = "Api_" + rnd.Substring(0, 6);
        var hash = Sha256Hex(plano);
        // Empty or blank scopes default to "leer,escribir"; other values are only trimmed and
        // lowercased, not checked.
        var s = string.IsNullOrWhiteSpace(scopes) ? "leer,escribir" : scopes.Trim().ToLowerInvariant();
        using var cn = _db.OpenEcpConnection();
        var id = await cn.ExecuteScalarAsync<int>(
            "dbo.sp_CRM_ApiKey_Create",
            new { empresaId = string.IsNullOrWhiteSpace(empresaId) ? null : empresaId.Trim(),
                  nombre, prefix = prefijo, hash, scopes = s, creadoPor });
        return (id, plano, prefijo);
    }

    public async Task<IEnumerable<ApiKeyInfo>> ListarAsync()
    {
        using var cn = _db.OpenEcpConnection();
        return await cn.QueryAsync<ApiKeyInfo>("dbo.sp_CRM_ApiKey_List");
    }

    public async Task<bool> RevocarAsync(int id)
    {
        using var cn = _db.OpenEcpConnection();
        var n = await cn.ExecuteAsync("dbo.sp_CRM_ApiKey_Revocar", new { id });
        // True when the reported affected-row count is above zero; an unknown id gives false.
        return n > 0;
    }

    public async Task<ApiKeyValidada?> ValidarAsync(string presentedKey)
    {
        if (string.IsNullOrWhiteSpace(presentedKey)) return null;
        // Surrounding whitespace is tolerated, but case is not normalised, so an uppercased key
        // hashes differently and finds nothing.
        var hash = Sha256Hex(presentedKey.Trim());
        using var cn = _db.OpenEcpConnection();
        var key = await cn.QueryFirstOrDefaultAsync<ApiKeyValidada>(
            "dbo.sp_CRM_ApiKey_Validar", new { h = hash });
        if (key != null)
        {
            // A failed usage update is swallowed so a valid key is still returned.
            try { await cn.ExecuteAsync("dbo.sp_CRM_ApiKey_TocarUso", new { id = key.IdApiKey }); }
            catch { } // best-effort, no bloquea
        }
        return key;
    }
}
