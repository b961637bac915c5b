/*
 * Accepts help-desk ticket attachments and streams each one to disk under a year/month folder of
 * an application-data root, using a GUID name and hashing the bytes as they are written. It
 * records the name, type, size, SHA-256 and relative path in HD_Adjuntos. Listing reads a ticket's
 * rows back in upload order. The download lookup rebuilds the physical path from the stored
 * relative path and returns it only when it resolves under the same root and the file exists.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Adjuntos;

public class AdjuntosService : IAdjuntosService
{
    private readonly ICrmDbContext _db;
    private readonly string _raiz;
    /// <summary>
    /// Limit in bytes is 25 × 1024 × 1024 = 26,214,400, and the L suffix keeps the product in long
    /// arithmetic.
    /// </summary>
    private const long MaxBytesPorArchivo = 25L * 1024 * 1024;

    /// <summary>Lista negra de extensiones peligrosas en Windows (ejecutables, scripts,
    /// instaladores). No es exhaustiva — sirve de cinturón de seguridad — pero la defensa
    /// real es guardar los archivos en una carpeta NO servida y con nombre generado.</summary>
    private static readonly HashSet<string> _extensionesPeligrosas = new(StringComparer.OrdinalIgnoreCase)
    {
        ".exe", ".bat", ".cmd", ".com", ".scr", ".msi", ".dll", ".cpl",
        ".ps1", ".psm1", ".vbs", ".vbe", ".js", ".jse", ".wsf", ".wsh",
        ".jar", ".hta", ".reg", ".ws", ".pif", ".msp", ".lnk", ".scf",
        ".inf", ".gadget", ".application"
    };

    public AdjuntosService(ICrmDbContext db)
    {
        _db = db;
        _raiz = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
            "enlacecomercial", "helpdesk", "adjuntos");
        // The root is created once here so that GuardarAsync only has to add the year/month
        // subfolders beneath it.
        Directory.CreateDirectory(_raiz);
    }

    public async Task<IReadOnlyList<AdjuntoItem>> ListarPorTicketAsync(int idTicket)
    {
        using var conn = _db.OpenConnection();
        // Columns are aliased to the AdjuntoItem property names, and neither the stored path nor
        // the hash is selected.
        var rows = await conn.QueryAsync<AdjuntoItem>(
            @"SELECT idAdjunto, idTicket, idMensaje, NombreOriginal AS nombreOriginal,
                     ContentType AS contentType, TamanoBytes AS tamanoBytes,
                     SubidoPor AS subidoPor, FechaSubida AS fechaSubida
              FROM HD_Adjuntos WHERE idTicket = @Id ORDER BY FechaSubida;", new { id = idTicket });
        return rows.ToList();
    }

    /// <summary>
    /// Guarda un archivo en disco y registra el adjunto. El stream se escribe por bloques
    /// directamente en la carpeta del año y mes actuales, con nombre generado (GUID), sin
    /// cargarlo entero en memoria; el nombre original queda solo en BD para mostrar.
    /// Lanza <see cref="InvalidOperationException"/> si el archivo pesa más de 25 MB, su
    /// extensión está en la lista negra o el nombre no es válido.
    /// </summary>
    public async Task<int> GuardarAsync(int idTicket, int? idMensaje, string nombreOriginal,
                                        string? contentType, Stream contenido, string? subidoPor)
    {
        // The extension comes from the caller's name and is lowercased, so "Informe.PS1" becomes
        // ".ps1" and is rejected.
        var ext = (Path.GetExtension(nombreOriginal) ?? "").ToLowerInvariant();
        if (_extensionesPeligrosas.Contains(ext))
            throw new InvalidOperationException($"Extensión no permitida: '{ext}'.");

        // Any directory part is stripped so only the bare name is stored, and a name that is blank
        // or ends in a separator is rejected here.
        var nombreLimpio = Path.GetFileName(nombreOriginal);
        if (string.IsNullOrWhiteSpace(nombreLimpio))
            throw new InvalidOperationException("Nombre de archivo no válido.");

        // Local time picks the folder while FechaSubida is stamped in UTC by the server, so near a
        // month boundary the folder and the recorded date can differ.
        var ahora = DateTime.Now;
        var carpetaBase = Path.Combine(_raiz, ahora.Year.ToString(), ahora.Month.ToString("00"));
        Directory.CreateDirectory(carpetaBase);
        // Format N gives 32 hex digits with no hyphens, so the caller's name never reaches the
        // file system and only the checked extension is carried over.
        var nombreGenerado = $"{Guid.NewGuid():N}{ext}";
        var rutaRelativa = Path.Combine(carpetaBase, nombreGenerado);

        // The CryptoStream passes every byte through SHA-256 on its way to the file, so the hash
        // covers exactly what is written.
        using (var sha = System.Security.Cryptography.SHA256.Create())
        using (var cryptoStream = new System.Security.Cryptography.CryptoStream(File.Create(rutaRelativa), sha, System.Security.Cryptography.CryptoStreamMode.Write))
        {
            long escritos = 0;
            var buffer = new byte[81920];
            int leido;
            while ((leido = await contenido.ReadAsync(buffer)) > 0)
            {
                escritos += leido;
                // The check runs before the write, so the chunk that crosses the limit is never
                // saved, while a file of exactly 26,214,400 bytes still passes because the test is
                // strictly greater. Disposing first releases the file handle so the partial file
                // can be deleted.
                if (escritos > MaxBytesPorArchivo)
                {
                    cryptoStream.Dispose();
                    File.Delete(rutaRelativa);
                    throw new InvalidOperationException(
                        $"El archivo supera el límite de {MaxBytesPorArchivo / (1024 * 1024)} MB.");
                }
                await cryptoStream.WriteAsync(buffer.AsMemory(0, leido));
            }
            // This completes the transform so that sha.Hash is filled, which is why the hash is
            // read only after it.
            cryptoStream.FlushFinalBlock();
            var hashHex = Convert.ToHexString(sha.Hash!);

            using var conn = _db.OpenConnection();
            const string sql = @"
            INSERT INTO HD_Adjuntos (idTicket, idMensaje, NombreOriginal, RutaRelativa, ContentType, TamanoBytes, HashSha256, SubidoPor, FechaSubida)
            VALUES (@IdTicket, @IdMensaje, @Original, @Archivo, @Ct, @Size, @Sha, @Subido, SYSUTCDATETIME());
            SELECT CAST(SCOPE_IDENTITY() AS INT);";
            // La ruta se guarda RELATIVA A LA RAÍZ DE ADJUNTOS (p. ej. "2026/07/abc.png") para que
            // siga viva si se mueve la carpeta.
            var rutaBd = Path.Combine(ahora.Year.ToString(), ahora.Month.ToString("00"), nombreGenerado).Replace('\\', '/');
            // SCOPE_IDENTITY returns the key generated by this INSERT, and Size is the counted
            // total rather than the stream's Length.
            var idAdjunto = await conn.ExecuteScalarAsync<int>(sql, new
            {
                IdTicket = idTicket,
                IdMensaje = idMensaje,
                Original = nombreLimpio,
                Archivo = rutaBd,
                Ct = contentType ?? "application/octet-stream",
                Size = escritos,
                Sha = hashHex,
                Subido = subidoPor
            });
            return idAdjunto;
        }
    }

    /// <summary>
    /// Devuelve la ruta física completa de un adjunto para servir el archivo,
    /// y valida que sigue dentro de la carpeta de adjuntos (defensa contra path
    /// traversal por si <c>RutaRelativa</c> fuera manipulada en BD).
    /// </summary>
    public async Task<(string Ruta, AdjuntoItem Item)?> ObtenerParaDescargaAsync(int idAdjunto)
    {
        using var conn = _db.OpenConnection();
        var fila = await conn.QueryFirstOrDefaultAsync<(int IdAdjunto, int IdTicket, int? IdMensaje,
            string NombreOriginal, string RutaRelativa, string? ContentType, long TamanoBytes,
            string? SubidoPor, DateTime FechaSubida)>(
            @"SELECT idAdjunto, idTicket, idMensaje, NombreOriginal, RutaRelativa,
                     ContentType, TamanoBytes, SubidoPor, FechaSubida
              FROM HD_Adjuntos WHERE idAdjunto = @Id", new { id = idAdjunto });
        // A missing row comes back as the default tuple, whose IdAdjunto is 0, and is reported as
        // not found.
        if (fila.IdAdjunto == 0) return null;

        // Stored forward slashes are turned back into the platform separator, and GetFullPath
        // collapses any ".." segments before the check below.
        var rutaCompleta = Path.GetFullPath(Path.Combine(_raiz, fila.RutaRelativa.Replace('/', Path.DirectorySeparatorChar)));
        var raizFull = Path.GetFullPath(_raiz);
        // Any path that resolves outside the root yields null, and the comparison ignores case.
        if (!rutaCompleta.StartsWith(raizFull, StringComparison.OrdinalIgnoreCase)) return null;
        // A row whose file is gone also yields null, so callers see the same result as for an
        // unknown id.
        if (!File.Exists(rutaCompleta)) return null;

        // The item is rebuilt from the tuple because the query also reads RutaRelativa, which
        // AdjuntoItem does not take.
        var adjunto = new AdjuntoItem
        {
            IdAdjunto = fila.IdAdjunto, IdTicket = fila.IdTicket, IdMensaje = fila.IdMensaje,
            NombreOriginal = fila.NombreOriginal, ContentType = fila.ContentType,
            TamanoBytes = fila.TamanoBytes, SubidoPor = fila.SubidoPor, FechaSubida = fila.FechaSubida
        };
        return (rutaCompleta, adjunto);
    }
}
