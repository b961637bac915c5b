namespace EnlaceComercialPro.Modulos.Crm.Modelos
{
    /// <summary>
    /// Producto del catalogo para autocomplete en modal de cotizacion.
    /// </summary>
    public class CotizacionProductoDto
    {
        /// <summary>
        /// Id del producto.
        /// </summary>
        public int Id { get; set; }

        /// <summary>
        /// Codigo del producto.
        /// </summary>
        public string Codigo { get; set; }

        /// <summary>
        /// Nombre del producto.
        /// </summary>
        public string Nombre { get; set; }

        /// <summary>
        /// Precio de lista.
        /// </summary>
        public decimal Precio { get; set; }

        /// <summary>
        /// Tasa de IVA del producto en porcentaje.
        /// </summary>
        public decimal IvaPorcentaje { get; set; }

        /// <summary>
        /// Clave SAT de producto.
        /// </summary>
        public string ClaveSat { get; set; }

        /// <summary>
        /// Clave SAT de unidad.
        /// </summary>
        public string UnidadSat { get; set; }
    }
}
