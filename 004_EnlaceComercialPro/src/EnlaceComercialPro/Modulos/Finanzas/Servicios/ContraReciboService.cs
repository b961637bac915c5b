/*
 * Serves counter-receipt data for the current company by running Dapper queries over
 * MaestroContraRecibos, DetalleFacturas, Clientes, ClientePlantas and the HistorialBritevex
 * invoice and payment history. Each method opens its own short-lived SqlConnection and shares no
 * state beyond the company context. Invoices in the history are tied to customers by matching the
 * customer name, not an ID, and only rows of Tipo 'I' are treated as invoices. A receipt whose
 * Estatus is 'Eliminado' counts as deleted, and the duplicate and pending-invoice checks skip it.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.Data.SqlClient;
using Dapper;
using EnlaceComercialPro.Models;
using SynoBex.Modulos.Finanzas.Servicios;

namespace EnlaceComercialPro.Modulos.Finanzas.Servicios
{
    public class ContraReciboService : IContraReciboService
    {
        private readonly EnlaceComercialPro.Services.ICompanyContext _companyContext;
        /// <summary>
        /// Read on every use, so each query connects to whatever company the context points at when
        /// the method runs.
        /// </summary>
        private string? _connectionString => _companyContext.ConnectionString;

        public ContraReciboService(Microsoft.Extensions.Configuration.IConfiguration configuration, EnlaceComercialPro.Services.ICompanyContext companyContext)
        {
            _companyContext = companyContext;
        }

        public async Task<IEnumerable<dynamic>> BuscarRegistrosAsync(int? clienteId, string? inicio, string? fin, string? folio)
        {
            using var conn = new SqlConnection(_connectionString);
            // The result is capped at 200 rows only when no filter is given. Any single filter
            // removes the cap and returns every match.
            string top = !clienteId.HasValue && string.IsNullOrWhiteSpace(inicio) && string.IsNullOrWhiteSpace(fin) && string.IsNullOrWhiteSpace(folio)
                ? "TOP 200"
                : "";

            // The history join matches on folio, customer name and Tipo 'I', with COLLATE
            // DATABASE_DEFAULT on both sides so the text comparisons do not fail on mixed
            // collations. If several history rows match, the receipt appears once per match, and
            // TotalFactura is null when none match.
            var sql = "SELECT " + top + @"
                       m.ContraReciboID,
                       m.ClienteID,
                       m.PlantaID,
                       m.Fecha,
                       m.FolioContraRecibo,
                       m.FacturaFolio,
                       m.Estatus,
                       m.FechaPago,
                       m.FechaAutorizacion,
                       m.UsuarioAutorizo,
                       m.PlantaNombre,
                       m.Plantas,
                       m.Area,
                       c.Nombre AS NombreCliente,
                       h.Total AS TotalFactura
                FROM MaestroContraRecibos m
                LEFT JOIN Clientes c ON m.ClienteID = c.ClienteID
                LEFT JOIN HistorialBritevex h ON (m.FacturaFolio COLLATE DATABASE_DEFAULT = h.Folio COLLATE DATABASE_DEFAULT AND h.NombreCliente COLLATE DATABASE_DEFAULT = c.Nombre COLLATE DATABASE_DEFAULT AND h.Tipo = 'I')
                WHERE 1 = 1";

            if (clienteId.HasValue)
                sql += " AND m.ClienteID = @clienteId";
            if (!string.IsNullOrWhiteSpace(inicio))
                sql += " AND m.Fecha >= @inicio";
            if (!string.IsNullOrWhiteSpace(fin))
                sql += " AND m.Fecha <= @fin";
            if (!string.IsNullOrWhiteSpace(folio))
                sql += " AND m.FolioContraRecibo LIKE '%' + @folio + '%'";

            // Newest receipts come first, which is what makes the TOP 200 cap return the latest
            // ones.
            sql += " ORDER BY m.ContraReciboID DESC";

            return await conn.QueryAsync<dynamic>(sql, new { clienteId, inicio, fin, folio });
        }

        public async Task<object?> ObtenerInfoFacturaAsync(string folio, int clienteId)
        {
            using var conn = new SqlConnection(_connectionString);
            
            // Strips the literal "PREFIJO" and surrounding spaces. The raw folio and the cleaned
            // folio are both used below.
            string folioLimpio = (folio ?? "").Replace("PREFIJO", "").Trim();
            
            // Counts a receipt as a duplicate when FacturaFolio followed by Folio, cleaned the
            // same way, equals the cleaned folio. A deleted receipt never blocks re-registration.
            int? cReciboID = await conn.QueryFirstOrDefaultAsync<int?>(
                @"SELECT TOP 1 ContraReciboID FROM MaestroContraRecibos 
                  WHERE LTRIM(RTRIM(REPLACE(CONCAT(ISNULL(FacturaFolio,''), ISNULL(Folio,'')), 'PREFIJO', ''))) = @folioLimpio 
                    AND ClienteID = @clienteId AND Estatus != 'Eliminado'", 
                new { folio, folioLimpio, clienteId }
            );
            
            // The caller gets existe = false both for a duplicate and for an invoice that cannot
            // be used, and tells the cases apart only by mensaje.
            if (cReciboID.HasValue) return new { existe = false, mensaje = $"La factura {folio} ya está registrada en el contra recibo {cReciboID}." };
            
            // Tries both the raw folio and the cleaned folio. ClienteID comes back null when no
            // customer has the invoice's name.
            var historialFactura = await conn.QueryFirstOrDefaultAsync<dynamic>(
                @"SELECT TOP 1 h.Fecha, h.Total, h.UUID, h.Planta, c.ClienteID FROM HistorialBritevex h
                  LEFT JOIN Clientes c ON h.NombreCliente COLLATE DATABASE_DEFAULT = c.Nombre COLLATE DATABASE_DEFAULT
                  WHERE (h.Folio = @folio OR h.Folio = @folioLimpio) AND h.Tipo = 'I'", 
                new { folio, folioLimpio, clienteId }
            );
            
            if (historialFactura == null) {
                return new { existe = false, mensaje = "La factura no se encontró en el historial." };
            }

            // The ownership check only rejects when a customer was resolved. An unmatched name
            // passes through as if it belonged to the requested customer.
            if (historialFactura.ClienteID != null && (int)historialFactura.ClienteID != clienteId) {
                return new { existe = false, mensaje = "La factura pertenece a otro cliente." };
            }

            decimal monto = 0m;
            // Parses through text with the invariant culture. If parsing fails, TryParse sets
            // monto to 0 and the method still reports existe = true.
            decimal.TryParse(Convert.ToString((object?)historialFactura.Total, CultureInfo.InvariantCulture) ?? "0", NumberStyles.Any, CultureInfo.InvariantCulture, out monto);

            // The invoice counts as stamped (timbrado) when its UUID is non-empty.
            return new { existe = true, monto, timbrado = !string.IsNullOrEmpty(historialFactura.UUID), planta = historialFactura.Planta };
        }

        public async Task<MaestroContraRecibo?> GetRegistroAsync(int id)
        {
            using var conn = new SqlConnection(_connectionString);
            var maestro = await conn.QueryFirstOrDefaultAsync<MaestroContraRecibo>("SELECT * FROM MaestroContraRecibos WHERE ContraReciboID = @id", new { id });
            if (maestro != null)
            {
                // Detalles is filled only when the master row exists. The caller receives null
                // otherwise.
                var detalles = await conn.QueryAsync<DetalleFactura>("SELECT * FROM DetalleFacturas WHERE ContraReciboID = @id", new { id });
                maestro.Detalles = detalles.ToList();
            }
            return maestro;
        }

        public async Task<IEnumerable<ClienteBritevex>> GetClientesAsync(bool mostrarTodos)
        {
            using var conn = new SqlConnection(_connectionString);
            // By default only customers flagged RequiereContraRecibo are listed, ordered by ID.
            // With mostrarTodos set, every customer is listed by name.
            string sql = !mostrarTodos 
                ? "SELECT * FROM Clientes WHERE RequiereContraRecibo = 1 ORDER BY ClienteID"
                : "SELECT * FROM Clientes ORDER BY Nombre ASC";
            return await conn.QueryAsync<ClienteBritevex>(sql);
        }

        public async Task<IEnumerable<PlantaCliente>> GetPlantasAsync(int clienteId)
        {
            using var conn = new SqlConnection(_connectionString);
            var sql = "SELECT * FROM ClientePlantas WHERE ClienteID = @clienteId";
            return await conn.QueryAsync<PlantaCliente>(sql, new { clienteId });
        }

        public async Task<int> GuardarAsync(MaestroContraRecibo data)
        {
            // Always throws, so callers cannot save a receipt through this member.
            await Task.CompletedTask;
            throw new NotSupportedException("Use SaveFacturasAsync instead.");
        }

        public async Task EliminarAsync(int id)
        {
            using var conn = new SqlConnection(_connectionString);
            // The connection is opened explicitly because BeginTransaction needs an open
            // connection.
            await conn.OpenAsync();
            using var transaction = conn.BeginTransaction();
            try
            {
                // Detail rows are removed outright while the master row is only marked
                // 'Eliminado'. Both changes run in one transaction, so a failure in either undoes
                // both and the exception is rethrown.
                await conn.ExecuteAsync("DELETE FROM DetalleFacturas WHERE ContraReciboID=@id", new { id }, transaction);
                await conn.ExecuteAsync("UPDATE MaestroContraRecibos SET Estatus = 'Eliminado' WHERE ContraReciboID=@id", new { id }, transaction);
                transaction.Commit();
            }
            catch
            {
                transaction.Rollback();
                throw;
            }
        }

        public async Task<object?> GetMaestroImpresionAsync(int id)
        {
            using var conn = new SqlConnection(_connectionString);
            // Joins Clientes with an INNER JOIN, so a receipt whose ClienteID has no customer row
            // returns null here, even though the search above would still list it. IVA and
            // TotalFactura are null when no history invoice matches.
            return await conn.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT m.*, c.Nombre as NombreCliente, h.IVA, h.Total as TotalFactura 
                FROM MaestroContraRecibos m
                INNER JOIN Clientes c ON m.ClienteID = c.ClienteID
                LEFT JOIN HistorialBritevex h ON (m.FacturaFolio COLLATE DATABASE_DEFAULT = h.Folio COLLATE DATABASE_DEFAULT AND h.NombreCliente COLLATE DATABASE_DEFAULT = c.Nombre COLLATE DATABASE_DEFAULT AND h.Tipo = 'I')
                WHERE m.ContraReciboID = @id
            ", new { id });
        }

        public async Task<IEnumerable<dynamic>> GetDetallesImpresionAsync(int id)
        {
            using var conn = new SqlConnection(_connectionString);
            return await conn.QueryAsync<dynamic>("SELECT * FROM DetalleFacturas WHERE ContraReciboID=@id", new { id });
        }

        public async Task<IEnumerable<dynamic>> GetPagosFacturaAsync(string folio)
        {
            using var conn = new SqlConnection(_connectionString);
            // Returns payments by exact folio only, with no prefix stripping and no customer
            // filter.
            return await conn.QueryAsync<dynamic>("SELECT * FROM HistorialPagosBritevex WHERE Folio = @folio", new { folio });
        }

        public async Task<IEnumerable<dynamic>> GetFacturasPendientesAsync(int clienteId, string inicio, string fin)
        {
            using var conn = new SqlConnection(_connectionString);
            // Lists the customer's invoices in the date range that are not yet on any non-deleted
            // receipt. The NOT EXISTS check compares only the folio, across receipts of every
            // customer. The inicio and fin strings are passed to SQL Server as they are and
            // compared against h.Fecha.
            var sql = @"
                SELECT 
                    h.Serie, 
                    h.Folio, 
                    h.Fecha, 
                    h.Total,
                    h.Id as BritevexID
                FROM HistorialBritevex h
                INNER JOIN Clientes c ON h.NombreCliente COLLATE DATABASE_DEFAULT = c.Nombre COLLATE DATABASE_DEFAULT
                WHERE c.ClienteID = @clienteId 
                  AND h.Tipo = 'I'
                  AND h.Fecha >= @inicio 
                  AND h.Fecha <= @fin
                  AND NOT EXISTS (
                      SELECT 1 FROM MaestroContraRecibos m 
                      WHERE m.FacturaFolio COLLATE DATABASE_DEFAULT = h.Folio COLLATE DATABASE_DEFAULT
                        AND m.Estatus != 'Eliminado'
                  )
                ORDER BY h.Fecha DESC
            ";
            return await conn.QueryAsync<dynamic>(sql, new { clienteId, inicio, fin });
        }
        
        public async Task<IEnumerable<dynamic>> GetTopClientesAsync()
        {
            using var conn = new SqlConnection(_connectionString);
            // Ranks customers by the sum of TotalPagado over every receipt row they have, whatever
            // its Estatus, and returns the ten highest along with the count of those receipts.
            var sql = @"
                SELECT TOP 10 
                    c.ClienteID, 
                    c.Nombre AS Cliente, 
                    SUM(m.TotalPagado) AS MontoTotal, 
                    COUNT(m.ContraReciboID) AS CantidadContraRecibos
                FROM MaestroContraRecibos m
                JOIN Clientes c ON m.ClienteID = c.ClienteID
                GROUP BY c.ClienteID, c.Nombre
                ORDER BY MontoTotal DESC
            ";
            return await conn.QueryAsync<dynamic>(sql);
        }
    }
}
