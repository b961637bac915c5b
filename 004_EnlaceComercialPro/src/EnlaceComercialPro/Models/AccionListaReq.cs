/*
 * Pairs a customer id with an action string that defaults to empty.
 */
using System.Text.Json.Serialization;

namespace EnlaceComercialPro.Models
{
    public record AccionListaReq
    {
        public int ClienteId { get; set; }
        public string Accion { get; set; } = string.Empty;
    }
}
