namespace EnlaceComercialPro.Modulos.Crm.Modelos
{
    /// <summary>
    /// Resultado de busqueda de prospectos para autocomplete.
    /// </summary>
    public class ProspectoBusquedaDto
    {
        /// <summary>
        /// Id del prospecto.
        /// </summary>
        public int IdProspecto { get; set; }

        /// <summary>
        /// Nombre del prospecto.
        /// </summary>
        public string Nombre { get; set; }

        /// <summary>
        /// Empresa o razón social.
        /// </summary>
        public string Empresa { get; set; }

        /// <summary>
        /// RFC.
        /// </summary>
        public string Rfc { get; set; }

        /// <summary>
        /// Id de Empresa cuando ya fue convertido a Empresa en el espejo. Null si es prospecto puro.
        /// </summary>
        public int? IdEmpresaConvertida { get; set; }

        /// <summary>
        /// BusinessEntityID de Business en nova.
        /// </summary>
        public int? BusinessEntityID { get; set; }
    }
}
