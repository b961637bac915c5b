/*
 * The constants HelpDeskRepository reads from IHelpDeskRepository (written from their callers, with
 * the values of the older repository in Services/Crm/HelpDesk): the priority a ticket gets when none
 * is given, the fallback deadlines when the SLA rule cannot be computed, and the predicate of the
 * states that count as open.
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk;

public partial interface IHelpDeskRepository
{
    public const string PrioridadUrgente = "CRITICA";
    public const string PrioridadAlta = "ALTA";
    public const string PrioridadNormal = "MEDIA";
    public const int SlaFallbackUrgenteHoras = 4;
    public const int SlaFallbackAltaHoras = 12;
    public const int SlaFallbackBajaHoras = 48;
    public const int SlaFallbackNormalDias = 5;
    public const string SqlActivoLike = "Estado NOT IN ('CERRADO','CANCELADO','RESUELTO')";
}
