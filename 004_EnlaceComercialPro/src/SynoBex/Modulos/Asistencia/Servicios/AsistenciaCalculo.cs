/*
 * Works out one employee's attendance for one day from that day's punches, with no database or
 * network calls, so every result depends only on the arguments. A Turno is first narrowed to the
 * schedule that applies on the date: the shift of the week in a rotation, then that weekday's own
 * hours. Calcular passes that schedule to CalcularBase, which pairs the valid punches and derives
 * hours, meal use, lateness and a base state. Calcular then lets a justification, a holiday, a
 * worked rest day, a missing exit, an early exit or overtime override or extend that base state.
 * Ventana gives the time range whose punches belong to a date, TextoChecada builds the message
 * shown at punch time, and the token helpers issue and parse the personal QR code.
 */
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

/// <summary>
/// Calculo PURO del historial de asistencia a partir de las checadas del dia.
/// Sin base de datos ni red: solo funciones deterministas, para poder probarlas.
/// </summary>
public static partial class AsistenciaCalculo
{
    /// <summary>Prefijo del QR: ECPA1:&lt;token&gt;. El token es aleatorio (hay uno por empleado).</summary>
    public const string QrPrefijo = "ECPA1:";

    /// <summary>Minutos de comida por encima de los del turno antes de avisar.</summary>
    public const int ComidaToleranciaMin = 10;

    /// <summary>Minutos de salida anticipada antes de mencionarla en el texto del dia.</summary>
    public const int SalidaToleranciaMin = 10;

    /// <summary>
    /// Token aleatorio para el QR personal (base64url, sin =). El scanner lo obtiene con
    /// TokenDeQr antes de mandarlo al backend. Regenerarlo deja invalidado el QR impreso.
    /// </summary>
    public static string NuevoToken(int bytes = 18) =>
        Convert.ToBase64String(RandomNumberGenerator.GetBytes(bytes)).TrimEnd('=').Replace('+', '-').Replace('/', '_');

    /// <summary>
    /// Returns the lowercase hex SHA-256 of the UTF-8 bytes; a null input is hashed as if it were
    /// an empty string, so it never throws.
    /// </summary>
    public static string Sha256Hex(string s) =>
        Convert.ToHexString(SHA256.HashData(Encoding.UTF8.GetBytes(s ?? ""))).ToLowerInvariant();

    /// <summary>Slug de la empresa para la ruta de fotos.</summary>
    public static string SlugEmpresa(string empresa) =>
        Regex.Replace(empresa ?? "", "[^a-z0-9]+", "_");

    /// <summary>
    /// Raiz de las fotos de asistencia de una empresa, bajo la carpeta de trabajo
    /// compartida del sistema.
    /// </summary>
    public static string RaizFotos(IConfiguration config, string empresa) =>
        Path.Combine(new ConfigIniReader(config).Obtener("config", "carpeta_trabajo").Trim(),
                     "asistencia", SlugEmpresa(empresa));

    /// <summary>El token de un QR ECPA1 ("ECPA1:abc"), o null si no es un QR de asistencia.</summary>
    public static string TokenDeQr(string qr)
    {
        // Null is treated as empty and surrounding spaces are removed, so a scanner that adds
        // whitespace or a newline still matches the prefix.
        qr = (qr ?? "").Trim();
        // The prefix check is ordinal, so it is case-sensitive: "ecpa1:" is not accepted.
        if (!qr.StartsWith(QrPrefijo, StringComparison.Ordinal)) return null;
        var t = qr[QrPrefijo.Length..];
        // The length limit of 20 to 30 base64url characters covers NuevoToken's default, where 18
        // bytes encode to exactly 24 characters with no padding; tokens made with a very different
        // byte count are rejected here.
        return Regex.IsMatch(t, "^[A-Za-z0-9_-]{20,30}$") ? t : null;
    }

    /// <summary>Los 4 tipos de checada.</summary>
    public static readonly string[] Tipos = ["ENTRADA", "COMIDA", "REGRESO", "SALIDA"];

    /// <summary>
    /// True si el causal es uno de los de incapacidad del catalogo de justificantes.
    /// </summary>
    public static bool EsIncapacidad(string t)
    {
        // Exact, case-sensitive match against six causes, including VACACIONES and maternity
        // leave, so the name is wider than "incapacidad"; every string here is also a key of
        // TiposJustificante, but not the other way round.
        return t == "Incapacidad IMSS" || t == "Incapacidad ISSSTE" || t == "Incapacidad del IMSS"
            || t == "Incapacidad paga el patron" || t == "VACACIONES" || t == "PERMISO DE DESCANSO POR MATERNIDAD";
    }

    /// <summary>Siguiente tipo segun lo ultimo checado el mismo dia.</summary>
    public static string TipoSiguiente(string ultimo)
    {
        // Case-insensitive: ENTRADA and REGRESO lead to SALIDA, COMIDA leads to REGRESO, and
        // SALIDA, null or any unknown value start again at ENTRADA.
        var u = (ultimo ?? "").ToUpperInvariant();
        return u == "ENTRADA" ? "SALIDA" : u == "COMIDA" ? "REGRESO" : u == "REGRESO" ? "SALIDA" : "ENTRADA";
    }

    /// <summary>Dias de descanso obligatorio de ley (MX) de un anio.</summary>
    public static Dictionary<DateTime, string> FestivosLey(int anio)
    {
        // Fixed-date holidays are built with the requested year, while the Monday-based ones come
        // from Primer, for example the third Monday of March or November.
        var d = new Dictionary<DateTime, string>
        {
            [new DateTime(anio, 1, 1)] = "Nuevo Ano",
            [Primer(2)] = "Dia de la Constitucion",
            [Primer(3, 3)] = "Natalicio de Juarez",
            [new DateTime(anio, 5, 1)] = "Dia del Trabajo",
            [new DateTime(anio, 9, 16)] = "Independencia",
            [Primer(11, 3)] = "Revolucion Mexicana",
            [new DateTime(anio, 12, 25)] = "Navidad",
        };
        // The handover holiday is added only in years whose distance from the year in this
        // expression is a multiple of six; the modulo is also zero for earlier years at that
        // distance.
        if ((anio - 2024) % 6 == 0) d[new DateTime(anio, 10, 1)] = "Transmision del Poder";
        return d;

        // n-esimo lunes del mes
        DateTime Primer(int mes, int n = 1)
        {
            // Moves forward from the 1st to the first Monday, then adds whole weeks: n = 3 returns
            // that Monday plus 14 days.
            var f = new DateTime(anio, mes, 1);
            while (f.DayOfWeek != DayOfWeek.Monday) f = f.AddDays(1);
            return f.AddDays(7 * (n - 1));
        }
    }

    /// <summary>
    /// A shift from the catalog; EnFecha and ConRol return modified clones, so the catalog instance
    /// passed in is never changed by the calculation.
    /// </summary>
    public sealed class Turno
    {
        public int Id { get; set; }
        public string Nombre { get; set; } = "";
        public int? CentroTrabajoId { get; set; }
        public TimeSpan HoraEntrada { get; set; }
        public TimeSpan HoraSalida { get; set; }
        /// <summary>
        /// Minutes after HoraEntrada that still count as on time; CalcularBase also waits this long
        /// before it stops reporting PENDIENTE.
        /// </summary>
        public int ToleranciaMin { get; set; }
        /// <summary>
        /// Minutes of meal break expected; CalcularBase subtracts it when no meal punches exist and
        /// compares real meal length against it.
        /// </summary>
        public int ComidaMin { get; set; }
        /// <summary>
        /// One character per weekday from Monday to Sunday, and any character other than '0' is a
        /// working day; the default works Monday to Saturday.
        /// </summary>
        public string Dias { get; set; } = "1111110";
        public bool Activo { get; set; } = true;

        /// <summary>Salida con hora/minutos menores a entrada: jornada que cruza medianoche.</summary>
        public bool CruzaMedianoche => HoraSalida < HoraEntrada;

        /// <summary>
        /// Rol de descanso asignado. Si define el dia, manda sobre el catalogo en Labora(fecha).
        /// </summary>
        public RolDescanso Rol { get; private set; }
        /// <summary>
        /// MemberwiseClone copies every property, so the original keeps its own Rol and only the
        /// copy gets the new roster.
        /// </summary>
        public Turno ConRol(RolDescanso rol) { var x = (Turno)MemberwiseClone(); x.Rol = rol; return x; }

        /// <summary>
        /// Si el turno se labora ese dia: el rol de descanso manda;
        /// si no, el bitmask del catalogo (L..D).
        /// </summary>
        public bool Labora(DateTime fecha)
        {
            // A roster that returns a value for the date wins; when it returns null or there is no
            // roster, the weekday mask decides.
            var r = Rol?.Labora(fecha);
            if (r.HasValue) return r.Value;
            // DayOfWeek counts from Sunday = 0, and adding 6 modulo 7 moves to Monday = 0, so
            // Sunday becomes index 6.
            var i = ((int)fecha.DayOfWeek + 6) % 7;
            // A mask that is not exactly seven characters long makes the shift non-working on
            // every day.
            return Dias.Length == 7 && Dias[i] != '0'; // catalogo L..D; "0000000" = nunca se labora
        }

        /// <summary>Horario por dia: entradas por (dia lunes=0 .. domingo=6).</summary>
        public string HorarioDias { get; set; } = ""; // "0=10:00-20:00;1=10:00-20:00;..."
        /// <summary>Rotacion de turnos por semana: IDs de turno separados por coma. Vacio = fijo.</summary>
        public string Rotacion { get; set; } = "";
        /// <summary>Fecha ancla desde cuya semana cuenta la rotacion.</summary>
        public DateTime? RotacionInicio { get; set; }

        /// <summary>True si este turno es un turno rotativo (tiene rotacion configurada).</summary>
        public bool EsRotativo => !string.IsNullOrWhiteSpace(Rotacion);

        /// <summary>IDs de turno de la rotacion, normalizados (vacio si no es rotativo).</summary>
        public List<int> RotacionIds() =>
            (Rotacion ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
                .Select(x => int.TryParse(x, out var n) ? n : 0).Where(n => n > 0).Take(31).ToList();

        /// <summary>dia (lunes=0) -> (entrada,salida,comidaMin). Vacio si el turno es fijo.</summary>
        public Dictionary<int, (TimeSpan Entrada, TimeSpan Salida, int Comida)> HorariosPorDia()
        {
            // Each entry has the form day=HH:mm-HH:mm with an optional |meal minutes; malformed
            // entries are skipped without error.
            var d = new Dictionary<int, (TimeSpan, TimeSpan, int)>();
            foreach (var p in (HorarioDias ?? "").Split(';', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries))
            {
                // The day is limited to 0 to 6, so "7=..." or an entry with spaces inside fails
                // the match and is ignored.
                var m = Regex.Match(p, @"^([0-6])=(\d{1,2}:\d{2})-(\d{1,2}:\d{2})(?:\|(\d+))?$");
                if (!m.Success) continue;
                // Equal start and end times and values of 24 hours or more are dropped; the meal
                // is capped at 480 minutes and falls back to the shift's ComidaMin when absent,
                // and a repeated day keeps its last entry.
                if (TimeSpan.TryParse(m.Groups[2].Value, out var ent) && TimeSpan.TryParse(m.Groups[3].Value, out var sal)
                    && ent != sal && ent.TotalHours < 24 && sal.TotalHours < 24)
                    d[int.Parse(m.Groups[1].Value)] = (ent, sal, m.Groups[4].Success ? Math.Min(480, int.Parse(m.Groups[4].Value)) : ComidaMin);
            }
            return d;
        }

        /// <summary>
        /// Semana de rotacion (0-indexada) de esta fecha contando desde el lunes de la semana
        /// de RotacionInicio. Sin ancla o sin rotacion, 0.
        /// </summary>
        public int SemanaRotacion(DateTime fecha)
        {
            // Example with three shift IDs and an anchor on a Wednesday: the count starts from the
            // Monday two days earlier, a date 10 days after that Monday is in week floor(10/7) =
            // 1, and the result is 1.
            var ids = RotacionIds();
            if (ids.Count == 0 || RotacionInicio is not { } a0) return 0;
            // Steps back to the Monday of the anchor's week, so rotation weeks always begin on
            // Monday whatever day the anchor falls on.
            var lunes = a0.Date.AddDays(-(((int)a0.DayOfWeek + 6) % 7));
            // Floor rather than truncation keeps dates before the anchor in the correct earlier
            // week: 3 days before gives -1, not 0.
            var d = (int)Math.Floor((fecha.Date - lunes).TotalDays / 7.0);
            // The double modulo wraps negative weeks into range: with three IDs, -1 becomes (-1 %
            // 3 + 3) % 3 = 2.
            return (d % ids.Count + ids.Count) % ids.Count;
        }

        /// <summary>
        /// El turno que aplica en esta fecha: si es rotativo, el que toque esa semana
        /// (requiere la lista de turnos); y si hay horario por dia, el de ese dia.
        /// </summary>
        public Turno EnFecha(DateTime fecha, IEnumerable<Turno> todos)
        {
            // Resolution order is the rotation first and then the weekday hours of whichever shift
            // resulted, so a rotated shift's own HorarioDias still applies.
            var t = this;
            // Rotation needs the full shift list; callers in this class pass null, so for them
            // only the weekday hours are applied.
            if (EsRotativo && todos != null)
            {
                var ids = RotacionIds();
                if (ids.Count > 0 && RotacionInicio.HasValue)
                {
                    var objetivo = ids[SemanaRotacion(fecha)];
                    // Only a non-rotating shift can be the target, which stops one rotation from
                    // pointing to another; if the ID is not found, the rotating shift itself stays
                    // in use.
                    var h = todos.FirstOrDefault(x => x.Id == objetivo && !x.EsRotativo);
                    // The selected shift keeps the rest roster of the employee's rotating shift,
                    // not its own.
                    if (h != null) t = h.ConRol(Rol);
                }
            }
            if (!string.IsNullOrWhiteSpace(t.HorarioDias))
            {
                var p = t.HorariosPorDia();
                var dia = ((int)fecha.DayOfWeek + 6) % 7;
                // A weekday without an entry keeps the shift's normal HoraEntrada, HoraSalida and
                // ComidaMin.
                if (p.TryGetValue(dia, out var h))
                {
                    var x = (Turno)t.MemberwiseClone();
                    x.HoraEntrada = h.Entrada; x.HoraSalida = h.Salida; x.ComidaMin = h.Comida;
                    t = x;
                }
            }
            return t;
        }
    }

    /// <summary>
    /// A single punch; only those whose Estado is exactly "VALIDA" take part in CalcularBase.
    /// </summary>
    public sealed class Checada
    {
        public long Id { get; set; }
        public int ExpedienteId { get; set; }
        public DateTime FechaHora { get; set; }
        public string Tipo { get; set; } = "";
        public string Canal { get; set; } = "";
        public string Estado { get; set; } = "VALIDA";
        public string Motivo { get; set; }
        public bool TieneFoto { get; set; }
    }

    /// <summary>
    /// Result for one day: Estado is the state code and Texto the message; the minute fields are 0
    /// and the times null when they do not apply.
    /// </summary>
    public sealed partial class Dia
    {
        public string Estado { get; set; } = "";
        public string Texto { get; set; } = "";
        /// <summary>Causal de incidencia cuando el dia esta JUSTIFICADO (null si no).</summary>
        public string Justificante { get; set; }
        public int ExtraMin { get; set; }
        public int RetardoMin { get; set; }
        public DateTime? Entrada { get; set; }
        public DateTime? Comida { get; set; }
        public DateTime? Regreso { get; set; }
        public DateTime? Salida { get; set; }
        public string Canal { get; set; }
        /// <summary>
        /// Worked hours rounded to two decimals, after the meal is taken out; null unless there is
        /// an ENTRADA and a later SALIDA.
        /// </summary>
        public double? Horas { get; set; }
        /// <summary>
        /// Set only when the shift's meal minutes were subtracted because the meal was not punched.
        /// </summary>
        public int ComidaTurnoMin { get; set; }
        public string ComidaAviso { get; set; }
        /// <summary>
        /// Minutes before the scheduled exit, recorded even when they are within
        /// SalidaToleranciaMin and so not mentioned in Texto.
        /// </summary>
        public int SalidaAntesMin { get; set; }
        public int ExcesoComidaMin { get; set; }
    }

    /// <summary>
    /// Ventana de checadas del dia: desde el inicio del dia del turno hasta el inicio del
    /// dia siguiente. Si el turno cruza medianoche arranca poco antes de la entrada y dura 24 horas.
    /// </summary>
    public static (DateTime Inicio, DateTime Fin) Ventana(DateTime fecha, Turno t)
    {
        // Only the weekday hours are applied here because null is passed as the list, so a
        // rotation is not resolved inside Ventana.
        var dia = fecha.Date;
        var original = t; t = t?.EnFecha(fecha, null);
        if (t != null && t.CruzaMedianoche)
        {
            // For a shift that crosses midnight, such as 22:00 to 06:00, the window runs from
            // 20:00 that day until 20:00 the next day.
            var ini = dia.Add(t.HoraEntrada) - TimeSpan.FromHours(2);
            // An entry time before 02:00 would push the start into the previous day, so it is held
            // at midnight and the window becomes that whole day.
            if (ini < dia) ini = dia; // nunca arranca antes de la medianoche del dia
            return (ini, ini.AddDays(1));
        }
        // Without a shift the window is the calendar day from midnight to midnight.
        if (t == null) return (dia, dia.AddDays(1));
        // The end is the start of the next day's window, worked out with the next day's hours from
        // the unresolved shift, so two consecutive windows touch without gap or overlap.
        return (dia.Add(TodoInicio(t)), dia.AddDays(1).Add(TodoInicio(original.EnFecha(dia.AddDays(1), null))));
    }
    private static TimeSpan TodoInicio(Turno t)
    {
        // A crossing shift gives no offset, so a day shift that follows a night shift starts its
        // window at midnight.
        if (t.CruzaMedianoche) return TimeSpan.Zero;
        // Starts four hours before entry and is kept between 0 and 4 hours: 09:00 gives 04:00,
        // 06:30 gives 02:30, and 03:00 gives midnight.
        var ini = t.HoraEntrada - TimeSpan.FromHours(4);
        if (ini <= TimeSpan.Zero) return TimeSpan.Zero;
        return ini > TimeSpan.FromHours(4) ? TimeSpan.FromHours(4) : ini;
    }

    /// <summary>
    /// Calcula el estado de un dia con los parametros de tiempo extra por omision.
    /// </summary>
    public static Dia Calcular(DateTime fecha, Turno t, IEnumerable<Checada> checadas, DateTime ahora) =>
        Calcular(fecha, t, checadas, ahora, null, null, 15, 15);

    /// <summary>Version parametrizada como FN_AA_CALCULAR_MINUTOS_EXTRAS (minimo y bloque).</summary>
    public static Dia Calcular(DateTime fecha, Turno t, IEnumerable<Checada> checadas, DateTime ahora,
        string justificante, string festivo, int heMinimo, int heBloque)
    {
        // Puts the weekday hours in place before any comparison, so retardo, early exit and
        // overtime use the hours of that date.
        t = t?.EnFecha(fecha, null); // sustitucion de turno (rotacion u horario por dia) -> el del dia
        // The base state is worked out first; the steps below either replace it or only add text
        // and minutes to it.
        var d = CalcularBase(fecha, t, checadas, ahora);
        var conEntrada = d.Entrada.HasValue;
        // Un causal justificado (incapacidad, vacaciones, permiso...) manda sobre el
        // estado calculado del dia.
        if (justificante != null && TiposJustificante.TryGetValue(justificante, out var c))
        {
            d.Justificante = justificante;
            d.Estado = "JUSTIFICADO";
            d.Texto = conEntrada ? $"{c} (con checada)" : c;
            d.RetardoMin = 0;
            return d;
        }
        // Festivo en dia que se labora: si hubo checadas es festivo laborado; si no, descanso de ley
        if (festivo != null && (t == null || t.Labora(fecha)))
        {
            // Any valid punch of any type marks the holiday as worked, and a worked holiday still
            // names the missing ENTRADA or SALIDA.
            var labora = conEntrada || d.Salida != null || d.Comida != null || d.Regreso != null;
            d.Estado = labora ? "FESTIVO_LABORADO" : "PERMISO";
            d.Texto = (labora ? "Festivo laborado: " : "Dia festivo: ") + festivo;
            if (labora && !(conEntrada && d.Salida.HasValue))
                d.Texto += ", falta checada de " + (conEntrada ? "SALIDA" : "ENTRADA");
            d.RetardoMin = 0;
            return d;
        }
        // Checo en su dia de descanso
        if (d.Estado == "DESCANSO" && conEntrada) d.Estado = "DESCANSO_LABORADO";
        if (t != null && conEntrada && d.Salida == null
            && d.Estado is "A_TIEMPO" or "RETARDO")
        {
            // The scheduled exit moves to the next day for shifts that cross midnight; the hint is
            // added only once more than four hours have passed after it.
            var limite = fecha.Date.Add(t.HoraSalida) + (t.CruzaMedianoche ? TimeSpan.FromDays(1) : TimeSpan.Zero);
            if (ahora > limite.AddHours(4)) d.Texto += ", \u00bfolvido marcar salida?";
        }
        // The meal warning is shown only when there is an entry, so a day without an ENTRADA never
        // mentions meal problems.
        if (d.ComidaAviso != null && conEntrada)
            d.Texto = d.Texto + ", " + d.ComidaAviso.ToLowerInvariant();
        if (t != null && d.Salida.HasValue && d.Estado is "A_TIEMPO" or "RETARDO" or "MEDIA_JORNADA")
        {
            var salidaProg = fecha.Date.Add(t.HoraSalida) + (t.CruzaMedianoche ? TimeSpan.FromDays(1) : TimeSpan.Zero);
            // Example: exit scheduled at 18:00 and punched at 17:45 gives 15 minutes, which is
            // over the 10-minute tolerance and goes into Texto; 17:55 gives 5, stored without
            // text.
            var min = (int)Math.Floor((salidaProg - d.Salida.Value).TotalMinutes);
            if (min > 0)
            {
                d.SalidaAntesMin = min;
                if (min > SalidaToleranciaMin) d.Texto += $", {min} min antes de su hora";
            }
        }
        // Tiempo extra por bloques de N minutos, cero por debajo del minimo.
        if (t != null && d.Salida.HasValue && d.Estado is "A_TIEMPO" or "RETARDO" or "MEDIA_JORNADA")
        {
            // Overtime is rounded down to whole blocks: with minimum 15 and block 15, an exit at
            // 18:47 against 18:00 gives 47, so 45; 18:10 gives 10, under the minimum, so 0.
            var salidaProg = fecha.Date.Add(t.HoraSalida) + (t.CruzaMedianoche ? TimeSpan.FromDays(1) : TimeSpan.Zero);
            var tiempoExtra = (int)Math.Floor((d.Salida.Value - salidaProg).TotalMinutes);
            // A block of zero or less becomes 15, which avoids dividing by zero, and the Math.Max
            // below makes any early or on-time exit give no overtime, even with a minimum of 0.
            heBloque = heBloque >= 1 ? heBloque : 15;
            if (tiempoExtra >= Math.Max(1, heMinimo))
                d.ExtraMin = tiempoExtra / heBloque * heBloque;
        }
        return d;
    }

    // Causales de incidencia que justifican la ausencia (no descuentan faltas)
    // aunque el dia este sin checadas.
    public static readonly Dictionary<string, string> TiposJustificante = new()
    {
        ["ACCIDENTE LABORAL"] = "Accidente laboral",
        ["INCAPACIDAD 25 DIAS IMSS"] = "Incapacidad (25 dias IMSS)",
        ["INCAPACIDAD 100% DEL SEGURO"] = "Incapacidad 100% del seguro",
        ["Incapacidad IMSS"] = "Incapacidad IMSS",
        ["Incapacidad ISSSTE"] = "Incapacidad ISSSTE",
        ["Incapacidad del IMSS"] = "Incapacidad del IMSS",
        ["Incapacidad paga el patron"] = "Incapacidad paga el patron",
        ["VACACIONES"] = "Vacaciones",
        ["PERMISO DE CUMPLEA\u00d1OS"] = "Permiso de cumpleanos",
        ["PERMISO DE DESCANSO POR MATERNIDAD"] = "Descanso por maternidad",
    };

    /// <summary>
    /// Lo que el empleado ve al checar: puntualidad en la entrada, duracion de la
    /// jornada en la salida y la siguiente checada en los demas casos.
    /// </summary>
    public static string TextoChecada(string tipo, DateTime cuando, Turno t, DateTime? entradaDelDia)
    {
        // The punch time chooses the weekday hours, so the message uses the same schedule as
        // Calcular.
        t = t?.EnFecha(cuando, null);
        if (tipo == "ENTRADA" && t != null && t.Labora(cuando))
        {
            // Minutes late against the same day's entry time; early arrivals give a negative value
            // and count as on time.
            var retardo = (int)Math.Floor((cuando - cuando.Date.Add(t.HoraEntrada)).TotalMinutes);
            return retardo <= t.ToleranciaMin
                ? "Entrada a tiempo"
                : "Retardo de " + retardo + " min. El retardo queda en tu registro para aplicar la politica disciplinaria correspondiente.";
        }
        // Shows the raw time from entry to exit without taking out the meal, for example 8 hours
        // and 35 minutes.
        if (tipo == "SALIDA" && entradaDelDia.HasValue && cuando > entradaDelDia.Value)
        {
            var trab = cuando - entradaDelDia.Value;
            return $"Jornada del dia: {(int)trab.TotalHours} horas y {trab.Minutes} minutos";
        }
        return tipo == "COMIDA" ? "La siguiente checada es tu regreso de comida."
            : tipo == "REGRESO" ? "La siguiente checada es tu salida."
            : tipo == "SALIDA" ? "La siguiente checada es tu entrada del dia."
            : "Checada registrada.";
    }

    /// <summary>
    /// Builds the day from punches alone and only compares with the shift given, which Calcular has
    /// already resolved for the date.
    /// </summary>
    private static Dia CalcularBase(DateTime fecha, Turno t, IEnumerable<Checada> checadas, DateTime ahora)
    {
        // Solo las validas cuentan para el calculo; las rechazadas se ven aparte.
        // El orden es por CRONOLOGIA real, no por el tipo capturado.
        var ordenadas = checadas.Where(c => c.Estado == "VALIDA").OrderBy(c => c.FechaHora).ToList();
        // Primera de cada tipo en orden real; de la salida, la ultima.
        var d = new Dia
        {
            Entrada = ordenadas.FirstOrDefault(c => c.Tipo == "ENTRADA")?.FechaHora,
            Comida = ordenadas.FirstOrDefault(c => c.Tipo == "COMIDA")?.FechaHora,
            Regreso = ordenadas.FirstOrDefault(c => c.Tipo == "REGRESO")?.FechaHora,
            Salida = ordenadas.LastOrDefault(c => c.Tipo == "SALIDA")?.FechaHora,
            Canal = ordenadas.FirstOrDefault(c => c.Tipo == "ENTRADA")?.Canal,
        };
        // Example: 09:00 to 18:00 is 9 hours; a 70-minute meal punched from 14:00 to 15:10 leaves
        // 7.83 hours, with ExcesoComidaMin 10 on a 60-minute shift and no warning, because 70 does
        // not exceed 60 + 10.
        if (d.Entrada != null && d.Salida != null && d.Salida > d.Entrada)
        {
            var horas = (d.Salida.Value - d.Entrada.Value).TotalHours;
            if (d.Comida != null && d.Regreso != null && d.Regreso > d.Comida)
            {
                horas -= (d.Regreso.Value - d.Comida.Value).TotalHours;
                var comidaMin = (int)Math.Round((d.Regreso.Value - d.Comida.Value).TotalMinutes);
                if (t != null && t.ComidaMin > 0 && comidaMin > t.ComidaMin + ComidaToleranciaMin)
                    d.ComidaAviso = $"Comida de {comidaMin} min (turno {t.ComidaMin})";
                if (t != null && comidaMin > t.ComidaMin) d.ExcesoComidaMin = comidaMin - t.ComidaMin;
            }
            else if (t != null && t.ComidaMin > 0 && horas * 60 > t.ComidaMin * 2)
            {
                horas -= t.ComidaMin / 60.0; // sin checadas de comida: descuenta la del turno
                d.ComidaTurnoMin = t.ComidaMin;
                // The warning is set when exactly one of the two meal punches exists; when both
                // exist but REGRESO is not after COMIDA, no warning is set.
                if (d.Comida != null != (d.Regreso != null))
                    d.ComidaAviso = d.Comida != null ? "falta regreso de comida" : "falta salida a comida";
            }
            d.Horas = Math.Round(horas, 2);
        }

        var entrada = ordenadas.FirstOrDefault(c => c.Tipo == "ENTRADA");
        if (t == null)
        {
            d.Estado = "SIN_TURNO";
            // Without a shift the calculation stops here, so there is no lateness, PENDIENTE or
            // FALTA for this day.
            d.Texto = d.Entrada != null ? "Se registro su entrada" : "Sin turno — no checo";
            return d;
        }
        if (!t.Labora(fecha))
        {
            d.Estado = "DESCANSO";
            d.Texto = d.Entrada != null ? "Se registro su entrada (dia de descanso)" : "Dia de descanso";
            return d;
        }

        // Scheduled entry on the given date; for shifts that cross midnight this is the evening
        // start of that date.
        var inicio = fecha.Date.Add(t.HoraEntrada);

        if (d.Entrada == null)
        {
            // An exit without an entry is reported first, even before the entry tolerance has
            // passed.
            if (d.Salida != null)
            {
                d.Estado = "FALTA_CHECADA_ENTRADA";
                d.Texto = "Solo registro la SALIDA de las " + d.Salida.Value.ToString("HH:mm") + " \u2014 falta la checada de ENTRADA (pide que se la capturen).";
                return d;
            }
            // Until the entry time plus tolerance has passed on the clock, a missing entry is
            // still PENDIENTE and not a fault.
            if (ahora < inicio.AddMinutes(t.ToleranciaMin))
            {
                d.Estado = "PENDIENTE";
                d.Texto = "Aun no registra su entrada.";
            }
            else if (ahora.Date > fecha.Date
                && !(t.CruzaMedianoche && ahora < fecha.Date.AddDays(1).AddHours(8)))
            {
                d.Estado = "FALTA";
                d.Texto = "No registro entrada este dia.";
            }
            else
            {
                // The remaining cases are the same day after tolerance, or a night shift before
                // 08:00 the next day, where the punch may still be entered.
                d.Estado = "CAPTURAR_ENTRADA";
                d.Texto = "La checada no aparece aun. Si lo están checando, busca su frame y captura el codigo de barras.";
            }
            return d;
        }

        // Example: shift at 09:00 with 10 minutes of tolerance and entry at 09:12 gives 12, so
        // RETARDO; an entry at 08:50 gives -10 and counts as on time.
        var retardo = (int)Math.Floor((d.Entrada.Value - inicio).TotalMinutes);
        // Media jornada: no es falta ni retardo
        if (entrada != null && entrada.Estado == "MEDIA_JORNADA")
        { d.Estado = "MEDIA_JORNADA"; d.Texto = "Media jornada."; d.RetardoMin = Math.Max(0, retardo); return d; }
        if (retardo > t.ToleranciaMin)
        {
            d.Estado = "RETARDO";
            d.RetardoMin = retardo;
            d.Texto = "Retardo de " + retardo + " min. El retardo queda en tu registro para aplicar la politica disciplinaria correspondiente.";
        }
        else
        {
            d.Estado = "A_TIEMPO";
            d.Texto = "Entrada a tiempo.";
        }
        return d;
    }
}
