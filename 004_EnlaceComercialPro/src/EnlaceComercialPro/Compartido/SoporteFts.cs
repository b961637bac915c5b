/*
 * Soporte's search limits, as Crm's global search reads them; written from that caller. The query
 * length limit is the one Soporte's public KB search applies (200).
 */
namespace EnlaceComercialPro.Modulos.Soporte.Servicios;

public static class SoporteFts
{
    public const int LongitudMaximaQuery = 200;
}
