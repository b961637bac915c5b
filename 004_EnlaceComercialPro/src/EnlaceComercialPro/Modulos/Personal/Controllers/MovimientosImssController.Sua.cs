/*
 * Members the SUA-package pieces of the IMSS movements controller (PaqueteSua, ArchivosSua, Pendientes) call,
 * written from those callers: the fixed names of the SUA import files (chosen: the names are not in
 * the source), their encoding (ANSI as Latin-1 for the SUA files, UTF-8 for the readme), the package
 * step (GenerarPaqueteSuaAsync), the SUA folder and its check, a movement's history, and the row
 * shapes the movements tray (Item) and the package (MovimientoSua) read.
 */
using System.Text;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class MovimientosImssController
{
    /// <summary>Asegurados, datos afiliatorios, movimientos y el léeme, en ese orden.</summary>
    private static readonly string[] ArchivosSuaFijos = { "ASEGURADOS.TXT", "AFILIATORIOS.TXT", "MOVIMIENTOS.TXT", "LEEME.TXT" };

    private static Encoding CodificacionSua(bool ansi) => ansi ? Encoding.Latin1 : new UTF8Encoding(false);

    private static Task<PaqueteSua> ArmarPaqueteSuaAsync(SqlConnection db, SuaDatos sua, bool soloEnviadosIdse) =>
        GenerarPaqueteSuaAsync(db, sua, soloEnviadosIdse);

    private static Task<string> SuaRutaAsync(SqlConnection db) => MovimientosImssService.RutaSuaAsync(db);

    /// <summary>Null si la carpeta del SUA sirve para escribir el envío; si no, el motivo.</summary>
    private static string? ErrorFmt(string ruta) => ValidarRuta(ruta, 260);

    private static async Task<List<MovimientoCaptura>> PerfilHistorialAsync(SqlConnection db, int id) =>
        (await MovimientosImssDatos.HistorialAsync<MovimientoCaptura>(db, id)).ToList();

    private sealed class MovimientoSua : MovimientoCaptura
    {
        public string? Rfc { get; set; }
        public string? CodigoPostal { get; set; }
        public string? Ocupacion { get; set; }
    }

    private sealed class Item
    {
        public int Id { get; set; }
        public string? Nombre { get; set; }
        public string? ApPaterno { get; set; }
        public string? ApMaterno { get; set; }
        public string? NSS { get; set; }
        public string? SAR { get; set; }
        public string? CURP { get; set; }
        public string? RFC { get; set; }
        public string? NumEmpleado { get; set; }
        public decimal? Sueldo { get; set; }
        public string? Modalidad { get; set; }
        public string? Cliente { get; set; }
        public string? Estatus { get; set; }
        public DateTime? FInicioRelLab { get; set; }
        public byte[]? Timestamp { get; set; }

        /// <summary>Pendiente y con inicio de la relación laboral ya cumplido (o sin fecha).</summary>
        public bool GenerarMovimiento(DateTime hoy) =>
            string.Equals(Estatus, "Pendiente", StringComparison.OrdinalIgnoreCase)
            && (FInicioRelLab is null || FInicioRelLab.Value.Date <= hoy.Date);
    }
}
