/*
 * Finds and loads electronic voucher XML files under a base folder. ResolverRutaXml builds
 * candidate names from the stored file name and, when the identifier parses as a GUID, from the
 * upper-cased identifier plus ".xml". It probes the XML subfolder and then the base folder
 * directly, rejecting any path that resolves outside the base. If that fails, it falls back to a
 * whole-tree name map from ObtenerMapaTercerXml, which is cached per base path across calls and
 * threads and rebuilt after 120 seconds.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Xml.Linq;
using EnlaceComercialPro.Modulos.Contabilidad.Datos;
using EnlaceComercialPro.Modulos.Contabilidad.Servicios;

namespace EnlaceComercialPro.Modulos.Contabilidad.Servicios
{
    /// <summary>
    /// Expone helpers de disco físico para cargar y localizar los XML de
    /// comprobantes.
    /// </summary>
    public static class RepositorioXmlFisico
    {
        /// <summary>
        /// Cache por ruta base del mapa `nombre de archivo -> ruta completa`
        /// de los XML encontrados. El TTL acota la vida del cache en
        /// procesos largos.
        /// </summary>
        private static readonly ConcurrentDictionary<string, (DateTime ObtenidoUtc, Dictionary<string, string> Mapa)> CacheTercerXml
            = new(StringComparer.OrdinalIgnoreCase);
        private static readonly object BloqueCacheTercerXml = new();
        /// <summary>
        /// Entries older than this are rebuilt on the next lookup, so a file added meanwhile is
        /// found only by the direct probes until the window passes.
        /// </summary>
        private static readonly TimeSpan TtlCacheTercerXml = TimeSpan.FromSeconds(120);

        /// <summary>
        /// Carga un XML del disco de forma segura.
        /// </summary>
        public static XDocument CargarXmlSeguro(string path)
        {
            return EnlaceComercialPro.Modulos.Plataforma.Servicios.XmlSeguro.LeerArchivo(path);
        }

        /// <summary>
        /// Enumera una sola vez el árbol de directorios y devuelve un
        /// mapa `basename (incluye ".xml") -> full path`. El resultado se
        /// cachea por ruta base con double-checked locking.
        /// </summary>
        private static Dictionary<string, string> ObtenerMapaTercerXml(string baseFull)
        {
            // Fast path lockfree.
            if (CacheTercerXml.TryGetValue(baseFull, out var hit)
                && (DateTime.UtcNow - hit.ObtenidoUtc) < TtlCacheTercerXml)
            {
                return hit.Mapa;
            }

            // One lock serves all base paths; the second check inside it keeps callers that waited
            // here from enumerating a tree that another caller has just rebuilt.
            lock (BloqueCacheTercerXml)
            {
                if (CacheTercerXml.TryGetValue(baseFull, out hit)
                    && (DateTime.UtcNow - hit.ObtenidoUtc) < TtlCacheTercerXml)
                {
                    return hit.Mapa;
                }

                var mapa = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                try
                {
                    foreach (var file in Directory.EnumerateFiles(baseFull, "*.xml", SearchOption.AllDirectories))
                    {
                        var nombre = Path.GetFileName(file);
                        // Names match ignoring case and the first file seen wins, so which
                        // duplicate across subfolders is kept depends on enumeration order.
                        if (!mapa.ContainsKey(nombre))
                        {
                            mapa[nombre] = file;
                        }
                    }
                }
                catch (Exception)
                {
                    // Si el árbol de directorios no es accesible (permisos, etc.)
                    // se devuelve un mapa vacío y el caller no encuentra el XML.
                }

                // An empty map from a failed enumeration is cached too, so the tree is not retried
                // until the TTL lapses.
                CacheTercerXml[baseFull] = (DateTime.UtcNow, mapa);
                return mapa;
            }
        }

        /// <summary>
        /// Resuelve la ruta física del XML de un comprobante a partir de
        /// `baseRuta`, el nombre de archivo y el UUID. Busca primero en
        /// rutas directas y después en el árbol de directorios
        /// (case-insensitive). Si nada coincide devuelve null.
        /// </summary>
        public static string? ResolverRutaXml(string baseRuta, string? xmlFileName, string? uuid)
        {
            if (string.IsNullOrWhiteSpace(baseRuta))
            {
                return null;
            }

            string baseFull;
            try
            {
                // An invalid path yields null here instead of an exception.
                baseFull = Path.GetFullPath(baseRuta.Trim());
            }
            catch (Exception)
            {
                return null;
            }

            if (!Directory.Exists(baseFull))
            {
                return null;
            }

            var candidateNames = new List<string>();
            // Only the last segment is kept, so "a/b/F1.xml" becomes "F1.xml".
            var direct = string.IsNullOrWhiteSpace(xmlFileName) ? string.Empty : Path.GetFileName(xmlFileName.Trim());
            if (!string.IsNullOrEmpty(direct))
            {
                candidateNames.Add(direct);
            }

            // TryParse is false for null, so the identifier is used only when it is a valid GUID,
            // and the stored name is always tried first.
            if (Guid.TryParse(uuid, out _))
            {
                candidateNames.Add(uuid!.ToUpperInvariant() + ".xml");
            }

            // Descarta cualquier candidato cuyo `Path.GetFullPath()`
            // resuelva fuera del `baseFull`.
            var basePrefix = baseFull.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            // The prefix ends with a separator so that a sibling such as "base2" does not pass as
            // inside "base", and names containing ".." that climb out are skipped.
            foreach (var candidate in candidateNames)
            {
                foreach (var root in new[]
                {
                    Path.Combine(baseFull, "XML"),
                    baseFull
                })
                {
                    string candFull;
                    try
                    {
                        candFull = Path.GetFullPath(Path.Combine(root, candidate));
                    }
                    catch (Exception)
                    {
                        continue;
                    }
                    if (!candFull.StartsWith(basePrefix, StringComparison.OrdinalIgnoreCase))
                    {
                        continue;
                    }
                    if (File.Exists(candFull))
                    {
                        return candFull;
                    }
                }
            }

            // The map may be stale, so each hit is rechecked for existence and base prefix before
            // it is returned.
            var map = ObtenerMapaTercerXml(baseFull);
            foreach (var candidate in candidateNames)
            {
                if (map.TryGetValue(candidate, out var found)
                    && found.StartsWith(basePrefix, StringComparison.OrdinalIgnoreCase)
                    && File.Exists(found))
                {
                    return found;
                }
            }

            return null;
        }
    }
}
