/*
 * Describes one receipt batch: its ID, business entity, date and plant, together with the
 * DetalleFactura invoice lines it groups. Every member is a plain get/set property over a backing
 * field, and nothing is validated.
 */
namespace EnlaceComercialPro.Models
{
    public class MaestroContraRecibo
    {
        private int _idContraRecibo;
        private int _businessEntityId;
        private System.DateTime _fechaCR;
        private string _planta;
        /// <summary>
        /// Starts as an empty list, so Detalles is never null on a new object; the setter replaces
        /// the whole list rather than merging into it.
        /// </summary>
        private System.Collections.Generic.List<DetalleFactura> _detalles = [];
        public int IdContraRecibo
        {
            get => _idContraRecibo;
            set => _idContraRecibo = value;
        }

        public int BusinessEntityID
        {
            get => _businessEntityId;
            set => _businessEntityId = value;
        }

        public System.DateTime FechaCR
        {
            get => _fechaCR;
            set => _fechaCR = value;
        }

        public string Planta
        {
            get => _planta;
            set => _planta = value;
        }

        public System.Collections.Generic.List<DetalleFactura> Detalles
        {
            get => _detalles;
            set => _detalles = value;
        }
    }
}
