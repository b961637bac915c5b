/*
 * Decides, without touching the database, which requisition lines can become inventory
 * purchase-order lines and which are still waiting for an order. Convertible and PorGenerar each
 * test one RecReqLinRow, and both reject any line that has an exclusion reason. PorGenerar also
 * counts a line as pending when its linked order is flagged OcBorrada. MotivoSinComprables runs
 * Convertible over all lines to choose between the shared message and null.
 */
using EnlaceComercialPro.Modulos.Compras.Modelos;
using System.Collections.Generic;
using System.Linq;

namespace EnlaceComercialPro.Modulos.Compras.Servicios.Recetario
{
    /// <summary>
    /// Reglas de negocio puras (sin BD) de requisiciones de compra:
    /// convertibilidad de renglones a O.C. de inventario y renglón pendiente por
    /// generar.
    /// </summary>
    public static class RequisicionReglas
    {
        /// <summary>Mensaje canónico cuando ningún renglón se puede comprar con O.C.</summary>
        public const string MsgSinComprables =
            "No hay renglones que se puedan comprar con O.C. (revisa producto, presentación y proveedor de los insumos).";

        /// <summary>
        /// Un renglón se convierte en renglón de inventario de la O.C. s&#243;lo si no tiene
        /// motivo de exclusión y tiene producto, proveedor, cantidad y precio de compra.
        /// </summary>
        public static bool Convertible(RecReqLinRow l) =>
            l.Motivo == null &&
            l.ProductID.HasValue &&
            l.ProveedorID.HasValue &&
            l.CantidadCompra.GetValueOrDefault() > 0 &&
            l.PrecioCompra.GetValueOrDefault() > 0;

        /// <summary>
        /// Pendiente por generar O.C.: sin O.C. vigente (ausente o cancelada) y sin
        /// motivo de exclusión.
        /// </summary>
        public static bool PorGenerar(RecReqLinRow l) => l.Motivo == null && (l.OcDocumentId == null || l.OcBorrada);

        /// <summary>
        /// Motivo a mostrar cuando ningún renglón de la requisición se puede
        /// comprar con O.C., o null si al menos uno es convertible.
        /// </summary>
        public static string? MotivoSinComprables(IEnumerable<RecReqLinRow> lineas)
        {
            // Any stops at the first convertible line, and an empty sequence gives false, so it
            // returns the message. A line with a null CantidadCompra or PrecioCompra counts as
            // zero and fails the positive check. For example, one line with a Motivo and another
            // with no PrecioCompra means neither qualifies.
            if (!lineas.Any(Convertible))
            {
                return MsgSinComprables;
            }

            // Null means at least one line passed every Convertible condition.
            return null;
        }
    }
}
