namespace EnlaceComercialPro.Models
{
    public class ClienteBritevex
    {
        /// <summary>
        /// Shares its name and int type with MaestroContraRecibo.BusinessEntityID.
        /// </summary>
        public int BusinessEntityID { get; set; }
        public string OfficialName { get; set; }
    }
}
