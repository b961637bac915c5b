/*
 * Resolves a driver, a truck or a current trip from loose input such as a phone number or a plate
 * fragment, and keeps a trip's waybill link in step with the waybill's cancellation state. Each
 * public lookup opens its own SQL connection and loads candidates through TmsOperadorDb. A lookup
 * accepts a result only when exactly one candidate matches, so ambiguous input gives null instead
 * of a guess. The waybill routine first unlinks a cancelled waybill and then relinks a valid
 * document, changing the passed trip object so the caller sees the new fields.
 */
using System.Collections.Concurrent;
using System.Text.Json;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public sealed partial class TmsService : ITmsService
{
    public async Task<(int operadorId, string nombre)?> BuscarOperadorPorTelefonoAsync(string? telefono)
    {
        var digits = NormalizarTelefono(telefono);
        if (digits == null) return null;

        using var cn = new SqlConnection(Conn);
        // All drivers' phones are loaded and filtered in memory with an ordinal comparison, so two
        // drivers sharing a normalized number both match.
        var candidatos = (await CargarOperadoresTelefonosAsync(cn))
            .Where(t => string.Equals(t.TelefonoNorm, digits, StringComparison.Ordinal))
            .ToList();

        // Zero matches and several matches both return null, and the caller cannot tell the two
        // cases apart.
        var unico = candidatos.Count == 1 ? candidatos[0] : null;
        return unico == null ? null : (unico.Id, unico.Nombre ?? "");
    }

    public async Task<int> BuscarUnidadPorPlacaAsync(int operadorId, int unidadId)
    {
        using var cn = new SqlConnection(Conn);
        var unidad = await TmsOperadorDb.ObtenerUnidadOperadorPorIdAsync(cn, operadorId, unidadId);
        // A missing unit comes back as 0, so callers must treat 0 as not found.
        return unidad.GetValueOrDefault();
    }

    /// <summary>
    /// Devuelve la unidad asignada al operador (id y placa), o null si no tiene.
    /// </summary>
    public async Task<(int unidadId, string placa)?> ObtenerUnidadDelOperadorAsync(int operadorId)
    {
        // Non-positive ids return null without opening a connection.
        if (operadorId <= 0) return null;

        using var cn = new SqlConnection(Conn);
        var unidad = await TmsOperadorDb.ObtenerUnidadOperadorAsync(cn, operadorId);
        return unidad == null ? null : (unidad.Id, unidad.PlacaVM ?? "");
    }

    public async Task<(int unidadId, string placa)?> BuscarUnidadDesdeTextoAsync(string? texto)
    {
        // Input is uppercased and its spaces and hyphens removed, so "abc 123" becomes "ABC123" and matches a
        // stored plate "ABC-123", because stored plates also lose spaces and hyphens. Tokens
        // shorter than five characters, such as "AB 12", are rejected.
        var token = (texto ?? "").ToUpperInvariant().Replace(" ", "").Replace("-", "");
        if (token.Length < 5) return null;

        using var cn = new SqlConnection(Conn);
        var candidatas = (await TmsOperadorDb.ListarUnidadesActivasAsync(cn))
            .Where(u => u.PlacaVM != null
                && u.PlacaVM.Replace(" ", "").Replace("-", "").ToUpperInvariant().Contains(token))
            .ToList();
        var encontrada = candidatas.Count == 1 ? candidatas[0] : null;
        return encontrada == null ? null : (encontrada.Id, encontrada.PlacaVM ?? "");
    }

    // ============================================================ VIAJES
    /// <summary>
    /// Devuelve el viaje activo actual del operador, o null si no hay.
    /// Devuelve también si hay más de un viaje activo (caso invalido — el operador tiene
    /// que tener solo uno a la vez; se trata como conflicto).
    /// </summary>
    public async Task<(TmsViaje? viaje, bool hayConflicto)> ObtenerViajeActivoDelTelefonoAsync(string? telefono)
    {
        var id = NormalizarTelefono(telefono);
        if (id == null) return (null, false);

        List<TmsViaje> todos;
        // The block closes this connection before filtering, so it is not held open while the full
        // trip is reloaded.
        using (var cn = new SqlConnection(Conn))
        {
            todos = await TmsOperadorDb.ListarViajesActivosAsync(cn);
        }

        // Stored phones go through the same normalization as the input, so differences in
        // formatting do not block a match.
        var viajes = todos
            .Where(x => string.Equals(NormalizarTelefono(x.TelefonoOperador), id, StringComparison.Ordinal))
            .ToList();
        if (viajes.Count == 0) return (null, false);

        TmsViaje? elegido = null;
        var hoy = DateTime.Now.Date;
        // One en-route trip wins outright. With no en-route trip, a single trip scheduled for
        // today's local date wins. No trip for today means no active trip. Any other count is a
        // conflict.
        var enRuta = viajes.Where(x => string.Equals(x.Estado, EstEnRuta, StringComparison.OrdinalIgnoreCase)).ToList();
        if (enRuta.Count == 1)
        {
            elegido = enRuta[0];
        }
        else if (enRuta.Count == 0)
        {
            var deHoy = viajes.Where(x => x.FechaProgramada?.Date == hoy).ToList();
            if (deHoy.Count == 1)
            {
                elegido = deHoy[0];
            }
            else if (deHoy.Count == 0)
            {
                _logger.LogInformation("Viaje: OP {Operador} sin viaje activo", MascaraTelefono(id));
                return (null, false);
            }
        }

        // This point is reached with two or more en-route trips, or with none en-route and two or
        // more scheduled today.
        if (elegido == null)
        {
            _logger.LogWarning("Viaje: OP {Operador} con {Cantidad} viajes activos simultáneos ({Viajes}) (ignorando, esperaremos resolución)",
                MascaraTelefono(id), viajes.Count, string.Join(",", viajes.Select(x => x.Id)));
            return (null, true);
        }

        // The trip is reloaded by id, and the reloaded record is returned in place of the list
        // entry.
        var full = await ObtenerViajeAsync(elegido.Id);
        return (full, false);
    }

    /// <summary>
    /// Si la carta porte vinculada al viaje está cancelada, la desvincula. Después, si el viaje
    /// quedó sin carta porte y tiene un documento de carta porte vigente, lo vuelve a vincular.
    /// Devuelve la información del documento (null si no hay documento o falla la consulta).
    /// </summary>
    private async Task<CartaPorteDocInfo?> ExpirarOrdenSiCartaPorteCanceladaAsync(TmsViaje? v)
    {
        if (v == null) return null;

        // Cancellation is checked only when a waybill UUID is linked and the trip has no positive
        // settlement id.
        if (!string.IsNullOrWhiteSpace(v.UuidCartaPorte) && !(v.LiquidacionId.HasValue && v.LiquidacionId.Value > 0))
        {
            try
            {
                using var cn = new SqlConnection(Conn);
                // The short-circuit runs the unlink only for a cancelled waybill. The in-memory
                // fields are cleared only when exactly one row changed.
                if (await TmsOperadorDb.ContarCartaPorteCanceladaAsync(cn, v.UuidCartaPorte.Trim()) > 0
                    && await TmsOperadorDb.DesvincularCartaPorteAsync(cn, v.Id, v.UuidCartaPorte) == 1)
                {
                    _logger.LogWarning("ExpirarStale: viaje {ViajeId} CP {Uuid} está CANCELADA — desvinculada", v.Id, v.UuidCartaPorte);
                    v.UuidCartaPorte = null;
                    v.FolioCartaPorte = null;
                    v.MontoCobrado = null;
                    v.DocumentIdCartaPorte = null;
                }
            }
            catch (Exception ex)
            {
                // A failure here is logged and swallowed, and the relink step still runs with the
                // trip fields unchanged.
                _logger.LogWarning(ex, "ExpirarStale: viaje {ViajeId} no se pudo revisar la CP", v.Id);
            }
        }

        // A waybill unlinked above also had its document id cleared, so it ends here with null.
        if (!(v.DocumentIdCartaPorte.HasValue && v.DocumentIdCartaPorte.Value > 0)) return null;

        try
        {
            var info = await InfoDocumentoCartaPorteAsync(v.DocumentIdCartaPorte.Value);
            if (info == null || info.Cancelado || string.IsNullOrWhiteSpace(info.Uuid)) return info;

            // Only a trip that is scheduled and not settled is eligible to be linked again.
            var vincular = (string.Equals(v.Estado?.Trim(), EstProgramado, StringComparison.Ordinal)
                && !(v.LiquidacionId.HasValue && v.LiquidacionId.Value > 0));
            if (!string.IsNullOrWhiteSpace(v.UuidCartaPorte) || (VigenteEnPanel(v) != null && !vincular)) return info;

            var (vinculado, motivoVinc, total, _) =
                await VincularCartaPorteAsync(v.Id, info.Uuid, info.FolioTexto, Math.Max(0m, info.Neto),
                    true, vincular);
            if (vinculado)
            {
                v.UuidCartaPorte = info.Uuid;
                v.FolioCartaPorte = FolioParaSitio(info.FolioTexto);
                v.MontoCobrado = total;
                _logger.LogInformation("ExpirarStale: viaje {ViajeId} revinculado a la nueva CP (documento {DocumentId})", v.Id, info.DocumentId);
            }
            else
            {
                _logger.LogWarning("ExpirarStale: viaje {ViajeId} NO revinculado a la nueva CP (documento {DocumentId}) — {Motivo}", v.Id, info.DocumentId, motivoVinc);
            }
            return info;
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "ExpirarStale: viaje {ViajeId} no se pudo revincular la CP", v.Id);
            // Null here means the check failed, and a missing document also gives null.
            return null;
        }
    }
}
