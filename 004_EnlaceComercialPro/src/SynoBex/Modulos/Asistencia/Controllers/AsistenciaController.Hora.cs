/*
 * Serves the attendance time endpoint and two helpers used elsewhere in the controller. The
 * endpoint combines the company time zone, the cached server clock check, the per-center zone map
 * and the time clocks into one verdict per work center plus one for all centers. One helper
 * gathers payroll calculation options from built-in holidays and, when the incidence tables exist,
 * from database settings. The other inserts a shift schedule inside the caller's transaction.
 */
using System.Data;
using System.Data.Common;
using System.Security.Cryptography;
using System.Text.Json;
using System.Text.Json.Serialization;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Filters;
using SynoBex.Modulos.Plataforma.Controllers;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Modelos;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
namespace EnlaceComercialPro.Modulos.Asistencia.Controllers;

public partial class AsistenciaController : ControllerBase
{
    // Hora de la empresa y del servidor, estado del reloj del servidor y veredicto por centro.
    [HttpGet("hora")]
    public async Task<IActionResult> Hora([FromQuery] string revisar = null)
    {
        // Any failure is logged and answered with a generic 500 so internal details stay out of
        // the response.
        try
        {
            using var conn = Db();
            await conn.OpenAsync();
            string zona = (await ConfigEmpresa.TablaExisteAsync(conn, null)
                ? await conn.ExecuteScalarAsync<string>("SELECT Valor FROM dbo.ConfigEmpresa WHERE Clave = 'ZonaHoraria'")
                : null) ?? "";
            // An unknown zone falls back to the same empty default as a missing row instead of
            // failing the request.
            if (!ZonaHoraria.EsValida(zona)) zona = "";

            var reloj = RelojServidor.Ultimo;
            // Only the exact strings "1" or "true" force a recheck, so "True" or "yes" reuse the
            // cached result.
            bool forzar = revisar == "1" || revisar == "true";
            // When the clock has never been checked, the first request runs the check even without
            // the flag.
            if (forzar || !reloj.RevisadoUtc.HasValue)
                reloj = await RelojServidor.RevisarAsync(HttpContext.RequestAborted);

            var mapa = await RelojAsistencia.MapaAsync(conn);
            var relojes = (await RelojesAsync(conn)).ToList();
            // Both instants are taken once so every center and the overall verdict are judged
            // against the same moment.
            var utc = DateTime.UtcNow;
            var ahoraServidor = DateTime.Now;

            // A null center id summarizes all clocks and is used for the company-wide verdict.
            VerificadorHora.Reporte ReporteDe(int? centroId) => VerificadorHora.Resumir(relojes, centroId, utc, ahoraServidor);

            var centros = (await CentrosAsync(conn)).Select(c =>
            {
                // A null report means the center has no clocks, which leaves conReloj false and
                // every verdict field null.
                var rep = ReporteDe(c.Item1);
                string zonaCentro = mapa.De(c.Item1);
                var ver = rep == null ? null : VerificadorHora.Evaluar(zonaCentro, rep, reloj.Correcto, utc, ahoraServidor);
                return new
                {
                    id = c.Item1,
                    nombre = c.Item2,
                    conReloj = rep != null,
                    zona = zonaCentro,
                    hora = ZonaHoraria.Ahora(zonaCentro, utc).ToString("yyyy-MM-dd HH:mm:ss"),
                    relojes = string.Join(", ", relojes.Where(r => r.Item3 == c.Item1).Select(r => r.Item2)),
                    estado = ver?.Estado,
                    texto = ver?.Texto,
                    sugerida = ver?.Sugerida,
                    sugeridaNombre = ver?.SugeridaNombre
                };
            }).ToList();

            // The overall verdict uses the zone mapped to no center, not the company zone read
            // above.
            var reporte = ReporteDe(null);
            var general = reporte == null ? null : VerificadorHora.Evaluar(mapa.De(null), reporte, reloj.Correcto, utc, ahoraServidor);

            return Ok(new
            {
                zona,
                zonas = ZonaHoraria.Disponibles().Select(z => new { id = z.Item1, nombre = z.Item2 }),
                horaEmpresa = ZonaHoraria.Ahora(zona, null).ToString("yyyy-MM-dd HH:mm:ss"),
                horaServidor = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"),
                servidor = TimeZoneInfo.Local.DisplayName,
                reloj = new
                {
                    correcto = reloj.Correcto,
                    desfaseSeg = reloj.DesfaseSeg,
                    fuente = reloj.Fuente,
                    error = reloj.Error,
                    revisado = reloj.RevisadoUtc?.ToLocalTime().ToString("yyyy-MM-dd HH:mm:ss"),
                    tolerancia = RelojServidor.ToleranciaSeg
                },
                centros,
                todosLosCentros = general == null ? null : new
                {
                    estado = general.Estado,
                    texto = general.Texto,
                    sugerida = general.Sugerida,
                    sugeridaNombre = general.SugeridaNombre
                }
            });
        }
        catch (Exception ex)
        {
            _log.LogWarning(ex, "Asistencia: error al consultar la hora");
            return StatusCode(500, new { mensaje = "Problema temporal." });
        }
    }

    // Opciones del cálculo: festivos, justificantes, decisiones, horas extra, encargados y umbrales de HE.
    private async Task<ContextoGestion> CargarOpcionesAsync(IDbConnection db, DateTime desde, DateTime hasta)
    {
        var opciones = new ContextoGestion
        {
            Admin = User.EsAdmin(),
            Rh = RhCompleto(),
            Usuario = Usuario
        };
        // Every calendar year the range touches is covered, so a range from late one year into the
        // next loads both years' built-in holidays.
        for (int anio = desde.Year; anio <= hasta.Year; anio++)
        foreach (var kv in AsistenciaCalculo.FestivosLey(anio))
            opciones.Festivos[kv.Key] = kv.Value;

        // Without the incidence tables the options carry only built-in holidays and default
        // thresholds.
        if (!await TablasIncidenciasAsync(db))
            return opciones;

        // Database holidays overwrite a built-in holiday on the same day, and only the date part
        // is used as the key.
        foreach (var (fecha, nombre) in await CargarFestivosAsync(db, desde, hasta))
            opciones.Festivos[fecha.Date] = nombre;
        opciones.Justificantes = await CargarJustificantesAsync(db, desde, hasta);
        // When several decisions share an employee and day, the last one read wins.
        foreach (var (empleado, fecha, decision) in await CargarDecisionesAsync(db, desde, hasta))
            opciones.Decisiones[(empleado, fecha.Date)] = decision;
        opciones.HorasExtra = await CargarHorasExtraAsync(db, desde, hasta);
        // Supervisors are grouped by Item1 into case-insensitive sets of Item2, so duplicates that
        // differ only in letter case collapse.
        foreach (var g in (await CargarEncargadosAsync(db)).GroupBy(x => x.Item1))
            opciones.Encargados[g.Key] = g.Select(x => x.Item2).ToHashSet(StringComparer.OrdinalIgnoreCase);

        // Umbrales configurables de horas extra.
        Dictionary<string, string> cfgNomina = await CargarConfigNominaAsync(db);
        // A missing or non-numeric value keeps the default; the minimum accepts zero or negatives,
        // while the block size must be above zero.
        if (cfgNomina.TryGetValue("HE.Minimo", out var heMin) && int.TryParse(heMin, out int heMinN)) opciones.HeMinimo = heMinN;
        if (cfgNomina.TryGetValue("HE.BloqueMin", out var heBloque) && int.TryParse(heBloque, out int heBloqueN) && heBloqueN > 0) opciones.HeBloque = heBloqueN;
        return opciones;
    }

    // Da de alta un horario vigente para el centro y regresa su Id.
    private async Task<int> InsertarHorarioAsync(IDbConnection db, string nombre, int centroId, HorarioXl h, IDbTransaction tx)
    {
        // The same constant is stored as BrazoSeg for every schedule inserted here.
        const int SAL = 18;
        // The row is always inserted as current, the user comes from the controller, and OUTPUT
        // INSERTED.Id returns the new key inside the caller's transaction.
        return await db.QuerySingleAsync<int>(
            "INSERT INTO dbo.NominaSalarioSetmanal (Nombre,CentroId,Entrada,Salida,BrazoSeg,ComidaMin,Dias,UsuarioUpn,Vigente) OUTPUT INSERTED.Id VALUES (@n,@c,@e,@s,@b,@k,@d,@u,1);", new { n = nombre, c = centroId, e = h.Ent, s = h.Sal, b = SAL, k = h.Comida, d = h.Dias, u = Usuario }, tx);
    }
}
