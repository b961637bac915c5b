/*
 * Stores help-desk ticket attachments as files under a folder in the machine-wide application data
 * directory and records their metadata in ECRMP_HelpDesk_Adjuntos. GuardarAsync streams an upload
 * into a file named by a new GUID inside a year/month subfolder, hashing it with SHA-256 and
 * counting bytes as it writes, then inserts a row with the relative path, size and hash.
 * ObtenerParaDescargaAsync reads that row back and rebuilds the absolute path from the stored
 * relative path. It returns the path only if it resolves under the root and the file exists.
 * ListarPorTicketAsync returns a ticket's attachment metadata, newest first.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Adjuntos;

public class AdjuntosService : IAdjuntosService
{
    private readonly ICrmDbContext _db;
    /// <summary>
    /// Every instance computes the same root, so a relative path stored by one call resolves
    /// correctly in a later download.
    /// </summary>
    private readonly string _rootPath;

    public AdjuntosService(ICrmDbContext db)
    {
        _db = db;
        var basePath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
        _rootPath = Path.Combine(basePath, "EnlaceComercialPro_Data", "Crm", "Adjuntos");
        // Creating the root at construction lets later writes and lookups assume it exists;
        // CreateDirectory does nothing if the folder is already there.
        Directory.CreateDirectory(_rootPath);
    }

    public async Task<IReadOnlyList<AdjuntoItem>> ListarPorTicketAsync(int idTicket)
    {
        using var c = _db.OpenConnection();
        var rows = await c.QueryAsync<AdjuntoItem>(@"
SELECT IdAdjunto, IdTicket, IdMensaje, NombreOriginal, ContentType,
       TamanoBytes, SubidoPor, FechaSubida
FROM ECRMP_HelpDesk_Adjuntos
WHERE IdTicket = @id
ORDER BY FechaSubida DESC", new { id = idTicket });
        // A ticket with no attachments yields an empty list, not null.
        return rows.ToList();
    }

    // Extensiones que NUNCA debemos almacenar (defensa básica contra
    // archivos con ejecutables disfrazados). Se rechaza con excepción.
    private static readonly HashSet<string> ExtensionesProhibidas = new(StringComparer.OrdinalIgnoreCase)
        {
            ".exe", ".bat", ".cmd", ".com", ".ps1", ".sh", ".vbs", ".js", ".jse",
            ".scr", ".pif", ".dll", ".msi", ".lnk", ".reg", ".jar",
        };

    // Tamaño máximo por archivo (25 MB) — controla DoS por disco lleno.
    private const long MaxTamanoBytes = 25L * 1024 * 1024;

    /// <summary>
    /// Steps run in order: extension check, name check, file write with hashing, then the database
    /// insert. The new IdAdjunto is returned. For an input of "docs/informe.PDF", ext becomes
    /// ".pdf", the stored original name is "informe.PDF" and the file becomes
    /// "&lt;year&gt;/&lt;month&gt;/&lt;32 hex&gt;.pdf".
    /// </summary>
    public async Task<int> GuardarAsync(int idTicket, int? idMensaje, string nombreOriginal,
        string? contentType, Stream contenido, string subidoPor)
    {
        // 1) Sanitizar extensión
        var ext = (Path.GetExtension(nombreOriginal) ?? "").ToLowerInvariant();
        // The lowercasing and the case-insensitive set together reject ".EXE" as well as ".exe"; a
        // name with no extension gives "" and passes.
        if (ExtensionesProhibidas.Contains(ext))
            throw new InvalidOperationException($"Extensión no permitida: {ext}");

        // Sanitizar nombre original para la BD (ya lo guardamos, pero solo el base)
        var safeOriginal = Path.GetFileName(nombreOriginal);
        // GetFileName drops any directory part, so "dir/x.txt" is stored as "x.txt"; a name that
        // ends in a separator gives an empty string and is rejected.
        if (string.IsNullOrWhiteSpace(safeOriginal))
            throw new InvalidOperationException("Nombre de archivo inválido.");

        // 2) Generar nombre físico único (no usamos el original para evitar
        //    path traversal y colisiones)
        var nombreFormatado = DateTime.Now;
        // One timestamp builds both the physical subfolder and the relative path written to the
        // database, so the two always agree; the month is zero-padded, so March gives "03".
        var subDir = Path.Combine(_rootPath,
            nombreFormatado.Year.ToString(),
            nombreFormatado.Month.ToString("00"));
        Directory.CreateDirectory(subDir);

        // Format "N" yields 32 hex digits with no hyphens, so the on-disk name never contains any
        // part of the client's name except the lowercased extension.
        var nombreArchivo = $"{Guid.NewGuid():N}{ext}";
        var rutaFinal = Path.Combine(subDir, nombreArchivo);

        // 3) Escribir streaming + SHA256 + control de tamaño
        using var sha = SHA256.Create();
        using (var crypto = new CryptoStream(
            File.Create(rutaFinal), sha, CryptoStreamMode.Write))
        {
            long total = 0;
            var buffer = new byte[81_920];
            int n;
            // Each chunk is counted before it is written, so the limit is checked ahead of the
            // write. 25 MB is 26,214,400 bytes: a stream of exactly that size is accepted, and one
            // more byte is rejected.
            while ((n = await contenido.ReadAsync(buffer, CancellationToken.None)) > 0)
            {
                total += n;
                if (total > MaxTamanoBytes)
                {
                    // Disposing the CryptoStream also closes the FileStream it wraps, which
                    // releases the handle before the partial file is deleted.
                    crypto.Dispose();
                    File.Delete(rutaFinal);
                    throw new InvalidOperationException($"Archivo excede {MaxTamanoBytes / 1024 / 1024} MB.");
                }
                await crypto.WriteAsync(buffer.AsMemory(0, n));
            }
            // FlushFinalBlock completes the hash; sha.Hash is only filled in after this call.
            crypto.FlushFinalBlock();

            // The result is 64 uppercase hex characters.
            var hashHex = Convert.ToHexString(sha.Hash!);

            // The row is inserted only after the whole file has been written and hashed. If the
            // insert throws, the file stays on disk with no row pointing to it.
            using var c = _db.OpenConnection();

            // Ruta relativa que persistimos en BD (siempre separador '/' para
            // ser portable entre Windows y Linux).
            var rutaRelativaBd = Path.Combine(
                nombreFormatado.Year.ToString(),
                nombreFormatado.Month.ToString("00"),
                nombreArchivo).Replace('\\', '/');

            // GETDATE() stamps the upload time on the server. SCOPE_IDENTITY returns the identity
            // created by this INSERT in the same batch. Size is the counted total rather than a
            // value supplied by the client, and a null content type is stored as
            // application/octet-stream.
            var idAdjunto = await c.ExecuteScalarAsync<int>(@"
INSERT INTO ECRMP_HelpDesk_Adjuntos
    (IdTicket, IdMensaje, NombreOriginal, NombreArchivo, ContentType, TamanoBytes, Sha256, SubidoPor, FechaSubida)
VALUES
    (@IdTicket, @IdMensaje, @Original, @Archivo, @Ct, @Size, @Sha, @Subido, GETDATE());
SELECT CAST(SCOPE_IDENTITY() AS INT);",
                new
                {
                    IdTicket = idTicket,
                    IdMensaje = idMensaje,
                    Original = safeOriginal,
                    Archivo = rutaRelativaBd,
                    Ct = contentType ?? "application/octet-stream",
                    Size = total,
                    Sha = hashHex,
                    Subido = subidoPor,
                });
            return idAdjunto;
        }
    }

    /// <summary>
    /// Returns null in three cases: the row is missing, the path falls outside the root, or the
    /// file is missing. Otherwise it returns the absolute path and the metadata for the caller to
    /// stream.
    /// </summary>
    public async Task<(string FullPath, AdjuntoItem Meta)?> ObtenerParaDescargaAsync(int idAdjunto)
    {
        using var c = _db.OpenConnection();
        // The query maps into a value tuple, so a missing row yields the default tuple with
        // IdAdjunto 0, which is what the next check tests.
        var row = await c.QueryFirstOrDefaultAsync<(int IdAdjunto, int IdTicket, int? IdMensaje,
                string NombreOriginal, string NombreArchivo, string ContentType,
                long TamanoBytes, string SubidoPor, DateTime FechaSubida)>(@"
SELECT IdAdjunto, IdTicket, IdMensaje, NombreOriginal, NombreArchivo, ContentType,
       TamanoBytes, SubidoPor, FechaSubida
FROM ECRMP_HelpDesk_Adjuntos
WHERE IdAdjunto = @id", new { id = idAdjunto });

        if (row.IdAdjunto == 0) return null;

        // Reconstruir ruta física de forma segura
        var rutaFisica = Path.GetFullPath(Path.Combine(_rootPath, row.NombreArchivo.Replace('/', Path.DirectorySeparatorChar)));

        // Defensa extra contra path traversal: la ruta física debe quedar
        // dentro de _rootPath
        var raizCanonica = Path.GetFullPath(_rootPath);
        // GetFullPath collapses ".." segments, so a stored value such as "../x" resolves outside
        // the root and fails this prefix check.
        if (!rutaFisica.StartsWith(raizCanonica, StringComparison.OrdinalIgnoreCase))
            return null;

        // If the row exists but the file has been removed from disk, the result is the same as
        // when the row is not found.
        if (!File.Exists(rutaFisica)) return null;

        // NombreArchivo is not copied into the metadata; the physical location is returned only as
        // the first element of the tuple.
        var meta = new AdjuntoItem
        {
            IdAdjunto = row.IdAdjunto,
            IdTicket = row.IdTicket,
            IdMensaje = row.IdMensaje,
            NombreOriginal = row.NombreOriginal,
            ContentType = row.ContentType,
            TamanoBytes = row.TamanoBytes,
            SubidoPor = row.SubidoPor,
            FechaSubida = row.FechaSubida,
        };
        return (rutaFisica, meta);
    }
}
