/*
 * Builds the personnel-file rules from one static catalogue of document types. Tipos turns a
 * stored CSV into an upper-cased key set, and Avance compares that set with the required entries.
 * PorAtender and Indicadores both reuse that result, plus shift and workplace checks that the
 * schema flags can switch on. Historia merges hires, workplace periods, sync events, uploads and
 * the leaving date into one newest-first list capped at 25 entries. Everything is stateless, so
 * calls can come in any order.
 */
using EnlaceComercialPro.Modulos.Personal.Modelos;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public static class ExpedienteReglas
{
    /// <summary>
    /// Clave is the key matched against uploaded types, Corto is the short label used in history
    /// entries, and Requerido decides whether the type counts toward completeness.
    /// </summary>
    public sealed record TipoDocumento(string Clave, string Nombre, string Corto, bool Requerido);

    /// <summary>Catálogo de tipos del expediente, en orden; todos obligatorios salvo Kardex.</summary>
    public static readonly IReadOnlyList<TipoDocumento> Documentos =
    [
        new("IDENTIFICACION", "Identificación", "ID", true),
        new("COMPROBANTE_DOMICILIO", "Comprobante de domicilio", "Domicilio", true),
        new("CURP", "CURP", "CURP", true),
        new("RFC_CONSTANCIA", "RFC (Constancia)", "RFC", true),
        new("FIRMA_CONTRATO", "Firma de contrato", "Contrato", true),
        new("SOLICITUD_EMPLEO", "Solicitud de empleo", "Solicitud", true),
        new("ACUSE_NIP", "Acuse NIP", "Acuse", true),
        new("PERFIL_LABORAL", "Perfil laboral", "Perfil", true),
        new("KARDEX", "Kardex", "Kardex", false),
        new("INCIDENTES", "Incidentes del empleado", "Incidentes", true),
        new("OTROS", "Otros documentos", "Otros", true),
    ];

    /// <summary>
    /// Recounted on every read; with the current catalogue it is 10, since only Kardex is optional.
    /// </summary>
    public static int TotalRequeridos => Documentos.Count(d => d.Requerido);

    /// <summary>CSV de tipos → conjunto normalizado (mayúsculas InvariantCulture).</summary>
    public static HashSet<string> Tipos(string csv) =>
        (csv ?? "").Split((char)44, StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries)
                   .Select(t => t.ToUpperInvariant()).ToHashSet();

    /// <summary>Avance sobre los documentos obligatorios: entregados, total y claves pendientes.</summary>
    public static (int Avance, int TotalRequeridos, List<string> Pendientes) Avance(ISet<string> tiene)
    {
        // Pendientes keeps catalogue order. Matching against the set is exact, so callers pass
        // keys already upper-cased by Tipos. Example: a set with CURP and KARDEX gives 10
        // required, 9 pending and progress 1, because Kardex is not required.
        var req  = Documentos.Where(d => d.Requerido).ToList();
        var pend = req.Where(d => !tiene.Contains(d.Clave)).Select(d => d.Clave).ToList();
        return (req.Count - pend.Count, req.Count, pend);
    }

    /// <summary>
    /// A missing shift or workplace only counts when the schema flag is on; otherwise these checks
    /// are always false.
    /// </summary>
    public static bool SinTurno(ExpedienteFila f, EsquemaExpedientes s) =>
        s.Turnos && f.TurnoEfectivo is null;

    public static bool SinCentro(ExpedienteFila f, EsquemaExpedientes s) =>
        s.Centros && f.CentroId is null;

    /// <summary>Pendientes por atender de un empleado activo.</summary>
    public static List<PendienteExpediente> PorAtender(ExpedienteFila f, EsquemaExpedientes s)
    {
        var r = new List<PendienteExpediente>();
        // Inactive employees get an empty list even if flags or documents are outstanding.
        if (!f.Activo) return r;

        if (f.SincPendiente)
            r.Add(new("Alta pendiente de sincronizar", "Se reintentará sola.", "tabs"));
        // Example: 1 pending request gives the singular text, and 3 give "Faltan 3 ...".
        if (f.SolicitudesPendientes > 0)
            r.Add(new("Solicitudes pendientes",
                      f.SolicitudesPendientes == 1 ? "Falta 1 (vacaciones, calendario o soporte)." : $"Faltan {f.SolicitudesPendientes} (vacaciones, calendario o soporte).",
                      "revisar"));
        if (f.CapturasCpq > 0)
            r.Add(new("Capturas por conciliar", "CPQ capturó sin asistencia.", "tabs"));

        // A gap in both shift and workplace yields one combined item instead of two.
        bool sinTurno = SinTurno(f, s), sinCentro = SinCentro(f, s);
        if (sinTurno && sinCentro)
            r.Add(new("Sin turno ni centro", "Asígnalos en Edición.", "falta"));
        else if (sinTurno)
            r.Add(new("Sin turno", "No tiene turno — está fuera de todos.", "falta"));
        else if (sinCentro)
            r.Add(new("Sin centro de trabajo", "No tiene centro asignado.", "falta"));

        if (f.SincAltaReciente)
            r.Add(new("Alta local, pendiente de envío", "Aún no aparece en BD-Central.", "revisar"));

        // Example: with no documents uploaded, pending equals total and the text says all are
        // missing; with one missing it uses the singular form.
        var (_, total, pendDocs) = Avance(Tipos(f.DocTipos));
        if (pendDocs.Count > 0)
            r.Add(new("Expediente incompleto",
                      pendDocs.Count == total ? "Faltan todos los documentos"
                      : pendDocs.Count == 1 ? "Falta 1 documento" : $"Faltan {pendDocs.Count} documentos",
                      "tabs"));
        return r;
    }

    /// <summary>conApp null = el cruce con la app aún no responde.</summary>
    public static List<string> Indicadores(ExpedienteFila f, EsquemaExpedientes s, bool? conApp, DateTime hoy)
    {
        // Compares year and month of hoy, so the same month in another year does not match; null
        // never matches.
        bool esteMes(DateTime? d) => d.HasValue && d.Value.Year == hoy.Year && d.Value.Month == hoy.Month;
        var r = new List<string>();

        if (f.Activo) r.Add("Activo");
        if (esteMes(f.FechaIngreso)) r.Add("Ingreso este mes");
        if (!f.Activo && esteMes(f.FechaBaja)) r.Add("Baja este mes");
        // Inactive employees only get the month labels; the checks below apply to active ones.
        if (!f.Activo) return r;
        if (Avance(Tipos(f.DocTipos)).Pendientes.Count > 0) r.Add("Expediente incompleto");
        if (SinTurno(f, s) || SinCentro(f, s)) r.Add("Sin turno o centro");
        // Compared with false, so a null conApp adds no label.
        if (conApp == false) r.Add("Sin cuenta en la app");
        if (f.SolicitudesPendientes > 0 || f.CapturasCpq > 0) r.Add("Solicitudes o capturas por resolver");
        return r;
    }

    /// <summary>Hechos del expediente, más nuevo arriba, máximo 25.</summary>
    public static List<HechoHistoria> Historia(
        ExpedienteFila f,
        IEnumerable<PeriodoCentroExp> centros,
        IEnumerable<EventoSincExpediente> sinc,
        IEnumerable<DocumentoHistoria> docs)
    {
        var h = new List<HechoHistoria>();

        // The hire date is cut to midnight, while the local-registration timestamp keeps its time;
        // this affects the order of same-day entries.
        if (f.FechaIngreso.HasValue)
            h.Add(new(f.FechaIngreso.Value.Date, "Ingreso", f.Puesto, "Neutral"));
        if (f.FechaAlta.HasValue)
            h.Add(new(f.FechaAlta.Value, "Alta local", string.IsNullOrWhiteSpace(f.UsuarioAlta) ? null : $"por {f.UsuarioAlta}", "Aviso"));

        // Each workplace period becomes one entry at its start date. A closed period shows its end
        // date and an optional reason, and an open one shows Vigente.
        foreach (var p in centros)
            h.Add(new(p.Inicio, $"Pasa a {p.Centro ?? "— sin centro"}", p.Fin is { } fin ? $"hasta {fin:dd/MM/yyyy}" + (string.IsNullOrWhiteSpace(p.Motivo) ? "" : $" · {p.Motivo}") : string.IsNullOrWhiteSpace(p.Motivo) ? "Vigente" : $"Vigente · {p.Motivo}", "revisar"));

        foreach (var e in sinc)
        {
            string? titulo = e.Tipo switch
            {
                "ReplicacionPersonal" => "Alta replicada",
                "ReplicacionAcceso" => "App replicada",
                "ReactivacionPersonal" => "Reactivado",
                "EnvioSolicitudVacacion" => "Solicitud de vacaciones enviada",
                "EnvioSolicitudCalendario" => "Solicitud de calendario enviada",
                "EnvioSolicitudSoporte" => "Ticket de soporte enviado",
                _ => null,
            };
            // A pending state replaces the title for any event type, so pending events are listed
            // even without a mapped title; other unmapped types are dropped.
            if (e.Estado == "Pendiente")
                titulo = "Se reintentará sola.";
            if (titulo is not null)
                h.Add(new(e.Fecha, titulo, e.Detalle, e.Tipo == "ReplicacionAcceso" ? "falta"
                    : e.Estado == "Pendiente" ? "tabs" : "revisar"));
        }

        // Keys are looked up case-insensitively; a type outside the catalogue is shown by its raw
        // value.
        var nombres = Documentos.ToDictionary(d => d.Clave, d => d.Corto, StringComparer.OrdinalIgnoreCase);
        // Uploads are grouped per calendar day into one entry. It is dated at that day's latest
        // upload and lists each short name once.
        foreach (var g in docs.GroupBy(d => d.Fecha.Date))
            h.Add(new(g.Max(d => d.Fecha),
                g.Count() == 1 ? "1 documento cargado" : $"Se cargaron {g.Count()} documentos",
                string.Join(", ", g.Select(d => nombres.GetValueOrDefault(d.Tipo, d.Tipo is "PERFIL_LABORAL" ? "Perfil" : d.Tipo)).Distinct()), "Aviso"));

        // The leaving entry needs an inactive employee with a leaving date and no app-replication
        // entry among those built above.
        if (!f.Activo && f.FechaBaja.HasValue
            && !h.Any(x => x.Titulo == "App replicada"))
            h.Add(new(f.FechaBaja.Value.Date, "Baja", null, "falta"));

        // Sorting happens before the cut, so the 25 newest entries are kept. Equal dates keep
        // their insertion order because OrderByDescending is stable.
        return h.OrderByDescending(x => x.Fecha).Take(25).ToList();
    }
}
