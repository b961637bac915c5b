/*
 * Builds the ICE server list for one session from configuration, with fallbacks for the TURN
 * address and user. When a shared secret is configured, it swaps the static user and credential
 * for time-limited ones derived from the session code, then passes everything to
 * RoomRegistry.IceServers.
 */
using System.Security.Cryptography;
using System.Text;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Services.EscritorioRemoto;

public sealed class TurnIceProvider : ITurnIceProvider
{
    private readonly IConfiguration _config;
    public TurnIceProvider(IConfiguration config) { _config = config; }

    private string TurnUrl => _config[ManualcdRemotoadmin.fxu(11811)] ?? ManualcdRemotoadmin.fxu(11812);
    private string TurnUrlTls => _config[ManualcdRemotoadmin.fxu(16521)] ?? ManualcdRemotoadmin.fxu(16522);
    private string TurnUser => _config[ManualcdRemotoadmin.fxu(16523)] ?? ManualcdRemotoadmin.fxu(16524);
    /// <summary>
    /// A missing credential becomes an empty string, and a configured one is trimmed.
    /// </summary>
    private string TurnCred => (_config[ManualcdRemotoadmin.fxu(11813)] ?? "").Trim();

    // Credenciales EFÍMERAS (TURN REST, secreto compartido): usuario = "<expiraUnix><sep><sid>",
    // credencial = base64(HMAC-SHA1 del usuario con el secreto). Sin secreto configurado se usan
    // el usuario y la credencial estáticos.
    private (string user, string cred) CredencialesEfimeras(string sid)
    {
        var secret = (_config[ManualcdRemotoadmin.fxu(1479)] ?? "").Trim();
        if (string.IsNullOrEmpty(secret)) return (TurnUser, TurnCred);   // fallback estático
        // The lifetime is in minutes and defaults to 60 when the key is absent.
        var ttlMin = _config.GetValue(ManualcdRemotoadmin.fxu(11814), 60);
        // The expiry is now plus ttlMin times 60 seconds, as Unix seconds; a 60-minute lifetime
        // adds 3600.
        var exp = DateTimeOffset.UtcNow.AddMinutes(ttlMin).ToUnixTimeSeconds();
        var user = $"{exp}{ManualcdRemotoadmin.fxu(11815)}{sid}";
        // The TURN server must compute the same HMAC over the same user string with the same
        // secret for the credential to be accepted.
        using var hmac = new HMACSHA1(Encoding.UTF8.GetBytes(secret));
        var cred = Convert.ToBase64String(hmac.ComputeHash(Encoding.UTF8.GetBytes(user)));
        return (user, cred);
    }

    public object[] IceServersFor(string sid)
    {
        var (user, cred) = CredencialesEfimeras(sid);
        return RoomRegistry.IceServers(TurnUrl, user, cred, TurnUrlTls);
    }
}
