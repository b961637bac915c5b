/*
 * Looks up a driver's trip by phone, maps an expense ID to its trip ID, and checks and records
 * trip expenses that may be backed by a fiscal invoice UUID. When recording, the UUID and folio
 * are normalized first. A UUID already used on another trip, or issued to a customer other than
 * the trip's, is rejected. A usable invoice net amount replaces the caller's amount and can supply
 * the folio. All checks and the insert share one opened connection, and every failure returns a
 * zero amount and false.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Security;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public sealed partial class TmsService : ITmsService
{
    public async Task<TmsViaje?> ObtenerPorTelefonoChoferAsync(string telefono)
    {
        // The second element of the resolved pair is discarded, so callers only see the trip or
        // null.
        var (viaje, _) = await ResolverViajeChoferAsync(telefono);
        return viaje;
    }

    private async Task<int?> ObtenerViajeIdDeGastoAsync(int gastoId)
    {
        // Zero or negative IDs return null without opening a connection.
        if (gastoId <= 0)
            return null;

        using var conn = new SqlConnection(Conn);
        return await ObtenerViajeIdDeGastoAsync(conn, gastoId);
    }

private async Task<(bool ok, string? err, decimal montoOptimo, bool usadoCfdi)> PrepararYMontoGastoAsync(
    int viajeId,
    string? uuid,
    string? folio,
    decimal monto,
    bool permitirMontoManual,
    bool permitirCerrado)
{
    // A null UUID becomes empty, which skips every invoice check below.
    var uuidNorm = (uuid ?? "").Trim().ToUpperInvariant();
    if (uuidNorm.Length > 0 && !UuidGastoRegex.IsMatch(uuidNorm))
        return (false, "El UUID no es valido: deben ser 32 caracteres hexadecimales en grupos 8-4-4-4-12.", 0m, false);

    var folioNorm = NormalizarFolioGasto((folio ?? "").Trim(), maxLen: 64);
    var usadoCfdi = false;

    try
    {
        using var conn = new SqlConnection(Conn);
        await conn.OpenAsync();

        // Anti-fraude: el UUID de un gasto solo puede usarse en un viaje. Si ya lo han usado
        // antes en otro viaje, se rechaza — un CFDI no debe cruzarse entre operaciones.
        if (uuidNorm.Length > 0 && await ContarUsoUuidGastoEnOtroViajeAsync(conn, uuidNorm, viajeId) > 0)
            return (false, "El UUID del viaje ya fue utilizado en otro viaje. Los datos del comprobante fiscal del viaje no pueden compartirse entre viajes ni utilizarse para varios viajes.", 0m, false);

        if (uuidNorm.Length > 0)
        {
            try
            {
                var cfdiEmitido = await ObtenerCfdiEmitidoPorUuidAsync(conn, uuidNorm);
                // The customer check only runs when the invoice has a positive customer ID.
                if (cfdiEmitido != null && cfdiEmitido.BusinessEntityId > 0)
                {
                    var clienteViaje = await ObtenerClienteViajeAsync(conn, viajeId);
                    // A trip customer of zero or less also skips the comparison instead of
                    // rejecting.
                    if (clienteViaje > 0 && clienteViaje != cfdiEmitido.BusinessEntityId)
                        return (false, "El CFDI indicado pertenece a un cliente distinto al del viaje.", 0m, false);
                }

                // The invoice amount is used only when it is positive and below
                // MontoMaximoCfdiGasto; otherwise the caller's amount stays.
                if (cfdiEmitido != null && cfdiEmitido.Neto > 0m && cfdiEmitido.Neto < MontoMaximoCfdiGasto)
                {
                    // For example, a net of 1234.565 is stored as 1234.57.
                    monto = Math.Round(cfdiEmitido.Neto, 2, MidpointRounding.AwayFromZero);
                    usadoCfdi = true;
                    if (string.IsNullOrWhiteSpace(folioNorm))
                    {
                        var prefijo = cfdiEmitido.FolioPrefix ?? "";
                        var folioCfdi = cfdiEmitido.Folio ?? "";
                        // The prefix is case-insensitive. With prefix "A", a folio "a123" stays
                        // "a123", while "123" becomes "A123".
                        var folioCompleto = prefijo.Length > 0 && folioCfdi.StartsWith(prefijo, StringComparison.OrdinalIgnoreCase)
                            ? folioCfdi
                            : prefijo + folioCfdi;
                        folioNorm = NormalizarFolioGasto(folioCompleto, maxLen: 64);
                    }
                }
            }
            catch (Exception ex)
            {
                // Lookup failures are only logged, so the expense continues with the caller's
                // amount and folio.
                _logger.LogWarning(ex, "Validar gasto viaje {ViajeId} (COSTOSVIAJES)", viajeId);
            }
        }

        if (!usadoCfdi && monto > 0m && !permitirMontoManual)
            return (false, "Indicá un monto mayor a 0 o ingresá un UUID timbrado existente en este viaje.", 0m, false);

        var resultado = await InsertarGastoViajeAsync(conn, viajeId, uuidNorm, folioNorm, monto, permitirCerrado,
            $"{TmsViaje.ChoferAppGastoPrefijoTms}{uuidNorm}");

        // Only a return value of exactly 1 counts as success.
        if (resultado == 1)
            return (true, null, monto, usadoCfdi);

        var motivo = await MotivoNoEditableAsync(viajeId);
        return (false, motivo ?? "No se pudo registrar el gasto en el viaje.", 0m, false);
    }
    catch (Exception ex)
    {
        _logger.LogError(ex, "Registrar gasto viaje {ViajeId}", viajeId);
        return (false, "Ocurrió un error al registrar el gasto del viaje.", 0m, false);
    }
}
}
