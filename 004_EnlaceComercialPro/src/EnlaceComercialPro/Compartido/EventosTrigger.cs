/*
 * Trigger names of the automation engine, written from their callers. A new prospect fires the
 * same trigger the pipeline fires for one ("PROSPECTO_CREADO").
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Modelos;

public static class EventosTrigger
{
    public const string CrmProspectoNuevo = "PROSPECTO_CREADO";
}
