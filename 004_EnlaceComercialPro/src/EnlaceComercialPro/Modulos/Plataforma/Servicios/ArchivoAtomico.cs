/*
 * Writes text to a path by first writing the bytes to a uniquely named, dot-prefixed temporary
 * file in the target's folder and flushing it to disk. The file is then moved into place if the
 * target does not exist, or swapped in with File.Replace if it does. Failed replacements are
 * retried with growing pauses, then the target is overwritten directly, and the temporary file is
 * always cleaned up. The async method runs the same save on the thread pool.
 */
using System;
using System.IO;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios
{
    public static class ArchivoAtomico
    {
        private static readonly UTF8Encoding Utf8SinBom = new UTF8Encoding(false);

        public static void Escribir(string ruta, string contenido, Encoding? codificacion = null)
        {
            var encoding = codificacion ?? Utf8SinBom;
            var destino = Path.GetFullPath(ruta);
            var carpeta = Path.GetDirectoryName(destino);
            // For a root path such as "C:\" GetDirectoryName returns null, so the path is
            // rejected.
            if (carpeta == null)
            {
                throw new ArgumentException("Ruta inválida.", nameof(ruta));
            }

            Directory.CreateDirectory(carpeta);

            // The GUID keeps concurrent saves of one file from colliding, and CreateNew fails
            // rather than reuse an existing name.
            var temporal = Path.Combine(
                carpeta,
                $".{Path.GetFileName(destino)}.{Guid.NewGuid().ToString("N")}.tmp");

            try
            {
                using (var fs = new FileStream(
                    temporal,
                    FileMode.CreateNew,
                    FileAccess.Write,
                    FileShare.None,
                    bufferSize: 4096,
                    options: FileOptions.WriteThrough))
                {
                    // GetBytes never emits the preamble, so any BOM is written by hand; the
                    // default encoding has none.
                    var preambulo = encoding.GetPreamble();
                    if (preambulo.Length > 0)
                    {
                        fs.Write(preambulo, 0, preambulo.Length);
                    }

                    var bytes = encoding.GetBytes(contenido ?? "");
                    fs.Write(bytes, 0, bytes.Length);
                    fs.Flush(true);
                }

                if (!File.Exists(destino))
                {
                    File.Move(temporal, destino);
                    return;
                }

                // Pauses of 50, 100, 150 and 200 ms follow the first four failures; any failure on
                // the fifth attempt falls through to a direct overwrite.
                for (var intento = 0; intento < 5; intento++)
                {
                    try
                    {
                        File.Replace(temporal, destino, null, ignoreMetadataErrors: true);
                        return;
                    }
                    catch (IOException) when (intento < 4)
                    {
                        Thread.Sleep(50 * (intento + 1));
                    }
                    catch (UnauthorizedAccessException) when (intento < 4)
                    {
                        Thread.Sleep(50 * (intento + 1));
                    }
                    catch when (intento >= 4)
                    {
                        File.WriteAllText(destino, contenido ?? "", encoding);
                        return;
                    }
                }
            }
            finally
            {
                try
                {
                    // After a successful move or replace the temporary file is gone; cleanup
                    // errors are swallowed so they never hide the original exception.
                    if (File.Exists(temporal))
                    {
                        File.Delete(temporal);
                    }
                }
                catch
                {
                }
            }
        }

        public static Task EscribirAsync(string ruta, string contenido, Encoding? codificacion = null)
        {
            return Task.Run(() => Escribir(ruta, contenido, codificacion));
        }
    }
}
