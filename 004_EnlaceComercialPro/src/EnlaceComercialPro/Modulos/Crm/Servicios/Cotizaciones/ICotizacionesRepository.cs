/*
 * Declares core quote persistence: listing, detail, save, status change, soft delete, the polling
 * heartbeat, prospect search, owner lookup, acceptance, template choice and the approval gate
 * flags. soloDe is an optional scope on reads and some writes. For calls without it, such as
 * GuardarAsync and CambiarEstatusAsync, callers check ownership through DuenoDeAsync and
 * ProspectoEsDeAsync.
 */
using EnlaceComercialPro.Modulos.Crm.Modelos;
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Crm.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Cotizaciones;

public interface ICotizacionesRepository
{
    Task<IEnumerable<Cotizacion>> ListarAsync(string estatus, string texto, string? soloDe = null);

    // HIGIENE §7.8.A: marca temporal para el polling. Cuando cambia el resultado del
    // filtro el cliente refetcha parcial; si no cambia, evita repintar toda la tabla.
    Task<string> LatidoAsync(string estatus, string? soloDe = null);

    Task<CotizacionDetalle?> GetDetalleAsync(int id, string? soloDe = null);
    Task<int> GuardarAsync(CotizacionReq req, string usuario);

    /// <summary>Borrado lógico (Activo = 0). Las mantiene para auditoría pero no aparecen en la lista.</summary>
    Task EliminarAsync(int id, string? soloDe = null);
    /// <summary>
    /// Takes no soloDe, so any owner check belongs to the caller before this call; it returns an
    /// int.
    /// </summary>
    Task<int> CambiarEstatusAsync(int id, string nuevoEstatus);

    /// <summary>
    /// HIGIENE §7.8.B: búsqueda server-side de prospectos para el picker.
    /// Devuelve hasta 25 resultados que matcheen razón social, RFC o correo.
    /// </summary>
    Task<IEnumerable<ProspectoBusquedaDto>> BuscarProspectosAsync(string q, string? soloDe);

    // Propietario de la cotización (login con que se guardó). Base del scope por operador.
    Task<string?> DuenoDeAsync(int id);
    // El prospecto pertenece al operador (para validar el destino al guardar).
    Task<bool> ProspectoEsDeAsync(int idProspecto, string soloDe);

    /// <summary>Estatus a volcar en los totales al aceptar (snapshot del prospecto),
    /// para que el CRM no se mienta al re-cotizar. Null si no resuelve.</summary>
    Task<int?> AceptarAsync(int id);

    // Plantilla de renderizado del PDF/link (por tenant).
    Task SetPlantillaAsync(int id, int? idPlantilla, string? soloDe = null);

    // Gate de descuento — marca/lee la cotización en aprobación interna.
    Task MarcarGatePendienteAsync(int id);
    /// <summary>
    /// A separate flag from MarcarGatePendienteAsync; AprobacionPendienteAsync reads the pending
    /// state back.
    /// </summary>
    Task MarcarPendienteAprobacionAsync(int id);
    Task<bool> AprobacionPendienteAsync(int id);
}
