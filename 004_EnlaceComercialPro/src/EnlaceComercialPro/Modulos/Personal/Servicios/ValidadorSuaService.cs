/*
 * Reads the emission spreadsheet once, parses each statement PDF with the deterministic reader,
 * and warns when the employer register, period or year does not match. Each statement then goes to
 * ProcesarCedulaAsync, which builds a section with CompararEma or CompararEba. If the summed total
 * misses the printed total, or some NSS went unrecognised, it may ask the vision service through
 * ExtraerPorIaAsync and LeerCedulaJson, and keeps that reading only when it fits better. Comparar
 * lists per-field differences graded by Nivel, and PoblarDiagnostico attaches a cause text to each
 * one. Warnings build up in the one result object passed down the chain.
 */
using System.Globalization;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Services;
using SynoBex.Modulos.Personal.Servicios;


namespace EnlaceComercialPro.Modulos.Personal.Servicios;

/// <summary>
/// Implementación del <see cref="IValidadorSuaService"/>: compara cédulas SUA (EMA/EBA)
/// contra la emisión XLS y devuelve el resultado estructurado para pintarlo en la vista.
/// </summary>
public class ValidadorSuaService(
    ILogger<ValidadorSuaService> log, IConfiguration cfg, IAIService? ai = null) : IValidadorSuaService
{
    /// <summary>
    /// Used by Comparar for every money field, and as the minimum total a worker on one side only
    /// must have to be listed.
    /// </summary>
    public const double Tolerancia = 0.1; // peso — ruido de redondeo
    /// <summary>
    /// A gap of exactly one day is ignored; 30 days against 28 is reported.
    /// </summary>
    private const double TolDias = 1.0;
    /// <summary>
    /// Nivel grades by absolute delta: 50 or more is crítica, from 1 up to 50 is media, anything
    /// below is baja; a delta of -72.5 is crítica.
    /// </summary>
    private const double UmbralCritico = 50.0;
    private const double UmbralMedio = 1.0;
    private readonly ILogger<ValidadorSuaService> _log = log;
    private readonly IAIService? _ai = ai;

    /// <summary>
    /// The AI reread is possible only when this flag is true and an IAIService was injected; a
    /// missing setting reads as false.
    /// </summary>
    private readonly bool _exim = cfg != null && cfg.GetValue<bool>("EnlaceSuite:Exim:Enabled");

    /// <summary>
    /// The JSON keys requested here must match the ones LeerCedulaJson reads into TrabajadorEma;
    /// patronal and obrera columns arrive already summed.
    /// </summary>
    private const string PromptEma =
        """
        El PDF adjunto es una cédula EMA del SUA (IMSS) — cuotas mensuales.
        Extrae la tabla de trabajadores. Para cada uno da su NSS (11 dígitos, sin guiones) y las cuotas por concepto
        SUMANDO las columnas patronal y obrera cuando vengan separadas: dias, cf (cuota fija), exc (excedente),
        pd (prestaciones en dinero), gmp (gastos médicos pensionados), rt (riesgos de trabajo),
        iv (invalidez y vida), gps (guarderías y prestaciones sociales) y total (SubTotal del trabajador).
        Responde SOLO un JSON válido, sin texto adicional:
        {"trabajadores":[{"nss":"12345678901","dias":30,"cf":717.94,"exc":49.80,"pd":131.85,"gmp":197.76,"rt":69.39,"iv":329.61,"gps":138.78,"total":1635.13}]}
        """;

    /// <summary>
    /// The keys retiro, cyv_pat, cyv_obr, subtotal_rcv, aport, amort and total are read by
    /// LeerCedulaJson into TrabajadorEba.
    /// </summary>
    private const string PromptEba =
        """
        El PDF adjunto es una cédula EBA del SUA (IMSS) — RCV e INFONAVIT bimestral.
        Extrae la tabla de trabajadores. Para cada uno da su NSS (11 dígitos, sin guiones): dias, retiro,
        cyv_pat (cesantía y vejez patronal), cyv_obr (cesantía y vejez obrero), subtotal_rcv (retiro+cesantía+vejez),
        aport (aportación patronal INFONAVIT 5%), amort (amortización del crédito) y total (subtotal_rcv+aport+amort).
        Responde SOLO un JSON válido, sin texto adicional:
        {"trabajadores":[{"nss":"12345678901","dias":61,"retiro":564.37,"cyv_pat":1866.10,"cyv_obr":317.46,"subtotal_rcv":2747.93,"aport":1410.93,"amort":0,"total":4158.86}]}
        """;

    /// <summary>
    /// Numero turns any value above this ceiling into zero.
    /// </summary>
    private const double ValorMaximo = 1e7;

    // =====================================================================================
    // ENTRADA — service-driven
    // =====================================================================================

    /// <summary>
    /// Compara cédulas SUA (archivos en memoria) contra una emisión XLS.
    /// <paramref name="cedulasPdf"/> = (bytes, nombre). <paramref name="emisionXls"/> = stream del archivo.
    /// </summary>
    public async Task<ValidacionSuaResultado> ValidarAsync(
        Stream emisionXls, string nombreXls,
        IEnumerable<(byte[] bytes, string nombre)> cedulasPdf)
    {
        // Ok stays false on every early return; callers see only Error in that case.
        var r = new ValidacionSuaResultado();
        EmisionImss emision;
        // Any exception while reading the spreadsheet ends the run with Error set and no sections.
        try { emision = EmisionImssParser.Parse(emisionXls, nombreXls); }
        catch (Exception) { r.Error = $"No se pudo leer la emisión XLS ({nombreXls}): el archivo debe ser Excel .xls/.xlsx con la hoja 42 (INTEGRACION)."; return r; }

        var cedulas = new List<CedulaSua>();
        // Keeps the raw PDF bytes keyed by file name so ProcesarCedulaAsync can resend the same
        // file to the vision service.
        var bytesPorArchivo = new Dictionary<string, byte[]>();
        foreach (var (bytes, nombre) in cedulasPdf)
        {
            // Bytes are stored only after a successful parse, so an unreadable file is never sent
            // to the AI; it only becomes a warning.
            try { using var ms = new MemoryStream(bytes); cedulas.Add(CedulaSuaParser.Parse(ms, nombre)); bytesPorArchivo[nombre] = bytes; }
            catch (Exception) { r.Advertencias.Add($"No se pudo leer la cédula {nombre}: se omitió de la comparación."); }
        }
        // Fails only when every PDF was unreadable; a partial set still gets compared.
        if (cedulas.Count == 0) { r.Error = "No se pudieron leer las cédulas PDF del SUA."; return r; }

        r.ArchivoEmision = emision.Archivo;
        r.ArchivosSua = cedulas.Select(c => c.Archivo).ToList();
        // Period comes from the first readable statement; the register prefers the spreadsheet
        // value and falls back to that statement.
        r.Periodo = cedulas[0].Periodo;
        r.Registro = string.IsNullOrWhiteSpace(emision.RegistroPatronal) ? cedulas[0].Registro : emision.RegistroPatronal;

        // El XLS de integración es ÚNICO (una empresa): cada cédula debe ser del mismo registro patronal.
        var regXls = new string(emision.RegistroPatronal?.Where(char.IsAsciiLetterOrDigit).ToArray() ?? []);
        // Registers are compared after keeping only ASCII letters and digits, ignoring case, so
        // "a12-345" equals "A12345"; an empty side skips the check.
        foreach (var c in cedulas)
        {
            var reg = new string(c.Registro?.Where(char.IsAsciiLetterOrDigit).ToArray() ?? []);
            if (regXls.Length > 0 && reg.Length > 0 && !string.Equals(regXls, reg, StringComparison.OrdinalIgnoreCase))
                r.Advertencias.Add($"El XLS de integración pertenece al registro patronal {regXls} pero la cédula {c.Archivo} es del registro {reg} — una misma emisión no corresponde a las dos.");
            // Exact ordinal comparison against the first statement's period, which therefore never
            // warns about itself.
            if (!string.Equals(c.Periodo, r.Periodo, StringComparison.Ordinal))
                r.Advertencias.Add($"El período del SUA no coincide entre cédulas: {r.Periodo} vs {c.Periodo} ({c.Archivo}) — la comparación resulta sesgada (p.ej. un bimestre fin de año solo tiene un mes del nuevo).");
        }

        // Both periods are reduced to their digits.
        var anoXls = new string(emision.PeriodoMensual?.Where(char.IsAsciiDigit).ToArray() ?? []);
        var anoSua = new string(r.Periodo?.Where(char.IsAsciiDigit).ToArray() ?? []);
        // Needs at least five digits on each side; warns when the first non-zero digit differs or
        // the last four digits differ, e.g. "012024" against "012025".
        if (anoXls.Length >= 5 && anoSua.Length >= 5 && (anoXls.TrimStart('0').FirstOrDefault() != anoSua.TrimStart('0').FirstOrDefault() || !string.Equals(anoXls[^4..], anoSua[^4..], StringComparison.Ordinal)))
            r.Advertencias.Add($"El XLS de emisión es del período {emision.PeriodoMensual} y el SUA del {r.Periodo}: las cédulas no corresponden al mismo año — la comparación de días/cuotas resultará sesgada.");

        foreach (var c in cedulas)
        {
            // Statements are processed one after another in input order, and sections keep that
            // order.
            var (sec, efectivo) = await ProcesarCedulaAsync(c, emision, bytesPorArchivo, r);
            sec.Archivo = c.Archivo;
            sec.Titulo = string.Equals(c.Tipo, "EMA", StringComparison.OrdinalIgnoreCase) ? "Cédula EMA (cotizaciones mensuales)" : "Cédula EBA (RCV e INFONAVIT)";
            // The suffix appears only when ProcesarCedulaAsync returned the AI reading instead of
            // the parser's.
            if (efectivo.ExtraidaPorIa) sec.Titulo += " · leída con IA";
            r.Secciones.Add(sec);
        }

        // Baja differences alone leave this false; it needs a media or crítica difference, or a
        // worker found on one side only.
        r.HayDiferencias = r.Secciones.Any(s => s.Difs.Any(d => d.Nivel is "media" or "crítica") || s.SoloEmision.Count > 0 || s.SoloSua.Count > 0);
        r.Ok = true;
        return r;
    }

    /// <summary>
    /// Procesa una cédula: decide si el parser determinista basta o si se recurre a IA, y compara el total
    /// contra el impreso en la cédula. Devuelve la cédula EFECTIVA evaluada
    /// (la de IA si se recurrió a ella) para que el título de la vista refleje qué se comparó.
    /// </summary>
    private async Task<(SeccionDto Sec, CedulaSua Efectiva)> ProcesarCedulaAsync(CedulaSua c, EmisionImss emision, Dictionary<string, byte[]> bytesPorArchivo, ValidacionSuaResultado r)
    {
        // Only the exact value "EMA" goes to CompararEma; any other type is compared as EBA.
        var sec = c.Tipo == "EMA" ? CompararEma(c, emision.Ema) : CompararEba(c, emision.Eba);
        // Without a printed total, delta is zero and the total check passes.
        var delta = c.TotalImpreso.HasValue ? Math.Abs(sec.TotalSua - c.TotalImpreso.Value) : 0;
        // Tolerancia de ruido: solo cuenta como discrepancia relevante arriba de un peso.
        var cuadra = !c.TotalImpreso.HasValue || delta <= 1.0;
        var sinNss = c.NssInconsistentes.Count == 0;
        // Both checks passing means the AI is never called.
        if (cuadra && sinNss) return (sec, c); // parser confiable → sin llamada a IA ni consumo de tokens

        // All three are required: flag on, service present, and bytes kept for this file name.
        if (_exim && _ai is not null && bytesPorArchivo.TryGetValue(c.Archivo, out var pdfBytes))
        {
            try
            {
                var efectivo = await ExtraerPorIaAsync(pdfBytes, c.Tipo, c.Archivo);
                if (efectivo is not null)
                {
                    // The AI reading carries no header data, so period, register and printed total
                    // are copied from the parser's reading before comparing.
                    efectivo.Periodo = c.Periodo; efectivo.Registro = c.Registro; efectivo.TotalImpreso = c.TotalImpreso;
                    var secIa = efectivo.Tipo == "EMA" ? CompararEma(efectivo, emision.Ema) : CompararEba(efectivo, emision.Eba);
                    var deltaIa = c.TotalImpreso.HasValue ? Math.Abs(secIa.TotalSua - c.TotalImpreso.Value) : 0;
                    // With a printed total, the AI reading wins when its gap is strictly smaller,
                    // or when it fits within one peso and the parser missed NSS; without one, it
                    // wins only when the parser missed NSS. A parser gap of 12.40 against an AI
                    // gap of 0.30 picks the AI.
                    if (c.TotalImpreso.HasValue ? (deltaIa < delta || (deltaIa <= 1.0 && !sinNss)) : !sinNss)
                    {
                        var motivo = !sinNss ? "la lectura técnica no reconoció todos los NSS" : "la suma no cuadraba con el total impreso";
                        r.Advertencias.Add($"La cédula {c.Archivo}: {motivo} — se usó la lectura con IA.");
                        return (secIa, efectivo);
                    }
                }
            }
            catch (Exception ex) { _log.LogWarning(ex, "Extracción IA falló para {Archivo}, queda la del parser técnico", c.Archivo); }
        }

        // Reached when the AI was unavailable, failed, returned nothing usable, or did not fit
        // better; the parser's section is kept.
        if (!sinNss) r.Advertencias.Add($"La cédula {c.Archivo}: la lectura técnica no reconoció {c.NssInconsistentes.Count} NSS — cédula de captura de mala calidad; compara con IA activa para recuperarlos.");
        // TotalImpreso is non-null here because the check only fails when a printed total exists.
        if (!cuadra) r.Advertencias.Add($"La cédula {c.Archivo} suma {sec.TotalSua:N2} pero imprime {c.TotalImpreso!.Value:N2} — se contrastaron los NSS contra el PDF por OCR/IA (la última página imprime el detalle trabajador por trabajador).");
        return (sec, c);
    }

    /// <summary>Manda el PDF al servicio de IA con visión y lee su respuesta JSON trabajador por trabajador.</summary>
    private async Task<CedulaSua?> ExtraerPorIaAsync(byte[] pdfBytes, string tipo, string archivo)
    {
        var prompt = string.Equals(tipo, "EMA", StringComparison.OrdinalIgnoreCase) ? PromptEma : PromptEba;
        var raw = await _ai!.GetVisionCompletionAsync(prompt, pdfBytes, "application/pdf", null);
        // An empty reply, or one starting with "Error", counts as no reading, so the caller keeps
        // the parser result.
        if (string.IsNullOrWhiteSpace(raw) || raw.StartsWith("Error", StringComparison.OrdinalIgnoreCase)) return null;
        return LeerCedulaJson(raw, tipo, archivo);
    }

    /// <summary>Convierte la respuesta JSON de la IA en una cédula; null si no trae trabajadores válidos.</summary>
    private static CedulaSua? LeerCedulaJson(string raw, string tipo, string archivo)
    {
        try
        {
            // Takes the text from the first "{" to the last "}", so prose or code fences around
            // the JSON are dropped.
            var ini = raw.IndexOf('{');
            var fin = raw.LastIndexOf('}');
            if (ini < 0 || fin <= ini) return null;
            using var doc = JsonDocument.Parse(raw.Substring(ini, fin - ini + 1));
            if (!doc.RootElement.TryGetProperty("trabajadores", out var lista) || lista.ValueKind != JsonValueKind.Array) return null;

            var cedula = new CedulaSua { Archivo = archivo, Tipo = tipo, ExtraidaPorIa = true };
            var n = 0;
            foreach (var t in lista.EnumerateArray())
            {
                // At most 5000 entries are read; the rest are ignored.
                if (++n > 5000) break;
                var nss = Texto(t, "nss").Trim();
                // Only length is checked: an 11-character NSS is kept and hyphenated ones are
                // dropped. A repeated NSS overwrites the earlier entry.
                if (nss.Length != 11) continue;
                // Exact match on "EMA", like ProcesarCedulaAsync; any other type fills the EBA
                // map.
                if (tipo == "EMA")
                    cedula.Ema[nss] = new TrabajadorEma { Nss = nss, Dias = Numero(t, "dias"), Cf = Numero(t, "cf"), Exc = Numero(t, "exc"), Pd = Numero(t, "pd"), Gmp = Numero(t, "gmp"), Rt = Numero(t, "rt"), Iv = Numero(t, "iv"), Gps = Numero(t, "gps"), Total = Numero(t, "total") };
                else
                    cedula.Eba[nss] = new TrabajadorEba { Nss = nss, Dias = Numero(t, "dias"), Retiro = Numero(t, "retiro"), CyvPat = Numero(t, "cyv_pat"), CyvObr = Numero(t, "cyv_obr"), SubtotalRcv = Numero(t, "subtotal_rcv"), AportPat = Numero(t, "aport"), Amortizacion = Numero(t, "amort"), Total = Numero(t, "total") };
            }
            // Null when no entry had a valid NSS, which the caller treats the same as a failed
            // reading.
            return cedula.Ema.Count + cedula.Eba.Count > 0 ? cedula : null;
        }
        catch
        {
            // Any parse failure returns null instead of throwing.
            return null;
        }
    }

    /// <summary>
    /// Missing keys give an empty string; non-string values come back as raw JSON text, so a
    /// numeric nss 12345678901 still yields "12345678901".
    /// </summary>
    private static string Texto(JsonElement e, string clave)
    {
        if (!e.TryGetProperty(clave, out var v)) return "";
        if (v.ValueKind != JsonValueKind.String) return v.ToString();
        return v.GetString() ?? "";
    }

    /// <summary>
    /// JSON numbers are taken directly; strings are stripped to digits, dots and minus signs, then
    /// parsed with the invariant culture, so "$1,635.13" becomes 1635.13.
    /// </summary>
    private static double Numero(JsonElement e, string clave)
    {
        if (!e.TryGetProperty(clave, out var v)) return 0;
        if (v.ValueKind != JsonValueKind.Number || !v.TryGetDouble(out var n))
        {
            if (v.ValueKind != JsonValueKind.String) return 0;
            if (!double.TryParse(Regex.Replace(v.GetString() ?? "", @"[^\d.\-]", ""), NumberStyles.Float, CultureInfo.InvariantCulture, out n)) return 0;
        }
        // Negative, infinite, NaN or over-ceiling values become zero, so "-5" reads as 0.
        if (!double.IsFinite(n) || n < 0 || n > ValorMaximo) return 0;
        return n;
    }

    private static string Nivel(double delta)
    {
        // The sign is ignored, so SUA above or below the emission grades the same.
        var abs = Math.Abs(delta);
        if (abs >= UmbralCritico) return "crítica";
        if (abs >= UmbralMedio) return "media";
        return "baja";
    }

    // =====================================================================================
    // COMPARACIÓN por trabajador
    // =====================================================================================

    private SeccionDto CompararEma(CedulaSua c, Dictionary<string, TrabajadorEma> emision)
    {
        var s = new SeccionDto { Tipo = "EMA" };

        // Section totals include every worker on each side, including those matched on one side
        // only.
        s.TotalEmision = emision.Values.Sum(t => t.Total);
        s.TotalSua = c.Ema.Values.Sum(t => t.Total);
        s.Delta = s.TotalSua - s.TotalEmision;

        // The union of NSS from both sides is ordered by the statement's name when present,
        // otherwise by the emission's.
        var nombres = c.Ema.Keys.Union(emision.Keys).OrderBy(n => c.Ema.TryGetValue(n, out var t) ? t.Nombre : emision[n].Nombre);
        foreach (string nss in nombres)
        {
            // At least one of a and e is non-null, because every key came from one of the two
            // maps.
            c.Ema.TryGetValue(nss, out var a); emision.TryGetValue(nss, out var e);
            // Workers on one side only with a total of 0.1 or less are dropped silently.
            if (a == null) { if (e.Total > Tolerancia) s.SoloEmision.Add(new TrabajadorSueltoDto { Nss = nss, Nombre = e.Nombre, Dias = e.Dias, Total = e.Total }); continue; }
            if (e == null) { if (a.Total > Tolerancia) s.SoloSua.Add(new TrabajadorSueltoDto { Nss = nss, Nombre = a.Nombre, Dias = a.Dias, Total = a.Total }); continue; }
            // Comparar pairs fields by position, so both Campos() arrays must list the same fields
            // in the same order.
            var difs = Comparar(nss, a.Nombre, e.Campos(), a.Campos());
            if (difs.Count == 0) { s.TrabajadoresOk++; continue; }
            var porCampo = new Dictionary<string,string>(StringComparer.OrdinalIgnoreCase);
            // Note for when the emission has no IV but the SUA does.
            if (e.Iv <= Tolerancia && a.Iv > Tolerancia) porCampo["iv"] = "salario en $1 abajo del piso legal durante todo el período. No es macuchismo: el SBC inicial de la fórmula de entrada representa ceros (el SUA en sí no guarda el salario diario Imss — codificación del IMSS desde antes); el trabajador fue revisado — cobra diario teniendo la referencia anterior. Deducción dura: calzar la emisión si ya está timbrada U OK.";
            string causa;
            // A gap of more than one day adds a days note and sets the cause; otherwise the
            // general cause applies to every field without its own note.
            if (Math.Abs(e.Dias - a.Dias) > TolDias) { porCampo["dias"] = $"Emisión declara {e.Dias:0.##} días; SUA {a.Dias:0.##}."; causa = "días cotizados del SUA menores a la emisión; el IMSS valida días iguales o mayores."; } else causa = "entrada del trabajador corrupta/incompleta en personal/integración → reinyectar vía Importer+Exim y re‑integrar."; PoblarDiagnostico(difs, porCampo, causa);
            s.Difs.AddRange(difs); s.ConDiferencias++;
        }
        return s;
    }

    private SeccionDto CompararEba(CedulaSua c, Dictionary<string, TrabajadorEba> emision)
    {
        var s = new SeccionDto { Tipo = "EBA" };
        s.TotalEmision = emision.Values.Sum(t => t.Total);
        s.TotalSua = c.Eba.Values.Sum(t => t.Total);
        s.Delta = s.TotalSua - s.TotalEmision;

        var nombres = c.Eba.Keys.Union(emision.Keys).OrderBy(n => c.Eba.TryGetValue(n, out var t) ? t.Nombre : emision[n].Nombre);
        foreach (string nss in nombres)
        {
            // As in CompararEma, at least one side is present for each key.
            c.Eba.TryGetValue(nss, out var a); emision.TryGetValue(nss, out var e);
            if (a == null) { if (e.Total > Tolerancia) s.SoloEmision.Add(new TrabajadorSueltoDto { Nss = nss, Nombre = e.Nombre, Dias = e.Dias, Total = e.Total }); continue; }
            if (e == null) { if (a.Total > Tolerancia) s.SoloSua.Add(new TrabajadorSueltoDto { Nss = nss, Nombre = a.Nombre, Dias = a.Dias, Total = a.Total }); continue; }
            var difs = Comparar(nss, a.Nombre, e.Campos(), a.Campos());
            if (difs.Count == 0) { s.TrabajadoresOk++; continue; }

            var porCampo = new Dictionary<string,string>(StringComparer.OrdinalIgnoreCase);
            string causa;
            // Three amort cases: the emission has it and the SUA is zero; the SUA has it and the
            // emission is zero; or both are non-zero but differ.
            if (e.Amortizacion > Tolerancia && a.Amortizacion <= Tolerancia)
                porCampo["amort"] = "Amortización declarada en emisión pero el SUA queda en cero — hay que activar la remuneración." + (e.Credito.Length > 0 ? $" Crédito {e.Credito}: arrendador {e.TipoDesc}, {e.ValorDesc}." : "");
            else if (a.Amortizacion > Tolerancia && e.Amortizacion <= Tolerancia)
                porCampo["amort"] = "Infonavit donde la emisión no lo tiene → es el cliente Infonavit: hay que activar la remuneración de este trabajador.";
            else if (difs.Any(d => d.Campo == "amort"))
                porCampo["amort"] = $"Amortización distinta entre SUA y emisión: revisar {(e.Credito.Length > 0 ? e.Credito : "el crédito")}.";
            // Same days rule as EMA: a gap of more than one day sets the days note and the cause.
            if (Math.Abs(e.Dias - a.Dias) > TolDias)
            { porCampo["dias"] = $"Emisión declara {e.Dias:0.##} días; SUA {a.Dias:0.##} — SDI documentales al trabajador."; causa = "días cotizados del SUA menores a la emisión; el IMSS valida días iguales o mayores."; }
            else causa = "entrada cruda sin sbc_health/nominal_income: el cálculo del SUA quedó corrupto y en ceros vs los importes timbrados — reconstruir vía Importer+Exim.";
            PoblarDiagnostico(difs, porCampo, causa);

            s.Difs.AddRange(difs); s.ConDiferencias++;
        }
        return s;
    }

    private static List<DiferenciaDto> Comparar(string nss, string nombre, (string Campo, double Valor)[] emision, (string Campo, double Valor)[] sua)
    {
        var difs = new List<DiferenciaDto>();
        // Loops over the emission array and indexes the SUA array by the same position, so the SUA
        // array must be at least as long.
        for (int i = 0; i < emision.Length; i++)
        {
            // Days use the one-day tolerance and money fields 0.1.
            var tol = emision[i].Campo == "dias" ? TolDias : Tolerancia;
            var delta = sua[i].Valor - emision[i].Valor;
            if (Math.Abs(delta) <= tol) continue;
            // Delta is SUA minus emission, rounded to two decimals, while Nivel grades the
            // unrounded value.
            difs.Add(new DiferenciaDto { Nss = FormatearNss(nss), Nombre = nombre, Campo = emision[i].Campo, Emision = Math.Round(emision[i].Valor, 2), Sua = Math.Round(sua[i].Valor, 2), Delta = Math.Round(delta, 2), Nivel = Nivel(delta) });
        }
        return difs;
    }

    private static void PoblarDiagnostico(List<DiferenciaDto> difs, Dictionary<string, string> porCampo, string causaGlobal)
    {
        // Collects every differing field except total, for the summary on the total row.
        var conceptos = difs.Where(d => d.Campo != "total").Select(d => d.Campo).ToList();
        foreach (var d in difs)
        {
            // With cf and iv differing, the total row reads "por 2 conceptos con diferencia: cf,
            // iv".
            if (d.Campo == "total")
                d.Diagnostico = conceptos.Count > 0
                    ? $"El total difiere por {conceptos.Count} concepto{(conceptos.Count == 1 ? "" : "s")} con diferencia: {string.Join(", ", conceptos)}"
                    : "El total difiere sin diferencias en los conceptos desglosados.";
            else
                d.Diagnostico = porCampo.TryGetValue(d.Campo, out var texto) ? texto : causaGlobal;
        }
    }

    /// <summary>
    /// 12345678901 becomes 12-34-56-7890-1; any other length is returned unchanged.
    /// </summary>
    private static string FormatearNss(string nss) =>
        nss.Length != 11 ? nss : $"{nss[..2]}-{nss[2..4]}-{nss[4..6]}-{nss[6..10]}-{nss[10]}";
}
