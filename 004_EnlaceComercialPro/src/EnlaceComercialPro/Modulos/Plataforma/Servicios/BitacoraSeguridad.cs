/*
 * Reads the end of a watchdog log kept in the machine-wide application data folder and turns its
 * lines into events through ReglasMonitoreoSeguridad.UltimosEventos. It returns an empty list when the file is missing or
 * when any read or parse step throws.
 */
using System.Runtime.Versioning;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static partial class BitacoraSeguridad
{
    /// <summary>
    /// Tail cap of 2,097,152 bytes; for a 5 MB log only its last 2 MB are read.
    /// </summary>
    private const long MaxLogBytes = 2 * 1024 * 1024;

    private static readonly string RutaWatchdog = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
        "EnlaceWatchdog", "watchdog.log");

    public static List<EventoWatchdog> EventosWatchdog(int max)
    {
        try
        {
            if (File.Exists(RutaWatchdog))
            {
                return ReglasMonitoreoSeguridad.UltimosEventos(LineasCola(RutaWatchdog), max);
            }
        }
        catch
        {
            // bitácora de soporte: nunca debe tumbar la página por una lectura fallida
        }

        return new List<EventoWatchdog>();
    }

    // Lee hasta 2 MB del final: suficiente para los últimos eventos sin cargar el log completo.
    private static List<string> LineasCola(string path)
    {
        var lineas = new List<string>();
        // FileShare.ReadWrite lets another process keep the log open for writing while it is read
        // here.
        using var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
        bool truncado = fs.Length > MaxLogBytes;
        if (truncado)
        {
            // Seeking back from the end usually lands in the middle of a line, which is why the
            // first line read is dropped below.
            fs.Seek(-MaxLogBytes, SeekOrigin.End);
        }

        using var sr = new StreamReader(fs);
        if (truncado)
        {
            sr.ReadLine(); // descarta la línea parcial
        }

        string? linea;
        // Lines are kept in file order, so the newest entries end up last in the list.
        while ((linea = sr.ReadLine()) != null)
        {
            lineas.Add(linea);
        }

        return lineas;
    }
}
