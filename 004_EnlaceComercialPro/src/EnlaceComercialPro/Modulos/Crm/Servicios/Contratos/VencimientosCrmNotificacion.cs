/*
 * The internal notice VencimientosCrmService sends, written from its call: it goes through the
 * platform's INotificacionesService (user, type, title, message, the contracts page, the contract); the action name is what that link does.
 */
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Contratos
{
    public static class NotificacionesCategoria
    {
        public const string ContratoCaducado = "CONTRATO_CADUCADO";
    }

    public static class VencimientosCrmNotificacion
    {
        public static Task<int> EnviarAsync(this INotificacionesService svc, string destinatarioInterno, string titulo,
            string cuerpo, string categoria, string accion, int entityId)
            => svc.EnviarAsync(destinatarioInterno, categoria, titulo, cuerpo, "/Crm/Contratos", entidadTipo: "Contrato", entidadId: entityId);
    }
}
