/*
 * Keeps one process-wide P-256 ECDSA key, which is loaded from a base64 PKCS#8 file under the
 * common application data folder, or generated and written there on first use. The key signs
 * session-start messages and exposes its SPKI public key. _keyGate guards both the lazy load and
 * every later use of the key, so concurrent callers share one instance.
 */
using System.Security.Cryptography;
using System.Text;

namespace EnlaceComercialPro.Services.EscritorioRemoto;

/// <summary>
/// Firmador ECDSA del "permiso del host" que el bridge exige antes de abrir
/// la pantalla. La llave privada se guarda bajo %PROGRAMDATA% para sobrevivir
/// reinicios/actualizaciones.
/// </summary>
public static class ErStartSigner
{
    private static readonly object _keyGate = new();
    private static ECDsa? _key;

    private static string KeyPath()
    {
        var pd = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
        return Path.Combine(pd, "EnlaceComercial", "DesktopBridge", "er-host-start.key.b64");
    }

    private static ECDsa LoadOrCreate()
    {
        lock (_keyGate)
        {
            if (_key is not null) return _key;
            var path = KeyPath();
            var ec = ECDsa.Create(ECCurve.NamedCurves.nistP256);
            try
            {
                if (File.Exists(path))
                {
                    // PKCS#8 DER base64.
                    var b64 = File.ReadAllText(path).Trim();
                    ec.ImportPkcs8PrivateKey(Convert.FromBase64String(b64), out _);
                    _key = ec;
                    return _key;
                }
            }
            catch { /* inválida → se regenera abajo */ }

            // This point is reached when the file is missing, unreadable or holds a key that fails
            // to import. A fresh key then overwrites the file, so anything verifying against the
            // old public key must fetch the new one from PublicaB64.
            Directory.CreateDirectory(Path.GetDirectoryName(path)!);
            ec = ECDsa.Create(ECCurve.NamedCurves.nistP256);
            File.WriteAllText(path, Convert.ToBase64String(ec.ExportPkcs8PrivateKey()));
            _key = ec;
            return _key;
        }
    }

    /// <summary>Pubkey SPKI base64.</summary>
    public static string PublicaB64()
    {
        var ec = LoadOrCreate();
        lock (_keyGate) return Convert.ToBase64String(ec.ExportSubjectPublicKeyInfo());
    }

    /// <summary>Firma el start de sesión. Devuelve (ts, nonce, sigB64).</summary>
    public static (long ts, string nonce, string sigB64) FirmarStart(string machineId, string token, string signal)
    {
        var ts = DateTimeOffset.UtcNow.ToUnixTimeSeconds();
        // The signed text joins the fixed prefix, machine id, token, signal, Unix-seconds
        // timestamp and a 24-character lowercase hex nonce with "|" in that order. A verifier must
        // rebuild it byte for byte from the returned ts and nonce.
        var nonce = Convert.ToHexString(RandomNumberGenerator.GetBytes(12)).ToLowerInvariant();
        // payload canónico:
        var msg = Encoding.UTF8.GetBytes($"enlace-er|{machineId}|{token}|{signal}|{ts}|{nonce}");
        var ec = LoadOrCreate();
        byte[] sig;
        lock (_keyGate)
            sig = ec.SignData(msg, HashAlgorithmName.SHA256);
        return (ts, nonce, Convert.ToBase64String(sig));
    }
}
