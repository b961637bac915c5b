namespace EnlaceComercialPro.Services;

/// <summary>El archivo de ajustes por equipo (appsettings.local.json).</summary>
public static class ConfiguracionLocal
{
    private const string Nombre = "appsettings.local.json";

    /// <summary>Crea la carpeta y un archivo vacio ("{}") si aun no existen.</summary>
    public static void CrearSiFalta(string ruta)
    {
        try
        {
            Directory.CreateDirectory(Path.GetDirectoryName(ruta)!);
            if (File.Exists(ruta)) return;
            // Written beside it and moved in, so a host starting at the same time never reads a half-written file.
            var temporal = ruta + "." + Guid.NewGuid().ToString("N") + ".tmp";
            File.WriteAllText(temporal, "{}");
            try { File.Move(temporal, ruta); } catch (IOException) { File.Delete(temporal); }
        }
        catch (Exception ex) { Console.WriteLine($"[CONFIG] {ruta}: {ex.Message}"); }
    }

    /// <summary>Un archivo vacio o ilegible se reemplaza por "{}" para que la configuracion cargue.</summary>
    public static void Migrar(string ruta)
    {
        try
        {
            if (!File.Exists(ruta)) return;
            var texto = File.ReadAllText(ruta);
            try { System.Text.Json.JsonDocument.Parse(string.IsNullOrWhiteSpace(texto) ? "x" : texto).Dispose(); }
            catch (System.Text.Json.JsonException) { File.WriteAllText(ruta, "{}"); }
        }
        catch (Exception ex) { Console.WriteLine($"[CONFIG] {ruta}: {ex.Message}"); }
    }

    /// <summary>Copia el appsettings.local.json que venga junto al ejecutable si el del equipo esta vacio.</summary>
    public static void ImportarDesde(string carpeta)
    {
        try
        {
            var origen = Path.Combine(carpeta, Nombre);
            var destino = EnlaceConstantes.RutaAppSettingsLocal();
            if (!File.Exists(origen) || string.Equals(Path.GetFullPath(origen), Path.GetFullPath(destino))) return;
            if (!File.Exists(destino) || File.ReadAllText(destino).Trim() is "" or "{}")
                File.Copy(origen, destino, true);
        }
        catch (Exception ex) { Console.WriteLine($"[CONFIG] {carpeta}: {ex.Message}"); }
    }
}
