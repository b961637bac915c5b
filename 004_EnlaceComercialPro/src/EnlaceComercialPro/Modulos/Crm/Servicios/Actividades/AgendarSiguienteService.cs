// Written from its caller (ActividadesService): the type of the follow-up activity scheduled when
// none is given, the same default as the activity models' Tipo.
namespace EnlaceComercialPro.Modulos.Crm.Servicios.Actividades;

public static class AgendarSiguienteService
{
    public const string TipoSiguienteDefecto = "Llamada";
}
