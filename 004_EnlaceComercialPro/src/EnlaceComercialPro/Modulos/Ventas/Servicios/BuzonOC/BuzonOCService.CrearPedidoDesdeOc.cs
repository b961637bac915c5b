/*
 * Creates a sales order from a received purchase-order XML entry inside one SQL transaction. It
 * reads the header, checks the customer key and returns any order already linked to the entry.
 * Otherwise it resolves the customer from the normalized RFC, creates the order with filtered
 * notes and records an event, then commits and logs. Early failures return without committing, so
 * disposing the transaction discards the work.
 */
using System.Text.Json;
using Microsoft.AspNetCore.SignalR;
using Microsoft.Data.SqlClient;
using Dapper;
using Scriban;


namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

public partial class BuzonOCService : IBuzonOCService
{ 

      public async Task<(bool ok, int? orderId, string? error)> CrearPedidoDesdeOCAsync(
        int idEntrante, string usuario)
    {
        await using var conn = new SqlConnection(_inventario.GetConexionIBC());
        await conn.OpenAsync();
        await using var tx = (SqlTransaction)await conn.BeginTransactionAsync();

        // Every helper gets the same connection and transaction, so their writes commit or roll
        // back together.
        var (cve, rfcXml, ordenId, detalles) = await LeerXmlHeaderAsync(conn, tx, idEntrante);
        if (cve == null)
            return (false, null, "El XML no trae clave de cliente.");
        if (cve != "217588")
            return (false, null, "Cliente con requerimientos de formato no configurados; no se crea pedido.");

        if (ordenId.HasValue)
        {
            // An order already linked to this entry is returned as it is, and the commit only
            // closes the transaction.
            await tx.CommitAsync();
            return (true, ordenId, null);
        }

        // Normalizes case and spacing before the lookup, e.g. " ab c1 " becomes "ABC1".
        var rfc = (rfcXml ?? "").Trim().ToUpperInvariant().Replace(" ", "");
        if (rfc.Length == 0) return (false, null, "El XML no trae RFC.");

        int? clienteId = await AR_ResolverClienteIdDesdeRfcAsync(conn, tx, rfc);
        // The error holds a fixed marker, then a pipe, then the normalized RFC, so a caller can
        // split it.
        if (clienteId == null)
            return (false, null, $"REQUIERE_ALTA_CLIENTE|{rfc}");

        // Drops ';' segments whose trimmed start matches NotaEnvioToken, ignoring case, and joins
        // the rest with "; ".
        var observaciones = detalles == null ? null : string.Join("; ", detalles
            .Split(';')
            .Where(d => !d.TrimStart().StartsWith(BuzonLineFormatter.NotaEnvioToken, StringComparison.OrdinalIgnoreCase)));
        // Blank notes, or notes whose segments were all dropped, are stored as null.
        if (string.IsNullOrWhiteSpace(observaciones)) observaciones = null;

        // The user name is cut to 50 characters before it is stored.
        var pedidoId = await AR_CrearPedidoDesdeOCAsync(
            conn, tx, clienteId, observaciones,
            Truncar(usuario, 50), idEntrante);

        // The event is written in the same transaction, so it persists only if the commit below
        // succeeds.
        await RegistrarEventoAsync(conn, idEntrante,
            "ORDEN_CREADA", $"rfc={rfc}, clienteId={clienteId}", usuario, tx);

        await tx.CommitAsync();

        _log.LogInformation("BuzonOC orden creada: entrante={Id} rfc={Rfc} clienteId={Cid} user={U}",
            idEntrante, rfc, clienteId, usuario);
        return (true, pedidoId, null);
    }
}
