/*
 * Plain data holders carry a bot reply to chat code: intent, reply text, order items, date and
 * time, reason, Planta and reply buttons. Every string and list property can be null.
 */
using System.Collections.Generic;

namespace EnlaceComercialPro.Services
{
    /// <summary>Respuesta normalizada (sin acoplar Chat a la forma exacta del JSON del bot).</summary>
    public class AIServiceResponse
    {
        public string Intent { get; set; }
        public string Reply { get; set; }
        public List<AIOrderItem> Items { get; set; }
        public string Date { get; set; }
        public string Time { get; set; }
        public string Reason { get; set; }
        public string Planta { get; set; }
        public List<AIButton> Buttons { get; set; }
    }

    public class AIButton
    {
        public string Id { get; set; }
        public string Title { get; set; }
    }
}
