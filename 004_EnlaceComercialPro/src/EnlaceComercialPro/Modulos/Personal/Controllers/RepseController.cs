/*
 * The REPSE helpers AccesoModulos calls on RepseController, written from those calls; the controller's own
 * actions and routes are not in the source and are not written here. Cuatrimestre gives a four-month
 * REPSE/SISUB period (January-April, May-August, September-December) with the day its filing opens and the
 * 17th of the following month as its deadline. ParsearTablaFolios reads a folio list pasted from the
 * SISUB portal (tab, semicolon or wide-space separated columns) and AplicarFoliosAsync writes it to
 * SisubImportacionesN04 through SisubDatos in one transaction.
 */
using System.Data;
using System.Globalization;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Personal.Datos;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class RepseController : ControllerBase
{
    internal static (DateTime Inicio, DateTime Fin, DateTime Apertura, DateTime Limite) Cuatrimestre(int anio, int numero)
    {
        if (numero < 1 || numero > 3) throw new ArgumentOutOfRangeException(nameof(numero), "El cuatrimestre va de 1 a 3.");
        var inicio = new DateTime(anio, 4 * numero - 3, 1);
        var apertura = inicio.AddMonths(4);
        return (inicio, apertura.AddDays(-1), apertura, apertura.AddDays(16));
    }

    private static readonly string[] FormatosFecha =
        ["dd/MM/yyyy", "d/M/yyyy", "dd/MM/yyyy HH:mm", "dd/MM/yyyy HH:mm:ss", "d/M/yyyy H:mm", "d/M/yyyy H:mm:ss",
         "yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss"];
    private static readonly Regex Separadores = new(@"\t|;|\s{2,}");
    private static readonly Regex Anio = new(@"^20\d\d$");
    private static readonly Regex Folio = new(@"^[A-Za-z0-9-]{6,}$");

    /// <summary>
    /// Each line with a folio, a date, a year and a four-month period gives one row
    /// (Anio, Cuatrimestre, Folio, Fecha, Tipo, Estado); other non-blank lines (headers, totals) are
    /// counted as ignored. A missing type reads as "Normal" and a missing status as "Terminado". A folio
    /// listed twice keeps its last line and sets the third value.
    /// </summary>
    internal static (List<(int, int, string, DateTime, string, string)> Filas, int Ignoradas, bool Repetidos) ParsearTablaFolios(string texto)
    {
        var filas = new List<(int, int, string, DateTime, string, string)>();
        int ignoradas = 0;
        bool repetidos = false;
        foreach (var linea in (texto ?? "").Split('\n'))
        {
            if (string.IsNullOrWhiteSpace(linea)) continue;
            int? anio = null, cuat = null;
            DateTime? fecha = null;
            string? folio = null, tipo = null, estado = null;
            foreach (var bruta in Separadores.Split(linea.Trim()))
            {
                var celda = bruta.Trim();
                if (celda.Length == 0) continue;
                var baja = Plano(celda);
                if (fecha is null && DateTime.TryParseExact(celda, FormatosFecha, CultureInfo.InvariantCulture, DateTimeStyles.None, out var f)) fecha = f;
                else if (anio is null && Anio.IsMatch(celda)) anio = int.Parse(celda, CultureInfo.InvariantCulture);
                else if (cuat is null && CuatrimestreDe(baja) is int c) cuat = c;
                else if (tipo is null && (baja.Contains("normal") || baja.Contains("complementaria") || baja.Contains("sin actividad"))) tipo = celda;
                else if (estado is null && (baja.Contains("terminad") || baja.Contains("pendiente") || baja.Contains("proceso")
                         || baja.Contains("rechazad") || baja.Contains("cancelad") || baja.Contains("aceptad"))) estado = celda;
                else if (folio is null && Folio.IsMatch(celda) && celda.Count(char.IsDigit) >= 4) folio = celda.ToUpperInvariant();
            }
            if (folio is null || fecha is null || anio is null || cuat is null) { ignoradas++; continue; }
            int previa = filas.FindIndex(x => x.Item3 == folio);
            if (previa >= 0) { filas.RemoveAt(previa); repetidos = true; }
            filas.Add((anio.Value, cuat.Value, folio, fecha.Value, tipo ?? "Normal", estado ?? "Terminado"));
        }
        return (filas, ignoradas, repetidos);
    }

    private static string Plano(string s) =>
        s.ToLowerInvariant().Replace('á', 'a').Replace('é', 'e').Replace('í', 'i').Replace('ó', 'o').Replace('ú', 'u');

    private static readonly Regex CuatrimestreAnio = new(@"^([1-3])\s*[-/]\s*20\d\d$");

    private static int? CuatrimestreDe(string baja)
    {
        if (baja is "1" or "2" or "3") return baja[0] - '0';
        if (CuatrimestreAnio.Match(baja) is { Success: true } m) return m.Groups[1].Value[0] - '0';
        bool cuatrimestre = baja.Contains("cuatrimestre");
        if ((cuatrimestre && (baja.StartsWith('1') || baja.Contains("primer"))) || (baja.StartsWith("enero") && baja.Contains("abril"))) return 1;
        if ((cuatrimestre && (baja.StartsWith('2') || baja.Contains("segundo"))) || (baja.StartsWith("mayo") && baja.Contains("agosto"))) return 2;
        if ((cuatrimestre && (baja.StartsWith('3') || baja.Contains("tercer"))) || (baja.StartsWith("septiembre") && baja.Contains("diciembre"))) return 3;
        return null;
    }

    /// <summary>
    /// Writes the parsed folios in one transaction: a new folio is inserted, a known one whose type or
    /// date differs is updated, and one that already matches is left as it is. Any database error rolls
    /// everything back and comes back as the only message, with all three counts at 0.
    /// </summary>
    internal static async Task<(int Nuevos, int Actualizados, int SinCambio, List<string> Mensajes)> AplicarFoliosAsync(
        SqlConnection cn, List<(int, int, string, DateTime, string, string)> folios, string usuario)
    {
        int nuevos = 0, actualizados = 0, sinCambio = 0;
        var mensajes = new List<string>();
        if (cn.State != ConnectionState.Open) await cn.OpenAsync();
        await using var tx = (SqlTransaction)await cn.BeginTransactionAsync();
        try
        {
            foreach (var (anio, cuat, folio, fecha, tipo, estado) in folios)
            {
                var previo = await SisubDatos.PorFolioAsync(cn, tx, folio);
                if (previo.Id == 0)
                {
                    bool sinActividad = Plano(tipo).Contains("sin actividad");
                    await SisubDatos.InsertarPegadoAsync(cn, tx, anio, cuat, folio, tipo, sinActividad, fecha, estado, usuario);
                    nuevos++;
                }
                else if (string.Equals(previo.Tipo, tipo, StringComparison.OrdinalIgnoreCase) && previo.Fecha == fecha)
                {
                    sinCambio++;
                }
                else
                {
                    await SisubDatos.ActualizarPegadoAsync(cn, tx, previo.Id, anio, cuat, tipo, fecha, estado, usuario);
                    actualizados++;
                    mensajes.Add($"Folio {folio}: actualizado ({previo.Tipo} {previo.Fecha:dd/MM/yyyy} → {tipo} {fecha:dd/MM/yyyy}).");
                }
            }
            await tx.CommitAsync();
            return (nuevos, actualizados, sinCambio, mensajes);
        }
        catch (SqlException ex)
        {
            await tx.RollbackAsync();
            return (0, 0, 0, [$"No se aplicaron los folios: {ex.Message}"]);
        }
    }
}
