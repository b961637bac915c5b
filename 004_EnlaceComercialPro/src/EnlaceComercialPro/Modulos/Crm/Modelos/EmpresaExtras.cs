namespace EnlaceComercialPro.Modulos.Crm.Modelos
{
    /// <summary>
    /// Campos extra de la entidad EmpresaX en nova que aun no estan en el espejo tbd_Empresa.
    /// </summary>
    public class EmpresaExtras
    {
        /// <summary>
        /// Indice de salud 0-100 (Health Score).
        /// </summary>
        public string? HealthScore { get; set; }

        /// <summary>
        /// Plan de cuentas (texto libre largo).
        /// </summary>
        public string? AccountPlan { get; set; }

        /// <summary>
        /// Fecha de la ultima actividad (calculada por sp).
        /// </summary>
        public DateTime? UltimaActividadFecha { get; set; }

        /// <summary>
        /// Industria/Segmento de mercado.
        /// </summary>
        public string? IndustriaSegmento { get; set; }
    }

    /// <summary>
    /// Request para actualizar campos extras en EmpresaX.
    /// </summary>
    public class ActualizarExtrasEmpresaReq
    {
        /// <summary>
        /// Health Score 0-100.
        /// </summary>
        public string? HealthScore { get; set; }

        /// <summary>
        /// Account Plan.
        /// </summary>
        public string? AccountPlan { get; set; }

        /// <summary>
        /// Industria/Segmento.
        /// </summary>
        public string? IndustriaSegmento { get; set; }
    }
}
