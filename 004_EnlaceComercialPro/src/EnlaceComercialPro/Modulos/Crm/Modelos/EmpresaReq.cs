namespace EnlaceComercialPro.Modulos.Crm.Modelos
{
    /// <summary>
    /// Request para crear o actualizar Empresa.
    /// </summary>
    public class EmpresaReq
    {
        /// <summary>
        /// Id de empresa. Null en create, seteado en update.
        /// </summary>
        public int? IdEmpresa { get; set; }

        /// <summary>
        /// Nombre comercial.
        /// </summary>
        public string NombreComercial { get; set; }

        /// <summary>
        /// Razon social.
        /// </summary>
        public string RazonSocial { get; set; } = "";

        /// <summary>
        /// RFC.
        /// </summary>
        public string? RFC { get; set; }

        /// <summary>
        /// Telefono.
        /// </summary>
        public string? Telefono { get; set; }

        /// <summary>
        /// Email.
        /// </summary>
        public string? Email { get; set; }

        /// <summary>
        /// Sitio web.
        /// </summary>
        public string? SitioWeb { get; set; }

        /// <summary>
        /// Direccion.
        /// </summary>
        public string? Direccion { get; set; }

        /// <summary>
        /// Ciudad.
        /// </summary>
        public string? Ciudad { get; set; }

        /// <summary>
        /// Estado.
        /// </summary>
        public string? Estado { get; set; }

        /// <summary>
        /// Codigo postal.
        /// </summary>
        public string? CodigoPostal { get; set; }

        /// <summary>
        /// Sector.
        /// </summary>
        public string? Sector { get; set; }

        /// <summary>
        /// Estatus. Activa, Inactiva, Cerrada.
        /// </summary>
        public string Estatus { get; set; }

        /// <summary>
        /// Asignado a.
        /// </summary>
        public string? AsignadoA { get; set; }
    }
}
