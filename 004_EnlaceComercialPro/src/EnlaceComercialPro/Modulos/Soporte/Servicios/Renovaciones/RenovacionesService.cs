/*
 * Refreshes the renewal state of customer licences against the store and lists those needing
 * follow-up. A run reads configured limits, selects licences with a serial whose renewal falls
 * within the window, resolves each product's StoreId, queries the licence service and writes the
 * result back, pausing between calls. One connection is shared by the whole loop and its helpers,
 * and the run stops early on cancellation, the per-run cap, an expired session or three
 * consecutive HTTP errors. GetPorRenovarAsync only reads the columns these updates write.
 */
using System.Data;
using Microsoft.CSharp.RuntimeBinder;
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Integraciones.Modelos;
using EnlaceComercialPro.Modulos.Integraciones.Servicios;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Renovaciones;

public class RenovacionesService : IRenovacionesService
{
    private readonly ICrmDbContext _db;
    private readonly IBritevexMarketplaceLicenciaService _licService;
    private readonly IConfiguration _config;
    private readonly ILogger<RenovacionesService> _logger;

    public RenovacionesService(ICrmDbContext db, IBritevexMarketplaceLicenciaService lic, IConfiguration config, ILogger<RenovacionesService> log)
    {
        _db = db; _licService = lic; _config = config; _logger = log;
    }

    /// <summary>
    /// A missing or non-integer setting under the "Renovaciones" section falls back to the default.
    /// </summary>
    private int Cfg(string key, int def) { return int.TryParse(_config[$"Renovaciones:{key}"], out var v) ? v : def; }

    /// <summary>Lee ventana, MaxClientesPorCorrida, Pausa(ms); consulta marketplace, persiste, loguea. Devuelve #refrescados.</summary>
    public async Task<int> RefrescarEstadosAsync(CancellationToken ct = default)
    {
        var ventana = Cfg("VentanaDiasPrealerta", 43);
        var max = Cfg("MaxClientesPorCorrida", 25);
        var pausa = Cfg("PausaEntreLlamadasMs", 300);
        // Without a CRM connection or after cancellation, nothing is queried and 0 is returned.
        if (!_db.HayConexionCrm || ct.IsCancellationRequested) return 0;
        // Any exception is logged and reported as 0; licences updated before the failure keep
        // their new values.
        try { return await RefrescarBalanceadoAsync(ventana, max, pausa, ct); }
        catch (Exception ex) { _logger.LogError(ex, "Renovaciones.Refrescar falló"); return 0; }
    }

    private async Task<int> RefrescarBalanceadoAsync(int ventana, int maxPorCorrida, int pausaMs, CancellationToken ct)
    {
        using var c = _db.OpenConnection();
        // Selects licences with a non-empty serial and a renewal date that is unknown or at most
        // the window away, past dates included, soonest first.
        var lees = (await c.QueryAsync($@"SELECT c.StoreId, l.Producto, l.IdLicenciaExterna AS IdLicencia, l.Serie, l.EstatusLicencia
  FROM dbo.Clientes c
  INNER JOIN dbo.ClienteLicencias l ON l.ClienteId=c.Id AND l.Eliminado=0 AND LEN(ISNULL(l.Serie,''))>0
  WHERE c.Eliminado=0
    AND (l.FechaRenovacion IS NULL OR DATEDIFF(DAY, GETDATE(), l.FechaRenovacion) <= @ventana)
  ORDER BY l.FechaRenovacion ASC;", new { ventana })).AsList();
        var refrescados = 0; var seriesConSesionCaida = false; var fallasConsecutivas = 0;
        foreach (var lee in lees) {
            // The cap counts only licences that reached the store. Licences skipped for lacking a
            // StoreId do not count toward it and are not followed by a pause.
            if (ct.IsCancellationRequested || refrescados >= maxPorCorrida) break;
            dynamic dyn = lee; string serie = dyn.Serie; string producto = dyn.Producto ?? "";
            int? storeId = await ResolverStoreIdAsync(c, producto);
            if (storeId is null) { await AplicarEstadoAsync(c, (int)dyn.IdLicencia, serie, null, producto, null, "Producto sin StoreId"); continue; }
            var est = await _licService.ConsultarAsync(serie, storeId, ct);
            // An expired session ends the run before this licence is written, so it keeps its
            // previous state.
            if (est.SesionExpirada) { _logger.LogWarning("Renovaciones: sesión expirada, abortando corrida"); seriesConSesionCaida = true; break; }
            await AplicarEstadoAsync(c, (int)dyn.IdLicencia, serie, storeId, producto, est, est.Error, dyn.EstatusLicencia as string);
            refrescados++;
            // Only errors starting with "HTTP " count, and any other result resets the streak.
            // With errors, error, success, error, the streak ends at 1.
            if (est.Error != null && est.Error.StartsWith("HTTP ")) { fallasConsecutivas++; if (fallasConsecutivas >= 3) { _logger.LogWarning("Renovaciones: muchos errores en la corrida, abortando con visibilidad parcial"); break; } } else fallasConsecutivas = 0;
            // Cancellation during the pause ends the loop without raising.
            if (pausaMs > 0) { try { await Task.Delay(pausaMs, ct); } catch (OperationCanceledException) { break; } }
        }
        if (seriesConSesionCaida) _logger.LogWarning("Renovaciones: refresco balanceado parcial ({N} series)", refrescados);
        return refrescados;
    }

    /// <summary>
    /// A blank product returns null without querying. Otherwise the first active store mapping of
    /// an active product with that normalized code is returned.
    /// </summary>
    private static async Task<int?> ResolverStoreIdAsync(IDbConnection c, string producto) {
        if (string.IsNullOrWhiteSpace(producto)) return null;
        return await c.QueryFirstOrDefaultAsync<int?>(@"SELECT TOP 1 st.StoreId_Actual FROM dbo.BritevexProductos p INNER JOIN dbo.BritevexProductoStoreMap st ON st.ProductoId=p.Id AND st.Activo=1 WHERE p.CodigoProductoNorm=@p AND p.Activo=1;", new { p = producto });
    }

    private async Task AplicarEstadoAsync(IDbConnection c, int idLic, string serie, int? storeId, string producto, EstadoLicenciaBritevex? est, string? error, string? estatusLocal = null) {
        // With no result, an error, or no days left and not blocked, only the StoreId, the error
        // and the timestamp are written. The last known state columns stay as they were.
        if (est == null || !string.IsNullOrWhiteSpace(est.Error) || (est.DiasParaVencer == null && est.Bloqueada != true)) {
            await c.ExecuteAsync(@"UPDATE ClienteLicencias SET StoreIdResolvido=@StoreProductId, ErrorConsulta=@Error, EstadoUltimaActualizacion=GETDATE() WHERE Id=@IdLicencia;", new { IdLicencia = idLic, Serie = serie, StoreProductId = storeId, Producto = producto, Error = error });
            return;
        }
        // Blocked wins over days. For example, -2 gives Vencida, 30 gives Próxima a vencer and 31
        // gives Vigente.
        var estado = est.Bloqueada == true ? "Bloqueada" : est.DiasParaVencer is < 0 ? "Vencida" : est.DiasParaVencer is <= 30 ? "Próxima a vencer" : "Vigente";
        // Flags licences stored locally as Vigente that the store now reports as expired or
        // blocked.
        var vigLiberar = string.Equals(estatusLocal, "Vigente", StringComparison.OrdinalIgnoreCase) && (estado == "Vencida" || estado == "Bloqueada");
        // The renewal date is today plus the days left. For example, 10 days gives a date ten days
        // from today.
        var fechaRenov = est.DiasParaVencer.HasValue ? DateTime.Today.AddDays(est.DiasParaVencer.Value) : (DateTime?)null;
        // The full store response is kept as JSON in IndicadorEstadoLicencia.
        var serieJson = System.Text.Json.JsonSerializer.Serialize(est);
        await c.ExecuteAsync(@"UPDATE ClienteLicencias SET StoreIdResolvido=@StoreProductId, Vigente=@Vigente, EstadoLicenciaActual=@Estado, DiasParaVencer=@Dias, Bloqueada=@Bloqueada, Obsoleta=@Obsoleta, AptaParaCompra=@AptaCompra, Usuarios=@Usuarios, Vencimiento=@VencTxt, FechaRenovacion=@Venc, EstadoUltimaActualizacion=GETDATE(), VigenteLiberar=@Discrep, ErrorConsulta=NULL, IndicadorEstadoLicencia=@Raw WHERE Id=@IdLicencia;", new { IdLicencia = idLic, Serie = serie, StoreProductId = storeId, Producto = producto, est.Vigente, est.Bloqueada, est.Obsoleta, AptaCompra = est.AptaParaCompra, est.Usuarios, VencTxt = est.Vencimiento, Venc = fechaRenov, Dias = est.DiasParaVencer, Estado = estado, Discrep = vigLiberar, Raw = serieJson });
    }

    /// <summary>Lee los clientes-licencias Próxima a vencer o Vencida, con datos de contacto de su cliente.</summary>
    public async Task<IEnumerable<object>> GetPorRenovarAsync(string? soloDe = null)
    {
        using var c = _db.OpenConnection();
        // Returns licences in Próxima a vencer or Vencida, or not current but having an expiry
        // text, together with the customer's name and phone. When soloDe is given, only rows never
        // refreshed or refreshed before it are kept.
        return await c.QueryAsync($@"SELECT cl.Id AS ClienteLicenciaId, cl.ClienteId, s.Nombre AS Cliente, s.Telefono, cl.Serie, cl.Producto, cl.Vigente, cl.DiasParaVencer, cl.FechaRenovacion AS Renovacion, cl.EstadoLicenciaActual AS Estado, cl.EstadoUltimaActualizacion AS Actualizado, cl.VigenteLiberar
                                        FROM ClienteLicencias cl INNER JOIN Clientes s ON s.Id = cl.ClienteId
                                        WHERE s.Eliminado = 0 AND (cl.EstadoLicenciaActual IN ('Próxima a vencer','Vencida') OR (cl.Vigente=0 AND cl.Vencimiento IS NOT NULL))
                                          AND (ISNULL(@soloDe, '') = '' OR (cl.EstadoUltimaActualizacion IS NULL OR cl.EstadoUltimaActualizacion < @soloDe))
                                        ORDER BY cl.DiasParaVencer ASC;", new { soloDe });
    }
}
