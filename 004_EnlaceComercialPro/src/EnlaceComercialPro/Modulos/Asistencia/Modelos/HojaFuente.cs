/*
 * Where a reviewed day was captured, written from its caller (AsistenciaController.Supervision.cs): its name is
 * the channel stored with the punch (RevRow.Canal).
 */
namespace EnlaceComercialPro.Modulos.Asistencia.Modelos;

public enum HojaFuente
{
    WhatsApp
}
