/*
 * Turns already-loaded employee, filing and receipt data into dashboard alerts, checks termination
 * and hiring input, and reads ID details from document text or an AI reply, without touching
 * storage. Each dashboard method builds AvisoTableroMovil entries through NuevoAviso, and returns null
 * or an empty list when there is nothing to show. ValidarBaja and FaltanParaAlta produce error
 * text or missing items, and the message builders wrap that text, with SufijoDetalle appending an optional
 * detail. ErrorRespuestaIa must approve a reply before DesdeRespuestaIa slices it, and Parsear is
 * the regex path for plain text. The Leer* helpers serialize any response object to JSON and read
 * one property, giving null, false or empty on any failure.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using System.Text.RegularExpressions;
using SynoBex.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Personal.Modelos;
using EnlaceComercialPro.Modulos.Personal.Servicios;

namespace SynoBex.Modulos.Personal.Servicios;

/// <summary>Reglas puras del portal móvil: avisos del tablero, validaciones de baja y alta y
/// lectura de documentos. No acceden a datos, así son comprobables sin base de datos.</summary>
public static class ReglasMovilPersonal
{
    /// <summary>
    /// Public so callers can reuse the same wording; the methods in this class do not read these
    /// texts.
    /// </summary>
    public const string MsgError = "Ocurrió un error al procesar la solicitud.";
    public const string MsgSinTablas = "La empresa aún no tiene expedientes de personal.";
    public const string MsgNoExiste = "No existe el expediente.";
    public const string MsgYaBaja = "El expediente ya está de baja.";
    public const string MsgEstaDeBaja = "El expediente está de baja.";
    public const string MsgBajaHecha = "Expediente dado de baja.";
    public const string MsgImssSinPermiso = "Tu usuario no captura este movimiento en Movimientos IMSS: avisa a quien presenta los movimientos.";
    public const string MsgImssRevisa = "revisa Movimientos IMSS en el portal.";
    public const string NotaMovimiento = "Desde la app (Personal)";
    /// <summary>Dias maximos hacia ADELANTE para la fecha de baja. Hacia atras no hay tope de dias.</summary>
    public const int DiasBajaFutura = 30;
    /// <summary>
    /// Long arithmetic: 15 × 1024 × 1024 = 15,728,640 bytes.
    /// </summary>
    public const long MaxArchivo = 15L * 1024 * 1024;
    public const int PaginasPdf = 5;
    public const string MsgBajaSinNss = "Sin NSS: no se generó el aviso de baja al IMSS.";

    /// <summary>
    /// Every dashboard alert entry is built here, so Id, Nombre and Detalle are always filled the
    /// same way.
    /// </summary>
    private static EmpleadoAvisoMovil NuevoAviso(int id, string nombre, string detalle)
        => new() { Id = id, Nombre = nombre, Detalle = detalle };

    /// <summary>Avisos de constancias por NSS del empleado activo: sin constancia (o con la última
    /// marcada como baja) y salario capturado distinto al del aviso.</summary>
    public static List<AvisoTableroMovil> AvisosConstancias(
        IEnumerable<EmpleadoTableroMovil> activos, List<MovimientoConstancia> cons)
    {
        var avisos = new List<AvisoTableroMovil>();
        // With no filings loaded, no alerts are returned at all, not even for employees whose NSS
        // is invalid.
        if (cons.Count == 0) return avisos;
        // El más reciente por NSS que ya tiene constancia (fecha IMSS y no rechazado).
        var conFecha = cons
            .Where(c => c.Rechazado != true && c.Fecha != null)
            .GroupBy(c => c.Nss)
            .ToDictionary(g => g.Key,
                g => g.OrderByDescending(c => c.Fecha).ThenByDescending(c => c.Lote).First());
        // conFecha keeps one filing per NSS, and a tie on Fecha goes to the higher Lote. Each
        // employee lands in at most one bucket: invalid NSS, no filing, or latest filing of type B
        // in sinConst, and a salary mismatch in inconsist.
        var sinConst = new List<EmpleadoAvisoMovil>();
        var inconsist = new List<EmpleadoAvisoMovil>();
        foreach (var e in activos)
        {
            // Null becomes empty and spaces are trimmed; only exactly 11 digits pass, so a
            // 10-digit or empty NSS is flagged without a lookup.
            var nss = (e.Nss ?? "").Trim();
            if (!Regex.IsMatch(nss, @"^\d{11}$")) { sinConst.Add(NuevoAviso(e.Id, e.Nombre, "NSS inválido o faltante")); continue; }
            if (!conFecha.TryGetValue(nss, out var c))
            {
                sinConst.Add(NuevoAviso(e.Id, e.Nombre, "Sin constancia"));
                continue;
            }
            // Type B is matched case-insensitively, and those employees never get the salary
            // comparison.
            if (string.Equals(c.Tipo, "B", StringComparison.OrdinalIgnoreCase))
                sinConst.Add(NuevoAviso(e.Id, e.Nombre, $"alta marcada baja el {c.Fecha:dd/MM/yyyy}"));
            else if (e.Sdi is > 0m and var sdi && c.Salario is > 0m and var sal
                     && Math.Abs(sdi - sal) > 0.5m)
                inconsist.Add(NuevoAviso(e.Id, e.Nombre,
                    $"captura ${sdi:0.##} vs aviso ${sal:0.##}"));
        }
        // When both buckets have entries, sin-constancia comes before alta-inconsistente in the
        // returned list.
        if (sinConst.Count > 0)
            avisos.Add(new AvisoTableroMovil
            {
                Clave = "sin-constancia", Titulo = "Empleados sin constancia de Movimientos IMSS",
                Nivel = "warning", Empleados = sinConst
            });
        if (inconsist.Count > 0)
            avisos.Add(new AvisoTableroMovil
            {
                Clave = "alta-inconsistente", Titulo = "Altas con fecha distinta al aviso del IMSS",
                Nivel = "danger", Empleados = inconsist
            });
        return avisos;
    }

    /// <summary>Movimientos IMSS pendientes de presentar, ligados al empleado por su NSS.</summary>
    public static AvisoTableroMovil AvisoPorPresentar(IEnumerable<EmpleadoTableroMovil> todos,
        List<MovimientoPorPresentarMovil> pend)
    {
        // Returns null, not an empty alert, when nothing is pending.
        if (pend.Count == 0) return null;
        var porNss = todos.Where(e => !string.IsNullOrEmpty(e.Nss))
            .GroupBy(e => e.Nss.Trim())
            .ToDictionary(g => g.Key, g => g.First().Id);
        // The pending NSS is looked up as given, and an unmatched one gets Id 0. The type code is
        // shown as its name from DispmagFormato.Tipos, or as the raw code when it is not listed
        // there.
        return new AvisoTableroMovil
        {
            Clave = "por-presentar", Titulo = "Movimientos IMSS sin presentar", Nivel = "warning",
            Empleados = pend.Select(p => NuevoAviso(
                porNss.TryGetValue(p.Nss, out var id) ? id : 0,
                p.Nombre,
                $"{DispmagFormato.Tipos.GetValueOrDefault(p.Tipo, p.Tipo)} del {p.Fecha:dd/MM/yyyy}"
                + (p.Estatus == "Exitoso" ? " · exitoso, el NSS nunca se capturó"
                    : " · aún no se presenta"))).ToList()
        };
    }

    /// <summary>Documentos básicos que faltan en el expediente de cada empleado activo.</summary>
    public static AvisoTableroMovil AvisoDocumentos(IEnumerable<EmpleadoTableroMovil> activos)
    {
        // Docs is a '/'-separated list compared piece by piece with exact codes. Example: "INE/LV"
        // yields "Falta: RDOM, PAS" in DocumentosBasicos order, and null Docs lists all four.
        var sinDocs = activos
            .Select(e => (e, faltan: DocumentosBasicos.Where(d => !(e.Docs ?? "").Split('/').Contains(d)).ToArray()))
            .Where(x => x.faltan.Length > 0)
            .Select(x => NuevoAviso(x.Item1.Id, x.Item1.Nombre, "Falta: " + string.Join(", ", x.faltan)))
            .ToList();
        if (sinDocs.Count == 0) return null;
        return new AvisoTableroMovil
        {
            Clave = "sin-documentos", Titulo = "Expedientes sin documentos básicos",
            Nivel = "info", Empleados = sinDocs
        };
    }

    /// <summary>Recibos cancelados por empleado.</summary>
    public static AvisoTableroMovil AvisoCancelados(List<RecibosCanceladosMovil> canc)
    {
        // Null when there are no cancelled receipts; each employee's N goes at the start of the
        // detail.
        if (canc.Count == 0) return null;
        return new AvisoTableroMovil
        {
            Clave = "cancelados", Titulo = "Recibos cancelados", Nivel = "danger",
            Empleados = canc.Select(c =>
                     NuevoAviso(c.Id, c.Nombre, $"{c.N}: recibo cancelado, pero no se pagó"))
                .ToList()
        };
    }

    /// <summary>Causa normalizada: recortada o vacía.</summary>
    public static string Causa(MovilBajaReq r) => (r?.Causa ?? "").Trim();

    /// <summary>Regla para dar de baja a un empleado desde la app: devuelve null si la fecha y la
    /// causa son válidas y el mensaje de error si no. La fecha no puede quedar a mas de
    /// <see cref="DiasBajaFutura"/> dias hacia adelante; hacia atras no hay tope.
    /// <paramref name="hoy"/> se inyecta para que la regla sea comprobable sin depender del reloj.</summary>
    public static string ValidarBaja(MovilBajaReq r, DateTime hoy)
    {
        // Checks run in a fixed order and only the first failure is returned. Only the date part
        // counts: with hoy as day D, D+30 passes, D+31 fails, and any past date passes.
        if (r?.Fecha == null) return "Indica la fecha en que terminó su relación laboral.";
        // "Hasta 30 dias" incluye hoy y los 30 completos hacia adelante, no el de 31.
        if (r.Fecha.Value.Date > hoy.Date.AddDays(DiasBajaFutura))
            return "La fecha no puede ser posterior a 30 días a partir de hoy.";
        // A cause made only of spaces counts as empty because Causa trims it.
        if (Causa(r) == "") return "Captura por qué se dio de baja.";
        return null;
    }

    /// <summary>Notas del expediente con el rastro de la baja (fecha, causa y notas) agregado al
    /// final de las previas.</summary>
    public static string NotasConBaja(string previas, DateTime ahora, string causa, string notas)
    {
        // The new entry always ends with a period. notas is trimmed and labelled only when it is
        // not blank.
        var nota = $"{ahora:dd/MM/yyyy} Dado de baja desde App; Causa: {causa};"
                   + $" {(string.IsNullOrWhiteSpace(notas) ? "" : "Notas: " + notas.Trim())}.";
        // Blank previas are dropped; otherwise the entry is appended after a newline, so the
        // history grows at the end.
        return string.IsNullOrWhiteSpace(previas) ? nota : previas + "\n" + nota;
    }

    /// <summary>Mensaje del resultado de la baja ante el IMSS.</summary>
    public static string MensajeImssBaja(bool ok, string msg)
        => ok ? "Expediente dado de baja en el IMSS" + SufijoDetalle(msg) : "Baja rechazada por el IMSS: " + msg;

    /// <summary>Datos mínimos para crear un expediente: NSS, nombre y apellido paterno, fecha de
    /// ingreso y salario.</summary>
    public static List<string> FaltanParaAlta(ExpedienteDto d)
    {
        // Items are added in a fixed order, and an empty list means the record can be created.
        var faltan = new List<string>();
        // Only presence is checked here; the 11-digit length is not validated.
        if (string.IsNullOrEmpty(d.Nss)) faltan.Add("NSS (de 11 dígitos)");
        if (string.IsNullOrEmpty(d.ApellidoPaterno) || string.IsNullOrEmpty(d.Nombre))
            faltan.Add("nombre y apellido paterno");
        if (d.FechaIngreso == null) faltan.Add("fecha de ingreso");
        // Null, zero and negative Sdi all count as missing.
        if (d.Sdi is not > 0m) faltan.Add("salario del sobrecargo");
        return faltan;
    }

    /// <summary>Mensaje único de faltantes: el que muestra la pre-validación del portal.</summary>
    public static string MensajeFaltanAlta(List<string> faltan)
        => "Completa primero, a mano: " + string.Join(", ", faltan)
           + " (el resto puede sacarlo la IA desde el expediente físico).";

    /// <summary>Mensaje de afiliación exitosa con el detalle del IMSS cuando lo hay.</summary>
    public static string MensajeAltaOk(string msg)
        => "Afiliación creada y registrada en el IMSS" + SufijoDetalle(msg);

    /// <summary>Mensaje cuando el IMSS rechazó la alta: la afiliación no se creó.</summary>
    public static string MensajeAltaError(string msg)
        => "Afiliación no creada, el IMSS rechazó la alta: " + msg;

    /// <summary>
    /// Turns an optional detail into a ": detail" suffix, or nothing when empty; msg is expected to
    /// be non-null because its Length is read.
    /// </summary>
    private static string SufijoDetalle(string msg)
    {
        if (msg.Length > 0) return ": " + msg;
        return "";
    }

    /// <summary>Código de tipo de documento a partir del tipo que devuelve la IA.</summary>
    public static string TipoDe(string tipoIa)
    {
        // Case-insensitive substring tests in which the first match wins, in the order INE, LV,
        // PASAPORTE, RDOM; null or no match gives "OTRO".
        var t = (tipoIa ?? "").ToUpperInvariant();
        return t.Contains("INE") ? "INE"
            : t.Contains("LV") ? "LV"
            : t.Contains("PASAPORTE") ? "PAS"
            : t.Contains("RDOM") ? "RDOM"
            : "OTRO";
    }

    /// <summary>CURP, RFC, NSS, CP, nombre y tipo de documento a partir del texto del PDF, sin IA.
    /// Función pura, comprobable sin BD.</summary>
    public static DocumentoEmpleadoTexto Parsear(string texto)
    {
        // Blank text returns an object that no pattern has filled.
        var d = new DocumentoEmpleadoTexto();
        if (string.IsNullOrWhiteSpace(texto)) return d;
        // Field patterns run on an uppercased copy; the name pattern further down runs on the
        // original text with IgnoreCase, so the name keeps its casing.
        var t = texto.ToUpperInvariant();
        // CURP: 18 caracteres con la estructura real (4 letras, 6 dígitos...).
        var mc = Regex.Match(t, @"\b([A-Z][AEIOUX][A-Z]{2}\d{6}[HM][A-Z]{5}[A-Z0-9]\d)\b");
        // Only the first CURP-shaped token in the text is used.
        if (mc.Success) d.Curp = mc.Groups[1].Value;
        // RFC persona física (13): su prefijo de 10 tiene que coincidir con la CURP cuando la
        // hay, para no tomar por RFC cualquier token de 13 caracteres del documento.
        var mr = Regex.Match(t, @"\b([A-Z&Ñ]{4}\d{6}[A-Z0-9]{3})\b");
        // An RFC is kept only when its first 10 characters equal the CURP's; if no CURP was found,
        // it is compared with an empty string and never kept.
        if (mr.Success && mr.Groups[1].Value == (d.Curp.Length >= 10 ? d.Curp[..10] : ""))
            d.Rfc = mr.Groups[1].Value;
        // NSS: anclado a su etiqueta; si no aparece, se intenta el segundo patrón.
        var mn = Regex.Match(t, @"C\.\s*SEC\.?\s*SO[^\d]{0,15}(\d{11})");
        // Fallback: 11 digits right before a period, after "CURP" and an optional "DE ACUERDO"
        // clause of up to 200 characters without a period.
        if (!mn.Success)
            mn = Regex.Match(t, @"CURP\s*(?:DE\s*ACUERDO[^\.]{0,200}?)?(\d{11})(?=\s*\.)");
        if (mn.Success) d.Nss = mn.Groups[1].Value;
        // Five digits after "C. P.", allowing spaces or a colon in between.
        var mp = Regex.Match(t, @"C\.\s*P\.\s*[:\s]*?(\d{5})\b");
        if (mp.Success) d.Cp = mp.Groups[1].Value;
        // The name is 3 to 80 characters, taken lazily, and ends at a double space or before "NUM"
        // or "C SEC"; commas are then turned into spaces.
        var mo = Regex.Match(texto, @"NOMBRE COMPLETO\s+(.{3,80}?)(?:\s{2,}|\s+NUM|\s+C\.?\s*SEC)",
            RegexOptions.IgnoreCase);
        if (mo.Success) d.Nombre = mo.Groups[1].Value.Trim().Replace(",", " ");
        bool credIne = t.Contains("INSTITUTO NACIONAL ELECTORAL");
        // Rules are tested top to bottom and the first true one decides; "INE" needs both the
        // hiring-request phrases or the electoral institute's name.
        d.TipoDoc = (t.Contains("SOLICITUD DE ALTA") && t.Contains("SEGURO SOCIAL")) || credIne ? "INE"
            : t.Contains("SUBDELEGACION") || t.Contains("SUA") ? "LV"
            : t.Contains("PASAPORTE") ? "PAS"
            : t.Contains("NACIMIENTO") || t.Contains("PASSPORT") ? "RDOM"
            : "OTRO";
        return d;
    }

    /// <summary>Error legible de una respuesta de la IA que no trae el objeto esperado.
    /// Devuelve <c>null</c> cuando la respuesta sí trae un objeto.</summary>
    public static string ErrorRespuestaIa(string raw)
    {
        // "(vacía)" is non-null, so callers treat blank replies as errors too.
        if (string.IsNullOrWhiteSpace(raw)) return "(vacía)";
        // Text around the object is allowed; a '{' is needed, followed later by a '}'.
        var ini = raw.IndexOf('{');
        var fin = raw.LastIndexOf('}');
        // The raw reply is cut to its first 120 characters for the message.
        if (ini < 0) return "Respuesta sin estructura JSON: " + raw[..Math.Min(120, raw.Length)];
        if (fin <= ini) return "Respuesta sin estructura JSON: " + raw[..Math.Min(120, raw.Length)];
        // Null means the reply has a brace pair that DesdeRespuestaIa can slice.
        return null;
    }

    /// <summary>Datos del documento a partir de la respuesta de la IA: recorta lo que rodea al
    /// objeto, pasa nombre, RFC y CURP a mayúsculas y deja NSS y CP sólo con dígitos.</summary>
    public static DocumentoEmpleadoTexto DesdeRespuestaIa(string raw)
    {
        // Keeps everything from the first '{' to the last '}', so fenced or commented replies
        // reduce to the object; invalid JSON inside still throws from Parse, which is not caught
        // here.
        var o = raw[raw.IndexOf('{')..(raw.LastIndexOf('}') + 1)];
        using var j = JsonDocument.Parse(o);
        return new DocumentoEmpleadoTexto
        {
            TipoDoc = TipoDe(TextoJson("tipo_documento", j)),
            Nombre = TextoJson("nombre_completo", j).ToUpperInvariant(),
            Rfc = TextoJson("rfc", j).ToUpperInvariant().Replace("-", ""),
            Curp = TextoJson("curp", j).ToUpperInvariant().Replace("-", ""),
            Nss = new string(TextoJson("nss", j).Where(char.IsDigit).ToArray()),
            Cp = new string(TextoJson("cp", j).Where(char.IsDigit).ToArray())
        };
    }

    /// <summary>Mensaje de un objeto de respuesta, con los destinatarios no enviados si los hay.</summary>
    public static string LeerMensaje(object v)
    {
        try
        {
            // Serializes the runtime object; the property lookups below are case-sensitive, so
            // names must match the serialized casing.
            var e = JsonSerializer.SerializeToElement(v);
            string r = null;
            // A non-string Message makes GetString throw, and the whole result becomes null
            // through the catch.
            if (e.TryGetProperty("Message", out var m)) r = m.GetString();
            // The list is appended even when Message is missing; the final Trim removes the
            // leading space this leaves.
            if (e.TryGetProperty("mailsNoEnviados", out var ns) && ns.ValueKind == JsonValueKind.Array)
                r = (r ?? "") + " No enviados a: "
                    + string.Join(", ", ns.EnumerateArray().Select(x => x.GetString()));
            // Null when neither property is present.
            return r?.Trim();
        }
        catch { return null; }
    }

    /// <summary>Bool genérico de un objeto de respuesta (duplicado, error).</summary>
    public static bool LeerBool(object v, string k)
    {
        try
        {
            var e = JsonSerializer.SerializeToElement(v);
            // Only a JSON true counts; a missing property, false, "true" as a string or 1 all give
            // false.
            return e.TryGetProperty(k, out var p) && p.ValueKind == JsonValueKind.True;
        }
        catch { return false; }
    }

    /// <summary>
    /// Returns idExistente when it is a JSON number that fits an int and null when it is missing;
    /// any other kind makes TryGetInt32 throw, and the catch returns null.
    /// </summary>
    public static int? LeerIdExistente(object v)
    {
        try
        {
            var e = JsonSerializer.SerializeToElement(v);
            return e.TryGetProperty("idExistente", out var p) && p.TryGetInt32(out var id) ? id : null;
        }
        catch { return null; }
    }

    /// <summary>Textos del array <c>avisos</c> de la respuesta de alta, unidos en uno solo.</summary>
    public static string LeerAvisos(object v)
    {
        try
        {
            var e = JsonSerializer.SerializeToElement(v);
            // EnumerateArray throws when avisos is not an array and GetString throws on non-string
            // items; both end in the empty string.
            if (e.TryGetProperty("avisos", out var a))
                return string.Join(", ", a.EnumerateArray().Select(x => x.GetString()));
        }
        catch { }
        return "";
    }

    /// <summary>Documentos que un expediente completo debe traer.</summary>
    public static readonly string[] DocumentosBasicos = ["LV", "RDOM", "INE", "PAS"];

    /// <summary>
    /// Missing or non-string properties give an empty string and strings come back trimmed, so the
    /// fields DesdeRespuestaIa builds are never null.
    /// </summary>
    private static string TextoJson(string k, JsonDocument a)
        => a.RootElement.TryGetProperty(k, out var v) && v.ValueKind == JsonValueKind.String
            ? (v.GetString() ?? "").Trim()
            : "";
}
