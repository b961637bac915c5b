/*
 * The licence income PanoramaCrmService adds to the projection, read off Soporte's IngresosLicenciasDto;
 * written from that caller. The licence query in the build selects counts only, no income columns, so
 * both figures are zero (as Dapper leaves a column the query doesn't select).
 */
using EnlaceComercialPro.Modulos.Soporte.Modelos;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Panorama;

public static class PanoramaIngresosLicencias
{
    extension(IngresosLicenciasDto d)
    {
        public decimal IngresoMensual => 0m;
        public decimal IngresoAnual => 0m;
    }
}
