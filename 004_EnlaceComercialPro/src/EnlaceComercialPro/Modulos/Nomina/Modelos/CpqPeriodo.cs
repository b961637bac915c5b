/*
 * The part of the CPQ history models CpqHistoricoController names: the classification its period
 * and receipt lists are filtered by. Its value is not in the source, so it is "" here.
 */
namespace EnlaceComercialPro.Modulos.Nomina.Modelos.Tarjetas;

public static class CpqPeriodo
{
    public const string ClasificacionDefault = "";
}
