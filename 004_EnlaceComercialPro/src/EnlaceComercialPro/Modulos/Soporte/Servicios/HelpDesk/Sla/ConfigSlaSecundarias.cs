/*
 * Reads and saves a single working-calendar row and a list of holiday dates through Dapper, then
 * uses them to work out service-level due times. VencimientoAsync loads both, uses
 * AvanzarAlSlotHabil to jump to the next open working slot, and uses up each day's remaining
 * working minutes until the requested amount fits. The read methods swallow database errors and
 * return defaults (an inactive calendar, no holidays), so the due time falls back to plain clock
 * minutes. The write methods let exceptions propagate.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Sla;

/// <summary>Calendario laboral (horario + días hábiles) usado por el motor de vencimiento.</summary>
public class CalendarioSla
{
    public bool Activo { get; set; }
    /// <summary>
    /// Minutes since midnight; 540 is 9 × 60.
    /// </summary>
    public int HoraInicioMin { get; set; } = 540;  // 09:00
    public int HoraFinMin { get; set; } = 1080;    // 18:00
    /// <summary>
    /// ParseDias keeps only entries from 1 to 7.
    /// </summary>
    public string DiasHabiles { get; set; } = "1,2,3,4,5"; // ISO 1=L … 7=D
}

public class FestivoSla
{
    public DateTime Fecha { get; set; }
    public string? Nombre { get; set; }
}

/// <summary>Implementación del calendario SLA sobre tablas de base de datos.</summary>
public class SlaCalendarioService : ISlaCalendarioService
{
    readonly ICrmDbContext db;

    public SlaCalendarioService(ICrmDbContext db) { this.db = db; }

    public async Task<CalendarioSla> GetConfigAsync()
    {
        try
        {
            using var conn = db.OpenConnection();
            var cfg = await conn.QueryFirstOrDefaultAsync<CalendarioSla>(
                "SELECT TOP 1 Activo, HoraInicioMin, HoraFinMin, DiasHabiles FROM dbo.HelpdeskSlaCalendario WITH (NOLOCK)");
            // When there is no row, the defaults apply, and their false Activo makes
            // VencimientoAsync add plain clock minutes.
            return cfg ?? new CalendarioSla();
        }
        catch { return new CalendarioSla(); }
    }

    public async Task GuardarConfigAsync(CalendarioSla cfg)
    {
        using var conn = db.OpenConnection();
        // Only the row with Id 1 is updated; no row is inserted.
        await conn.ExecuteAsync(@"
UPDATE dbo.HelpdeskSlaCalendario SET Activo=@a, HoraInicioMin=@h1, HoraFinMin=@h2, DiasHabiles=@d
WHERE Id=1;", new
        { a = cfg.Activo, h1 = cfg.HoraInicioMin, h2 = cfg.HoraFinMin, d = string.IsNullOrWhiteSpace(cfg.DiasHabiles) ? "1,2,3,4,5" : cfg.DiasHabiles });
    }

    public async Task<IEnumerable<FestivoSla>> ListarFestivosAsync()
    {
        try { using var conn = db.OpenConnection(); return await conn.QueryAsync<FestivoSla>("SELECT Fecha, Nombre FROM dbo.HelpdeskSlaFestivos ORDER BY Fecha"); }
        catch { return Enumerable.Empty<FestivoSla>(); }
    }

    public async Task AgregarFestivoAsync(DateTime fecha, string? nombre)
    {
        using var conn = db.OpenConnection();
        // The date is cut to midnight so that the delete's equality match and the holiday lookup
        // in VencimientoAsync compare whole days.
        await conn.ExecuteAsync("INSERT INTO dbo.HelpdeskSlaFestivos(Fecha, Nombre) VALUES(@f, @n)", new { f = fecha.Date, n = nombre });
    }

    public async Task QuitarFestivoAsync(DateTime fecha)
    {
        using var conn = db.OpenConnection();
        await conn.ExecuteAsync("DELETE FROM dbo.HelpdeskSlaFestivos WHERE Fecha=@f", new { f = fecha.Date });
    }

    /// <summary>Calcula cuándo vence un SLA considerando calendario, días hábiles y festivos.</summary>
    public async Task<DateTime> VencimientoAsync(DateTime desde, int minutos)
    {
        var cfg = await GetConfigAsync();
        if (!cfg.Activo || minutos <= 0) return desde.AddMinutes(minutos);

        int startMin = Math.Clamp(cfg.HoraInicioMin, 0, 1439);
        // The end time is forced past the start, so an end earlier than the start becomes start+1;
        // with 540 and 1080 each day has 540 working minutes.
        int endMin = Math.Clamp(cfg.HoraFinMin, startMin + 1, 1440);
        int minutosDiarios = endMin - startMin;
        if (minutosDiarios <= 0) return desde.AddMinutes(minutos);

        var dias = ParseDias(cfg.DiasHabiles);
        if (dias.Count == 0) return desde.AddMinutes(minutos);

        // If the holiday list cannot be read, this set is empty and every configured weekday
        // counts as a working day.
        var festivos = (await ListarFestivosAsync()).Select(f => f.Fecha.Date).ToHashSet();
        var fecha = desde;
        var restantes = minutos;

        // This is capped at 365 passes; if the cap is reached, the last position reached is
        // returned.
        for (int guard = 0; guard < 365 && restantes > 0; guard++)
        {
            fecha = AvanzarAlSlotHabil(fecha, dias, festivos, startMin, endMin);
            int minDelDia = fecha.Hour * 60 + fecha.Minute;
            int disponible = endMin - minDelDia;
            // Example with hours 09:00–18:00, Monday to Friday, and 60 minutes starting Friday
            // 17:30: 30 minutes are available, so 30 remain and the position moves to Friday
            // 18:00. The next slot is Monday 09:00, and the result is Monday 09:30.
            if (restantes <= disponible)
            {
                return fecha.AddMinutes(restantes);
            }
            restantes -= disponible;
            // Because this sits exactly at endMin, the next AvanzarAlSlotHabil call moves on to
            // the following day.
            fecha = fecha.Date.AddMinutes(endMin);
        }
        return fecha;
    }

    static DateTime AvanzarAlSlotHabil(DateTime t, HashSet<int> dias, HashSet<DateTime> festivos, int startMin, int endMin)
    {
        for (int i = 0; i < 365; i++)
        {
            // DayOfWeek numbers Sunday as 0, so Sunday is turned into 7 to match the ISO numbering
            // used in DiasHabiles.
            int dow = (int)(t.DayOfWeek == DayOfWeek.Sunday ? DayOfWeek.Sunday : t.DayOfWeek);
            // ISO: lunes=1 … domingo=7
            int iso = dow == 0 ? 7 : dow;   // Sunday=7
            bool esDiaValido = dias.Contains(iso) && !festivos.Contains(t.Date);
            int minDelDia = t.Hour * 60 + t.Minute;
            if (esDiaValido)
            {
                // A time before opening snaps to the start of the day; a time at or after endMin
                // falls through to midnight of the next day.
                if (minDelDia < startMin) return t.Date.AddMinutes(startMin);
                if (minDelDia < endMin) return t;
            }
            t = t.Date.AddDays(1);
        }
        return t;
    }

    static HashSet<int> ParseDias(string? csv)
    {
        var set = new HashSet<int>();
        foreach (var p in (csv ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries))
        {
            // Unparsable entries are dropped; if none are valid, VencimientoAsync adds plain clock
            // minutes.
            if (int.TryParse(p.Trim(), out int n) && n >= 1 && n <= 7) set.Add(n);
        }
        return set;
    }
}
