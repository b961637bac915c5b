/*
 * Serves the driver app, opening a new SQL connection per call and either querying tables directly
 * or passing the open connection to static TmsService helpers. The injected ITmsService supplies
 * bill-of-lading details and trip status changes. InicioAsync builds the home screen from the
 * operator, active trips and units, then adds destination, events, expenses and bill-of-lading
 * details for the first trip, plus expiry warnings. RegistrarEventoAsync stores each event type at
 * most once per trip.
 */
using Microsoft.Data.SqlClient;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public sealed class TmsChoferMovilService : ITmsChoferMovilService
{
    private readonly ITmsService _tms;
    private readonly IConnectionStringAccessor _cs;
    public TmsChoferMovilService(ITmsService tms, IConnectionStringAccessor cs) { _tms = tms; _cs = cs; }
    /// <summary>
    /// Read on every use, so each call opens its connection with the currently configured string.
    /// </summary>
    private string Conn => _cs.GetConexionIBC();

    public async Task<MovilChViaje?> ViajeDelOperadorAsync(int operadorId, int viajeId)
    {
        using var cn = new SqlConnection(Conn); await cn.OpenAsync();
        return await TmsService.ViajeDelOperadorAsync(cn, operadorId, viajeId);
    }

    /// <summary>
    /// Returns null when the operator is missing or inactive. With no active trip, the trip
    /// sections keep their defaults.
    /// </summary>
    public async Task<TmsChoferInicio?> InicioAsync(int operadorId)
    {
        using var cn = new SqlConnection(Conn); await cn.OpenAsync();
        var op = await cn.QueryFirstOrDefaultAsync<MovilChOperador>(
            "SELECT * FROM dbo.movil_ch_operador WHERE Id = @i AND Activo = 1", new { i = operadorId });
        if (op == null) return null;
        var ini = new TmsChoferInicio {
            Operador = op,
            Viajes = (await cn.QueryAsync<MovilChViaje>(
                "SELECT * FROM dbo.movil_ch_viaje WHERE OperadorId = @i AND Estado IN ('Asignado','En camino') ORDER BY CASE Estado WHEN 'En camino' THEN 0 ELSE 1 END, FechaRecoleccion, Id",
                new { i = operadorId })).ToList(),
            Unidades = (await cn.QueryAsync<MovilChUnidad>(
                @"SELECT Id, COALESCE(NULLIF(Numero,''), NEID) AS Economico FROM dbo.TMSUnidad
                  WHERE COALESCE(Activo,CAST(EstatusActivo AS bit),0)=1 AND COALESCE(Baja,CAST(EstatusBaja AS bit),0)=0
                  ORDER BY COALESCE(NULLIF(Numero,''), NEID)")).ToList()
        };
        // Trips sort 'En camino' first, then by pickup date and Id. An in-progress trip therefore
        // always wins over merely assigned ones.
        ini.Actual = ini.Viajes.FirstOrDefault();
        if (ini.Actual != null)
        {
            // A destination Id of zero or less loads nothing, which leaves the address empty
            // below.
            if (ini.Actual.UbicacionDestinoId > 0)
                ini.Destino = await cn.QueryFirstOrDefaultAsync<MovilChDestino>(
                    "SELECT Id, Nombre, Calle, ExtNumero, Ciudad, Municipio, Estado, CP FROM dbo.cat_ubicacion WHERE Id = @i",
                    new { i = ini.Actual.UbicacionDestinoId });
            ini.Eventos = (await cn.QueryAsync<MovilChEvento>(
                "SELECT Id, ViajeId, Tipo, Lat, Lng, Precision, FechaHoraCelular, FechaHoraRegistroServidor, OperadorId FROM dbo.movil_ch_evento WHERE ViajeId = @id ORDER BY FechaHoraRegistroServidor, Id",
                new { id = ini.Actual.Id })).ToList();
            // Hides expenses with Status 'Eliminado' and lists the newest first, with ties broken
            // by higher Id.
            ini.Gastos = (await cn.QueryAsync<MovilChGasto>(
                "SELECT * FROM dbo.movil_ch_gasto WHERE OperadorId = @o AND ViajeId = @v AND Status <> 'Eliminado' ORDER BY FechaGasto DESC, Id DESC",
                new { o = operadorId, v = ini.Actual.Id })).ToList();
            // Detalle de la carta porte del viaje
            ini.CartaPorte = ini.Actual.DocumentIdCartaPorte is long docId && docId > 0
                ? await _tms.InfoDocumentoCartaPorteAsync(docId)
                : null;
        }
        var hoy = DateTime.Today;
        // Joins street and number, city, municipality, state and "CP " plus the zip with ", ",
        // skipping blank parts. A missing zip adds nothing rather than a bare "CP".
        ini.DestinoDireccion = ini.Destino == null ? "" : string.Join(", ",
            new[] { $"{ini.Destino.Street} {ini.Destino.ExtNumber}".Trim(), ini.Destino.City, ini.Destino.Municipality, ini.Destino.StateProvince,
                    string.IsNullOrWhiteSpace(ini.Destino.ZipCode) ? null : "CP " + ini.Destino.ZipCode }.Where(x => !string.IsNullOrWhiteSpace(x)));
        // Warns when a date is on or before today plus five days. With today the 10th, an expiry
        // on the 15th gives "por vencer", the 9th gives "VENCIDA" and the 16th gives nothing. A
        // null date never warns.
        static void Aviso(DateTime? f, string que, ref TmsChoferInicio r, DateTime hoy)
        {
            if (f != null && f.Value.Date <= hoy.AddDays(5))
                r.Avisos.Add($"{que} {(f.Value.Date < hoy ? "VENCIDA" : "por vencer")} el {f:dd/MM/yyyy}");
        }
        Aviso(op.LicenciaVence, "Licencia", ref ini, hoy);
        Aviso(op.AptoMedicoVence, "Apto médico", ref ini, hoy);
        return ini;
    }

    /// <summary>
    /// The delivery status change depends on viaje.Estado as the caller passed it. It runs even
    /// when the ENTREGA event already existed.
    /// </summary>
    public async Task<int> RegistrarEventoAsync(MovilChViaje viaje, int operadorId, string tipo, decimal? lat, decimal? lng, decimal? precision, DateTime? fechaCelular)
    {
        using var cn = new SqlConnection(Conn); await cn.OpenAsync();
        // If this trip already has an event of this type, no new one is inserted, so retries don't
        // duplicate it.
        var antes = await cn.ExecuteScalarAsync<int?>(
            "SELECT TOP 1 Id FROM dbo.movil_ch_evento WHERE ViajeId = @v AND Tipo = @t ORDER BY Id", new { v = viaje.Id, t = tipo });
        // Precision is kept only within (0, 100000] and rounded to two places, so 12.347 becomes
        // 12.35. Phone time is kept only if it is under a year old and at most two hours ahead.
        // Otherwise null is passed.
        var id = antes is int existente ? existente : await TmsService.RegistrarEventoAsync(cn, viaje.Id, operadorId, tipo, lat, lng,
            precision is > 0 and <= 100000 ? decimal.Round(precision.Value, 2) : null,
            fechaCelular is { } fc && fc.Date >= DateTime.Today.AddYears(-1) && fc <= DateTime.Now.AddHours(2) ? fc : null);
        // Entregar: además del evento, el viaje se marca Entregado en TMS
        if (tipo == "ENTREGA" && viaje.Estado is "Asignado" or "En camino")
            await _tms.CambiarEstadoAsync(viaje.Id, "Entregado", false);
        return id;
    }

    public async Task<int> GastoPorClaveAsync(int operadorId, string clave)
    {
        using var cn = new SqlConnection(Conn); await cn.OpenAsync();
        return await TmsService.GastoPorClaveAsync(cn, operadorId, clave);
    }

    public async Task<bool> UnidadActivaAsync(int unidadId)
    {
        using var cn = new SqlConnection(Conn); await cn.OpenAsync();
        return await TmsService.UnidadActivaAsync(cn, unidadId);
    }

    public async Task<decimal> AjustarGastoDeAppAsync(int gastoId, decimal? monto, string? concepto, string? descripcion, string? clave)
    {
        using var cn = new SqlConnection(Conn); await cn.OpenAsync();
        await TmsService.AjustarGastoDeAppAsync(cn, gastoId, monto, concepto, descripcion, clave);
        // Runs after the adjustment on the same connection, so the returned amount reflects it.
        return await TmsService.MontoPermitidoDeAppAsync(cn, gastoId);
    }

    public async Task<List<MovilChGasto>> GastosRecientesAsync(int operadorId, int dias)
    {
        using var cn = new SqlConnection(Conn); await cn.OpenAsync();
        return await TmsService.GastosRecientesAsync(cn, operadorId, dias);
    }

    public async Task<string?> PdfCartaPorteAsync(long documentId)
    {
        using var cn = new SqlConnection(Conn); await cn.OpenAsync();
        return await TmsService.ImportadaPdfBase64Async(cn, documentId);
    }

}
