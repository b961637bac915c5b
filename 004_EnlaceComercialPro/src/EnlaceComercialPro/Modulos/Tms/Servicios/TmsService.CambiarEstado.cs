/*
 * Finds the best rate on the latest rate board for a route and vehicle class, and changes a trip's
 * status, explaining any refusal. Both methods open their own SqlConnection from Conn, log
 * failures through _logger and return a result instead of throwing. The status change tries the
 * update first and reads the trip back only to explain why it was refused.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Data;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Lógica de negocio del módulo TMS.
/// </summary>
public sealed partial class TmsService : ITmsService
{
    public async Task<(bool ok, string mensaje)> CambiarEstadoAsync(int viajeId, string estado, bool puedeCerrar = true)
    {
        var nuevo = (estado ?? "").Trim();
        if (nuevo.Length == 0)
            return (false, "Indique el estado del viaje.");
        // Closing without permission is refused before the database is touched; the flag is still
        // passed to the update.
        if (nuevo == TmsEstados.Cerrado && !puedeCerrar)
            return (false, "No tiene permiso para cerrar viajes.");

        try
        {
            using var c = new SqlConnection(Conn);
            var afectadas = await TmsRepositorio.CambiarEstadoViajeAsync(c, viajeId, nuevo, puedeCerrar);
            // Only exactly one updated row counts as success; any other count falls through to
            // diagnosis on the same connection.
            if (afectadas == 1) return (true, null);

            // Diagnóstico del bloqueo.
            var v = await TmsRepositorio.ObtenerViajeAsync(c, viajeId);
            if (v is null) return (false, "El viaje no existe.");

            var estActual = (v.Estado ?? "").Trim();
            // A LiquidacionId of zero or less counts as not settled.
            var liquidado = v.LiquidacionId.HasValue && v.LiquidacionId.Value > 0;

            // Checks run in this order, so a cancelled trip reports cancellation even if it is
            // also settled; the last message covers refusals that none of these checks explain.
            if (estActual == TmsEstados.Cancelado)
                return (false, "El viaje está cancelado y no se puede modificar.");
            if (estActual == TmsEstados.Cerrado)
            {
                if (!puedeCerrar)
                    return (false, "El viaje está cerrado y no tiene permiso para reabrirlo.");
                if (nuevo == TmsEstados.EnRuta)
                    return (false, "El viaje está cerrado; reábralo antes de regresarlo a en ruta.");
                return (false, "El viaje está cerrado; reábralo antes de cambiar su estado.");
            }
            if (estActual == TmsEstados.Programado && nuevo == TmsEstados.Cerrado)
                return (false, "Un viaje programado no se puede cerrar; primero debe salir a ruta.");
            if (liquidado)
                return (false, "El viaje ya fue liquidado: use «Abrir para editar» y cancelar la liquidación antes de regresarlo.");
            return (false, "No se pudo cambiar el estado (verifique permisos y estado del viaje).");
        }
        catch (Exception ex)
        {
            // Database errors, including those during diagnosis, are logged with the trip id and
            // reduced to a generic message.
            _logger.LogError(ex, "Error al cambiar el estado del viaje {ViajeId}.", viajeId);
            return (false, "Error al cambiar el estado.");
        }
    }
}
