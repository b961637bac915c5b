/*
 * Contract for the purchase-order inbox, where PDF orders arrive by upload or by mail and move
 * toward invoices. An entry is received, listed by state, inspected, and its PDF fetched back. It
 * is then linked to a client and turned into an invoice, or else rejected or deleted. Afterwards
 * it can be tied to existing invoices, have its balance closed or reopened, and record that the
 * invoice was sent. Entries are addressed by an int id throughout, and invoices by a long document
 * id.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC
{
    public interface IBuzonOCService
    {
        Task<BuzonResultadoSubida> RecibirAsync(byte[] pdf, string nombreArchivo, string usuario);
        Task<IEnumerable<BuzonEntradaResumen>> ListarAsync(string estado);
        Task<BuzonEntradaDetalle> DetalleAsync(int idEntrante);
        Task<(byte[], string)> ObtenerPdfAsync(int idEntrante);
        Task<bool> RechazarAsync(int idEntrante, string motivo, string usuario);
        /// <summary>
        /// The result pairs a success flag with a message, and the caller states whether the user
        /// is an administrator.
        /// </summary>
        Task<(bool, string)> EliminarAsync(int idEntrante, string usuario, bool esAdmin);
        Task<(bool, int?, string)> VincularClienteAsync(int idEntrante, string usuario);
        Task<IEnumerable<BuzonProducto>> BuscarProductosAsync(string q);
        /// <summary>
        /// Maps keyed by order line choose a product id, a description and optionally a quantity
        /// for each line; CFDI data, tax type and price confirmation are optional extras.
        /// </summary>
        Task<BuzonResultadoFactura> GenerarFacturaAsync(int idEntrante, IReadOnlyDictionary<int, int> productoPorLinea, IReadOnlyDictionary<int, string> descripcionPorLinea, string usuario, BuzonCfdi? cfdi = null, IReadOnlyDictionary<int, decimal>? cantidadPorLinea = null, int? taxTypeId = null, bool confirmarPrecios = false);
        Task<BuzonBusquedaResultado> BuscarAsync(BuzonBusquedaFiltro f);
        Task<BuzonTablero> TableroAsync(int diasEstancada, int anio, int mes);
        /// <summary>
        /// Mail counterpart of RecibirAsync: it carries the sender and subject where the upload
        /// carries a user name.
        /// </summary>
        Task<BuzonResultadoSubida> RecibirDeCorreoAsync(byte[] pdf, string nombreArchivo, string remitente, string asunto);
        Task<List<BuzonFacturaCandidata>> FacturasCandidatasAsync(int idEntrante);
        /// <summary>
        /// The result holds two bool/string pairs.
        /// </summary>
        Task<(bool, string, bool, string)> LigarFacturaAsync(int idEntrante, long documentId, string usuario);
        Task<(bool, string)> CerrarSaldoAsync(int idEntrante, string motivo, string usuario);
        Task<(bool, string)> ReabrirSaldoAsync(int idEntrante, string usuario);
        Task<(byte[], string)> OcLigadaAFacturaAsync(int idEntrante, long documentId);
        Task RegistrarEnvioFacturaAsync(int idEntrante, string folio, string destinatario, bool conOc, string usuario);
    }
}
