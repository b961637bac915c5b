/*
 * Cross-checks the wage-change, registration and termination movements in the contribution
 * software data against the receipts for transmitted movements, and against a list of movements
 * already sent, filling one result object. Cruzar builds a name lookup, takes the earliest date
 * among live receipts (not rejected and dated), and classifies each SUA movement from that date on
 * as a match, pending receipt, automatic minimum-wage update or not presented. It then lists
 * receipts with no SUA movement, sent items absent from SUA, and rejections with whether a later
 * live receipt resolved them. It ends with staleness warnings for UMA and INPC. Nothing is kept
 * between calls.
 */

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Cruce de lo enviado por IDSE contra lo capturado en el SUA. No se "marca" nada: el cruce siempre vuelve a hacerse sobre ambos lados.
/// </summary>
public static class SuaCruce
{
    /// <summary>
    /// Only these SUA movement types take part in any comparison; every other TipoSua is ignored.
    /// </summary>
    private static readonly HashSet<string> TiposImss = ["21", "22", "23", "24"];

    /// <param name="enviados">Movimientos ya transmitidos por IDSE (el expediente vivo de ImssMovimiento).
    /// Sirven para distinguir "no lo transmití" de "ya lo transmití pero todavía no toca su constancia".</param>
    public static CruceSuaResultado Cruzar(SuaDatos sua, IReadOnlyList<MovimientoConstancia> constancias,
        DateTime hoy, IReadOnlyList<MovimientoEnviado>? enviados = null)
    {
        enviados ??= [];
        // Counts every active insured person, independent of the comparison window.
        var r = new CruceSuaResultado { ActivosSua = sua.Asegurados.Count(a => a.Activo) };

        // Repeated NSS entries keep the first entry's name; a blank middle part leaves a double
        // space, which becomes a single one.
        var nombres = sua.Asegurados.GroupBy(a => a.Nss).ToDictionary(
            g => g.Key, g => $"{g.First().ApellidoPaterno} {g.First().ApellidoMaterno} {g.First().Nombre}".Replace("  ", " ").Trim());
        // Prefers the SUA name, then the alternative given by the caller, then an empty string.
        string Nombre(string nss, string? alt = null) => nombres.TryGetValue(nss, out var n) ? n : alt ?? "";

        // Las constancias ya rechazadas se tratan aparte (resueltas al reexpedir), no entran al cruce.
        var vivas = constancias.Where(c => !c.Rechazado && c.Fecha.HasValue).ToList();
        // DefaultIfEmpty yields DateTime.MinValue when no live receipt exists. The next line turns
        // that into null, which skips the whole windowed comparison.
        r.Desde = vivas.Select(c => c.Fecha!.Value.Date).DefaultIfEmpty().Min();
        if (vivas.Count == 0) r.Desde = null;

        var movimientosSua = sua.Movimientos.Where(m => TiposImss.Contains(m.TipoSua)).ToList();
        if (r.Desde is { } desde)
        {
            // Earlier movements are left out because no live receipt could cover them.
            foreach (var m in movimientosSua.Where(m => m.Fecha.Date >= desde))
            {
                r.Comparados++;
                // A match needs the same NSS, IDSE type and calendar day. Time of day is ignored.
                if (vivas.Any(c => c.Nss == m.Nss && c.Tipo == m.TipoIdse && c.Fecha!.Value.Date == m.Fecha.Date)) { r.Coinciden++; continue; }
                // The first matching sent record supplies the lot and the fallback name.
                var yaEnviado = enviados.FirstOrDefault(e => e.Nss == m.Nss && e.Tipo == m.TipoIdse && e.Fecha.Date == m.Fecha.Date);
                if (yaEnviado != null)
                {
                    // Ya lo mandé a IDSE y todavía no llega su constancia.
                    r.PendientesConfirmar.Add(new() { Nss = m.Nss, Nombre = Nombre(m.Nss, yaEnviado.Nombre), Tipo = m.TipoIdse,
                        Fecha = m.Fecha, Lote = yaEnviado.Lote,
                        Detalle = $"Ya transmitido a IDSE (lote {yaEnviado.Lote}" + (yaEnviado.Enviado is { } e2 ? $" el {e2:yyyy-MM-dd}" : "") + "). Espera su constancia; no es un descuido del SUA." });
                }
                else if (EsActualizacionSalarioMinimo(m))
                {
                    // El sistema actualiza el salario al mínimo solo y el IDSE lo registra en automático: falta en el SUA pero no es error.
                    r.Coinciden++;
                    // Counted in Coinciden as well, so these movements appear in both tallies.
                    r.AutomaticasSalarioMinimo.Add(new() { Nss = m.Nss, Nombre = Nombre(m.Nss), Tipo = m.TipoIdse, Fecha = m.Fecha,
                        Detalle = $"Actualización de salario por mínimo ({m.Salario:N2}); la registra el sistema en automático." });
                }
                else
                    // Tampoco lo había transmitido a IDSE.
                    r.SinPresentar.Add(new() { Nss = m.Nss, Nombre = Nombre(m.Nss), Tipo = m.TipoIdse, Fecha = m.Fecha,
                        VencePlazo = DispmagFormato.VencePlazo(m.Fecha),
                        Detalle = constancias.Where(c => c.Nss == m.Nss).OrderByDescending(c => c.Recepcion).FirstOrDefault() is { } otro
                            ? $"Mismo trabajador con {otro.Tipo}" + (otro.Fecha is { } f ? $" el {f:yyyy-MM-dd}" : "") + (otro.Rechazado ? " (rechazada)" : "") + " y este movimiento no aparece en el SUA."
                            : "No aparece en el SUA; el IMSS no lo tiene y no emitirá su NSS." });
            }
            // Keys use the day only and cover every filtered SUA movement, not just those in the
            // window.
            var claves = movimientosSua.Select(m => $"{m.Nss}|{m.TipoIdse}|{m.Fecha:yyyy-MM-dd}").ToHashSet();
            // Live receipts whose NSS, type and day have no SUA movement are listed as present
            // only on the IMSS side.
            foreach (var c in vivas.Where(c => c.Fecha!.Value.Date >= desde && !claves.Contains($"{c.Nss}|{c.Tipo}|{c.Fecha!.Value:yyyy-MM-dd}")))
                r.SoloImss.Add(new() { Nss = c.Nss, Nombre = Nombre(c.Nss), Tipo = c.Tipo, Fecha = c.Fecha, Lote = c.Lote,
                    Detalle = "IMSS dio de alta/baja y el SUA no lo captura (baja o reexpedición de lote). Conviene capturarla para que coincida." });
        }

        // Runs even when Desde is null, and checks every sent record whatever its date.
        var clavesSua = movimientosSua.Select(m => $"{m.Nss}|{m.TipoIdse}|{m.Fecha:yyyy-MM-dd}").ToHashSet();
        foreach (var e in enviados.Where(e => !clavesSua.Contains($"{e.Nss}|{e.Tipo}|{e.Fecha:yyyy-MM-dd}")))
            r.EnviadosFaltaSua.Add(new() { Nss = e.Nss, Nombre = Nombre(e.Nss, e.Nombre), Tipo = e.Tipo, Fecha = e.Fecha, Lote = e.Lote,
                Detalle = $"Ya transmitido a IDSE (lote {e.Lote}) y el IMSS lo rechazó, pero el SUA no lo tiene. Se declara en automático con el sueldo de su cuota: DIIEDIBM." });

        foreach (var c in constancias.Where(c => c.Rechazado))
        {
            // A missing reception time counts as DateTime.MinValue. So a rejection without a time
            // is resolved by any live receipt of the same NSS and type, and a live receipt without
            // a time resolves only such a rejection. The ten-minute allowance lets a resubmission
            // received just before the rejection count as its resolution.
            var resuelto = vivas.Any(o => o.Nss == c.Nss && o.Tipo == c.Tipo && (o.Recepcion ?? DateTime.MinValue) >= (c.Recepcion?.AddMinutes(-10) ?? DateTime.MinValue));
            r.Rechazados.Add(new() { Nss = c.Nss, Nombre = Nombre(c.Nss), Tipo = c.Tipo, Lote = c.Lote, Detalle = c.Error, Resuelto = resuelto, Fecha = c.Recepcion });
        }

        // A missing UMA date always warns. Otherwise a warning appears only from February on, and
        // only if the UMA year is before the current year, so in January an older UMA passes.
        if (sua.UmaDesde is null || (hoy.Month >= 2 && sua.UmaDesde.Value.Year < hoy.Year))
            r.Avisos.Add($"La UMA del SUA es {sua.UmaDesde?.Year.ToString() ?? "anterior"} (${sua.Uma:N2}): cambió el 1 de febrero, capturala al día.");
        // A value that is not an integer produces no INPC warning.
        if (int.TryParse(sua.InpcUltimo, out var yyyymm))
        {
            // The value is read as yyyymm: year is value / 100 and month is value % 100. The month
            // is clamped to 1–12, so a month part of 00 becomes January.
            var inpc = new DateTime(yyyymm / 100, Math.Clamp(yyyymm % 100, 1, 12), 1);
            // Warns when the INPC month is later than two months before the current month. In May
            // the limit is March, so April warns and March does not.
            if (inpc > new DateTime(hoy.Year, hoy.Month, 1).AddMonths(-2))
                r.Avisos.Add($"El INPC del SUA es de {inpc:MMMM yyyy}: el mensual se publica con desfase, no se puede capturar a la fecha.");
        }
        return r;
    }

    /// <summary>
    /// Type 23 dated January first is treated as an automatic update, never as missing.
    /// </summary>
    public static bool EsActualizacionSalarioMinimo(SuaMovimiento m)
        => m.TipoSua == "23" && m.Fecha.Month == 1 && m.Fecha.Day == 1;
}

/// <summary>
/// Plain data holder for a new worker's registration fields; strings default to empty and
/// TipoTrabajador to 1.
/// </summary>
public sealed class SuaTrabajadorNuevo
{
    public string RegistroPatronal { get; set; } = "";
    public string Nss { get; set; } = "";
    public string Rfc { get; set; } = "";
    public string Curp { get; set; } = "";
    public string ApellidoPaterno { get; set; } = "";
    public string ApellidoMaterno { get; set; } = "";
    public string Nombre { get; set; } = "";
    public int TipoTrabajador { get; set; } = 1;
    public int Jornada { get; set; }
    public DateTime FechaAlta { get; set; }
    public decimal Sdi { get; set; }
    /// <summary>Clave del lugar de trabajo.</summary>
    public string ClaveUbicacion { get; set; } = "";
    public string CodigoPostal { get; set; } = "";
    public string Umf { get; set; } = "";
    public string Ocupacion { get; set; } = "";
    public int TipoSalario { get; set; }
}
