/*
 * Defines two input shapes: a ticket whose two fields are both marked Required for model
 * validation, and a SAT download request.
 */
using System.ComponentModel.DataAnnotations;
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Models
{
    public class DatosTicket
    {
        [Required]
        public string NumeroTicket { get; set; }

        [Required]
        public string Transaccion { get; set; }
    }
    public class DescargaSatReq
    {
        public string Rfc { get; set; }
        public string AuthMode { get; set; } // "FIEL" o "CIEC"
        public string Ciec { get; set; }

        /// <summary>
        /// Nullable, so a request may leave out either uploaded file.
        /// </summary>
        public IFormFile? FielCer { get; set; }
        public IFormFile? FielKey { get; set; }
        public string FielPass { get; set; }

        /// <summary>
        /// Plain ints with no range attributes, so no year or month bounds are enforced here.
        /// </summary>
        public int Anio { get; set; }
        public int Mes { get; set; }
        public string Tipo { get; set; } // "emitidos" o "recibidos"
    }
}
