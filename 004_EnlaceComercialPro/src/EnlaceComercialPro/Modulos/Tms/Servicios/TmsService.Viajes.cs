/*
 * Creates, reads and lists freight trips and route rates, and links a stamped waybill tax document
 * to a trip. Each public method opens its own connection from SqlConnectionFactory and hands it to
 * a lower-level helper. Trip creation inserts the row first, then fills in customer data and
 * driver pay as separate follow-up steps that may fail without undoing the insert. Linking checks
 * the document, the customer match and any existing link before attempting the update, and
 * explains a refused update by reading the trip's non-editable reason.
 */
using System.Net.Http;
using System.Security.Cryptography;
using System.Text.Json;
using Dapper;
using SqlConnection = Microsoft.Data.SqlClient.SqlConnection;
using SqlCommand = Microsoft.Data.SqlClient.SqlCommand;
using SqlDataReader = Microsoft.Data.SqlClient.SqlDataReader;
using SqlBulkCopy = Microsoft.Data.SqlClient.SqlBulkCopy;
using SqlBulkCopyOptions = Microsoft.Data.SqlClient.SqlBulkCopyOptions;
using SqlParameter = Microsoft.Data.SqlClient.SqlParameter;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Servicios
{
    public sealed partial class TmsService : ITmsService
    {
        public async Task<int> CrearViajeAsync(TmsViaje v, string usuario)
        {
            // One connection serves the insert and both follow-up updates, and it is disposed when
            // the method returns.
            using var conn = SqlConnectionFactory.Create(Conn);

            // A null price is stored as 0, and others are rounded to two decimals with decimal's
            // default to-even rounding, so 1234.567 becomes 1234.57 and 2.345 becomes 2.34.
            int id = await InsertarViajeAsync(
                conn, v, usuario,
                v.PrecioFuente ?? "");

            // Hidratar los datos del cliente desde BusinessEntity
            if (v.ClienteBEID is > 0)
            {
                // The trip already exists at this point, so a failure only logs a warning and the
                // trip keeps no hydrated customer data while its id is still returned.
                try { await HidratarClienteAsync(conn, id, v.ClienteBEID.Value); }
                catch (Exception ex)
                {
                    _log.LogWarning(ex, "No se pudo hidratar cliente para viaje {ViajeId}", id);
                }
            }

            // Any supplied percentage, including 0, triggers the update, and failures are handled
            // the same way as customer hydration.
            if (v.PagoOperadorPct.HasValue)
            {
                try { await ActualizarPagoOperadorAsync(conn, id, v.PagoOperadorPct.Value); }
                catch (Exception ex)
                {
                    _log.LogWarning(ex, "No se pudo guardar pago operador para viaje {ViajeId}", id);
                }
            }

            return id;
        }

        // ============================================================
        //  Tarifario de rutas
        // ============================================================
        public async Task<List<TmsTarifaRuta>> ListarRutasTarifasAsync()
        {
            // Any error is logged and turned into an empty list, so callers see a failure the same
            // way as having no routes.
            try
            {
                using var conn = SqlConnectionFactory.Create(Conn);
                return await TmsRutasRepository.ListarRutasAsync(conn);
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "ListarRutasTarifasAsync");
                return [];
            }
        }

        public async Task<List<TmsViaje>> ListarAsync(string? estado = null, int top = 200)
        {
            using var conn = SqlConnectionFactory.Create(Conn);
            // A null estado and the default limit of 200 are passed through unchanged.
            return await ListarViajesAsync(conn, estado, top);
        }

        // ============================================================
        //  Carta Porte / CFDI
        // ============================================================
        /// <summary>
        /// Obtiene la info de Carta Porte de un documento.
        /// </summary>
        public async Task<CartaPorteDocInfo?> InfoDocumentoCartaPorteAsync(long documentId)
        {
            // Non-positive ids return null without opening a connection.
            if (documentId <= 0) return null;
            using var conn = SqlConnectionFactory.Create(Conn);
            return await GetInfoDocumentoCartaPorteAsync(conn, documentId);
        }

        /// <summary>Enlaza una Carta Porte del documento al viaje TMS, validando compatibilidad.
        /// Puede bloquearse si el viaje ya no es editable.
        /// </summary>
        public async Task<(bool ok, string? error)> EnlazarCartaPorteAsync(int viajeId, long documentId)
        {
            // This check runs outside the try, so it returns its message before any database work.
            if (documentId <= 0) return (false, "Selecciona un documento CFDI con Carta Porte.");
            try
            {
                // This call opens its own connection, separate from the one created below.
                var info = await InfoDocumentoCartaPorteAsync(documentId);
                if (info is null) return (false, "El documento no existe o no tiene Carta Porte con timbre.");
                if (info.Cancelado) return (false, "El documento está cancelado en el SAT.");
                // The document is rejected when the UUID check fails or TieneCartaPorte is
                // false; it continues only if both pass.
                if (!CFDIManager.VerificarValidezUUID(info.Uuid) || !info.TieneCartaPorte)
                    return (false, "Carta Porte del CFDI inválida.");

                using var conn = SqlConnectionFactory.Create(Conn);
                // Validar que el cliente del CP coincida con el del viaje
                long viajeCliente = await ObtenerClienteViajeAsync(conn, viajeId);
                // The customer comparison is skipped when either side is 0 or less, so a trip
                // without a customer accepts any document.
                if (viajeCliente > 0 && info.BusinessEntityId > 0 && viajeCliente != info.BusinessEntityId)
                    return (false, "El cliente del viaje no coincide con el de la Carta Porte del documento.");

                int otroViaje = await ViajeConDocumentoAsync(conn, documentId, viajeId);
                // A positive result is reported as the number of the trip that already holds the
                // document.
                if (otroViaje > 0)
                    return (false, $"El documento ya está enlazado al viaje #{otroViaje}.");

                // vincular
                int rows = await EnlazarCartaPorteAsync(conn, viajeId, documentId);
                // Only exactly one affected row counts as success. Any other count leads to a
                // lookup of the reason the trip is not editable.
                if (rows == 1) return (true, null);

                var reason = await MotivoNoEditableAsync(viajeId);
                return (false, reason ?? "El viaje no está en estado editable ni se adquirió lock exclusivo.");
            }
            catch (Exception ex)
            {
                // Every exception becomes the same generic message, with the trip and document ids
                // kept only in the log.
                _log.LogError(ex, "EnlazarCartaPorteAsync viaje={V} doc={D}", viajeId, documentId);
                return (false, "Error al enlazar");
            }
        }

        public async Task<string?> NombreClienteAsync(long beid)
        {
            // Non-positive ids return null without querying.
            if (beid <= 0) return null;
            using var conn = SqlConnectionFactory.Create(Conn);
            return await ObtenerNombreClienteAsync(conn, beid);
        }
    }
}
