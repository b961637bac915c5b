/*
 * Encrypts a file into a self-describing container, decrypts it back, and keeps a companion
 * Windows service started. EncryptFile writes a header of magic, random salt, random IV and
 * iteration count, and streams AES-CBC ciphertext after it. It then reads the finished file back
 * and appends an HMAC over everything written. DecryptFile reads the header, derives the same two
 * keys from the stored salt and count, and checks the trailing HMAC in constant time. Only then
 * does it stream the ciphertext slice through the decryptor. Separately, a hosted service waits a
 * minute after host start and then, every six hours, starts the named service if it is found
 * stopped.
 */
using System;
using System.Buffers.Binary;
using System.IO;
using System.Security.Cryptography;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Services
{
    /// <summary>
    /// Cifrado de licencia en disco (.lic.enc): AES-256-CBC + Encrypt-then-MAC HMAC-SHA256,
    /// clave derivada con PBKDF2-SHA256 (210,000 iter) de la clave maestra.
    /// Formato: magic(6) "ELCENC" | salt(16) | iv(16) | iter(4 LE) | ciphertext | hmac(32).
    /// El HMAC sobre toda la cabecera + ciphertext impide truncado o manipulación.
    /// </summary>
    internal static class LicenseEncFileCodec
    {
        /// <summary>
        /// These six ASCII bytes open every encrypted file, and DecryptFile compares them byte by
        /// byte before it trusts any other field.
        /// </summary>
        private static readonly byte[] _magic = "ELCENC"u8.ToArray();
        /// <summary>
        /// HeaderLen is 6 + 16 + 16 + 4 = 42, covering the magic, salt, IV and iteration fields.
        /// MacLen is the 32-byte SHA-256 HMAC output, so MinLength is 74: a header and MAC with no
        /// ciphertext at all.
        /// </summary>
        private const int SaltLen = 16, IvLen = 16, IterLen = 4, HeaderLen = 42, MacLen = 32;
        private const int MinLength = HeaderLen + MacLen;

        /// <summary>Cifra srcPath en dstPath. Devuelve el tamaño resultante.</summary>
        public static long EncryptFile(string srcPath, string dstPath, string passphrase, int iterations = 210_000)
        {
            if (string.IsNullOrEmpty(passphrase))
                throw new ArgumentException("Passphrase vacía", nameof(passphrase));

            // Salt and IV are drawn fresh on every call, so encrypting the same file twice with
            // the same passphrase gives different keys and different bytes.
            var salt = RandomNumberGenerator.GetBytes(16);
            var iv = RandomNumberGenerator.GetBytes(16);

            var (encKey, macKey) = DeriveKeys(passphrase, salt, iterations);
            try
            {
                using (var fs = new FileStream(dstPath, FileMode.Create, FileAccess.Write, FileShare.None))
                {
                    fs.Write(_magic, 0, _magic.Length);
                    fs.Write(salt, 0, salt.Length);
                    fs.Write(iv, 0, iv.Length);
                    // The iteration count is stored so decryption can rebuild the same keys;
                    // 210,000 is 0x00033450 and goes to disk as the bytes 50 34 03 00.
                    Span<byte> iterBytes = stackalloc byte[4];
                    BinaryPrimitives.WriteInt32LittleEndian(iterBytes, iterations);
                    fs.Write(iterBytes);

                    using (var aes = Aes.Create())
                    {
                        aes.KeySize = 256;
                        aes.Mode = CipherMode.CBC;
                        aes.Padding = PaddingMode.PKCS7;
                        using var enc = aes.CreateEncryptor(encKey, iv);
                        // leaveOpen keeps fs alive when the CryptoStream is disposed; the outer
                        // using block closes fs only after the ciphertext is complete.
                        using var cs = new CryptoStream(fs, enc, CryptoStreamMode.Write, leaveOpen: true);
                        using var src = new FileStream(srcPath, FileMode.Open, FileAccess.Read, FileShare.Read);
                        src.CopyTo(cs, 81920);
                        // FlushFinalBlock writes the last PKCS7-padded block, so ciphertext length
                        // is plaintext length rounded up to the next multiple of 16, with a full
                        // extra block when already aligned. Both 100 and 96 plaintext bytes become
                        // 112, giving a 42 + 112 + 32 = 186-byte file.
                        cs.FlushFinalBlock();
                    }
                }

                // HMAC-SHA256 incremental sobre header+ciphertext (Encrypt-then-MAC), sin
                // cargar el fichero en memoria. Se lee del disco lo ya escrito y se añade el
                // MAC con un segundo FileStream en modo append.
                var mac = HmacFile(dstPath, macKey, 0, -1);
                // The MAC above was computed with end -1, meaning the whole file as closed so far
                // (header plus ciphertext). It must be taken before this append, or it would cover
                // its own bytes.
                using (var appendFs = new FileStream(dstPath, FileMode.Append, FileAccess.Write, FileShare.None))
                    appendFs.Write(mac, 0, mac.Length);

                // The returned length includes the 32 MAC bytes.
                return new FileInfo(dstPath).Length;
            }
            finally
            {
                // Keys are wiped in finally, so they are cleared even when a file cannot be opened
                // or written.
                CryptographicOperations.ZeroMemory(encKey);
                CryptographicOperations.ZeroMemory(macKey);
            }
        }

        /// <summary>Descifra srcPath en dstPath. Lanza si magic inválido o HMAC no coincide.</summary>
        public static void DecryptFile(string srcPath, string dstPath, string passphrase)
        {
            // Length is read once up front and drives every offset below: the MAC sits at total −
            // 32 and the ciphertext runs from 42 to total − 32.
            var total = new FileInfo(srcPath).Length;
            if (total < MinLength) throw new InvalidDataException("Fichero demasiado corto");

            var header = new byte[HeaderLen]; // hasta iter inclusive
            using (var fs = new FileStream(srcPath, FileMode.Open, FileAccess.Read, FileShare.Read))
                ReadExact(fs, header, 0, header.Length);

            // Any mismatch in the first six bytes rejects the file before any key derivation is
            // done.
            for (int i = 0; i < _magic.Length; i++)
                if (header[i] != _magic[i]) throw new InvalidDataException("Magic inválido");

            var salt = new byte[SaltLen];
            var iv = new byte[IvLen];
            // Offsets follow the write order: salt at 6, IV at 22, iteration count at 38.
            Buffer.BlockCopy(header, 6, salt, 0, SaltLen);
            Buffer.BlockCopy(header, 6 + SaltLen, iv, 0, IvLen);
            var iterations = BinaryPrimitives.ReadInt32LittleEndian(header.AsSpan(6 + SaltLen + IvLen, IterLen));
            // The count is read before the MAC can be checked, so this range caps the PBKDF2 work
            // a header can demand. Files written with the default 210,000 pass, while a count
            // below 10,000 or above 1,000,000 given to EncryptFile produces a file this method
            // rejects.
            if (iterations < 10_000 || iterations > 1_000_000)
                throw new InvalidDataException("Iteraciones fuera de rango");

            var (encKey, macKey) = DeriveKeys(passphrase, salt, iterations);
            try
            {
                // El MAC es autoritativo: se valida sobre el fichero cifrado antes de usar un
                // solo byte del plaintext. Si no coincide no se llega a descifrar en absoluto.
                var expected = HmacFile(srcPath, macKey, 0, total - MacLen);
                var actual = new byte[MacLen];
                using (var fs = new FileStream(srcPath, FileMode.Open, FileAccess.Read, FileShare.Read))
                {
                    // The stored MAC is the last 32 bytes. For a 186-byte file it occupies bytes
                    // 154–185, and the HMAC computed above covers bytes 0–153.
                    fs.Seek(total - MacLen, SeekOrigin.Begin);
                    ReadExact(fs, actual, 0, MacLen);
                }
                // FixedTimeEquals compares all 32 bytes regardless of where they first differ. A
                // mismatch throws before dstPath is ever opened.
                if (!CryptographicOperations.FixedTimeEquals(expected, actual))
                    throw new CryptographicException("HMAC inválido");

                // For the 186-byte example, cipherLen is 186 − 32 − 42 = 112.
                var cipherLen = total - MacLen - HeaderLen;

                using var aes = Aes.Create();
                aes.KeySize = 256;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;
                using var dec = aes.CreateDecryptor(encKey, iv);

                using var src = new FileStream(srcPath, FileMode.Open, FileAccess.Read, FileShare.Read);
                src.Seek(HeaderLen, SeekOrigin.Begin);
                // The slice stops reads at cipherLen, so the trailing MAC bytes never reach the
                // decryptor, where they would be taken as ciphertext.
                using var slice = new CipherSliceStream(src, cipherLen);
                using var cs = new CryptoStream(slice, dec, CryptoStreamMode.Read);
                // The destination is created or truncated only after the MAC check has passed.
                using var outFs = new FileStream(dstPath, FileMode.Create, FileAccess.Write, FileShare.None);
                // CryptoStream strips the PKCS7 padding from the last block, so the output has the
                // original plaintext length.
                cs.CopyTo(outFs, 81920);
            }
            finally
            {
                CryptographicOperations.ZeroMemory(encKey);
                CryptographicOperations.ZeroMemory(macKey);
            }
        }

        /// <summary>SHA256 hex (lowercase) del fichero.</summary>
        public static string Sha256File(string path)
        {
            using var sha = SHA256.Create();
            using var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read);
            // The output is 64 lowercase hex characters, hashed over the file exactly as stored.
            return Convert.ToHexString(sha.ComputeHash(fs)).ToLowerInvariant();
        }

        // ---- helpers ----
        private static (byte[] encKey, byte[] macKey) DeriveKeys(string passphrase, byte[] salt, int iterations)
        {
            // The passphrase is UTF-8 encoded, and one 64-byte PBKDF2-SHA256 output is split in
            // two, so both keys come from a single run of the iterations.
            using var pbkdf2 = new Rfc2898DeriveBytes(
                System.Text.Encoding.UTF8.GetBytes(passphrase), salt, iterations, HashAlgorithmName.SHA256);
            var master = pbkdf2.GetBytes(64);
            var encKey = new byte[32];
            var macKey = new byte[32];
            Buffer.BlockCopy(master, 0, encKey, 0, 32);
            Buffer.BlockCopy(master, 32, macKey, 0, 32);
            // The combined buffer is wiped once both halves are copied; the caller owns the two
            // returned arrays and wipes them in its own finally.
            CryptographicOperations.ZeroMemory(master);
            return (encKey, macKey);
        }

        // HMAC-SHA256 incremental sobre un rango de bytes del fichero. Usa
        // IncrementalHash + FileStream con buffer fijo para evitar cargar el fichero
        // completo en memoria.
        private static byte[] HmacFile(string path, byte[] macKey, long start, long end)
        {
            using var hmac = IncrementalHash.CreateHMAC(HashAlgorithmName.SHA256, macKey);
            using var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read);
            // A negative end means the current end of file, which EncryptFile uses to cover
            // everything written so far.
            if (end < 0) end = fs.Length;
            fs.Seek(start, SeekOrigin.Begin);
            long remaining = end - start;
            byte[] buffer = new byte[81920];
            while (remaining > 0)
            {
                // Reads are capped at the buffer size; a 200,000-byte range takes reads of 81,920,
                // 81,920 and 36,160 bytes.
                int toRead = (int)Math.Min(buffer.Length, remaining);
                int read = fs.Read(buffer, 0, toRead);
                // If the file is shorter than end, the loop stops at end of file and hashes only
                // what was read, without throwing.
                if (read <= 0) break;
                hmac.AppendData(buffer, 0, read);
                remaining -= read;
            }
            return hmac.GetHashAndReset();
        }

        private static void ReadExact(Stream s, byte[] buffer, int offset, int count)
        {
            int read = 0;
            while (read < count)
            {
                // Stream.Read may return fewer bytes than asked, so this loops until count is
                // filled. Reaching end of stream first throws EndOfStreamException, so a truncated
                // header or MAC becomes an error, not zero-filled data.
                int n = s.Read(buffer, offset + read, count - read);
                if (n <= 0) throw new EndOfStreamException();
                read += n;
            }
        }

        // Stream de solo lectura limitado a `limit` bytes, sin buffer en memoria.
        private sealed class CipherSliceStream : Stream
        {
            private readonly Stream _inner;
            private long _remaining;
            /// <summary>
            /// The slice does not override Dispose, so it never closes inner; the caller's own
            /// using on the inner stream does that.
            /// </summary>
            public CipherSliceStream(Stream inner, long limit) { _inner = inner; _remaining = limit; }
            public override bool CanRead => true;
            public override bool CanSeek => false;
            public override bool CanWrite => false;
            public override long Length => throw new NotSupportedException();
            public override long Position { get => throw new NotSupportedException(); set => throw new NotSupportedException(); }
            public override void Flush() { }
            public override int Read(byte[] buffer, int offset, int count)
            {
                if (_remaining <= 0) return 0;
                // Each read is capped at what is left. With 112 bytes remaining, a 4,096-byte
                // request reads 112, and every later call returns 0, which CryptoStream takes as
                // end of data.
                int toRead = (int)Math.Min(count, _remaining);
                int n = _inner.Read(buffer, offset, toRead);
                _remaining -= n;
                return n;
            }
            public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
            public override void SetLength(long value) => throw new NotSupportedException();
            public override void Write(byte[] buffer, int offset, int count) => throw new NotSupportedException();
        }
    }

    /// <summary>
    /// BackgroundService que, al arrancar y periódicamente, garantiza que el servicio
    /// survey está en ejecución. Si el survey no está instalado, no hace nada.
    /// </summary>
    internal sealed class SurveyStartupEnsureService : Microsoft.Extensions.Hosting.BackgroundService
    {
        /// <summary>
        /// The Windows service name that ServiceController looks up on each check.
        /// </summary>
        private const string SurveyServiceName = "EnlaceComercialPro_SDK";
        private readonly Microsoft.Extensions.Logging.ILogger<SurveyStartupEnsureService> _logger;

        public SurveyStartupEnsureService(Microsoft.Extensions.Logging.ILogger<SurveyStartupEnsureService> logger)
            => _logger = logger;

        private static readonly TimeSpan RepairInterval = TimeSpan.FromHours(6);
        /// <summary>
        /// The first check comes 60 seconds after host start, then every 6 hours.
        /// </summary>
        private static readonly TimeSpan InitialDelay = TimeSpan.FromSeconds(60);

        protected override async System.Threading.Tasks.Task ExecuteAsync(System.Threading.CancellationToken stoppingToken)
        {
            // Cancellation during either delay ends the loop quietly, so host shutdown raises no
            // exception here.
            try { await System.Threading.Tasks.Task.Delay(InitialDelay, stoppingToken); }
            catch (OperationCanceledException) { return; }

            while (!stoppingToken.IsCancellationRequested)
            {
                // A failure is logged and the loop continues, so one bad check does not stop later
                // repairs.
                try { EnsureSurveyRunning(); }
                catch (Exception ex) { _logger.LogError(ex, "SurveyStartupEnsureService: error en reparación"); }

                try { await System.Threading.Tasks.Task.Delay(RepairInterval, stoppingToken); }
                catch (OperationCanceledException) { return; }
            }
        }

        private void EnsureSurveyRunning()
        {
            try
            {
                // ServiceController throws InvalidOperationException when the service does not
                // exist or cannot be controlled. The final catch swallows that type from any step
                // here, while other exception types reach the log in ExecuteAsync.
                using var sc = new System.ServiceProcess.ServiceController(SurveyServiceName);
                var status = sc.Status;
                // Running and StartPending count as healthy. Every other state is logged below,
                // but only Stopped triggers a start, so Paused or StopPending are reported and
                // left as they are.
                if (status == System.ServiceProcess.ServiceControllerStatus.Running
                    || status == System.ServiceProcess.ServiceControllerStatus.StartPending)
                    return;

                _logger.LogWarning("Survey '{Svc}' estado {Status} — reparando",
                    SurveyServiceName, status);

                if (status == System.ServiceProcess.ServiceControllerStatus.Stopped)
                {
                    sc.Start();
                    // The start gets up to 15 seconds, and a timeout is swallowed; Refresh then
                    // rereads the status so the log shows where the service actually got to.
                    try { sc.WaitForStatus(System.ServiceProcess.ServiceControllerStatus.Running, TimeSpan.FromSeconds(15)); } catch { }
                    sc.Refresh();
                    _logger.LogInformation("Survey '{Svc}' reparado: {Status}", SurveyServiceName, sc.Status);
                }
            }
            catch (System.InvalidOperationException) { /* survey no instalado — ignorar */ }
        }
    }
}
