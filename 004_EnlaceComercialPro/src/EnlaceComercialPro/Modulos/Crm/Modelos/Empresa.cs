namespace EnlaceComercialPro.Modulos.Crm.Modelos
{
    /// <summary>
    /// Cuenta comercial (cliente o prospecto convertido a cuenta). Espejo signado de nova.Business.
    /// Permanente: ID preservado del origen para que URLs viejas funcionen.
    /// </summary>
    public class Empresa
    {
        /// <summary>
        /// Id de empresa. PK auto igual al BusinessEntityID del origen.
        /// </summary>
        public int IdEmpresa { get; set; }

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
        /// Sector o industria.
        /// </summary>
        public string? Sector { get; set; }

        /// <summary>
        /// Estatus. Activa, Inactiva, Cerrada. Default Activa.
        /// </summary>
        public string Estatus { get; set; } = "Activa";

        /// <summary>
        /// Usuario asignado como account owner o responsable.
        /// </summary>
        public string? AsignadoA { get; set; }

        /// <summary>
        /// Id del BusinessEntityID del origen cuando la empresa vino de un espejo. Permite trazabilidad.
        /// </summary>
        public int? BusinessEntityID { get; set; }

        /// <summary>
        /// Fecha en que se creo el espejo.
        /// </summary>
        public DateTime FechaCreacion { get; set; }

        /// <summary>
        /// Source del origen. Nova.Business es el espejo actual.
        /// </summary>
        public string? EmpresaOrigen { get; set; }

        /// <summary>
        /// Territorio comercial.
        /// </summary>
        public string? Territorio { get; set; }
    }
}
