/*
 * Pairs a business entity ID from the accounting system with its official name.
 */
namespace EnlaceComercialPro.Models
{
    public class ClienteBritevex
    {
        public int BusinessEntityID { get; set; }
        public string? OfficialName { get; set; }
    }
}
