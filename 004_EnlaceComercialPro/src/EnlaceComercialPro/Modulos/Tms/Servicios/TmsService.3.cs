/*
 * Finds the best rate on the latest rate board for a route and vehicle class, and changes a trip's
 * status, explaining any refusal. Both methods open their own SqlConnection from Conn, log
 * failures through _logger and return a result instead of throwing. The status change tries the
 * update first and reads the trip back only to explain why it was refused.
 */
using Dapper;
using EnlaceSuite.Shared.Aplicacion.Abstracciones;
using EnlaceSuite.Shared.Aplicacion.Resultados;
using EnlaceComercialPro.Modulos.Tms.Dominio;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Repositorios;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Data;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

/// <summary>
/// Lógica de negocio del módulo TMS.
/// </summary>
public sealed partial class TmsService : ITmsService
{
    public async Task<TmsTarifaMatch> BuscarTarifaAsync(string? origen, string? destino,
                                                        string? estadoOrigen, string? estadoDestino,
                                                        int vehiculoSibuac)
    {
        // Returned unchanged, with Encontrada false, when the input is insufficient, the board
        // can't be read or no row matches.
        var match = new TmsTarifaMatch { Encontrada = false, Origen = origen, Destino = destino };

        if (TmsCiudadNormalizador.EsGeneralmenteInsuficiente(origen) ||
            TmsCiudadNormalizador.EsGeneralmenteInsuficiente(destino))
            return match;

        List<TmsTarifaRuta> tablero;
        try
        {
            using var c = new SqlConnection(Conn);
            tablero = await TmsTableroWeb.ListarEnUltimoBoardAsync(c);
        }
        catch (Exception ex)
        {
            // Read failures are logged and reported as no match rather than thrown.
            _logger.LogError(ex, "Error al leer el tablero de tarifas.");
            return match;
        }

        var ori = NormalizarCiudad(origen);
        var des = NormalizarCiudad(destino);
        // Missing states become empty strings before the compatibility check.
        var eo = (estadoOrigen ?? "").Trim();
        var ed = (estadoDestino ?? "").Trim();
        var claseVeh = TmsTarifaSibuac.NormalizarClase(vehiculoSibuac);

        var compat = tablero.Where(f =>
            TmsCiudadNormalizador.EquivalenteOperacion(TmsCiudadNormalizador.Normalizar(f.Origen), ori) &&
            TmsCiudadNormalizador.EquivalenteOperacion(TmsCiudadNormalizador.Normalizar(f.Destino), des) &&
            TmsTarifaSibuac.Compatible(TmsCiudadNormalizador.Normalizar(f.Estado), eo, ed, f.ClaseVeh, claseVeh)).ToList();
        if (compat.Count == 0) return match;

        // Ranking puts higher specificity first, then rows without Revisar, then higher
        // Tarifa2026, with null counted as 0. For example, given two rows of equal specificity,
        // one flagged Revisar at 500 and one unflagged at 400, the 400 row wins.
        var mejor = compat
            .OrderByDescending(f => TmsTarifaSibuac.Especificidad(f, ori, des, eo, ed, claseVeh))
            .ThenBy(f => f.Revisar ? 1 : 0)
            .ThenByDescending(f => f.Tarifa2026 ?? 0m)
            .First();

        match.Encontrada = true;
        match.Canal = mejor.Canal;
        match.Unidad = mejor.Unidad;
        match.Tarifa = mejor.Tarifa2026;
        match.TarifaAnterior = mejor.Tarifa2025;
        match.PctIncremento = mejor.PctIncremento;
        match.Revisar = mejor.Revisar;
        match.Nota = mejor.Nota;
        match.RutaTarifa = $"{mejor.Origen} → {mejor.Destino}";
        // Counts every compatible row, including the chosen one.
        match.Variantes = compat.Count;
        // Exacta is true only when the winner's specificity score is 2.
        match.Exacta = TmsTarifaSibuac.Especificidad(mejor, ori, des, eo, ed, claseVeh) == 2;

        return match;
    }

    public async Task<(bool Ok, string? Error)> CambiarEstadoAsync(int viajeId, string estado, bool puedeCerrar)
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
