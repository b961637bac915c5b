/*
 * Contract for listing WhatsApp templates, optionally only approved ones, and syncing them with a
 * result of ok, total and message.
 */
using SynoBex.Modulos.Crm.Modelos;

namespace SynoBex.Modulos.Crm.Servicios.WhatsAppChat;

public interface IWhatsAppPlantillasService
{
    Task<IEnumerable<WaPlantilla>> ListarAsync(bool soloAprobadas);
    Task<(bool ok, int total, string msg)> SincronizarAsync();
}
