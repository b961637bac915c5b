namespace EnlaceComercialPro.Modulos.Crm.Modelos
{
    /// <summary>
    /// Request minimal de partida de cotizacion.
    /// </summary>
    public class CotizacionPartidaReq
    {
        /// <summary>
        /// Id de producto del catalogo. Opcional. Si viene, el sp jala codigo y precio.
        /// </summary>
        public int? ProductID { get; set; }

        /// <summary>
        /// Codigo del producto/servicio.
        /// </summary>
        public string CodigoProducto { get; set; }

        /// <summary>
        /// Descripcion. Si ProductID llega y este viene vacio el sp la toma del catalogo.
        /// </summary>
        public string Descripcion { get; set; } = "";

        /// <summary>
        /// Cantidad.
        /// </summary>
        public decimal Cantidad { get; set; } = 1;

        /// <summary>
        /// Precio unitario. Si 0 el sp usa precio del catalogo.
        /// </summary>
        public decimal PrecioUnitario { get; set; }

        /// <summary>
        /// Descuento en porcentaje.
        /// </summary>
        public decimal DescuentoPorcentaje { get; set; }

        /// <summary>
        /// IVA en porcentaje. Default 16.00.
        /// </summary>
        public decimal IvaPorcentaje { get; set; } = 16.00m;

        /// <summary>
        /// Id de licencia vinculada si aplica.
        /// </summary>
        public int? IdLicencia { get; set; }

        /// <summary>
        /// Comentario de la partida.
        /// </summary>
        public string? Comentario { get; set; }
    }
}
