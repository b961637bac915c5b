/*
 * Signs and verifies compact tokens of the form base64url(body).base64url(HMAC-SHA256(body)),
 * where body is the payload, optionally followed by ".exp=" and a Unix-seconds expiry. The key
 * comes from configuration when it is set. Otherwise a 32-byte random key is loaded from, or
 * created in, a file protected with machine-scope DPAPI, so restarts keep the same key when that
 * file works. Generar builds a token; Validar checks the signature first, then the expiry, and
 * returns the payload without the suffix.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using System.Security.Cryptography;
using System.Text;
using Microsoft.Extensions.Configuration;
using System.IO;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Auth;

internal partial class SignedTokenService : ISignedTokenService
{
    private readonly byte[] _secretBytes;

    /// <summary>
    /// The static lock serialises key loading across instances in this process, so two constructors
    /// cannot create different keys at once.
    /// </summary>
    private static readonly object s_secretLock = new();

    public SignedTokenService(IConfiguration config)
    {
        var secret = config["Crm:SigninToken:Secret"] ?? "";
        if (!string.IsNullOrWhiteSpace(secret)) { _secretBytes = Encoding.UTF8.GetBytes(secret); return; }
        _secretBytes = CargarSecretoPersistente();
    }

    private static byte[] CargarSecretoPersistente()
    {
        try
        {
            var dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "CalteTia", "keys");
            var file = Path.Combine(dir, "sso.key");
            lock (s_secretLock)
            {
                if (File.Exists(file))
                {
                    // A file that cannot be read or decrypted falls through and is overwritten
                    // with a new key, so previously issued tokens stop validating.
                    try { return ProtectedData.Unprotect(File.ReadAllBytes(file), null, DataProtectionScope.LocalMachine); }
                    catch { }
                }
                Directory.CreateDirectory(dir);
                var fresh = RandomNumberGenerator.GetBytes(32);
                try { File.WriteAllBytes(file, ProtectedData.Protect(fresh, null, DataProtectionScope.LocalMachine)); }
                catch { }
                // If the write fails, the fresh key is still used but lives only in memory.
                return fresh;
            }
        }
        catch { return RandomNumberGenerator.GetBytes(32); }
    }

    public string Generar(string payload, TimeSpan? vigencia = null)
    {
        if (string.IsNullOrWhiteSpace(payload)) throw new ArgumentException("payload requerido", nameof(payload));
        var exp = vigencia.HasValue
            ? DateTimeOffset.UtcNow.Add(vigencia.Value).ToUnixTimeSeconds()
            : (long?)null;
        // Example: payload "u42" with a one-hour validity gives the body "u42.exp=N", where N is
        // the current Unix time plus 3600.
        var body = exp.HasValue ? $"{payload}.exp={exp.Value}" : payload;

        var enc = Base64UrlEncode(Encoding.UTF8.GetBytes(body));
        var sig = Base64UrlEncode(ComputeMac(body));
        return $"{enc}.{sig}";
    }

    public bool Validar(string token, out string payload)
    {
        payload = "";
        if (string.IsNullOrEmpty(token)) return false;
        var partes = token.Split('.');
        // Base64url output never contains '.', so a well-formed token splits into exactly two
        // parts.
        if (partes.Length != 2) return false;

        string body;
        byte[] sigRecibida;
        try
        {
            body = Encoding.UTF8.GetString(Base64UrlDecode(partes[0]));
            sigRecibida = Base64UrlDecode(partes[1]);
        }
        catch { return false; }

        // Signatures of the wrong length also fail here.
        if (!CryptographicOperations.FixedTimeEquals(ComputeMac(body), sigRecibida)) return false;

        // The last ".exp=" is used, and the comparison is in whole seconds, so a token is still
        // accepted during the second equal to exp.
        var idxExp = body.LastIndexOf(".exp=", StringComparison.Ordinal);
        if (idxExp >= 0)
        {
            if (!long.TryParse(body.AsSpan(idxExp + 5), out var exp)) return false;
            var ahora = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
            if (ahora > exp) return false;
            payload = body.Substring(0, idxExp);
        }
        else
        {
            payload = body;
        }
        return true;
    }

    private byte[] ComputeMac(string body)
    {
        using var h = new HMACSHA256(_secretBytes);
        return h.ComputeHash(Encoding.UTF8.GetBytes(body));
    }

    private static string Base64UrlEncode(byte[] data) =>
        Convert.ToBase64String(data).TrimEnd('=').Replace('+', '-').Replace('/', '_');

    private static byte[] Base64UrlDecode(string s)
    {
        var normal = s.Replace('-', '+').Replace('_', '/');
        // Restores padding: the 43-character signature of a 32-byte MAC gets one '=' because (4 -
        // 43 % 4) % 4 = 1.
        var pad = (4 - normal.Length % 4) % 4;
        return Convert.FromBase64String(normal + new string('=', pad));
    }
}
