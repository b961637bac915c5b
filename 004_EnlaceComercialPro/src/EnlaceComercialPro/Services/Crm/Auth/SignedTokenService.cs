using System.Security.Cryptography;
using System.Text;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Services.Crm.Auth;

/// <summary>
/// Firma y valida tokens HMAC-SHA256 para acciones que llegan desde correos
/// (aprobación de cotización / régimen fiscal del cliente). El token firma un
/// payload opaco (normalmente un JSON base64url con Id+Accion+Usuario) y,
/// opcionalmente, una marca de tiempo de expiración ({payload}|exp={unixSeconds}).
///
/// La llave HMAC vive en AppSettings:CrmSignedTokenSecret. Si está vacía se
/// genera una llave aleatoria por proceso (los tokens emitidos dejan de valer
/// al reiniciar) — eso SOLO sirve para desarrollo; producción debe configurarla.
/// </summary>
public class SignedTokenService : ISignedTokenService
{
    private static readonly byte[] FallbackSecret = RandomNumberGenerator.GetBytes(32);

    private readonly byte[] _secret;

    public SignedTokenService(IConfiguration config)
    {
        string raw = config["AppSettings:CrmSignedTokenSecret"] ?? "";
        if (string.IsNullOrWhiteSpace(raw))
        {
            // Fallback aleatorio por proceso — NUNCA usar en producción expuesta.
            _secret = FallbackSecret;
            return;
        }
        _secret = Encoding.UTF8.GetBytes(raw);
    }

    public string Generar(string payload, TimeSpan? vigencia = null)
    {
        if (string.IsNullOrWhiteSpace(payload)) throw new ArgumentException("Payload requerido", nameof(payload));

        long? exp = vigencia.HasValue
            ? DateTimeOffset.UtcNow.Add(vigencia.Value).ToUnixTimeSeconds()
            : null;

        string body = exp.HasValue ? $"{payload}|exp={exp.Value}" : payload;
        string encoded = Base64UrlEncode(Encoding.UTF8.GetBytes(body));
        string sig = Base64UrlEncode(ComputeHmac(body));
        return encoded + "." + sig;
    }

    public bool Validar(string token, out string payload)
    {
        payload = "";
        if (string.IsNullOrWhiteSpace(token)) return false;

        var partes = token.Split('.');
        if (partes.Length != 2) return false;

        string decoded;
        byte[] expectedSig;
        try
        {
            decoded = Encoding.UTF8.GetString(Base64UrlDecode(partes[0]));
            expectedSig = Base64UrlDecode(partes[1]);
        }
        catch
        {
            return false;
        }

        byte[] expectedActual = ComputeHmac(decoded);
        if (!CryptographicOperations.FixedTimeEquals(expectedActual, expectedSig)) return false;

        // Extrae exp (si viene en el body) y verifica vigencia.
        int idxExp = decoded.LastIndexOf("|exp=", StringComparison.Ordinal);
        if (idxExp >= 0)
        {
            string expStr = decoded.Substring(idxExp + 5);
            if (!long.TryParse(expStr, out long expUnix)) return false;
            var vigencia = DateTimeOffset.FromUnixTimeSeconds(expUnix);
            if (vigencia < DateTimeOffset.UtcNow) return false; // expirado
            payload = decoded.Substring(0, idxExp);
        }
        else
        {
            payload = decoded;
        }
        return true;
    }

    private byte[] ComputeHmac(string body)
    {
        using var hmac = new HMACSHA256(_secret);
        return hmac.ComputeHash(Encoding.UTF8.GetBytes(body));
    }

    private static string Base64UrlEncode(byte[] data) =>
        Convert.ToBase64String(data).TrimEnd('=').Replace('+', '-').Replace('/', '_');

    private static byte[] Base64UrlDecode(string s)
    {
        var normalized = s.Replace('-', '+').Replace('_', '/');
        // padding manual
        int mod = normalized.Length % 4;
        if (mod > 0) normalized += new string('=', 4 - mod);
        return Convert.FromBase64String(normalized);
    }
}
