using System.Runtime.InteropServices;
using System.Security.AccessControl;
using System.Security.Cryptography;
using System.Security.Principal;
using System.Text;
using System.Text.Json.Nodes;

namespace EnlaceComercialPro.Services
{
    /// <summary>
    /// Static helpers that keep the secret settings as "ENC:"+Base64 strings. New values use DPAPI
    /// LocalMachine with no entropy, so any process on this machine can read them. Blobs bound to
    /// the entropy file are still read and converted. If DPAPI fails, an AES key derived from
    /// machine attributes is tried instead.
    /// </summary>
    public static class SecureConfigService
    {
        /// <summary>
        /// Ordinal match. "enc:" in lower case is not treated as encrypted.
        /// </summary>
        private const string EncPrefix = "ENC:";
        private static byte[]? _entropyCache;

        // ── BUG-2 FIX (v1.3.106) ──────────────────────────────────────────────
        // Los valores nuevos se cifran con DPAPI LocalMachine SIN entropy personalizado.
        // El entropy persistido en %ProgramData%\SynoBex_Data\.dpapi_entropy solo se
        // usa para descifrar y migrar blobs legacy (v1.3.105 y anteriores).
        
        private static readonly object _entropyLock = new object();
        private const string AesHwidSecret = "SynoBex|SecureConfig|2026|AES-HWID-Fallback";

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
        private static extern bool GetVolumeInformation(
            string rootPathName,
            StringBuilder volumeNameBuffer,
            int volumeNameSize,
            out uint volumeSerialNumber,
            out uint maximumComponentLength,
            out uint fileSystemFlags,
            StringBuilder fileSystemNameBuffer,
            int fileSystemNameSize);

        /// <summary>
        /// Returns the 64-byte entropy that older blobs were bound to. It reads the file if
        /// present, otherwise it creates random bytes and tries to persist them. The entropy is
        /// used only for unprotecting, never for new values.
        /// </summary>
        private static byte[] GetOrCreateEntropy()
        {
            // Double-checked lock. The cache is written once per process and then shared by every
            // thread.
            if (_entropyCache != null) return _entropyCache;
            lock (_entropyLock)
            {
                if (_entropyCache != null) return _entropyCache;
                
                string entropyPath = GetEntropyPath();
                if (File.Exists(entropyPath))
                {
                    try
                    {
                        byte[] existing = File.ReadAllBytes(entropyPath);
                        // A file of any other length is treated as missing. Fresh random entropy
                        // then overwrites it at the write below, and blobs protected with the old
                        // bytes can no longer be opened with entropy.
                        if (existing.Length == 64) { _entropyCache = existing; return _entropyCache; }
                    }
                    catch { }
                }

                // Generar entropy 64 bytes random criptograficamente seguro
                byte[] entropy = new byte[64];
                using (var rng = RandomNumberGenerator.Create())
                {
                    rng.GetBytes(entropy);
                }

                // Persistir (si falla, el entropy queda solo en memoria)
                try
                {
                    string dir = Path.GetDirectoryName(entropyPath) ?? "";
                    if (!string.IsNullOrEmpty(dir) && !Directory.Exists(dir)) Directory.CreateDirectory(dir);
                    // The main file and the .bak copy receive identical bytes. A failure here
                    // leaves the entropy only in memory.
                    File.WriteAllBytes(entropyPath, entropy);
                    File.WriteAllBytes(entropyPath + ".bak", entropy);
                    LockDownEntropyFile(entropyPath);
                    LockDownEntropyFile(entropyPath + ".bak");
                }
                catch (Exception ex)
                {
                    Console.WriteLine($"[SecureConfig] WARN: no se pudo persistir entropy DPAPI: {ex.Message}. Usando entropy solo en memoria (no sobrevive restart).");
                }

                _entropyCache = entropy;
                return _entropyCache;
            }
        }

        private static string GetEntropyPath()
        {
            return Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                "SynoBex_Data", ".dpapi_entropy");
        }

        /// <summary>
        /// Drops inherited entries and grants SYSTEM and Administrators full control. Explicit
        /// entries already on the file stay. Errors are ignored so that entropy creation still
        /// succeeds.
        /// </summary>
        private static void LockDownEntropyFile(string path)
        {
            try
            {
                var fi = new FileInfo(path);
                var sec = fi.GetAccessControl();
                sec.SetAccessRuleProtection(isProtected: true, preserveInheritance: false);
                var systemSid = new SecurityIdentifier(WellKnownSidType.LocalSystemSid, null);
                var adminsSid = new SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, null);
                sec.AddAccessRule(new FileSystemAccessRule(systemSid, FileSystemRights.FullControl, AccessControlType.Allow));
                sec.AddAccessRule(new FileSystemAccessRule(adminsSid, FileSystemRights.FullControl, AccessControlType.Allow));
                fi.SetAccessControl(sec);
            }
            catch { /* no bloqueante */ }
        }

        /// <summary>
        /// Blank input is returned unchanged, and null stays null. Input that already has the
        /// prefix is returned as is, so calling Encrypt twice never wraps a value twice.
        /// </summary>
        public static string Encrypt(string plainText)
        {
            if (string.IsNullOrWhiteSpace(plainText)) return plainText;
            if (plainText.StartsWith(EncPrefix, StringComparison.Ordinal)) return plainText;

            byte[] bytes = Encoding.UTF8.GetBytes(plainText);
            // BUG-2 FIX: NO usar entropy personalizado en Protect — Python bridge no puede leerlo
            byte[] encryptedBytes = ProtectedData.Protect(bytes, null, DataProtectionScope.LocalMachine);

            // The output is "ENC:" followed by Base64 of the DPAPI blob. Only this machine can
            // unprotect it.
            return EncPrefix + Convert.ToBase64String(encryptedBytes);
        }

        /// <summary>
        /// Input without the prefix is returned unchanged. It tries DPAPI without entropy, then
        /// DPAPI with the entropy file, then AES-HWID, and ends with an empty string.
        /// </summary>
        public static string Decrypt(string value)
        {
            // Returns null for null input, despite the non-nullable return type.
            if (string.IsNullOrEmpty(value)) return value!;
            if (!value.StartsWith(EncPrefix, StringComparison.Ordinal)) return value;

            string rawBase64 = value.Substring(EncPrefix.Length);
            
            try
            {
                byte[] encryptedBytes = Convert.FromBase64String(rawBase64);
                
                // BUG-2 FIX: Intentar primero SIN entropy (formato nuevo).
                // Si falla, intentar con entropy (formato legacy 1.3.105 y anteriores);
                // la re-cifra al arranque la hace MigrarBlobsLegacyAFormatoNuevo.
                try
                {
                    // A blob protected without entropy opens here. One protected with the entropy
                    // file fails and drops into the catch.
                    byte[] newBytes = ProtectedData.Unprotect(encryptedBytes, null, DataProtectionScope.LocalMachine);
                    return Encoding.UTF8.GetString(newBytes);
                }
                catch 
                { 
                    // Fallback: Probar con entropy en caso de que el valor sea legacy
                    if (File.Exists(GetEntropyPath()))
                    {
                        byte[] entropy = GetOrCreateEntropy();
                        // Throws if the blob fits neither form. The outer catch then tries
                        // AES-HWID on the same Base64.
                        byte[] legacy = ProtectedData.Unprotect(encryptedBytes, entropy, DataProtectionScope.LocalMachine);
                        return Encoding.UTF8.GetString(legacy);
                    }
                    throw new CryptographicException("DPAPI: blob no descifra sin entropy y no hay archivo .dpapi_entropy para path legacy");
                }
            }
            catch (Exception dpapiEx)
            {
                // ── BUG-2 FALLBACK (v1.3.105) ─────────────────────────────────────
                // Si DPAPI falla, intentar descifrar el blob con la clave derivada del HWID local.
                try
                {
                    // This branch is reached only for input that starts with "ENC:". An AES-HWID
                    // value therefore needs that prefix, and AesHwidEncrypt does not add it. A
                    // Base64 error above also lands here and fails again in AesHwidDecrypt.
                    return AesHwidDecrypt(rawBase64);
                }
                catch
                {
                    Console.ForegroundColor = ConsoleColor.Red;
                    Console.WriteLine($"[SecureConfig] ERROR al descifrar (DPAPI: {dpapiEx.Message} | AES-HWID: también falló). El valor fue cifrado en otra máquina o contexto.");
                    Console.ResetColor();
                    // Every failure path ends here with an empty string, so callers cannot tell a
                    // failed decrypt from an empty setting. The whitespace checks after each
                    // Decrypt call depend on this.
                    return string.Empty;
                }
            }
        }

        /// <summary>
        /// Checks only the prefix. The Base64 after it is not validated.
        /// </summary>
        public static bool IsEncrypted(string value) =>
            !string.IsNullOrEmpty(value) && value.StartsWith(EncPrefix, StringComparison.Ordinal);

        // Migra, sincroniza y cifra con DPAPI los valores sensibles de Persistent.json.
        public static void ProtegerArchivoConfiguracion(string persistentConfigPath)
        {
            // v1.3.109 (AUD-INCIDENTE-2 FIX): BOOTSTRAP de Persistent.json
            // desde appsettings.json DEBE correr ANTES del SCAN — si no, las claves
            // que solo existen en appsettings.json no llegan a Persistent.json
            // y el SCAN no las cifra.
            try
            {
                // Must run before the scan. Keys that exist only in appsettings.json are copied
                // here as plaintext, and the scan encrypts them in this same call. Each step
                // catches its own errors so that one failure does not stop the others.
                BootstrapPersistentDesdeAppsettings(persistentConfigPath);
            }
            catch (Exception eb)
            {
                Console.ForegroundColor = ConsoleColor.Yellow;
                Console.WriteLine($"[SecureConfig] Bootstrap/merge Persistent fallo (continuando sin migrar): {Security.SecretRedactor.SafeMessage(eb)}");
                Console.ResetColor();
            }

            try
            {
                SincronizarLocalSigSecretConBridge(persistentConfigPath);
            }
            catch (Exception esync)
            {
                Console.ForegroundColor = ConsoleColor.Yellow;
                Console.WriteLine($"[SecureConfig] Sync LocalSigSecret con Bridge fallo: {Security.SecretRedactor.SafeMessage(esync)}");
                Console.ResetColor();
            }

            // Checked only after bootstrap and sync, because both of them can create the file.
            if (!File.Exists(persistentConfigPath)) return;

            // v1.3.106 BUG-2 FIX: MIGRACIÓN DE BLOBS ENC: LEGACY (cifrados con entropy personalizado).
            // Corre ANTES del SCAN para que todos los blobs queden en formato nuevo (sin entropy).
            try 
            {
                MigrarBlobsLegacyAFormatoNuevo(persistentConfigPath);
            }
            catch(Exception em)
            {
                Console.ForegroundColor = ConsoleColor.Yellow;
                Console.WriteLine($"[SecureConfig] Migracion blobs legacy fallo (continuando): {Security.SecretRedactor.SafeMessage(em)}");
                Console.ResetColor();
            }

            try 
            {
                var root = JsonNode.Parse(File.ReadAllText(persistentConfigPath, Encoding.UTF8))?.AsObject();
                if (root == null) return;

                bool changed = false;

                // These eight section/key pairs must match the lists in
                // MigrarBlobsLegacyAFormatoNuevo and BootstrapPersistentDesdeAppsettings. A key
                // missing from one list is skipped by that step. A non-string value makes
                // GetValue<string> throw, which ends the whole scan in the catch below with
                // nothing written.
                changed |= CifrarNodo(root, "ConnectionStrings", "ConexionIBC");
                changed |= CifrarNodo(root, "AppSettings", "BridgeApiKey");
                changed |= CifrarNodo(root, "AppSettings", "LocalSigSecret");
                changed |= CifrarNodo(root, "Groq", "ApiKey");
                changed |= CifrarNodo(root, "Gemini", "ApiKey");
                changed |= CifrarNodo(root, "AzureAD", "ClientSecret");
                changed |= CifrarNodo(root, "WhatsApp", "Token");
                changed |= CifrarNodo(root, "Google", "PrivateKey");

                if (changed)
                {
                    // The file is rewritten once, after all eight fields, and only if at least one
                    // field changed.
                    File.WriteAllText(persistentConfigPath, root.ToJsonString(new System.Text.Json.JsonSerializerOptions { WriteIndented = true }), Encoding.UTF8);
                    Console.ForegroundColor = ConsoleColor.Green;
                    Console.WriteLine("[SecureConfig] ✅ Valores sensibles cifrados con DPAPI (atados a esta máquina).");
                    Console.ResetColor();
                }
            }
            catch (Exception ex)
            {
                Console.ForegroundColor = ConsoleColor.Yellow;
                Console.WriteLine($"[SecureConfig] ⚠️ No se pudo proteger la configuración: {Security.SecretRedactor.SafeMessage(ex)}");
                Console.ResetColor();
            }
        }

        /// <summary>
        /// Encrypts one field in place and returns true only if it changed. A missing section or
        /// key, a blank value or an ENC: value is left alone.
        /// </summary>
        private static bool CifrarNodo(JsonObject root, string seccion, string clave)
        {
            var sec = root[seccion]?.AsObject();
            if (sec == null) return false;

            string? val = sec[clave]?.GetValue<string>();
            if (string.IsNullOrWhiteSpace(val) || IsEncrypted(val)) return false;

            sec[clave] = Encrypt(val);
            return true;
        }

        /// <summary>
        /// v1.3.106 BUG-2 FIX: Migra automáticamente blobs "ENC:" cifrados con el formato legacy
        /// (DPAPI LocalMachine + entropy personalizado) al formato nuevo sin entropy, que el Bridge
        /// también puede descifrar.
        /// </summary>
        private static void MigrarBlobsLegacyAFormatoNuevo(string persistentConfigPath)
        {
            if (!File.Exists(persistentConfigPath)) return;

            // Solo migrar si existe el archivo de entropy (indica formato legacy 1.3.105).
            // En instalaciones frescas (v1.3.106 desde el primer install) NO hay entropy y este método no aplica.
            if (!File.Exists(GetEntropyPath())) return;

            var content = File.ReadAllText(persistentConfigPath, Encoding.UTF8);
            var parsed = JsonNode.Parse(content);
            var root = parsed?.AsObject();
            if (root == null) return;

            int migrados = 0;
            var seccionesCampos = new[] {
                ("ConnectionStrings","ConexionIBC"),
                ("AppSettings","BridgeApiKey"),
                ("AppSettings","LocalSigSecret"),
                ("Groq","ApiKey"),
                ("Gemini","ApiKey"),
                ("AzureAD","ClientSecret"),
                ("WhatsApp","Token"),
                ("Google","PrivateKey")
            };

            byte[] entropy = GetOrCreateEntropy();

            foreach (var (seccion, clave) in seccionesCampos)
            {
                var sec = root[seccion]?.AsObject();
                if (sec == null) continue;

                string? valCifrado = sec[clave]?.GetValue<string>();
                if (string.IsNullOrEmpty(valCifrado) || !valCifrado.StartsWith(EncPrefix, StringComparison.Ordinal)) continue;

                byte[] raw;
                try { raw = Convert.FromBase64String(valCifrado.Substring(EncPrefix.Length)); }
                catch { continue; }   // Blob corrupto — continuar con los demás

                // Intentar descifrar SIN entropy (formato nuevo). Si funciona, valor ya es nuevo → skip.
                try
                {
                    // The decrypted result is discarded. This call only tests whether the blob is
                    // already in the no-entropy form. It runs on every start for as long as the
                    // entropy file exists.
                    ProtectedData.Unprotect(raw, null, DataProtectionScope.LocalMachine);
                    continue;   // Ya está en formato nuevo o entropy=null → nothing to migrate.
                }
                catch { /* Sigue al fallback con entropy */ }

                // El blob falla sin entropy → intentar descifrar CON entropy (formato legacy 1.3.105).
                try
                {
                    // Success here means the blob was bound to the entropy file. It is
                    // re-protected without entropy so the bridge can read it.
                    byte[] legacy = ProtectedData.Unprotect(raw, entropy, DataProtectionScope.LocalMachine);
                    string plain = Encoding.UTF8.GetString(legacy);

                    // Re-cifrar SIN entropy (DPAPI LocalMachine) y guardar en Persistent.json,
                    // para que el Bridge también pueda descifrarlo.
                    Array.Clear(legacy, 0, legacy.Length);   // Limpiar memory del plaintext
                    byte[] newBytes = ProtectedData.Protect(Encoding.UTF8.GetBytes(plain), null, DataProtectionScope.LocalMachine);
                    sec[clave] = EncPrefix + Convert.ToBase64String(newBytes);
                    migrados++;
                }
                catch (Exception eMigra)
                {
                    // The field keeps its old blob, and later reads fall through to AES-HWID and
                    // then to an empty string.
                    Console.ForegroundColor = ConsoleColor.Red;
                    Console.WriteLine($"[SecureConfig] CRITICAL: blob ENC: en {seccion}:{clave} no descifra ni con entropy ni sin entropy. Probablemente cifrado en otra maquina o corrupto. Error: {eMigra.Message}");
                    Console.ResetColor();
                }
            }

            if (migrados > 0)
            {
                File.WriteAllText(persistentConfigPath, root.ToJsonString(new System.Text.Json.JsonSerializerOptions { WriteIndented = true }), Encoding.UTF8);
                Console.ForegroundColor = ConsoleColor.Cyan;
                Console.WriteLine($"[SecureConfig][1.3.106 BUG-2 FIX] {migrados} blob(s) ENC: re-cifrados de formato legacy (entropy) a formato nuevo (sin entropy, interop Bridge).");
                Console.ResetColor();
            }
        }

        // ── INCIDENTE-2 FIX (v1.3.109) — Sync LocalSigSecret Persistent ↔ Bridge ──
        // Lee Server:LocalSigSecret del appsettings.json del Bridge (SDKBridge), lo descifra si viene
        // como ENC: y, si difiere del valor en Persistent.json, escribe el valor cifrado en
        // AppSettings:LocalSigSecret.
        // Es idempotente: compara antes de escribir — nunca hace write innecesario.
        private static void SincronizarLocalSigSecretConBridge(string persistentConfigPath)
        {
            // Ruta Bridge appsettings.json: exeDir\SDKBridge\appsettings.json
            var exeDir     = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) ?? "";
            // The executable's directory is tried first, then AppContext.BaseDirectory. If
            // Location is empty, the first path is relative to the current directory.
            var bridgeAppSettings = Path.Combine(exeDir, "SDKBridge", "appsettings.json");
            if (!File.Exists(bridgeAppSettings))
            {
                bridgeAppSettings  = Path.Combine(AppContext.BaseDirectory, "SDKBridge", "appsettings.json");
                if (!File.Exists(bridgeAppSettings)) return;
            }

            // Leer LocalSigSecret del appsettings.json del Bridge
            var bContent    = File.ReadAllText(bridgeAppSettings, Encoding.UTF8);
            var parsedB     = JsonNode.Parse(bContent);
            var root        = parsedB?.AsObject();
            string? enc     = root?["Server"]?["LocalSigSecret"]?.GetValue<string>();
            if (string.IsNullOrWhiteSpace(enc)) return;

            // Bridge guarda "ENC:<base64>" (DPAPI LocalMachine) — descifrar a plaintext
            string plaintext = IsEncrypted(enc) ? Decrypt(enc) : enc;
            if (string.IsNullOrWhiteSpace(plaintext)) return;

            // Leer Persistent.json actual (o crear si no existe)
            JsonObject root2;
            if (File.Exists(persistentConfigPath))
            {
                var pContent = File.ReadAllText(persistentConfigPath, Encoding.UTF8);
                // A file whose JSON is null is treated as an empty object.
                root2 = JsonNode.Parse(pContent)?.AsObject() ?? new JsonObject();
            }
            else
                root2 = new JsonObject();

            // Si el Persistent.json ya trae el mismo LocalSigSecret descifrado → nada que escribir
            string? existente = root2["AppSettings"]?.AsObject()?["LocalSigSecret"]?.GetValue<string>();
            // A missing or empty value compares as "" and a plaintext value compares as itself. An
            // ENC: value is decrypted first, so one that fails to decrypt becomes "", differs from
            // the bridge, and is overwritten.
            string existPlain = string.IsNullOrEmpty(existente) || !IsEncrypted(existente)
                ? existente ?? "" : Decrypt(existente);
            // Ordinal comparison. The file is written only when the two plaintexts differ, so
            // repeated runs do not rewrite it.
            if (existPlain == plaintext) return;

            // Escribir LocalSigSecret fresco (re-cifrado DPAPI)
            if (root2["AppSettings"] == null) root2["AppSettings"] = new JsonObject();
            // The value is stored already encrypted, so the scan in ProtegerArchivoConfiguracion
            // skips it as IsEncrypted.
            root2["AppSettings"]!.AsObject()["LocalSigSecret"] = Encrypt(plaintext);

            var dir = Path.GetDirectoryName(persistentConfigPath);
            if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);
            File.WriteAllText(persistentConfigPath, root2.ToJsonString(new System.Text.Json.JsonSerializerOptions { WriteIndented = true }), Encoding.UTF8);
            Console.ForegroundColor = ConsoleColor.Cyan;
            Console.WriteLine($"[SecureConfig] LocalSigSecret sincronizado con Bridge (drift detectado y corregido).");
            Console.ResetColor();
        }

        // v1.3.109 (AUD-INCIDENTE-2 FIX): BOOTSTRAP de Persistent.json desde appsettings.json
        //
        // Este método:
        // 1) NO mezcla con valores existentes en Persistent.json si la CLAVE ya existe.
        // 2) SOLO inserta claves que faltan en cada sección esperada (ConnectionStrings,
        //    BridgeApiKey, LocalSigSecret, Groq/Gemini ApiKey, AzureAD ClientSecret,
        //    WhatsApp Token, Google PrivateKey), copiando el valor en texto plano;
        //    el SCAN posterior de ProtegerArchivoConfiguracion lo cifra.
        // 3) No escribe si no se migró ninguna clave.
        // 4) Tras migrar, reemplaza BridgeApiKey/LocalSigSecret en texto plano del
        //    appsettings.json del InstallDir por un placeholder.
        private static void BootstrapPersistentDesdeAppsettings(string persistentConfigPath)
        {
            var exeDir = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) ?? "";
            var appsettingsPath = Path.Combine(exeDir, "appsettings.json");
            if (!File.Exists(appsettingsPath))
            {
                appsettingsPath = Path.Combine(AppContext.BaseDirectory, "appsettings.json");
                if (!File.Exists(appsettingsPath)) return;
            }

            var appParsed = JsonNode.Parse(File.ReadAllText(appsettingsPath, Encoding.UTF8))?.AsObject();
            if (appParsed == null) return;

            JsonObject persistRoot;
            if (File.Exists(persistentConfigPath))
            {
                var pContent = File.ReadAllText(persistentConfigPath, Encoding.UTF8);
                persistRoot = JsonNode.Parse(pContent)?.AsObject() ?? new JsonObject();
            }
            else
                persistRoot = new JsonObject();

            var seccionesKeys = new[] {
                ("ConnectionStrings","ConexionIBC"),
                ("AppSettings","BridgeApiKey"),
                ("AppSettings","LocalSigSecret"),
                ("Groq","ApiKey"),
                ("Gemini","ApiKey"),
                ("AzureAD","ClientSecret"),
                ("WhatsApp","Token"),
                ("Google","PrivateKey")
            };

            int migrados = 0;
            foreach (var (sectionName, keyName) in seccionesKeys)
            {
                var srcSec = appParsed[sectionName]?.AsObject();
                if (srcSec == null) continue;

                string? plaintext = srcSec[keyName]?.GetValue<string>();
                if (string.IsNullOrWhiteSpace(plaintext)) continue;

                // NO migrar si ya viene cifrada (admin pudo haber puesto ENC: en appsettings.json)
                if (IsEncrypted(plaintext)) continue;

                // Persistent.json + KEY actual = no mezclar (preserva el valor existente)
                var destSec = persistRoot[sectionName]?.AsObject();
                // ContainsKey is true even when the existing value is null or empty. Any entry
                // that is present blocks the copy.
                if (destSec != null && destSec.ContainsKey(keyName)) continue;

                if (persistRoot[sectionName] == null) persistRoot[sectionName] = new JsonObject();

                persistRoot[sectionName]!.AsObject()[keyName] = plaintext;
                migrados++;
            }

            // Sanitizing below happens only after this write. When nothing new was copied,
            // appsettings.json keeps any plaintext it still has.
            if (migrados == 0) return;

            var dir = Path.GetDirectoryName(persistentConfigPath);
            if (!string.IsNullOrEmpty(dir)) Directory.CreateDirectory(dir);
            File.WriteAllText(persistentConfigPath, persistRoot.ToJsonString(new System.Text.Json.JsonSerializerOptions { WriteIndented = true }), Encoding.UTF8);
            Console.ForegroundColor = ConsoleColor.Cyan;
            Console.WriteLine($"[SecureConfig] Bootstrap/merge Persistent.json: {migrados} secrets migradas desde appsettings.json -> {persistentConfigPath}");
            Console.ResetColor();

            // v1.3.109 (sanitize plaintext residual en InstallDir/appsettings.json):
            // Después de migrar, reemplaza las 2 entradas sensibles (BridgeApiKey + LocalSigSecret)
            // que sigan en texto plano por "[MOVED-TO-PERSISTENT]".
            try { SanitizeAppsettingsAtInstallDir(appsettingsPath); }
            catch (Exception es) { Console.ForegroundColor = ConsoleColor.Yellow; Console.WriteLine($"[SecureConfig] Sanitize appsettings.json install dir fallo (no critico): {Security.SecretRedactor.SafeMessage(es)}"); Console.ResetColor(); }
        }

        // Reemplaza BridgeApiKey y LocalSigSecret en appsettings.json (disk) por placeholder
        // si siguen en texto plano.
        private static void SanitizeAppsettingsAtInstallDir(string appsettingsPath)
        {
            if (!File.Exists(appsettingsPath)) return;
            var root = JsonNode.Parse(File.ReadAllText(appsettingsPath, Encoding.UTF8))?.AsObject();
            if (root == null) return;

            bool changed = false;
            var sensitiveKeys = new[] { ("AppSettings", "BridgeApiKey"), ("AppSettings", "LocalSigSecret") };
            foreach (var (sectionName, keyName) in sensitiveKeys)
            {
                var sec = root[sectionName]?.AsObject();
                if (sec == null) continue;
                string? val = sec[keyName]?.GetValue<string>();
                if (string.IsNullOrWhiteSpace(val)) continue;
                if (val.StartsWith(EncPrefix, StringComparison.Ordinal)) continue;     // ya cifrada → nothing
                // The placeholder check keeps repeated runs from rewriting the file. Only these
                // two keys are replaced, and the other six secrets stay where they are.
                if (val.Equals("[MOVED-TO-PERSISTENT]", StringComparison.Ordinal)) continue; // ya marcada
                sec[keyName] = "[MOVED-TO-PERSISTENT]";
                changed = true;
            }
            if (changed)
            {
                File.WriteAllText(appsettingsPath, root.ToJsonString(new System.Text.Json.JsonSerializerOptions { WriteIndented = true }), Encoding.UTF8);
                Console.ForegroundColor = ConsoleColor.Green;
                Console.WriteLine($"[SecureConfig] Sanitized BridgeApiKey/LocalSigSecret en appsettings.json del directorio de instalacion (reemplazados con placeholder).");
                Console.ResetColor();
            }
        }

        /// <summary>
        /// A missing key returns "". A plain value is returned unchanged. An undecryptable ENC:
        /// value also returns "".
        /// </summary>
        public static string GetSecureValue(Microsoft.Extensions.Configuration.IConfiguration configuration, string key)
        {
            string? val = configuration[key];
            if (string.IsNullOrEmpty(val)) return val ?? string.Empty;
            return Decrypt(val);
        }

        // ══════════════════════════════════════════════════════════════════════
        // v1.3.105 (AES-HWID fallback) — Helpers para el segundo layer cripto
        // Si DPAPI no puede descifrar un blob "ENC:..." (otro contexto o perfil),
        // Decrypt() intenta descifrar el mismo Base64 con AES-256-CBC, usando clave
        // e IV derivados por SHA512 del HWID local + una constante fija.
        //
        // SEGURIDAD: la clave se deriva de constantes + atributos determinísticos
        // del SO. No protege contra un admin con acceso a Persistent.json; la
        // protección principal sigue siendo ACLs NTFS + DPAPI.
        // ══════════════════════════════════════════════════════════════════════

        // Derivamos las claves AES desde HWID determinístico del equipo.
        // Fórmula: SHA512(HWID + "|" + AesHwidSecret)
        // Retorna Tuple(AESKey32bytes, AESIV16bytes) derivados por SHA512 desde el mismo bloque.
        private static (byte[] Key, byte[] IV) DeriveHwidKeys()
        {
            var hwid = GetLocalHwid();
            var keyMaterial = hwid + "|" + AesHwidSecret;
            byte[] hash512 = SHA512.HashData(Encoding.UTF8.GetBytes(keyMaterial));
            // SHA-512 yields 64 bytes. Bytes 0–31 become the AES-256 key, bytes 32–47 become the
            // IV, and bytes 48–63 are unused. The range operator copies, so clearing hash512
            // leaves key and iv intact.
            byte[] key     = hash512[..32];            // 256 bits para AES-256
            byte[] iv      = hash512[32..48];           // 128 bits para IV

            // The hash holds both key and IV material, so it is cleared before returning.
            Array.Clear(hash512, 0, hash512.Length);
            return (key, iv);
        }

        // ID HWID determinístico: MachineName, UserDomainName, primera MAC activa,
        // plataforma, núm. procesadores, serial del volumen C: y tamaño del disco del sistema.
        private static string GetLocalHwid()
        {
            try
            {
                var sb = new StringBuilder();
                // Any change in these parts yields a different key. That includes a renamed
                // machine, a domain change, a different first active adapter, a changed core
                // count, or a reformatted or resized disk. Blobs made before the change then stop
                // decrypting.
                sb.Append(Environment.MachineName).Append('|');                      // Identidad PC
                sb.Append(Environment.UserDomainName).Append('|');                   // Identidad Red
                
                // Intento MAC (si está disponible, aporta un valor estable)
                string firstMac = "NOMAC";
                try { firstMac = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                    .Where(n => n.OperationalStatus == System.Net.NetworkInformation.OperationalStatus.Up &&
                                n.NetworkInterfaceType != System.Net.NetworkInformation.NetworkInterfaceType.Loopback &&
                                n.NetworkInterfaceType != System.Net.NetworkInformation.NetworkInterfaceType.Tunnel)
                    .Select(n => n.GetPhysicalAddress().ToString())
                    .FirstOrDefault(s => !string.IsNullOrEmpty(s)) ?? "NOMAC"; } catch { }
                
                // Shape on Windows: "PC01|CORP|00155D0A1B2C|2|8|1A2B3C4D|3A38B9E000". Platform 2
                // is Win32NT. The serial is 8-digit hex and the size is unpadded hex. Elsewhere
                // the string ends after the core count and its "|".
                sb.Append(firstMac).Append('|');
                sb.Append((int)Environment.OSVersion.Platform).Append('|');          // Plataforma numérica
                sb.Append(Environment.ProcessorCount).Append('|');                   // Núm núcleos
                
                // Solo en Windows: serial del volumen C:
                if (RuntimeInformation.IsOSPlatform(OSPlatform.Windows))
                {
                    // Null buffers with size 0 are passed because only the serial is needed. The
                    // serial always comes from C:, while the size below comes from the drive that
                    // holds the system directory.
                    GetVolumeInformation("C:\\", null, 0, out uint serial, out _, out _, null, 0);
                    sb.Append(serial.ToString("X8")).Append('|');
                    // Tamaño total del disco del sistema
                    try
                    {
                        var drv = new DriveInfo(Path.GetPathRoot(Environment.SystemDirectory) ?? "C:\\");
                        sb.Append(drv.TotalSize.ToString("X"));
                    }
                    catch { sb.Append("NODRV"); }
                }

                return sb.ToString();
            }
            catch
            {
                // This yields a different string from the full form, and so a different key.
                return Environment.MachineName; // último recurso
            }
        }

        // Encrypt explícito AES-HWID
        public static string AesHwidEncrypt(string plainText)
        {
            // Each call derives the key from the current machine attributes, so the output is
            // readable only here while they stay the same.
            var (key, iv) = DeriveHwidKeys();
            using var aes = Aes.Create();
            aes.Key = key;
            aes.IV = iv;
            aes.Padding = PaddingMode.PKCS7;
            aes.Mode = CipherMode.CBC;
            using var ms = new MemoryStream();
            using (var cs = new CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write))
            {
                var bytes = Encoding.UTF8.GetBytes(plainText);
                cs.Write(bytes, 0, bytes.Length);
                // Clears the UTF-8 copy of the plaintext once it has been written to the stream.
                Array.Clear(bytes, 0, bytes.Length);
            }
            Array.Clear(key, 0, key.Length);
            Array.Clear(iv, 0, iv.Length);
            // ToArray is called after the CryptoStream block has closed, so the final padded block
            // is included. MemoryStream.ToArray still works after the stream is disposed. The
            // result has no "ENC:" prefix.
            return Convert.ToBase64String(ms.ToArray());
        }

        // Decrypt explícito AES-HWID — invocado por Decrypt() cuando DPAPI falla
        private static string AesHwidDecrypt(string base64CipherText)
        {
            var (key, iv) = DeriveHwidKeys();
            byte[] cipher = Convert.FromBase64String(base64CipherText);
            using var aes = Aes.Create();
            aes.Key = key;
            aes.IV = iv;
            aes.Padding = PaddingMode.PKCS7;
            aes.Mode = CipherMode.CBC;
            using var ms = new MemoryStream(cipher);
            using var cs = new CryptoStream(ms, aes.CreateDecryptor(), CryptoStreamMode.Read);
            using var mem = new MemoryStream();
            cs.CopyTo(mem);
            Array.Clear(key, 0, key.Length);
            Array.Clear(iv, 0, iv.Length);
            // A wrong key usually fails the PKCS7 padding check and throws. Invalid Base64 throws
            // FormatException at FromBase64String above.
            return Encoding.UTF8.GetString(mem.ToArray());
        }

        public static void EnsureFileWritableForLocalUsers(string path)
        {
        }

        // ═══════════════════════════════════════════════════════════════
        // v1.3.103 ACL HARDENING — LockDownInstallAppsettings
        // Quita la herencia y deja solo SYSTEM + Administrators (FullControl)
        // sobre appsettings.json y appsettings.Production.json.
        // ═══════════════════════════════════════════════════════════════
        public static void LockDownInstallAppsettings(string exeDirectory)
        {
            if (string.IsNullOrWhiteSpace(exeDirectory)) return;
            try
            {
                var systemSid = new SecurityIdentifier(WellKnownSidType.LocalSystemSid, null);
                var adminsSid = new SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, null);

                string[] targets = {
                    Path.Combine(exeDirectory, "appsettings.json"),
                    Path.Combine(exeDirectory, "appsettings.Production.json"),
                };

                foreach (var target in targets)
                {
                    if (!File.Exists(target)) continue;
                    try
                    {
                        var fi = new FileInfo(target);
                        var sec = fi.GetAccessControl();
                        sec.SetAccessRuleProtection(isProtected: true, preserveInheritance: false);
                        // Removal works on a ToList snapshot so the collection is not changed
                        // while it is being enumerated. Only SYSTEM and Administrators keep access
                        // afterwards.
                        foreach (FileSystemAccessRule r in sec.GetAccessRules(includeExplicit: true, includeInherited: true, targetType: typeof(SecurityIdentifier)).Cast<FileSystemAccessRule>().ToList())
                        {
                            sec.RemoveAccessRule(r);
                        }
                        sec.AddAccessRule(new FileSystemAccessRule(systemSid, FileSystemRights.FullControl, AccessControlType.Allow));
                        sec.AddAccessRule(new FileSystemAccessRule(adminsSid, FileSystemRights.FullControl, AccessControlType.Allow));
                        fi.SetAccessControl(sec);
                        Console.ForegroundColor = ConsoleColor.Green;
                        Console.WriteLine($"[SecureConfig] ACL reforzado: {Path.GetFileName(target)} (SYSTEM + Administrators only)");
                        Console.ResetColor();
                    }
                    catch (UnauthorizedAccessException)
                    {
                        Console.ForegroundColor = ConsoleColor.Yellow;
                        Console.WriteLine($"[SecureConfig] WARN: no se pudo reforzar ACL de {Path.GetFileName(target)} (sin WRITE_DAC).");
                        // S-1-5-18 and S-1-5-32-544 are the well-known SIDs of SYSTEM and
                        // Administrators, the same ones set above.
                        Console.WriteLine($"   Admin ejecuta manualmente: icacls \"{target}\" /inheritance:r /grant:r \"*S-1-5-18:(F)\" /grant:r \"*S-1-5-32-544:(F)\"");
                        Console.ResetColor();
                    }
                    catch (Exception ex)
                    {
                        Console.ForegroundColor = ConsoleColor.Yellow;
                        Console.WriteLine($"[SecureConfig] WARN: error al reforzar ACL de {Path.GetFileName(target)}: {ex.Message}");
                        Console.ResetColor();
                    }
                }
            }
            catch (Exception ex)
            {
                Console.ForegroundColor = ConsoleColor.Yellow;
                Console.WriteLine($"[SecureConfig] WARN: error general en LockDownInstallAppsettings: {ex.Message}");
                Console.ResetColor();
            }
        }
        // ═══════════════════════════════════════════════════════════════
        // v1.3.106 CRIT-1 — LockDown Persistent.json
        // Contiene ConnectionStrings + secrets cifrados DPAPI.
        // ACL: solo SYSTEM + Administrators.
        // ═══════════════════════════════════════════════════════════════
        public static void LockDownPersistentConfig(string persistentConfigPath)
        {
            if (string.IsNullOrWhiteSpace(persistentConfigPath)) return;
            if (!File.Exists(persistentConfigPath)) return;
            try
            {
                var systemSid = new SecurityIdentifier(WellKnownSidType.LocalSystemSid, null);
                var adminsSid = new SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, null);
                var fi = new FileInfo(persistentConfigPath);
                var sec = fi.GetAccessControl();
                // After this, only SYSTEM and Administrators can open Persistent.json. Any failure
                // is only logged.
                sec.SetAccessRuleProtection(isProtected: true, preserveInheritance: false);
                foreach (FileSystemAccessRule r in sec.GetAccessRules(includeExplicit: true, includeInherited: true, targetType: typeof(SecurityIdentifier)))
                {
                    sec.RemoveAccessRule(r);
                }
                sec.AddAccessRule(new FileSystemAccessRule(systemSid, FileSystemRights.FullControl, AccessControlType.Allow));
                sec.AddAccessRule(new FileSystemAccessRule(adminsSid, FileSystemRights.FullControl, AccessControlType.Allow));
                fi.SetAccessControl(sec);
                Console.WriteLine($"[SecureConfig][CRIT-1] ACL Persistent.json -> SYSTEM+Admins only.");
            }
            catch (UnauthorizedAccessException)
            {
                Console.WriteLine($"[SecureConfig][CRIT-1] WARN sin WRITE_DAC.");
            }
            catch (Exception ex)
            {
                Console.WriteLine($"[SecureConfig][CRIT-1] WARN: {ex.Message}");
            }
        }
    }
}
