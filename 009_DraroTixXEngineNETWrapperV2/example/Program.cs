// The host's part: the registry values a Windows install holds, then each job of the library once.
// Usage: Example [text-to-encrypt, e.g. a service URL for xengineNETWrapperV2Config.json] [appKeyToken]
using System;
using DraroTix.XEngineNETWrapperV2;
using DraroTix.XEngineNETWrapperV2.CacheServices;
using Microsoft.Win32;

// Each key value is created only if missing; a failure is printed and the run goes on.
using (var key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\WOW6432Node\Computación en Acción, SA CV\LORLEREL I COMERCIAL SP"))
    foreach (var name in new[] { "GmailTokenPrivateKey", "LegalDocumentsTokenPrivateKey" })
        if (key.GetValue(name) == null && !new CryptoTools().CreateAESPrivateKey(name, out string error))
            Console.WriteLine(error);
// The library looks for PlatformClientOAuth2.json in the folder named by DirectorioBase, which
// defaults here to the current directory.
using (var key = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\WOW6432Node\QuataNia, SA CV\LORLEREL I COMERCIAL SP"))
    if (key.GetValue("DirectorioBase") == null)
        key.SetValue("DirectorioBase", Environment.CurrentDirectory);

var crypto = new CryptoTools();
// Decrypting at once with the same registry key shows the round trip.
string encrypted = crypto.EncryptTextWithAES("LegalDocumentsTokenPrivateKey", args.Length > 0 ? args[0] : "https://documentos.ejemplo.mx");
Console.WriteLine($"AES: {encrypted} -> {crypto.DecryptTextWithAES("LegalDocumentsTokenPrivateKey", encrypted)}");

// The entry is stored in example-cache.json, so the next run prints this run's time while the
// entry lives.
var cache = new PersistentCacheService("example-cache.json");
Console.WriteLine($"Last run: {cache.Get("lastRun") ?? "none"}");
cache.Set("lastRun", DateTime.Now.ToString("s"), 3600);

using (var mail = new OAuthMailTools())
{
    string token = mail.GetOAuthToken(args.Length > 1 ? args[1] : "appKeyToken", "Gmail", out string error);
    // An empty string signals failure, and error then holds the broker's message.
    Console.WriteLine(token != "" ? $"Gmail token: {token}" : $"OAuth broker: {error}");
}
