/*
 * Matches a trip's expenses against received CFDIs and records the links. ConciliarViajeAsync
 * first reads the trip, its expenses, the tenant RFC and the UUIDs already in use over the main
 * connection. It then opens a second connection built from SplitComercial to get an access token
 * and the candidate CFDIs, scores the candidates in memory, and writes the confirmed links back
 * over the main connection. ConciliarGastoPorUuidAsync takes the same three steps for one expense
 * and one UUID, and DesconciliarGastoAsync clears a link. DesglosarIva, Tolerancia and Recortar
 * serve both linking paths, so changing them affects both.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

// Conciliación viaje↔CFDI de gasto. Cruza los gastos capturados en el viaje
// contra los CFDI recibidos y vincula el CFDI con `TmsGasto.UuidCFDI`.
//
// Un gasto sin UUID solo recibe una propuesta: importe dentro de tolerancia,
// RFC del emisor si el gasto lo trae, y la fecha más cercana. Se vincula
// cuando el usuario la confirma con "gastoId|uuid". Un gasto que ya trae UUID
// se vuelve a vincular si ese CFDI aparece entre los recibidos. Un UUID ya
// usado, o reservado para otro gasto, no se ofrece dos veces.
public sealed class TmsConciliacionService : ITmsConciliacionService
{
    /// <summary>
    /// Upper bound for amounts: a subtotal above it leaves the tax split null, and a single-UUID
    /// link is refused when the CFDI total exceeds it.
    /// </summary>
    private const decimal ImporteMaximo = 10000000m;
    /// <summary>
    /// Maximum length kept for the UUID and for the series-plus-folio text before they are written.
    /// </summary>
    private const int MaxUuidFolio = 50;
    /// <summary>
    /// Maximum length kept for the issuer RFC before it is written.
    /// </summary>
    private const int MaxRfc = 20;
    /// <summary>
    /// A token counts as valid only when it starts with this prefix.
    /// </summary>
    private const string PrefijoToken = "PREFIJO_TOKEN";
    /// <summary>
    /// Prefix of the note stored with each link; the full UUID is appended to it.
    /// </summary>
    private const string NotaVinculo = "Conciliado con CFDI ";

    /// <summary>
    /// Supplies the main connection string; the CFDI connection string is derived from it by
    /// SplitComercial.
    /// </summary>
    private readonly IConnectionStringAccessor _cs;
    private readonly ILogger<TmsConciliacionService> _log;

    public TmsConciliacionService(IConnectionStringAccessor cs, ILogger<TmsConciliacionService> log)
    {
        _cs = cs; _log = log;
    }

    /// <summary>
    /// Separa un CFDI en subtotal e IVA (Total − Subtotal). Devuelve nulls
    /// cuando el Subtotal falta o no es congruente con el Total, para que
    /// las columnas queden null en BD.
    /// </summary>
    internal static (decimal? subtotal, decimal? iva) DesglosarIva(decimal total, decimal? subtotal)
    {
        // The accepted range is 0 < subtotal ≤ total + 1.00 and subtotal ≤ ImporteMaximo; anything
        // else yields (null, null). Example: total 116.00 with subtotal 100.00 gives (100.00,
        // 16.00).
        if (subtotal == null) return (null, null);
        if (subtotal.Value <= decimal.Zero) return (null, null);
        if (subtotal.Value > total + 1.00m) return (null, null);
        if (subtotal.Value > ImporteMaximo) return (null, null);
        // AwayFromZero moves a midpoint away from zero, so 100.005 becomes 100.01. IVA is taken
        // from the rounded subtotal, so the two parts add back to the total rounded to cents.
        var sub = Math.Round(subtotal.Value, 2, MidpointRounding.AwayFromZero);
        var iva = Math.Round(total - sub, 2, MidpointRounding.AwayFromZero);
        return (sub, iva);
    }

    private static bool TokenValido(string? s)
    {
        // Null, empty and whitespace-only tokens are rejected before the prefix check.
        if (string.IsNullOrWhiteSpace(s)) return false;
        return s.StartsWith(PrefijoToken);
    }

    private static string SplitComercial(string comercial)
    {
        // Both linking paths open their CFDI lookup connection with the string returned here,
        // while expense reads and writes use the original string.
        return EnlaceConnHelper.SplitComercial(comercial);
    }

    /// <summary>
    /// The tolerance is 2% of the absolute amount rounded to cents, never below 1.00. Example:
    /// 1000.00 gives 20.00, while 30.00 gives 0.60, which is raised to 1.00.
    /// </summary>
    private static decimal Tolerancia(decimal importe) =>
        Math.Max(1.00m, Math.Round(Math.Abs(importe) * 0.02m, 2));

    /// <summary>
    /// Cuts a string to at most max characters; null and shorter strings come back unchanged.
    /// </summary>
    private static string? Recortar(string? s, int max) =>
        s == null || s.Length <= max ? s : s.Substring(0, max);

    // ── conciliar ─────────────────────────────────────────────────
    public async Task<TmsConciliacionResultado> ConciliarViajeAsync(
        int viajeId, IReadOnlyCollection<string>? confirmar = null)
    {
        // Maps each expense id to its confirmed UUID, trimmed and upper-cased, so "12|abc" stores
        // 12 → "ABC". A token is skipped if it lacks exactly one separator, has a non-numeric or
        // non-positive id, or has a blank UUID. A later token for the same id overwrites an
        // earlier one.
        var aceptacionMap = new Dictionary<int, string>();
        foreach (var tok in confirmar ?? Array.Empty<string>())
        {
            var parts = (tok ?? "").Split('|');
            if (parts.Length == 2 && int.TryParse(parts[0], out var gid) && gid > 0 && parts[1].Trim().Length > 0)
                aceptacionMap[gid] = parts[1].Trim().ToUpperInvariant();
        }

        TmsConciliacionResultado resultado = new TmsConciliacionResultado();
        var comercial = _cs.GetConexionIBC();
        try
        {
            TmsViaje? viaje;
            List<TmsGastoPorConciliar> gastos;
            string rfcMio;
            List<string> yaUsados;
            await using (var cn = new Microsoft.Data.SqlClient.SqlConnection(comercial))
            {
                viaje = await cn.GetViajeAsync(viajeId);
                if (viaje == null) { resultado.Ok = false; resultado.Aviso = "No se encontró el viaje."; return resultado; }

                gastos = await cn.GetGastosDeViajeAsync(viajeId);
                rfcMio = await cn.GetRfcTenantAsync();
                // UUIDs that are already linked; they seed the used set so that no CFDI is linked
                // or proposed twice.
                yaUsados = await cn.UuidsYaUsadosAsync();
            }

            resultado.Total = gastos.Count;
            // An empty expense list is reported only as a notice; unlike the other early exits, Ok
            // is not set to false here.
            if (gastos.Count == 0) { resultado.Aviso = "El viaje no tiene gastos por conciliar."; return resultado; }

            // The tenant RFC is needed both to fetch the token and to filter the received CFDIs.
            if (string.IsNullOrWhiteSpace(rfcMio)) { resultado.Ok = false; resultado.Aviso = "No hay RFC configurado para la empresa."; return resultado; }

            // The collected dates matter only when the trip has no date of its own; creation
            // timestamps are cut to the day.
            var fechas = new List<DateTime>();
            if (viaje.Fecha != null) fechas.Add(viaje.Fecha.Value);
            foreach (var g in gastos)
            {
                if (g.Fecha != null) fechas.Add(g.Fecha.Value);
                if (g.CreatedAt != null) fechas.Add(g.CreatedAt.Value.Date);
            }
            DateTime fIni, fFin;
            // Search window: with a trip date D it runs from D−4 to D+30 days. Without one, it
            // runs from the earliest collected date minus 15 to the latest plus 5. With no dates
            // at all, it covers the 180 days ending three days after today.
            if (viaje.Fecha != null)
            {
                fIni = viaje.Fecha.Value.Date.AddDays(-4);
                fFin = viaje.Fecha.Value.Date.AddDays(30);
            }
            else if (fechas.Count > 0)
            {
                fIni = fechas.Min().Date.AddDays(-15);
                fFin = fechas.Max().Date.AddDays(5);
            }
            else
            {
                var hoy = DateTime.Now.Date;
                fFin = hoy.AddDays(3);
                fIni = fFin.AddDays(-180);
            }
            // Reference date passed to the range query: the trip date, or else the window's
            // midpoint, so a 20-day window gives its start plus 10 days.
            DateTime fRef = viaje.Fecha != null
                ? viaje.Fecha.Value.Date
                : fIni.AddDays((fFin - fIni).TotalDays / 2.0);

            // Expenses that already carry a UUID are only rechecked by exact UUID; the rest go
            // through the amount search.
            var conUuid = gastos.Where(g => !string.IsNullOrWhiteSpace(g.UuidCFDI)).ToList();
            var porBuscar = gastos.Where(g => string.IsNullOrWhiteSpace(g.UuidCFDI)).ToList();
            var uuidsConocidos = conUuid
                .Select(g => g.UuidCFDI!.Trim().ToUpperInvariant())
                .Distinct().ToArray();

            // One amount envelope covers every unlinked expense plus its tolerance, so a single
            // query serves them all. Example: expenses of 30.00 and 1000.00 give 29.00 to 1020.00.
            // Each expense's own tolerance is applied again in the loop.
            decimal impMin = porBuscar.Count == 0
                ? 0m
                : porBuscar.Min(g => g.Importe - Tolerancia(g.Importe));
            decimal impMax = porBuscar.Count == 0
                ? 0m
                : porBuscar.Max(g => g.Importe + Tolerancia(g.Importe));

            List<TmsCfdiCandidato> candidatosPorFecha = new();
            List<TmsCfdiCandidato> candidatosPorUuid = new();
            await using (var cn = new Microsoft.Data.SqlClient.SqlConnection(SplitComercial(comercial)))
            {
                await cn.OpenAsync();
                var token = await cn.GetTokenAsync(rfcMio);
                // Without a valid token the run stops before any CFDI is fetched and nothing is
                // written.
                if (!TokenValido(token))
                {
                    resultado.Ok = false;
                    resultado.Aviso = "No hay acceso vigente a los CFDI recibidos del RFC " + rfcMio + ".";
                    return resultado;
                }
                // Each query runs only when some expense needs it; otherwise its list stays empty.
                if (porBuscar.Count > 0)
                {
                    candidatosPorFecha = await cn.RecibidosEnRangoAsync(
                        token, rfcMio, fIni, fFin, impMin, impMax, fRef);
                }
                if (uuidsConocidos.Length > 0)
                {
                    candidatosPorUuid = await cn.RecibidosPorUuidsAsync(token, rfcMio, uuidsConocidos);
                }
            }

            // Both sets ignore case. usados grows as the loop assigns CFDIs, so within one run
            // each UUID goes to at most one expense. reservados holds every user-confirmed UUID so
            // that other expenses cannot take it.
            var usados = new HashSet<string>(yaUsados, StringComparer.OrdinalIgnoreCase);
            var reservados = new HashSet<string>(
                aceptacionMap.Values, StringComparer.OrdinalIgnoreCase);
            var reenlazados = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            // Links to persist after the loop; proposals are never added here.
            var vinculosDefinitivos = new List<(int gastoId, string? uuid, string? rfcEmisor,
                                                string serieFolioStr,
                                                decimal? subtotal, decimal? iva)>();
            // Larger expenses are processed first, so they get first pick of CFDIs that would fit
            // several amounts.
            foreach (var g in gastos.OrderByDescending(x => x.Importe))
            {
                var tol = Tolerancia(g.Importe);
                // Date used to break amount ties: the expense date, else its creation day, else
                // the trip date, else the window start.
                var refFecha = g.Fecha != null ? g.Fecha.Value
                              : (g.CreatedAt != null ? g.CreatedAt.Value.Date : (viaje.Fecha ?? fIni));

                if (!string.IsNullOrWhiteSpace(g.UuidCFDI))
                {
                    // The stored UUID is relinked only if that CFDI came back from the UUID query
                    // and is not yet taken in this run. Otherwise the expense counts as unmatched and its
                    // detail keeps the UUID.
                    var primeraDuplicada = candidatosPorUuid.FirstOrDefault(c =>
                        !reenlazados.Contains((c.Uuid ?? "").Trim()) &&
                        (!usados.Contains((c.Uuid ?? "").ToUpperInvariant()) ||
                         yaUsados.Contains((c.Uuid ?? "").Trim(), StringComparer.OrdinalIgnoreCase)) &&
                        (c.Uuid ?? "").Trim().Equals(g.UuidCFDI.Trim(), StringComparison.OrdinalIgnoreCase));
                    if (primeraDuplicada != null)
                    {
                        // Marked as used before the next expense, so the same CFDI cannot be
                        // assigned again in this run.
                        usados.Add((primeraDuplicada.Uuid ?? "").ToUpperInvariant());
                        reenlazados.Add((primeraDuplicada.Uuid ?? "").Trim());
                        var series = (primeraDuplicada.Serie + primeraDuplicada.Folio).Trim();
                        var iva = DesglosarIva(primeraDuplicada.Total, primeraDuplicada.Subtotal);
                        vinculosDefinitivos.Add((g.Id, primeraDuplicada.Uuid, primeraDuplicada.RfcEmisor, series, iva.subtotal, iva.iva));
                        resultado.Detalles.Add(new TmsConciliacionDetalle
                        {
                            GastoId = g.Id, Concepto = g.Concepto, Importe = g.Importe,
                            Match = true,
                            Uuid = primeraDuplicada.Uuid, RfcEmisor = primeraDuplicada.RfcEmisor, Emisor = primeraDuplicada.NombreEmisor,
                            Folio = series, TotalCfdi = primeraDuplicada.Total, Fecha = primeraDuplicada.Fecha.ToString("dd/MM/yyyy")
                        });
                        resultado.Conciliados++;
                    }
                    else
                    {
                        resultado.Detalles.Add(new TmsConciliacionDetalle
                        {
                            GastoId = g.Id, Concepto = g.Concepto, Importe = g.Importe,
                            Match = false, Uuid = g.UuidCFDI
                        });
                        resultado.SinMatch++;
                    }
                    continue;
                }

                string? miAcept = null;
                aceptacionMap.TryGetValue(g.Id, out miAcept);

                // A candidate must be unused, within this expense's tolerance of its amount, and
                // either not reserved or reserved for this very expense.
                var candidatosEst = candidatosPorFecha
                    .Where(c => !usados.Contains((c.Uuid ?? "").ToUpperInvariant()) &&
                                Math.Abs(c.Total - g.Importe) <= tol &&
                                (!reservados.Contains((c.Uuid ?? "").Trim().ToUpperInvariant()) ||
                                 (c.Uuid ?? "").Trim().Equals(miAcept, StringComparison.OrdinalIgnoreCase)))
                    .ToList();

                // The issuer RFC narrows the list only when at least one candidate matches it; if
                // none does, all candidates remain.
                if (!string.IsNullOrWhiteSpace(g.RfcEmisor))
                {
                    var filtradoRfc = candidatosEst
                        .Where(c => (c.RfcEmisor ?? "").Trim().Equals(g.RfcEmisor!.Trim(), StringComparison.OrdinalIgnoreCase))
                        .ToList();
                    if (filtradoRfc.Count > 0) candidatosEst = filtradoRfc;
                }

                // Ranks candidates by closeness in amount, then by closeness in days to refFecha.
                // Example: for 500.00, totals 499.50 and 501.00 rank 499.50 first; two at exactly
                // 500.00 are decided by date.
                var winner = candidatosEst
                    .OrderBy(c => Math.Abs(c.Total - g.Importe))
                    .ThenBy(c => Math.Abs((c.Fecha - refFecha).TotalDays))
                    .FirstOrDefault();

                bool aceptacionForzada = false;
                // A confirmed UUID overrides the ranking only if it survived the filters above;
                // otherwise the top-ranked candidate is offered again as a proposal.
                if (miAcept != null)
                {
                    var elegido = candidatosEst.FirstOrDefault(c =>
                        (c.Uuid ?? "").Trim().Equals(miAcept, StringComparison.OrdinalIgnoreCase));
                    if (elegido != null) { winner = elegido; aceptacionForzada = true; }
                }

                var detail = new TmsConciliacionDetalle
                {
                    GastoId = g.Id, Concepto = g.Concepto, Importe = g.Importe
                };

                // An unconfirmed best candidate is only proposed and not written. It is still
                // marked as used, so no other expense is offered it in this run.
                if (winner != null && !aceptacionForzada)
                {
                    usados.Add((winner.Uuid ?? "").ToUpperInvariant());
                    var serieFolio = (winner.Serie + winner.Folio).Trim();
                    detail.Match = false; detail.Propuesta = true;
                    detail.Uuid = winner.Uuid; detail.RfcEmisor = winner.RfcEmisor;
                    detail.Emisor = winner.NombreEmisor; detail.Folio = serieFolio;
                    detail.TotalCfdi = winner.Total;
                    detail.Fecha = winner.Fecha.ToString("dd/MM/yyyy");
                    resultado.Propuestas++;
                }
                else if (winner != null)
                {
                    // A confirmed candidate has its tax split and its link queued for writing.
                    usados.Add((winner.Uuid ?? "").ToUpperInvariant());
                    var serieFolio = (winner.Serie + winner.Folio).Trim();
                    var iva = DesglosarIva(winner.Total, winner.Subtotal);
                    vinculosDefinitivos.Add((g.Id, winner.Uuid, winner.RfcEmisor, serieFolio, iva.subtotal, iva.iva));
                    detail.Match = true;
                    detail.Uuid = winner.Uuid; detail.RfcEmisor = winner.RfcEmisor;
                    detail.Emisor = winner.NombreEmisor; detail.Folio = serieFolio;
                    detail.TotalCfdi = winner.Total;
                    detail.Fecha = winner.Fecha.ToString("dd/MM/yyyy");
                    resultado.Conciliados++;
                }
                else
                {
                    detail.Match = false;
                    resultado.SinMatch++;
                }

                resultado.Detalles.Add(detail);
            }

            // Writes start only after every expense has been evaluated, with one call per link
            // over a single connection; an early exit writes nothing.
            if (vinculosDefinitivos.Count > 0)
            {
                await using var cn = new Microsoft.Data.SqlClient.SqlConnection(comercial);
                await cn.OpenAsync();
                foreach (var v in vinculosDefinitivos)
                {
                    // The UUID and series-folio are cut to MaxUuidFolio and the RFC to MaxRfc,
                    // while the note carries the uncut UUID.
                    await cn.VincularCfdiAsync(
                        v.gastoId,
                        Recortar(v.uuid, MaxUuidFolio),
                        Recortar(v.rfcEmisor, MaxRfc),
                        Recortar(v.serieFolioStr, MaxUuidFolio),
                        v.subtotal, v.iva,
                        NotaVinculo + v.uuid);
                }
            }

            // Example: 2 linked out of 5 plus 1 proposal gives "2 de 5 gastos conciliados. 1
            // propuesta(s) por confirmar."; when both counts are zero, the fallback message below
            // applies.
            resultado.Aviso =
                (resultado.Conciliados > 0 ? $"{resultado.Conciliados} de {resultado.Total} gastos conciliados. " : "") +
                (resultado.Propuestas > 0 ? $"{resultado.Propuestas} propuesta(s) por confirmar." : "");
            if (resultado.Aviso.Length == 0) resultado.Aviso = "Sin cambios. Revísalo.";
            return resultado;
        }
        catch (Exception ex)
        {
            // Any failure, while reading, fetching or writing, is logged with the trip id and
            // returned as a failed result instead of being thrown.
            _log.LogError(ex, "Error al conciliar el viaje {ViajeId}", viajeId);
            resultado.Ok = false;
            resultado.Aviso = "Operación detenida — inténtalo otra vez.";
            return resultado;
        }
    }

    // Desconciliar: deja el gasto sin UuidCFDI.
    public async Task<bool> DesconciliarGastoAsync(int gastoId)
    {
        // Clears the link over the main connection; success means exactly one row changed.
        var comercial = _cs.GetConexionIBC();
        await using var cn = new Microsoft.Data.SqlClient.SqlConnection(comercial);
        var filas = await cn.QuitarCfdiGastoAsync(gastoId);
        return filas == 1;
    }

    public async Task<bool> ConciliarGastoPorUuidAsync(int gastoId, string uuid, decimal importeEsperado = 0)
    {
        // A non-positive id or a blank UUID is rejected before any database access.
        if (gastoId <= 0 || string.IsNullOrWhiteSpace(uuid)) return false;
        var comercial = _cs.GetConexionIBC();
        try
        {
            string rfcMio;
            await using (var cn = new Microsoft.Data.SqlClient.SqlConnection(comercial))
            {
                // Same order as the trip reconciliation: the tenant RFC comes from the main
                // connection, then the token and the CFDI from the derived one.
                rfcMio = await cn.GetRfcTenantAsync();
            }
            if (string.IsNullOrWhiteSpace(rfcMio)) return false;

            TmsCfdiCandidato? cand = null;
            await using (var cn = new Microsoft.Data.SqlClient.SqlConnection(SplitComercial(comercial)))
            {
                await cn.OpenAsync();
                var token = await cn.GetTokenAsync(rfcMio);
                if (!TokenValido(token)) return false;
                // The UUID is trimmed and upper-cased before the lookup.
                cand = await cn.ObtenerPorUuidAsync(token, rfcMio, uuid.Trim().ToUpperInvariant());
            }
            if (cand == null) return false;

            // An expected amount of zero or less skips this check. Example: for 500.00 the
            // tolerance is 10.00, so a CFDI total of 509.00 passes and 511.00 is refused.
            if (importeEsperado > 0 && Math.Abs(cand.Total - importeEsperado) > Tolerancia(importeEsperado))
            {
                _log.LogWarning("El total del CFDI no coincide con el importe del gasto {GastoId}", gastoId);
                return false;
            }

            // Totals outside (0, ImporteMaximo] are refused.
            if (cand.Total <= decimal.Zero || cand.Total > ImporteMaximo)
                return false;

            (decimal? subtotal, decimal? iva) = DesglosarIva(cand.Total, cand.Subtotal);

            await using (var cn = new Microsoft.Data.SqlClient.SqlConnection(comercial))
            {
                await cn.OpenAsync();
                // The subtotal is stored as the billed amount, as on the trip path; the CFDI total
                // only when DesglosarIva rejects the subtotal, and then IVA is null.
                var serieFolio = Recortar((cand.Serie + cand.Folio).Trim(), MaxUuidFolio);
                var rfcEmisor = Recortar(cand.RfcEmisor ?? "", MaxRfc);
                var filas = await cn.VincularCfdiConTotalAsync(
                    gastoId, cand.Uuid, rfcEmisor, serieFolio,
                    cand.Total, subtotal, iva,
                    NotaVinculo + cand.Uuid);
                // True only when exactly one expense row was updated.
                return filas == 1;
            }
        }
        catch (Exception ex)
        {
            // Errors are logged as warnings and reported as false, never thrown.
            _log.LogWarning(ex, "Error al conciliar por UUID el gasto {GastoId}", gastoId);
            return false;
        }
    }
}
