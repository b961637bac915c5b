/*
 * Backs up one database to a timestamped .bak file and, when an add-on company record is found for
 * it, also builds a companion .zip. The entry point is DescargarResguardoAsync, which calls
 * DescargarBakAsync for the main database. It then resolves the add-on GUID with
 * ObtenerGuidAddAsync and reads the company row. Each linked database is backed up and each
 * existing add-on folder is zipped into a temporary folder, alongside a JSON index built with
 * Valor and the Formatear helpers. The temporary folder is packed into the .zip, which is reopened
 * and verified. PurgarResguardosAntiguos runs separately and deletes older file groups beyond a
 * count to keep.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Microsoft.Data.SqlClient;
using EnlaceSuite.Shared;
using Dapper;

namespace EnlaceComercialPro.EnlaceNET;

internal static class ResguardoBase
{
    /// <summary>
    /// Returns false right after the first check passes. Otherwise it surrounds a fixed pattern, or
    /// one derived from baseContable when given, with a fixed prefix and suffix, and tests the
    /// whole file name against the result.
    /// </summary>
    internal static bool EsArchivoDeResguardo(string fileName, string? baseContable = null)
    {
        if (Despacho.ReglaTexto(fileName, 0) || Despacho.TextosDistintos(fileName, Path.GetFileName(fileName), 0))
            return false;

        string patronBase = baseContable is null
            ? nsj.dltz(8973)
            : Despacho.RecortarTexto(baseContable, (int)nsh.dltr(31));

        return Regex.IsMatch(fileName, nsj.dltz(8974) + patronBase + nsj.dltz(8975),
            (RegexOptions)(int)nsh.dltr(5386));
    }

    /// <summary>
    /// Returns null when the database name cannot be resolved, when the stored value does not parse
    /// as a Guid, or when the lookup query throws. A parsed Guid is returned in lowercase "D" form.
    /// </summary>
    internal static async Task<string?> ObtenerGuidAddAsync(SqlConnection db, string baseContable)
    {
        string? nombreCitado = await db.QueryFirstOrDefaultAsync<string>(
            nsj.dltz(8995), new { n = baseContable });
        if (Despacho.ReglaTexto(nombreCitado, 0))
            return null;

        try
        {
            string? valor = await db.QueryFirstOrDefaultAsync<string>(
                nsj.dltz(8996) + nombreCitado + nsj.dltz(8997));
            return Guid.TryParse(valor, out var guid)
                ? guid.ToString().ToLowerInvariant()
                : null;
        }
        catch
        {
            return null;
        }
    }

    /// <summary>
    /// Collects the distinct non-empty values of four company columns in column order, comparing
    /// case-insensitively. If anything throws, the list gathered so far is returned; it is empty
    /// when the query itself fails.
    /// </summary>
    internal static async Task<List<string>> ObtenerPrefijosAsync(SqlConnection db, string? guidAdd)
    {
        var extra = new List<string>();
        try
        {
            // Dapper's non-generic QueryAsync yields rows that can be read as IDictionary<string,
            // object>, which is what Valor expects.
            var r = (await db.QueryAsync(nsj.dltz(8990), new { pGuid = guidAdd }))
                .Cast<IDictionary<string, object>>().FirstOrDefault();
            if (r is null) return extra;
            string[] disponibles = [nsj.dltz(8991), nsj.dltz(8992), nsj.dltz(8993), nsj.dltz(8994)];
            foreach (var col in disponibles)
            {
                string prefijo = Despacho.TextoDeObjeto(Valor(r, col), 1) ?? "";
                if (prefijo.Length > 0 &&
                    !extra.Contains(prefijo, StringComparer.OrdinalIgnoreCase))
                    extra.Add(prefijo);
            }
        }
        catch
        {
        }
        return extra;
    }

    /// <summary>
    /// Immutable result of one backup run. ArchivoZipAdd stays null and BytesZip stays 0 when only
    /// the .bak was produced; Aviso is set only in that case.
    /// </summary>
    internal sealed class ResultadoResguardo
    {
        private readonly string _baseContable = "";
        private readonly string _archivoBak = "";
        private readonly string? _archivoZipAdd;
        private readonly long _bytesBak;
        private readonly long _bytesZip;
        private readonly string? _aviso;
        public string BaseContable { get => _baseContable; init => _baseContable = value; }
        public string ArchivoBak { get => _archivoBak; init => _archivoBak = value; }
        public string? ArchivoZipAdd { get => _archivoZipAdd; init => _archivoZipAdd = value; }
        public long BytesBak { get => _bytesBak; init => _bytesBak = value; }
        public long BytesZip { get => _bytesZip; init => _bytesZip = value; }
        public string? Aviso { get => _aviso; init => _aviso = value; }
    }

    /// <summary>
    /// Throws when the database name cannot be resolved, and in that case creates no files. The
    /// estado callback receives a progress message before each major phase.
    /// </summary>
    internal static async Task<ResultadoResguardo> DescargarResguardoAsync(
        SqlConnection db, string baseContable,
        string carpetaDestino, string rutaIndexAdd,
        Action<string> estado)
    {
        string? nombreCitado = await db.QueryFirstOrDefaultAsync<string>(
            nsj.dltz(8995), new { n = baseContable });
        if (Despacho.ReglaTexto(nombreCitado, 0))
            throw new Exception(nsj.dltz(9005) + baseContable + nsj.dltz(9006));

        Directory.CreateDirectory(carpetaDestino);
        // Each pass builds a stem from the name and the timestamp, then advances the time by a
        // constant number of minutes. The loop ends only when neither the .bak nor the .zip path
        // exists, so an earlier backup is never overwritten.
        var ahora = DateTime.Now;
        string rutaBak, rutaZipAdd;
        do
        {
            var fx = baseContable + nsj.dltz(3247) + ahora.ToString(nsj.dltz(9007));
            rutaBak = Path.Combine(carpetaDestino, fx + nsj.dltz(9008));
            rutaZipAdd = Path.Combine(carpetaDestino, fx + nsj.dltz(9009));
            ahora = ahora.AddMinutes(BitConverter.Int64BitsToDouble(nsh.dltr(3764)));
        } while (File.Exists(rutaBak) || File.Exists(rutaZipAdd));

        // A fresh GUID in the name keeps concurrent runs from sharing a working folder. The
        // finally block removes it in every outcome.
        string tmp = Path.Combine(carpetaDestino,
            nsj.dltz(9010) + Guid.NewGuid().ToString(nsj.dltz(8614)));
        string? avisoAdd = null;

        try
        {
            estado(nsj.dltz(9011) + baseContable + nsj.dltz(9012));
            // The main .bak is written before any add-on step, so the early return below still
            // leaves a usable backup.
            await DescargarBakAsync(db, nombreCitado!, rutaBak, baseContable);

            string? guidAdd = await ObtenerGuidAddAsync(db, baseContable);
            IDictionary<string, object>? empresa = null;
            if (guidAdd is not null)
            {
                try
                {
                    empresa = (await db.QueryAsync(nsj.dltz(8990), new { pGuid = guidAdd }))
                        .Cast<IDictionary<string, object>>().FirstOrDefault();
                }
                catch
                {
                    empresa = null;
                }
            }

            // A missing GUID and a missing company row each produce their own warning. This path
            // returns normally, so the catch block does not delete the .bak.
            if (guidAdd is null || empresa is null)
            {
                string motivo = guidAdd is null
                    ? nsj.dltz(9014)
                    : nsj.dltz(9013);

                avisoAdd = motivo;
                return new ResultadoResguardo
                {
                    BaseContable = baseContable,
                    ArchivoBak = rutaBak,
                    BytesBak = new FileInfo(rutaBak).Length,
                    Aviso = avisoAdd,
                };
            }
            // The working folder is created only once the add-on data is known to exist.
            Directory.CreateDirectory(tmp);

            estado(nsj.dltz(9015) + baseContable + nsj.dltz(4503));
            // Maps a database name to a value, case-insensitively. When names repeat, the last row
            // wins. A failed query leaves the map empty, and index entries then get "".
            var valoresPorBase = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            try
            {
                foreach (var u in await db.QueryAsync(nsj.dltz(9016), new { GuidCompany = guidAdd }))
                {
                    IDictionary<string, object> fila = u;
                    string nombre = Despacho.TextoDeObjeto(Valor(fila, nsj.dltz(9017)), 1) ?? "";
                    if (nombre.Length > 0)
                        valoresPorBase[nombre] = Despacho.TextoDeObjetoConFormato(Valor(fila, nsj.dltz(9018)), Despacho.CulturaInvariante(0), 0) ?? "";
                }
            }
            catch { }

            string versionApp = "";
            try
            {
                var fila = (await db.QueryAsync(nsj.dltz(9019)))
                    .Cast<IDictionary<string, object>>().FirstOrDefault();
                versionApp = Despacho.TextoDeObjeto(fila is null ? null : Valor(fila, nsj.dltz(9020)), 1) ?? "";
            }
            catch
            {
            }
            // The fallback query is not guarded, so if it throws, the whole run aborts and the
            // .bak is deleted.
            if (versionApp.Length == 0)
            {
                versionApp = await db.QueryFirstOrDefaultAsync<string>(nsj.dltz(9021)) ?? "";
            }

            var bases = new List<IDictionary<string, object>>();
            try
            {
                bases = (await db.QueryAsync(nsj.dltz(9022), new { GuidCompany = guidAdd }))
                    .Cast<IDictionary<string, object>>().ToList();
            }
            catch
            {
            }

            // Each row ties a company column holding a database name to an origin, a type, and an
            // SQL suffix. The first and third rows share type and suffix, as do the second and
            // fourth.
            var pares = new (string Columna, string Origen, string Tipo, string Sufijo)[]
            {
                (nsj.dltz(8991), nsj.dltz(8885), nsj.dltz(9023), nsj.dltz(9024)),
                (nsj.dltz(8992), nsj.dltz(8885), nsj.dltz(6874), nsj.dltz(9025)),
                (nsj.dltz(8993), nsj.dltz(9026), nsj.dltz(9023), nsj.dltz(9024)),
                (nsj.dltz(8994), nsj.dltz(9026), nsj.dltz(6874), nsj.dltz(9025)),
            };
            var archivosAdd = new List<Dictionary<string, object>>();
            var basesVistas = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (var par in pares)
            {
                string nombreBase = Despacho.TextoDeObjeto(Valor(empresa, par.Columna), 1) ?? "";
                if (nombreBase.Length == 0) continue;
                // If two columns name the same database, it is backed up once, under the first
                // matching row's origin and type.
                if (!basesVistas.Add(nombreBase)) continue;
                string? citado = await db.QueryFirstOrDefaultAsync<string>(
                    nsj.dltz(8995), new { n = nombreBase });
                // Unlike the GUID and company lookups, a linked database that cannot be resolved
                // aborts the run, which removes both output files.
                if (Despacho.ReglaTexto(citado, 0))
                    throw new Exception(nsj.dltz(9027) + nombreBase + nsj.dltz(9006));
                string entrada = Path.Combine(tmp, nombreBase + nsj.dltz(9008));
                await DescargarBakAsync(db, citado!, entrada, nombreBase);
                // Stays 0 when the count query fails, so the index always has a number here.
                int restart = 0;
                try
                {
                    restart = await db.ExecuteScalarAsync<int>(
                        nsj.dltz(9028) + citado + nsj.dltz(8915) + par.Sufijo,
                        commandTimeout: (int)nsh.dltr(5367));
                }
                catch
                {
                }
                archivosAdd.Add(new Dictionary<string, object>
                {
                    [nsj.dltz(8989)] = nombreBase + nsj.dltz(9008),
                    [nsj.dltz(9029)] = par.Origen,
                    [nsj.dltz(9030)] = par.Tipo,
                    [nsj.dltz(9031)] = nsj.dltz(9032),
                    [nsj.dltz(9033)] = restart,
                    [nsj.dltz(9034)] = FormatearTamano(new FileInfo(entrada).Length),
                    [nsj.dltz(9035)] = valoresPorBase.TryGetValue(nombreBase, out var valor) ? valor : "",
                });
            }

            // For each of the two origins, the folder is zipped without its own directory level,
            // and only when it exists and the check on it yields any item. The recorded count
            // includes files in every subfolder.
            foreach (string origen in new[] { nsj.dltz(8885), nsj.dltz(9026) })
            {
                string carpetaAdd = Path.Combine(rutaIndexAdd, guidAdd + nsj.dltz(9036),
                    origen + nsj.dltz(8897) + guidAdd);
                if (Directory.Exists(carpetaAdd) && Despacho.EntradasCarpeta(carpetaAdd, 0).Any())
                {
                    string nombreZip = origen + nsj.dltz(8897) + guidAdd + nsj.dltz(9009);
                    string rutaZip = Path.Combine(tmp, nombreZip);
                    ZipFile.CreateFromDirectory(carpetaAdd, rutaZip, CompressionLevel.Fastest, false);
                    archivosAdd.Add(new Dictionary<string, object>
                    {
                        [nsj.dltz(8989)] = nombreZip,
                        [nsj.dltz(9029)] = origen,
                        [nsj.dltz(9030)] = nsj.dltz(6874),
                        [nsj.dltz(9031)] = nsj.dltz(9037),
                        [nsj.dltz(9033)] = Directory.GetFiles(carpetaAdd, nsj.dltz(9038), SearchOption.AllDirectories).Length,
                        [nsj.dltz(9034)] = FormatearTamano(new FileInfo(rutaZip).Length),
                        [nsj.dltz(9035)] = nsj.dltz(2637),
                    });
                }
            }

            // Company values are read case-insensitively through Valor. A missing column or DBNull
            // becomes "" rather than failing the run.
            var json = new Dictionary<string, object>
            {
                [nsj.dltz(9039)] = DateTime.Now.ToString(nsj.dltz(8979), (IFormatProvider)Despacho.CulturaInvariante(0)),
                [nsj.dltz(9040)] = FormatearGuid(Valor(empresa, nsj.dltz(9040))),
                [nsj.dltz(9018)] = Despacho.TextoDeObjetoConFormato(Valor(empresa, nsj.dltz(9018)), Despacho.CulturaInvariante(0), 0) ?? "",
                [nsj.dltz(9041)] = Despacho.TextoDeObjeto(Valor(empresa, nsj.dltz(9041)), 1) ?? "",
                [nsj.dltz(9042)] = FormatearFecha(Valor(empresa, nsj.dltz(9042))),
                [nsj.dltz(9043)] = Despacho.TextoDeObjeto(Valor(empresa, nsj.dltz(9043)), 1) ?? "",
                [nsj.dltz(9044)] = FormatearFecha(Valor(empresa, nsj.dltz(9044))),
                [nsj.dltz(9045)] = Despacho.TextoDeObjeto(Valor(empresa, nsj.dltz(9045)), 1) ?? "",
                [nsj.dltz(4661)] = Despacho.TextoDeObjeto(Valor(empresa, nsj.dltz(4661)), 1) ?? "",
                [nsj.dltz(9046)] = Despacho.TextoDeObjeto(Valor(empresa, nsj.dltz(9046)), 1) ?? "",
                [nsj.dltz(9047)] = nsj.dltz(9048),
                [nsj.dltz(9049)] = versionApp,
                [nsj.dltz(9050)] = bases.Select(o => new Dictionary<string, object>
                {
                    [nsj.dltz(8980)] = FormatearGuid(Valor(o, nsj.dltz(8981))),
                    [nsj.dltz(8982)] = Despacho.TextoDeObjeto(Valor(o, nsj.dltz(8983)), 1) ?? "",
                    [nsj.dltz(8984)] = Despacho.TextoDeObjeto(Valor(o, nsj.dltz(8985)), 1) ?? "",
                    [nsj.dltz(8986)] = FormatearBool(Valor(o, nsj.dltz(8987))),
                    [nsj.dltz(8988)] = FormatearBool(Valor(o, nsj.dltz(3333))),
                }).ToList(),
                [nsj.dltz(9051)] = archivosAdd,
            };
            var opcionesJson = new JsonSerializerOptions
            {
                Encoder = Despacho.CodificadorJson(0),
            };
            // UTF8Encoding(false) writes the index without a byte-order mark.
            File.WriteAllText(Path.Combine(tmp, nsj.dltz(9052)),
                JsonSerializer.Serialize(json, opcionesJson),
                new UTF8Encoding(false));

            estado(nsj.dltz(9053) + baseContable + nsj.dltz(4503));
            // Only top-level files of the working folder are added, each under its bare name.
            // Nested .zip files are stored uncompressed; the index and .bak files use Optimal.
            using (var zip = ZipFile.Open(rutaZipAdd, ZipArchiveMode.Create))
                foreach (var ruta in Directory.GetFiles(tmp))
                    zip.CreateEntryFromFile(ruta, Path.GetFileName(ruta),
                            ruta.EndsWith(nsj.dltz(9009), StringComparison.OrdinalIgnoreCase)
                                ? CompressionLevel.NoCompression : CompressionLevel.Optimal);

            // The archive is reopened to confirm that the index and every name recorded in
            // archivosAdd are present. If any is missing, the throw sends control to the cleanup
            // below.
            using (var zip = ZipFile.OpenRead(rutaZipAdd))
            {
                var nombres = new HashSet<string>(zip.Entries.Select(e => e.FullName),
                    StringComparer.OrdinalIgnoreCase);
                if (!nombres.Contains(nsj.dltz(9052)) ||
                    archivosAdd.Any(o => !nombres.Contains((string)o[nsj.dltz(8989)])))
                {
                    throw new Exception(nsj.dltz(9054));
                }
            }

            return new ResultadoResguardo
            {
                BaseContable = baseContable,
                ArchivoBak = rutaBak,
                ArchivoZipAdd = rutaZipAdd,
                BytesBak = new FileInfo(rutaBak).Length,
                BytesZip = new FileInfo(rutaZipAdd).Length,
                Aviso = avisoAdd,
            };
        }
        catch
        {
            // Each delete is guarded on its own, so a failure on the .bak does not stop the .zip
            // removal. The bare throw keeps the original exception.
            try
            {
                if (File.Exists(rutaBak)) File.Delete(rutaBak);
            }
            catch
            {
            }
            try
            {
                if (File.Exists(rutaZipAdd)) File.Delete(rutaZipAdd);
            }
            catch
            {
            }
            throw;
        }
        finally
        {
            try
            {
                if (Directory.Exists(tmp))
                    Directory.Delete(tmp, true);
            }
            catch
            {
            }
        }
    }

    /// <summary>
    /// Files matching the name filter are grouped by a key taken from the name, so files sharing a
    /// key are kept or deleted together. Groups are sorted descending and the first conservar are
    /// kept. Example: keys K3, K2 and K1 with conservar 2 delete only the K1 group. When conservar
    /// is 0 or negative, Skip removes nothing from the list, so every group is deleted. All errors
    /// are swallowed.
    /// </summary>
    internal static void PurgarResguardosAntiguos(string carpeta, string baseContable, int conservar)
    {
        try
        {
            var directorio = new DirectoryInfo(carpeta);
            if (!directorio.Exists)
                return;

            var sobrantes = directorio.GetFiles(baseContable + nsj.dltz(8976))
                .Where(f => Despacho.TextosDistintos(f.Name, baseContable, 3))
                .GroupBy(f => Despacho.RecortarTexto(f.Name, (int)nsh.dltr(32)), StringComparer.OrdinalIgnoreCase)
                .OrderByDescending(g => g.Key, Despacho.ComparadorTextos(1))
                .ToList()
                .Skip(conservar);
            foreach (var grupo in sobrantes)
            {
                foreach (var archivo in grupo)
                {
                    try
                    {
                        archivo.Delete();
                    }
                    catch
                    {
                    }
                }
            }
        }
        catch
        {
        }
    }

    /// <summary>
    /// Runs the backup command for the quoted name with the target path as a parameter, then a
    /// second command on the same path. Both use the same timeout.
    /// </summary>
    private static async Task DescargarBakAsync(
        SqlConnection db, string nombreCitado, string ruta, string nombre)
    {
        await db.ExecuteAsync(
            nsj.dltz(8998) + nombreCitado + nsj.dltz(8999),
            new { Ruta = ruta, Desc = nsj.dltz(9000), Nombre = nombre + nsj.dltz(9001) },
            commandTimeout: (int)nsh.dltr(5388));
        // File.Exists runs on this machine, so the server must write to a path this process can
        // also see. If it cannot, the run fails here.
        if (!File.Exists(ruta))
            throw new Exception(nsj.dltz(9002) + Path.GetFileName(ruta) + nsj.dltz(9003));
        await db.ExecuteAsync(
            nsj.dltz(9004),
            new { Ruta = ruta },
            commandTimeout: (int)nsh.dltr(5388));
    }

    /// <summary>
    /// Linear scan with a case-insensitive key comparison, where the first match wins. DBNull and
    /// absent columns both come back as null.
    /// </summary>
    private static object? Valor(IDictionary<string, object> fila, string col)
    {
        foreach (var kv in fila)
            if (string.Equals(kv.Key, col, StringComparison.OrdinalIgnoreCase))
                return kv.Value is DBNull ? null : kv.Value;
        return null;
    }

    /// <summary>
    /// Divides the byte count by a constant, formats the result with a fixed pattern and culture,
    /// and appends a fixed suffix.
    /// </summary>
    private static string FormatearTamano(long bytes) =>
        (bytes / BitConverter.Int64BitsToDouble(nsh.dltr(5387)))
            .ToString(nsj.dltz(8977), (IFormatProvider)Despacho.CulturaInvariante(0)) + nsj.dltz(8978);

    /// <summary>
    /// Dates use the same format and culture as the index timestamp, null becomes "", and any other
    /// value is converted to text.
    /// </summary>
    private static string FormatearFecha(object? v)
    {
        if (v is DateTime dt) return dt.ToString(nsj.dltz(8979), (IFormatProvider)Despacho.CulturaInvariante(0));
        if (v is null) return "";
        return Despacho.TextoDeObjetoConFormato(v, Despacho.CulturaInvariante(0), 0) ?? "";
    }

    /// <summary>
    /// Guid values and parsable strings, such as "{A1B2...}", are normalized to lowercase
    /// hyphenated form. Anything else is kept as its raw text, or "" for null.
    /// </summary>
    private static string FormatearGuid(object? v)
    {
        if (v is Guid g) return g.ToString();
        if (Guid.TryParse(Despacho.TextoDeObjeto(v, 1), out var g2)) return g2.ToString();
        return Despacho.TextoDeObjeto(v, 1) ?? "";
    }

    /// <summary>
    /// Null becomes "", a bool maps to one of two fixed strings, and other values are converted to
    /// text.
    /// </summary>
    private static string FormatearBool(object? v) => v is null
        ? ""
        : v is bool b
            ? (b ? nsj.dltz(2638) : nsj.dltz(2637))
            : (Despacho.TextoDeObjetoConFormato(v, Despacho.CulturaInvariante(0), 0) ?? "");
}
