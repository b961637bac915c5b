using System.Threading.Tasks;

namespace EnlaceComercialPro.Modulos.Crm.Servicios;

/// <summary>
/// HIGIENE §7.31.D: captura-si-es-nuevo a CRM ante un mensaje entrante.
///
/// Evalúa el remitente contra reglas de higiene (número empresa, integración,
/// propio, etc.). Solo crea Lead+Prospecto cuando aplica. Idempotente: si
/// el número ya existe como prospecto NO crea duplicados.
/// </summary>
public interface IWhatsAppLeadCaptureService
{
    /// <summary>
    /// Devuelve el IDProspecto a usar para esta conversación (creado o
    /// preexistente), o <c>0</c> si la captura no aplica (evitado por higiene
    /// u otra condición).
    /// </summary>
    Task<int> CapturarSiEsNuevoAsync(string telefono, string nombrePerfil, string primerMensaje);
}
