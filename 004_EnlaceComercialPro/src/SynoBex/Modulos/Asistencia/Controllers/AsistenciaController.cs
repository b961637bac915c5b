/*
 * Holds the shared lookup tables, regexes, parsing helpers and request and row types used by the
 * attendance controller's other parts. The string arrays are the fixed option lists for clearance,
 * meal and authorisation modes, justification reasons and employee types. The dictionaries map
 * punch mnemonics to configuration key names and document types to upload rules. During a schedule
 * import, ResolverHorarioEmpleado is called once per employee row with the same `nuevos` and
 * `planeados` collections, so each new shift is planned only once and gathers every department
 * that uses it. AuditaFila builds the per-line report for that import, and HorarioTurno turns
 * minute offsets into clock text and dates.
 */
using System.Collections.Concurrent;
using System.Globalization;
using System.Text;
using System.Text.Json.Serialization;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Filters;
using SynoBex.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    private static readonly CultureInfo Mx = new("es-MX");

    /// <summary>
    /// Every mnemonic listed here is also a key of NombreClave, so each one resolves to a
    /// configuration key name.
    /// </summary>
    private static readonly string[] MnemosNecesarios =
    {
        "ENTRADA",
        "ENTRADA_COMIDA",
        "SALIDA_NORMAL",
        "EXTRAS",
        "COMPLEMENTO"
    };

    internal static readonly string[] ModosIncompleta = { "MA + DR", "SA + DR", "Reconstruir" };

    /// <summary>
    /// Ordered Monday first (index 0 is Lunes, 6 is Domingo), unlike DayOfWeek, where Sunday is 0,
    /// so a DayOfWeek value cannot index this array directly.
    /// </summary>
    private static readonly string[] NombreDia =
    {
        "Lunes", "Martes", "Miércoles", "Jueves", "Viernes", "Sábado", "Domingo"
    };

    private static readonly DateTime LunesBase = new(2020, 1, 1);

    // Lista canónica para el endpoint GET /empleados (filtro frontend "Tipo").
    internal static readonly string[] TiposEmpleado =
    {
        "Administrativo", "Intendente", "Otros", "Vendedor Planta", "Vendedor Cobro", "Vendedor Pedido", "Ventas", "Repartidor"
    };

    /// <summary>
    /// Group 1 captures the date text after "Enviado", either numeric like d/m/yyyy or a
    /// capitalised three-letter month as in "Mmm d, yyyy"; the numeric form does not fix whether
    /// day or month comes first.
    /// </summary>
    private static readonly System.Text.RegularExpressions.Regex RxEnviado = new(
        @"Enviado\s+(\d{1,2}/\d{1,2}/\d{4}|[A-Z][a-z]{2}\s+\d{1,2},?\s+\d{4})",
        System.Text.RegularExpressions.RegexOptions.Compiled);

    /// <summary>
    /// Maps a document type to its file prefix and its allowed extensions packed into one string;
    /// "complemento" reuses the "adelanto" prefix, so both types share that prefix.
    /// </summary>
    private static readonly Dictionary<string, (string prefijo, string extensiones)> DocsPermitidos =
        new()
        {
            ["recibo"]    = ("recibo",    ".pdf"),
            ["adelanto"]  = ("adelanto",  ".pdf.xml"),
            ["complemento"] = ("adelanto", ".pdf.xml"),
            ["ine"]       = ("ine",       ".png.jpg")
        };

    /// <summary>
    /// "DC + SA" appears both here and in ModosAutoriza.
    /// </summary>
    internal static readonly string[] ModosComida = { "MA + MC", "DC + SA" };
    internal static readonly string[] ModosAutoriza = { "DC + SA", "Central", "Terceros" };

    internal static readonly string[] ModosQuien = { "R1", "R2" };
    internal static readonly string[] MotivosBase = { "Olvidó marcar", "No hubo luz", "No hubo internet", "Falla del reloj", "Otro" };

    /// <summary>
    /// Maps a punch mnemonic to its configuration key name; the lookup ignores case, so "entrada"
    /// and "ENTRADA" find the same entry.
    /// </summary>
    private static readonly Dictionary<string, string> NombreClave = new(StringComparer.OrdinalIgnoreCase)
    {
        ["ENTRADA"]        = "reentra_tolerancia_1",
        ["ENTRADA_COMIDA"] = "reentra_tolerancia_3",
        ["SALIDA_COMIDA"]  = "comida_minima",
        ["SALIDA_NORMAL"]  = "salida_minima",
        ["EXTRAS"]         = "extras_minutos_minimos",
        ["COMPLEMENTO"]    = "complemento_inicio",
        ["SIN_CONFIANZA"]  = "sin_confianza_minutos",
        ["SALIDA_ANTICIPADA"] = "salida_anticipada_minutos",
    };

    /// <summary>
    /// A case-insensitive subset of the NombreClave keys.
    /// </summary>
    private static readonly HashSet<string> ClavesDias = new(StringComparer.OrdinalIgnoreCase)
    {
        "ENTRADA", "COMPLEMENTO", "SIN_CONFIANZA",
    };

    private static readonly System.Text.RegularExpressions.Regex RxCorreo =
        new(@"^[^@\s]+@[^@\s]+\.[^@\s]+$");

    /// <summary>
    /// Uses the default comparer, so lookups here are case-sensitive, unlike the neighbouring sets.
    /// </summary>
    private static readonly Dictionary<string, string> StdDefault = new()
    {
        ["SIN_CONFIANZA"] = "SIN CONF.",
        ["CRITICO"]       = "CRÍTICO",
    };

    /// <summary>
    /// OrdinalIgnoreCase folds letter case but not accents, so "N.ENRIQUEZ" would not match
    /// "N.Enríquez".
    /// </summary>
    private static readonly HashSet<string> MunicipiosFrontera = new(StringComparer.OrdinalIgnoreCase)
    {
        "OJINAGA", "ACUÑA", "PIEDRAS NEGRAS", "NUEVO LAREDO", "REYNOSA", "MATAMOROS",
        "NOGALES", "CAUCEDO", "LAGUNA SALADA",
        "SAN LUIS RIO COLORADO", "SANTA GERTRUDIS",
        "EL HIGUERON", "OSCAR FLORES", "BAY OF LAND",
        "PUENTE INTERNACIONAL 1", "PUENTE INTERNACIONAL 2", "PUENTE INTERNACIONAL 3",
        "URUREN Y PUENTE INTERNACIONAL",
        "PUENTE INTERNACIONAL", "N.Enríquez", "La Bota",
        "TRIP FREE", "COLONIA ALIANZA", "FUENTE FLUME",
        "CIUDAD JUAREZ II", "DOS HERMANOS", "CIUDAD MIER", "BENITO JUAREZ", "GUADALUPE",
        "ARBOL DE PAN",
    };

    /// <summary>
    /// As with the municipalities, "Nuevo Leon" without the accent would not match.
    /// </summary>
    private static readonly HashSet<string> EstadosFrontera = new(StringComparer.OrdinalIgnoreCase)
    {
        "Baja California", "Baja California Sur",
        "Chihuahua", "Coahuila", "Nuevo León",
        "Sonora", "Tamaulipas",
    };

    /// <summary>
    /// Accepts an optional capital "D", then I/Í in either case, "a", an optional "s", optional
    /// spaces and digits: "Días 6" captures "6". A lowercase leading "d" is not matched.
    /// </summary>
    private static readonly System.Text.RegularExpressions.Regex DiasTurnoRx =
        new(@"^(?:D)?[ÍIíi]as?\s*(\d+)");

    /// <summary>
    /// FormD splits accented letters into a base letter plus a combining mark ("í" becomes "i" and
    /// a mark); the marks stay in the string. Null becomes an empty string.
    /// </summary>
    internal static string Norm(string? x) => (x ?? "").Normalize(System.Text.NormalizationForm.FormD);

    /// <summary>
    /// Returns 0 both when the key is missing and when the text does not parse, so callers cannot
    /// tell those cases from a stored zero. Invariant culture means "." is the decimal point.
    /// </summary>
    private static decimal Dec(string key, IReadOnlyDictionary<string, string> valores)
    {
        return !valores.TryGetValue(key, out var v) ? 0m : decimal.TryParse(v, NumberStyles.Number, CultureInfo.InvariantCulture, out var d) ? d : 0m;
    }

    /// <summary>
    /// Returns null when the key is missing or the text is not an integer; parsing uses the current
    /// culture.
    /// </summary>
    private static int? Int(string key, IReadOnlyDictionary<string, string> valores)
    {
        return !valores.TryGetValue(key, out var v) ? null : int.TryParse(v, out var i) ? i : null;
    }

    private bool CoincideClaveFila(FilaSemana x) => x.Id == _empleadoApp;

    /// <summary>
    /// Requests of class "Checador" get their type translated through TiposJustificante (falling
    /// back to the raw type) and a start date with time; other classes keep the raw type and a
    /// date-only start. Only pending Checador requests made by the current user, compared ignoring
    /// case, are cancellable.
    /// </summary>
    private object MapearSolicitud(EmpleadoAppDatos.Solicitud x)
        => new
        {
            clase = x.Clase,
            id = x.Id,
            tipo = x.Tipo,
            tipoTxt = x.Clase == "Checador" ? AsistenciaCalculo.TiposJustificante.GetValueOrDefault(x.Tipo, x.Tipo) : x.Tipo,
            desde = x.Clase == "Checador" ? x.Desde.ToString("yyyy-MM-ddTHH:mm:ss") : x.Desde.ToString("yyyy-MM-dd"),
            hasta = x.Hasta?.ToString("yyyy-MM-ddTHH:mm:ss"),
            estado = x.Estado,
            motivo = x.Motivo,
            nota = x.Nota,
            conDocumento = x.ConDocumento,
            puedeCancelar = x.Clase == "Checador" && x.Estado == "Pendiente" && string.Equals(x.SolicitadoPor, Usuario, StringComparison.OrdinalIgnoreCase),
        };

    /// <summary>
    /// Unknown keys come back unchanged.
    /// </summary>
    internal static string TraducirTipoAClaveJustificante(string k)
        => AsistenciaCalculo.TiposJustificante.GetValueOrDefault(k, k);

    // Resuelve el horario de un empleado de catálogo: turno del centro si calza,
    // turno ya planeado en esta importación, o un turno nuevo a fabricar.
    // Devuelve el mensaje de error, o null cuando el horario quedó resuelto.
    private static string? ResolverHorarioEmpleado(
        HorarioXl h,
        string depto,
        out TurnoCentroRow? ex,
        out string? clave,
        Dictionary<string, (string nombre, HorarioXl horario, List<string> deptos)> nuevos,
        List<TurnoCentroRow> delCentro,
        HashSet<string> planeados)
    {
        // Both outputs are reset first; on success exactly one is set (`ex` for an existing centre
        // shift, `clave` for a planned one), and on error both stay null.
        ex = null;
        clave = null;
        // An unnamed schedule already planned under its Clave only gains the department; this
        // skips ResolverHorario, whose planned-name check would otherwise see that shift as taken.
        if (h.Nombre == null && nuevos.TryGetValue(h.Clave, out var existenteSin))
        {
            if (!existenteSin.deptos.Contains(depto)) existenteSin.deptos.Add(depto);
            clave = h.Clave;
            return null;
        }

        var (turnoCentro, nombrePlaneado, error) = ResolverHorario(delCentro, h, planeados);
        if (error != null) return error;
        if (turnoCentro != null)
        {
            ex = turnoCentro;
            return null;
        }

        // Named schedules get a composite key: Clave "A1" with Nombre "noche" gives "A1:NOCHE", so
        // two names on one Clave become separate new shifts.
        var nombreFabricado = h.Nombre == null ? h.Clave : $"{h.Clave}:{h.Nombre.ToUpperInvariant()}";
        if (!nuevos.ContainsKey(nombreFabricado))
        {
            nuevos[nombreFabricado] = (nombrePlaneado, h, new List<string> { depto });
            // The upper-cased planned name goes into `planeados` so later calls to ResolverHorario
            // in the same import see it as used.
            planeados.Add(nombrePlaneado.ToUpperInvariant());
        }
        else if (!nuevos[nombreFabricado].deptos.Contains(depto))
        {
            nuevos[nombreFabricado].deptos.Add(depto);
        }

        clave = nombreFabricado;
        return null;
    }

    private static object AuditaFila(IReadOnlyList<string> lineas, int indice, string estado, string error, EmpXl? e = null, AsistenciaCalculo.Turno? t = null)
    {
        // `indice` is zero-based and must be within `lineas`; the report shows it one-based, and
        // `texto` keeps only the first 9 characters of the line.
        var codTruncado = lineas[indice].Length > 9 ? lineas[indice][..9] : lineas[indice];
        // Rotating shifts show only their name with " (rotativo)"; fixed shifts add entry and exit
        // times.
        var turDet = t == null
            ? null
            : t.EsRotativo
                ? t.Nombre + " (rotativo)"
                : $"{t.Nombre} {t.HoraEntrada:hhmm}-{t.HoraSalida:hhmm}";
        return new
        {
            linea = indice + 1,
            texto = codTruncado,
            estado,
            error,
            expedienteId = e?.Id,
            nombre = e?.Nombre,
            centro = e?.Centro,
            actual = e?.Turno,
            turnoId = t?.Id,
            turno = turDet,
        };
    }

    /// <summary>
    /// Times are minutes since midnight of the shift's date.
    /// </summary>
    internal sealed class HorarioTurno
    {
        public AsistenciaCalculo.Turno Turno = null!;
        public int InicioMin;
        public int FinMin;
        public int? ComidaInicioMin;
        public int? ComidaFinMin;
        public bool Activo;

        public static string FormatoHora(int min)
        {
            // The double modulo brings any value into 0–1439, negatives included: -30 gives 1410,
            // shown as "23:30", and 1500 gives 60, shown as "01:00".
            var normalizado = (min % 1440 + 1440) % 1440;
            return $"{normalizado / 60:00}:{normalizado % 60:00}";
        }

        public DateTime FechaHora(DateTime f, int min)
        {
            // For a shift that crosses midnight, minutes earlier than InicioMin fall on the next
            // day: with InicioMin 1320 (22:00), min 360 becomes 1800, that is 06:00 the following
            // day. Turno must be set before this is called.
            return f.Date.AddMinutes(Turno.CruzaMedianoche && min < InicioMin ? min + 1440 : min);
        }
    }
}

public partial class AsistenciaController
{
    /// <summary>
    /// All fields are nullable, so fields missing from the request body bind to null.
    /// </summary>
    public sealed class CompletarDto
    {
        public int[]? Expedientes { get; set; }
        public DateTime? Fecha { get; set; }
        public string? Motivo { get; set; }
        public bool? ConComida { get; set; }
        public int[]? ConfirmarBaja { get; set; }
    }
}

public partial class AsistenciaController
{
    private sealed class VerificacionExpRow
    {
        public int Id { get; set; }
        public string? Nombre { get; set; }
        public string? Estatus { get; set; }
        public DateTime? FechaIngreso { get; set; }
        public DateTime? FechaBaja { get; set; }
        public string? Codigo { get; set; }
    }
}

public partial class AsistenciaController
{
    private sealed class ConsolidadoRow
    {
        public string? Estado { get; set; }
        public DateTime? Baja { get; set; }
        public DateTime? Reingreso { get; set; }
    }
}

public partial class AsistenciaController
{
    public sealed class ChecoJustDto
    {
        /// <summary>
        /// Not nullable, so a body without it binds to 0.
        /// </summary>
        public int ExpedienteId { get; set; }
        public DateTime? Fecha { get; set; }
        public string? Decision { get; set; }
    }

    public sealed class CerrarDto
    {
        public DateTime? Fecha { get; set; }
        public int? Centro { get; set; }
        public int? Tipo { get; set; }
    }

    public sealed class ReabrirDto
    {
        public string? Motivo { get; set; }
    }
}

public partial class AsistenciaController
{
    public sealed class Celda
    {
        /// <summary>
        /// The string fields default to "" and never serialise as null.
        /// </summary>
        public string Fecha { get; set; } = "";
        public string Codigo { get; set; } = "";
        public string Clase { get; set; } = "";
        public string Texto { get; set; } = "";
        public string? Entrada { get; set; }
        public string? Comida { get; set; }
        public string? Regreso { get; set; }
        public string? Salida { get; set; }
        public double? Horas { get; set; }
        public int HeMin { get; set; }
        public int HePendienteMin { get; set; }

        /// <summary>
        /// NoEsAusencia and PorAclarar stay on the server side; JsonIgnore leaves them out of the
        /// response.
        /// </summary>
        [JsonIgnore]
        public bool NoEsAusencia { get; set; }

        [JsonIgnore]
        public bool PorAclarar { get; set; }
    }
}

public partial class AsistenciaController
{
    public sealed partial class FilaSemana
    {
        public int Id { get; set; }

        public string Nombre
        {
            get => _nombre;
            set => _nombre = value;
        }

        public string? Centro { get; set; }
        public string? Codigo { get; set; }
    }
}
