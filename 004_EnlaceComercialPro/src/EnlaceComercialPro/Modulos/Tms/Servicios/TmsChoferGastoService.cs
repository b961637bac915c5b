/*
 * Records a driver's chat expense either against the driver's current trip or, when there is no
 * trip but the phone maps to an operator, against a vehicle, and returns the reply text to send
 * back. TryCapturarGastoAsync is the entry point: it resolves trip and operator through
 * ITmsService, then either handles the trip case itself or hands off to CapturarAsync. Both paths
 * use ParsearImporte for the amount, DeducirConcepto for the category, and the shared
 * TOPE_GASTO_WHATSAPP ceiling. A (false, null) result means nothing applied or an exception was
 * caught, so the caller can treat the message some other way.
 */
using System.Globalization;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios
{
    /// <summary>Captura de gastos enviados por choferes vía WhatsApp: extrae importe/concepto y lo liga al viaje o a la unidad del chofer.</summary>
    public sealed class TmsChoferGastoService : ITmsChoferGastoService
    {
        private readonly ITmsService _tms;
        private readonly ILogger<TmsChoferGastoService> _logger;
        /// <summary>
        /// Both dependencies are only stored; every lookup and write goes through _tms.
        /// </summary>
        public TmsChoferGastoService(ITmsService tms, ILogger<TmsChoferGastoService> logger)
        { _tms = tms; _logger = logger; }

        // op = (operadorId, nombre) del operador ya resuelto; evita una 2ª búsqueda de operador.
        private async Task<(bool, string?)> CapturarAsync((int Id, string Nombre) op, string telefono, string? texto, string? adjuntoUrl)
        {
            // A null result means no plate was recognised, and the expense later falls back to the
            // operator's last vehicle.
            var placa = await _tms.UnidadPorPlacaEnTextoAsync(texto); // placa explícita en el mensaje → respetarla (no ligar a otra unidad)
            var placaTxt = placa != null && !string.IsNullOrWhiteSpace(placa.Value.Placa) ? (texto ?? "").Replace(placa.Value.Placa.Trim(), "", StringComparison.OrdinalIgnoreCase) : (texto ?? "");
            var (importe, ambiguo) = ParsearImporte(placaTxt);
            // With no usable amount, a recognised plate turns the message into a request to move
            // the operator's latest expense; a positive count from the service means that move
            // happened.
            if (!ambiguo && (importe == null || importe <= 0))
            {
                // Sin importe — si se mencionó una placa válida, re-ligar el último gasto del
                // chofer (hoy ligado a otra unidad, típico el auto de pruebas) a esa unidad. Best-effort.
                if (placa != null && await _tms.ReasignarUnidadUltimoGastoAsync(op.Id, placa.Value.Id) > 0)
                    return (true, $"✅ Ligué tu gasto a la unidad *{placa.Value.Placa}*. Si querías registrar uno nuevo nada más, mándame *5X50* o *cien pesos* con el ticket.");
                // Returns true even though nothing was saved, because the driver still needs this
                // hint as a reply.
                return (true, "💡 Mándame el costo, por ejemplo: *5X50* o *cien pesos* (con ticket/foto). Si querías registrarlo en otra unidad, escribe su placa (p.ej. *5X50 E-1234-AB*).");
            }
            if (ambiguo) return (true, "💡 Escribe solo el costo en *pesos mexicanos*, por ejemplo: *Caseta 85 USD* (si dices moneda, no la pongo en pesos) o *850 MXN Diesel*.");
            // The limit is inclusive: 200,000 is accepted and 200,001 gets this reply.
            if (importe > TOPE_GASTO_WHATSAPP) return (true, $"💡 El monto parece mucho ({importe:N0}; máximo por WhatsApp {TOPE_GASTO_WHATSAPP:N0}). Escríbelo completo o envía foto del ticket y te ayudo con el resto.");
            // u may still be null when the operator has no earlier vehicle; then UnidadId is
            // stored as null and the reply says "sin unidad".
            var u = placa ?? await _tms.UltimaUnidadDeOperadorAsync(op.Id); // unidad mencionada (flexible) o la de la última operación
            var concepto = DeducirConcepto(placaTxt);
            var desc = (texto ?? "").Trim(); if (desc.Length > 250) desc = desc[..250]; // descripción corta para cuando el mensaje lleva contexto además del importe
            // ViajeId is 0 because this path runs only when no trip was resolved.
            var guardado = await _tms.AgregarGastoAsync(new TmsGastoReal
            {
                ViajeId = 0, Concepto = concepto, Descripcion = desc, Importe = importe.Value, Origen = "WhatsApp",
                ChoferTelefono = telefono, AdjuntoUrl = adjuntoUrl, Conciliado = false, OperadorId = op.Id,
                UnidadId = u?.Id
            }, "Chofer por WhatsApp");
            // A non-positive result from AgregarGastoAsync counts as a failed save; the reply is
            // still returned so the driver is told.
            if (guardado <= 0) return (false, "⚠️ No pude guardar el gasto; escríbelo en la oficina.");
            // Picks one of three hints: none when a plate was given, "other vehicle" when one was
            // inferred, "link it" when none was found.
            var uTxt = placa != null ? "" : u != null ? " Si era otra unidad, escribe su placa (p.ej. *5X50 E-1234-AB*)." : " Para ligarlo a una unidad, escribe su placa (p.ej. *5X50 E-1234-AB*)."; // si dijo la placa, ya lo sabe y no se repite
            return (true, $"✅ Gasto registrado: *{importe:N0} {concepto}*, unidad *{(u != null ? u.Value.Placa : "sin unidad")}*. El monto es aprox.; se ajusta al conciliar.{uTxt}");
        }

        /// <summary>
        /// Un mensaje de chofer que NO parece reporte de viaje trae un gasto (p.ej. "Gasolina 850").
        /// Devuelve ack si se capturó un gasto; (false, null) si no aplica (no es teléfono de chofer) o hubo error.
        /// </summary>
        public async Task<(bool Ok, string Mensaje)> TryCapturarGastoAsync(string telefono, string? texto, string? adjuntoUrl)
        {
            try
            {
                // Item2 of the result decides whether the message is treated as an incomplete trip
                // close and answered with instructions before any expense logic runs.
                var op = await _tms.ResolverViajeChoferAsync(telefono);
                if (op.Item2)
                    return (true, "💡 Para *cerrar* el viaje escribe al menos *2*: la palabra *cerrar/cierre/terminado* con tu *unidad* y tu *kilometraje final*. Ej.: *cerrar 1234 184500* (mándalo otra vez con esos datos).");
                // Looked up even when a trip exists so the trip expense can also carry OperadorId.
                var operador = await _tms.OperadorPorTelefonoAsync(telefono); // gasto de hoy aun "desasignado" (OSFE p3) pero identificable
                if (op.Viaje == null)
                {
                    if (operador != null)
                        return await CapturarAsync(operador.Value, telefono, texto, adjuntoUrl);
                    // Runs only when no operator record was found by phone; an active operator
                    // without a trip gets a help reply, anyone else gets (false, null).
                    var esOperador = await _tms.EsOperadorActivoAsync(telefono); // DIAG: el teléfono tiene operador ACTIVO pero no se identificó uno (problema de formato del número)
                    return esOperador ? (true, "💡 Soy tu asistente de viajes: solo capturo *gastos de viaje* (diésel, casetas, viáticos). Para reportarlos cuando tengas un servicio asignado, escribe al número de tu base (*oficina y sucursal*).") : (false, null);
                }
                var viaje = op.Viaje;
                // Unlike CapturarAsync, the whole text is parsed here with no plate removal.
                var (importe, ambiguo) = ParsearImporte(texto);
                // Checked first: an ambiguous result always carries a null amount, so it would
                // otherwise get the missing-amount reply.
                if (ambiguo)
                    return (true, $"💡 Tu viaje *{viaje.Origen} → {viaje.Destino}*: escribe solo el costo en *pesos mexicanos*, por ejemplo: *Caseta 850*.");
                if (importe == null || importe <= 0)
                    return (true, $"💡 Tu viaje *{viaje.Origen} → {viaje.Destino}*: mándame el costo del gasto, por ejemplo: *Diésel 850* (con ticket/foto).");
                if (importe > TOPE_GASTO_WHATSAPP)
                {
                    // Only the trip path logs the oversized amount, with the trip id for tracing.
                    _logger.LogWarning("Gasto por WhatsApp sobre el tope en viaje {ViajeId}: {Importe}", viaje.Id, importe.Value);
                    return (true, $"💡 El monto parece mucho ({importe:N0}; máximo por WhatsApp {TOPE_GASTO_WHATSAPP:N0}). Escríbelo completo o envía foto del ticket y te ayudo con el resto.");
                }
                var concepto = DeducirConcepto(texto);
                var desc = (texto ?? "").Trim(); if (desc.Length > 250) desc = desc[..250];
                // OperadorId stays null when the phone has a trip but no operator record.
                var gasto = new TmsGastoReal
                {
                    ViajeId = viaje.Id, Concepto = concepto, Descripcion = desc, Importe = importe.Value, Origen = "WhatsApp",
                    ChoferTelefono = telefono, AdjuntoUrl = adjuntoUrl, Conciliado = false,
                    OperadorId = operador?.Id
                };
                var guardado = await _tms.AgregarGastoAsync(gasto, "Chofer por WhatsApp");
                if (guardado <= 0) return (false, "⚠️ No pude guardar el gasto del viaje; escríbelo en la oficina.");
                // primer gasto de un viaje programado para hoy o antes → el viaje ya está en curso
                if (string.Equals(viaje.Estado, "Programado", StringComparison.OrdinalIgnoreCase) && (viaje.Fecha == null || viaje.Fecha.Value.Date <= DateTime.Today))
                    await _tms.ActualizarEstadoAsync(viaje.Id, "EnCurso");
                // Read after the insert, so the total includes the expense just saved.
                var total = (await _tms.GastosDeViajeAsync(viaje.Id)).Sum(x => x.Importe);
                var ack = $"✅ Gasto registrado: *{importe:N0} {concepto}* en el viaje *{viaje.Origen} → {viaje.Destino}*.";
                var foto = string.IsNullOrWhiteSpace(adjuntoUrl) ? "" : " Foto recibida.";
                return (true, ack + foto + $" Total del viaje: *{total:N0}*.");
            }
            catch (Exception ex)
            {
                // Any failure, including in the service calls, is logged and reported as "not
                // applicable", the same as an unknown phone.
                _logger.LogError(ex, "Error al capturar gasto de chofer por WhatsApp");
                return (false, null);
            }
        }

        /// <summary>Tope preventivo: montos mayores no se capturan por WhatsApp.</summary>
        public static readonly decimal TOPE_GASTO_WHATSAPP = 200_000m;

        // patrones del parser de importes
        private static readonly Regex ReRd = new(@"(^|[^\w])RD\$\s*(\d+(?:\.\d+)?)|(\d+(?:\.\d+)?)\s*RD\$", RegexOptions.Compiled);
        /// <summary>
        /// One number, either digits grouped in threes with '.' or ',' or plain digits with an
        /// optional '.' decimal, plus an optional ',' and digits after it; it must not touch a word
        /// character or a dot on either side.
        /// </summary>
        private static readonly Regex ReNumerosMoneda = new(@"(?<![\w.])(\d{1,3}(?:[.,]\d{3})+|\d+(?:\.\d+)?)(?:,(\d+))?(?![\w.])", RegexOptions.Compiled);
        /// <summary>
        /// Matches one of the listed words at the very end of the text before a number.
        /// </summary>
        private static readonly Regex UpAntes = new(@"(?i)(mxn|pesos|pesitos|mn|peso|usd|dlls|dolares|d[oó]lares|dolar|d[oó]lar|\bdeporte)\s*$", RegexOptions.Compiled);
        /// <summary>
        /// Matches one of the listed currency words at the very start of the text after a number.
        /// </summary>
        private static readonly Regex DespMon = new(@"(?i)^\s*(mxn|pesos|pesitos|mn|peso|usd|dlls|dolares|d[oó]lares|dolar|d[oó]lar)", RegexOptions.Compiled);
        /// <summary>
        /// Two digits at the start of the text after a number, as in the minutes of a time.
        /// </summary>
        private static readonly Regex DigitosHora = new(@"^\s*\d{2}\b", RegexOptions.Compiled);

        // Devuelve (importe, ambiguo=true si hay varios importes distintos del mismo tipo).
        // Prioridad: con símbolo/decimal, luego con moneda mencionada, luego número suelto.
        internal static (decimal? Importe, bool Ambiguo) ParsearImporte(string? texto)
        {
            if (string.IsNullOrWhiteSpace(texto)) return (null, false);
            // Amounts written with RD$ are overwritten with '¤' of the same length, so their
            // digits are never matched, and match indexes still line up with the original text.
            string work = ReRd.Replace(texto, m => new string('¤', m.Length));
            var clRd = new List<decimal>();
            var clSimb = new List<decimal>();
            var clU = new List<decimal>();
            foreach (Match m in ReNumerosMoneda.Matches(work))
            {
                bool pesos = work.Substring(0, m.Index).TrimEnd().EndsWith('$') || work.Substring(m.Index + m.Length).TrimStart().StartsWith('$'), simb = m.Groups[2].Success;
                string s = m.Groups[1].Value;
                bool punto = s.IndexOf('.') >= 0;
                // Values that fail to parse or are not positive are dropped before any
                // classification.
                if (!decimal.TryParse(s.Replace(",", "") + (simb ? "." + m.Groups[2].Value : ""), NumberStyles.Number, CultureInfo.InvariantCulture, out var imp) || imp <= 0) continue;
                // Text before and after the match is taken from work, so masked RD$ text shows up
                // there as '¤'.
                string antes = work.Substring(0, m.Index), despues = work.Substring(m.Index + m.Length);
                if (pesos || simb || punto) { clRd.Add(imp); continue; }                                  // $N / N$ / decimal → pesos
                if (DigitosHora.IsMatch(despues) || s.Length >= 7) continue;                              // hora "20:00", o 7+ dígitos (lat/long GPS p.ej. 30099972) → no es monto
                if (UpAntes.IsMatch(antes) || DespMon.IsMatch(despues)) { clSimb.Add(imp); continue; }     // monto con moneda mencionada
                clU.Add(imp);                                                                               // número suelto → pesos
            }
            // The first class holding exactly one distinct value decides the result. For example,
            // a class with 85 and 85 gives 85, but one with 85 and 120 returns ambiguous without
            // looking at later classes. An empty class falls through.
            foreach (var cl in new[] { clRd, clSimb, clU })
            {
                var d = new List<decimal>();
                foreach (var c in cl) if (!d.Contains(c)) d.Add(c);
                if (d.Count == 1) return (d[0], false);
                if (d.Count > 1) return (null, true);
            }
            // No number in any class gives (null, false), which the callers treat as "no amount".
            return (null, false);
        }

        /// <summary>
        /// Maps text to a fixed category by substring search, checking categories in this order.
        /// The first hit wins, so "caseta y diesel" yields Combustible. Short keys such as "def",
        /// "tag" and "lava" also match inside longer words.
        /// </summary>
        internal static string DeducirConcepto(string? t)
        {
            // Lowercasing lets "Diésel" hit "diésel"; a null input becomes empty and yields
            // "Otro".
            var s = (t ?? "").ToLowerInvariant();
            if (Any(s, "diesel", "diésel", "combustible", "gasoli", "aditiv", "def")) return "Combustible";
            if (Any(s, "caseta", "peaje", "tag")) return "Casetas";
            if (Any(s, "lavado", "lava")) return "Lavado";
            if (Any(s, "reparaci", "refacci", "mecanic")) return "Reparacion";
            if (Any(s, "llanta", "maniobra", "carga", "descarga", "traslado", "viatico", "viático", "comida")) return "Viaticos";
            return "Otro";
        }
        /// <summary>
        /// Plain case-sensitive Contains, which is why the input is lowercased first.
        /// </summary>
        private static bool Any(string t, params string[] kws) => kws.Any(k => t.Contains(k));
    }
}
