/*
 * Contract for listing WhatsApp templates, optionally only approved ones, and syncing them with a
 * result of ok, total and message.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat;

public interface IWhatsAppPlantillasService
{
    Task<IEnumerable<WaPlantilla>> ListarAsync(bool soloAprobadas);
    Task<(bool ok, int n, string? error)> SincronizarAsync();
}
