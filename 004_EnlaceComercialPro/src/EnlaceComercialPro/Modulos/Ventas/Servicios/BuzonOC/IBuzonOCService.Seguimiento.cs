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
    public partial interface IBuzonOCService
    {
        Task<IEnumerable<BuzonProducto>> BuscarProductosAsync(string q);
        Task<BuzonTablero> TableroAsync(int diasEstancada, int anio = 0, int mes = 0);
        Task<List<BuzonFacturaCandidata>> FacturasCandidatasAsync(int idEntrante);
        /// <summary>
        /// The result holds two bool/string pairs.
        /// </summary>
        Task<(bool, string, bool, string)> LigarFacturaAsync(int idEntrante, long documentId, string usuario);
        Task<(bool, string)> CerrarSaldoAsync(int idEntrante, string motivo, string usuario);
        Task<(bool, string)> ReabrirSaldoAsync(int idEntrante, string usuario);
    }
}
