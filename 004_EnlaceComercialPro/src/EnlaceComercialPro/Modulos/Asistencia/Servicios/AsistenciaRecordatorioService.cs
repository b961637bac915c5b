/*
 * Background reminder of the attendance module, written from its registration and the module's
 * reminder pieces (nothing else shows its behaviour): about every ten minutes, for each company
 * whose Config turns reminders on ("recordatorio_activo" = "1", window "recordatorio_minutos",
 * default 15), each active worker whose shift works today, who has no punch yet and whose entry
 * plus the window has passed (AsistenciaTexto.TocaRecordatorio) gets one text per day through
 * IAsistenciaAvisos. The two Config key names follow the vigilancia_* keys of
 * AsistenciaVigilanciaService; the source names the keys only through hidden values.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.Data.SqlClient;
using SynoBex.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public sealed class AsistenciaRecordatorioService : BackgroundService
{
    private readonly IServiceProvider _sp;
    private readonly ILogger<AsistenciaRecordatorioService> _log;
    /// <summary>empresa|expediente|día de los recordatorios ya enviados.</summary>
    private readonly HashSet<string> _enviados = new();

    public AsistenciaRecordatorioService(IServiceProvider sp, ILogger<AsistenciaRecordatorioService> log) { _sp = sp; _log = log; }

    protected override async Task ExecuteAsync(CancellationToken ct)
    {
        try { await Task.Delay(TimeSpan.FromMinutes(2), ct); } catch { return; }
        while (!ct.IsCancellationRequested)
        {
            try
            {
                // Keys older than yesterday can no longer match (each carries its day).
                if (_enviados.Count > 0 && DateTime.Now.Hour == 0)
                    _enviados.RemoveWhere(k => !k.EndsWith($"{DateTime.Now:yyyyMMdd}") && !k.EndsWith($"{DateTime.Now.AddDays(-1):yyyyMMdd}"));
                using var scope = _sp.CreateScope();
                var personal = scope.ServiceProvider.GetRequiredService<PersonalBases>();
                foreach (var (empresa, conn) in personal.ConPersonal())
                {
                    if (ct.IsCancellationRequested) break;
                    try { await RecordarEmpresaAsync(scope.ServiceProvider, empresa, conn); }
                    catch (Exception ex) { _log.LogWarning(ex, "Recordatorio de asistencia (empresa {Emp})", empresa); }
                }
            }
            catch (Exception ex) { _log.LogWarning(ex, "Recordatorio de asistencia"); }
            try { await Task.Delay(TimeSpan.FromMinutes(10), ct); } catch { return; }
        }
    }

    /// <summary>Si al trabajador le toca recordatorio: labora hoy, ya pasó su entrada más la ventana y no ha checado.</summary>
    public static bool Toca(AsistenciaCalculo.Turno? turno, DateTime ahora, int minutos, bool yaChecó)
        => turno != null && !yaChecó && turno.Labora(ahora.Date)
           && AsistenciaTexto.TocaRecordatorio(ahora.Date + turno.HoraEntrada, ahora, minutos);

    internal async Task<int> RecordarEmpresaAsync(IServiceProvider sp, string empresa, string conn)
    {
        using var db = new SqlConnection(conn);
        if (await RelojAsistencia.ObtenerValorAsync(db, "recordatorio_activo") != "1") return 0;
        int minutos = int.TryParse(await RelojAsistencia.ObtenerValorAsync(db, "recordatorio_minutos"), out var m) ? Math.Clamp(m, 1, 240) : 15;
        var avisos = sp.GetService<IAsistenciaAvisos>();
        if (avisos == null) return 0;

        int enviados = 0;
        foreach (var (id, centro, nombre, turnoId) in await PersonalDatos.ActivosConCentroYTurnoAsync(db))
        {
            var ahora = await RelojAsistencia.AhoraAsync(db, centro);
            var clave = $"{empresa}|{id}|{ahora:yyyyMMdd}";
            if (_enviados.Contains(clave)) continue;
            var turno = await Beneficios.Datos.CalendarioTurnoAsync(db, turnoId, centro, ahora, id);
            if (!Toca(turno, ahora, minutos, await Cajeros.MovimientoHoyAsync(db, id))) continue;
            var tel = await db.ExecuteScalarAsync<string?>("SELECT Celular FROM ECP_EmpleadoExpediente WHERE Id=@id", new { id });
            if (AsistenciaTexto.Diez(tel ?? "") == null) continue;
            _enviados.Add(clave);
            await avisos.EnviarTextoAsync(empresa, tel!, $"{AsistenciaTexto.PrimerNombre(nombre)}, no vemos tu entrada de hoy (turno {turno!.Nombre}, {turno.HoraEntrada:hh\\:mm}). Recuerda registrar tu asistencia.");
            enviados++;
        }
        return enviados;
    }
}
