/*
 * CpqRegistroDatos, the register of the payroll sends to CPQ that the FIT import page keeps
 * (ImportFitController.EnviosCpq.cs), written from its calls. The sends are the export files (export.xml /
 * export.dat) kept in the internal sends folder; the register is a JSON list beside them with each
 * send's id, file, date, state and the tables (the XML root's child elements) it carries. The
 * robot that fetches the sends from the network is not in the source: the pending sends are the
 * files of the folder not yet registered.
 */
using System.Text.Json;
using System.Xml;
using System.Xml.Linq;

namespace EnlaceComercialPro.Modulos.Nomina.Datos;

public static class CpqRegistroDatos
{
    private const string FicheroRegistro = "registro.json";
    private static readonly object Candado = new();

    public sealed record Envio(string Id, string Tipo, string Fichero, DateTime Fecha, string Estado, List<string> Tablas);

    /// <summary>Carpeta interna de envíos (se crea si falta).</summary>
    public static string DirEnviosInternos()
    {
        var dir = Path.Combine(AppContext.BaseDirectory, "App_Data", "EnviosCpq");
        Directory.CreateDirectory(dir);
        return dir;
    }

    /// <summary>Registra como pendientes los ficheros de envío de la carpeta que aún no están en el registro.</summary>
    public static void PrepararPendientes()
    {
        var dir = DirEnviosInternos();
        var registrados = Leer(dir).Select(e => e.Fichero).ToHashSet(StringComparer.OrdinalIgnoreCase);
        foreach (var f in Directory.EnumerateFiles(dir))
        {
            var ext = Path.GetExtension(f).ToLowerInvariant();
            if ((ext == ".xml" || ext == ".dat") && !registrados.Contains(Path.GetFileName(f)))
                RegistrarDeFichero(f, out _);
        }
    }

    /// <summary>Registra un envío; null si quedó registrado, si no el motivo del rechazo (y su detalle).</summary>
    public static string? RegistrarDeFichero(string ruta, out string detalle)
    {
        XDocument doc;
        try { doc = XDocument.Load(ruta); }
        catch (Exception ex) when (ex is XmlException or IOException)
        {
            detalle = ex.Message;
            return "El fichero no es un envio CPQ: no es un XML legible.";
        }
        var tablas = doc.Root?.Elements().Select(e => e.Name.LocalName).Distinct().ToList() ?? new();
        if (tablas.Count == 0)
        {
            detalle = "El XML no trae tablas.";
            return "El envio CPQ esta vacio.";
        }
        var envio = new Envio(Path.GetFileNameWithoutExtension(ruta), Path.GetExtension(ruta).TrimStart('.').ToLowerInvariant(),
            Path.GetFileName(ruta), File.GetLastWriteTime(ruta), "Pendiente", tablas);
        lock (Candado)
        {
            var dir = Path.GetDirectoryName(ruta)!;
            var lista = Leer(dir).Where(e => e.Id != envio.Id || e.Tipo != envio.Tipo).Append(envio).ToList();
            File.WriteAllText(Path.Combine(dir, FicheroRegistro), JsonSerializer.Serialize(lista));
        }
        detalle = $"{tablas.Count} tablas: {string.Join(", ", tablas)}";
        return null;
    }

    /// <summary>Los últimos n envíos registrados, del más reciente al más antiguo.</summary>
    public static List<Envio> LeerHistorial(int n) => Leer(DirEnviosInternos()).OrderByDescending(e => e.Fecha).Take(n).ToList();

    /// <summary>Tablas FIT que traen los envíos registrados.</summary>
    public static List<string> LeerTablasFit() =>
        Leer(DirEnviosInternos()).SelectMany(e => e.Tablas).Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(t => t).ToList();

    /// <summary>Ruta y nombre del fichero conservado de un envío; false si no se conserva.</summary>
    public static bool AbrirFicheroEnvio(string? id, string? tipo, out string? ruta, out string? nombre)
    {
        var dir = DirEnviosInternos();
        var envio = Leer(dir).FirstOrDefault(e => e.Id == id && (string.IsNullOrEmpty(tipo) || string.Equals(e.Tipo, tipo, StringComparison.OrdinalIgnoreCase)));
        ruta = envio == null ? null : Path.Combine(dir, envio.Fichero);
        nombre = envio?.Fichero;
        return ruta != null && File.Exists(ruta);
    }

    private static List<Envio> Leer(string dir)
    {
        var f = Path.Combine(dir, FicheroRegistro);
        lock (Candado)
            return File.Exists(f) ? JsonSerializer.Deserialize<List<Envio>>(File.ReadAllText(f)) ?? new() : new();
    }
}
