/*
 * Shapes the IMSS movements controller's pieces use and that stand nowhere else: the captured
 * movement row (read by PendientesParaArchivoAsync and mapped by AModelo) and the SUA package
 * (the files of the SUA import with the steps, included and skipped movements), and the check of
 * the SUA folder path the user types (ValidarRuta: null when it is usable, else the reason).
 */
namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class MovimientosImssController
{
    private class MovimientoCaptura
    {
        public int Id { get; set; }
        public string TipoMovimiento { get; set; } = "";
        public string RegistroPatronal { get; set; } = "";
        public string Nss { get; set; } = "";
        public string? ApellidoPaterno { get; set; }
        public string? ApellidoMaterno { get; set; }
        public string Nombre { get; set; } = "";
        public string? Curp { get; set; }
        public decimal? Sbc { get; set; }
        public int? TipoTrabajador { get; set; }
        public int? TipoSalario { get; set; }
        public int? Jornada { get; set; }
        public DateTime FechaMovimiento { get; set; }
        public string? Umf { get; set; }
        public string? ClaveTrabajador { get; set; }
        public string? CausaBaja { get; set; }
        public string Guia { get; set; } = "";
    }

    private sealed class MovimientoFilaDb : MovimientoCaptura { }

    private sealed class PaqueteSua
    {
        public int TotalAltas;
        public int TotalMovimientos;
        public List<(string Nombre, string Contenido, bool Ansi)> Archivos { get; } = new();
        public List<string> Omitidos { get; } = new();
        public List<string> Incluidos { get; } = new();
        public List<string> Pasos { get; } = new();
        public bool Vacio => TotalAltas + TotalMovimientos == 0;
        // The names the generating (ArchivosSua) and sending (Pendientes) pieces read the two totals by.
        public int TotalSpu => TotalAltas;
        public int TotalSpa => TotalMovimientos;
        public int Altas => TotalAltas;
        public int Movimientos => TotalMovimientos;
    }

    private static string? ValidarRuta(string ruta, int largoMaximo)
    {
        if (string.IsNullOrWhiteSpace(ruta)) return "La ruta es requerida.";
        if (ruta.Length > largoMaximo) return $"La ruta no puede pasar de {largoMaximo} caracteres.";
        if (ruta.IndexOfAny(Path.GetInvalidPathChars()) >= 0 || ruta.Contains("..")) return "La ruta contiene caracteres no válidos.";
        if (!Path.IsPathRooted(ruta)) return "La ruta debe ser absoluta.";
        return null;
    }
}
