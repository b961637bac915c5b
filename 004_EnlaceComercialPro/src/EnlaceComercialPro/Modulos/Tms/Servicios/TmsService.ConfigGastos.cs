/*
 * Reads and writes freight module data on the main database, opening a new SqlConnection in each
 * call and disposing it when the method ends, so no connection or transaction is shared between
 * methods. Each method passes an anonymous parameter object to a query held in TmsSql. Reading the
 * configuration and the phone check catch errors, log them and return a default. The save, update,
 * list and delete methods let database exceptions reach the caller.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Repositorio y reglas TMS sobre la BD principal.
/// </summary>
public sealed partial class TmsService : ITmsService
{
    // ---------------------------------------------------------------------- Config

    public async Task<TmsConfig> ObtenerConfiguracionAsync()
    {
        try
        {
            using var cx = new SqlConnection(Conn);
            // A missing row is turned into an empty TmsConfig, so callers never receive null.
            return await cx.ConsultarUnoAsync<TmsConfig>(TmsSql.ObtenerConfiguracion) ?? new TmsConfig();
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "ObtenerConfiguracion");
            // A failure also yields an empty TmsConfig after logging, so a broken connection looks
            // the same as having no saved settings.
            return new TmsConfig();
        }
    }

    public async Task GuardarConfiguracionAsync(TmsConfig c, string usuario)
    {
        using var cx = new SqlConnection(Conn);
        // The rate is sent under the name TasaIva, taken from TasaIvaCostos after NormalizarTasa.
        await cx.EjecutarAsync(TmsSql.GuardarConfiguracion, new
        {
            c.RfcEmisor, c.NombreEmisor, c.RegimenFiscal, c.LugarExpedicionCp,
            c.SwCodigoCuenta, c.SwUsuarioBase64, c.SwClave, c.SwSello,
            c.ModoEmision, c.ModoPac,
            c.PermisoJuridicos, c.PermisoMateriales, c.PermisoPersonas, c.PermisoSct,
            c.AseguradoraJuridicos, c.PolizaJuridicos,
            c.AseguradoraMateriales, c.PolizaMateriales,
            c.AseguradoraPersonas, c.PolizaPersonas,
            c.AseguradoraSct, c.PolizaSct,
            TasaIva = NormalizarTasa(c.TasaIvaCostos), usuario
        });
    }

    // ------------------------------------------------------------- Tarifario SCT

    /// <summary>Resuelve estados desde los catálogos y da de alta la ruta.</summary>
    public async Task<int> CrearTarifaAsync(TmsTarifaRuta t, string usuario)
    {
        using var cx = new SqlConnection(Conn);
        // Both state values pass through Normalizar with length 3 before the query resolves them.
        // Ruta is Origen followed by Destino, each upper-cased with the invariant culture, with
        // null treated as empty: origin "qro" and destination "mty" give "QROMTY".
        return await cx.ConsultarScalarAsync<int>(TmsSql.InsertarTarifaConEstados, new
        {
            IdEstOrigen = Normalizar(t.EstadoOrigen, 3),
            IdEstDestino = Normalizar(t.EstadoDestino, 3),
            t.Origen, t.Destino, t.Vehiculo, t.TipoRemolque, t.DistanciaKm,
            sec = t.SecFisico, usuario,
            Ruta = string.Concat("", (t.Origen ?? "").ToUpperInvariant(), "", (t.Destino ?? "").ToUpperInvariant())
        });
    }

    // ------------------------------------------------------------- Gastos reales

    public async Task<(bool Ok, string? Error)> ActualizarGastoAsync(int gastoId, string concepto, string? descripcion, DateTime? fecha, decimal importe, string usuario)
    {
        var conceptoNormalizado = Normalizar(concepto, 100);
        // A null description becomes empty, is trimmed, and is then passed to Recortar with 500.
        var descripcionRecortada = Recortar((descripcion ?? "").Trim(), 500);
        using var cx = new SqlConnection(Conn);
        // Dapper's ExecuteAsync is called directly here to get the affected row count.
        var filas = await cx.ExecuteAsync(TmsSql.ActualizarGasto, new
        {
            GastoId = gastoId, Concepto = conceptoNormalizado, Descripcion = descripcionRecortada,
            Fecha = fecha, Importe = importe, Usuario = Recortar(usuario, 50)
        });
        // This succeeds only when exactly one row changed. An unknown id, which changes zero rows,
        // gets the error message.
        return filas == 1 ? (true, null) : (false, "No se pudo actualizar el gasto.");
    }

    public async Task<TmsGastoReal?> ObtenerGastoAsync(int gastoId)
    {
        using var cx = new SqlConnection(Conn);
        return await cx.ConsultarUnoAsync<TmsGastoReal>(TmsSql.ObtenerGasto, new { GastoId = gastoId });
    }

    public async Task<List<TmsGastoReal>> ListarGastosOperadorAsync(int operadorId)
    {
        using var cx = new SqlConnection(Conn);
        return await cx.ConsultarListaAsync<TmsGastoReal>(TmsSql.ListarGastosOperador, new { OperadorId = operadorId });
    }

    public async Task<List<TmsGastoReal>> ListarGastosViajeAsync(int viajeId)
    {
        using var cx = new SqlConnection(Conn);
        return await cx.ConsultarListaAsync<TmsGastoReal>(TmsSql.ListarGastosViaje, new { ViajeId = viajeId });
    }

    public async Task<bool> TelefonoRegistradoAsync(string? telefono)
    {
        var ult = Normalizar(telefono, 10);
        // When Normalizar yields null, the number counts as unregistered and no query runs.
        if (ult == null) return false;
        try
        {
            using var cx = new SqlConnection(Conn);
            var telefonos = await cx.ConsultarAsync<string>(TmsSql.ListarTelefonosOperadores);
            // Every stored number is normalized the same way in memory, so both sides are compared
            // in the same form.
            return telefonos.Any(x => Normalizar(x, 10) == ult);
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "TelefonoRegistrado");
            // Errors are logged and reported as "not registered".
            return false;
        }
    }

    // ------------------------------------------------------------- Eliminación física (admin)

    public async Task EliminarGastoFisicoAsync(int gastoId)
    {
        using var cx = new SqlConnection(Conn);
        await cx.EjecutarAsync(TmsSql.EliminarGastoFisico, new { GastoId = gastoId });
    }

    public async Task EliminarTarifaFisicaAsync(int id)
    {
        using var cx = new SqlConnection(Conn);
        await cx.EjecutarAsync(TmsSql.EliminarTarifaFisica, new { Id = id });
    }
}
