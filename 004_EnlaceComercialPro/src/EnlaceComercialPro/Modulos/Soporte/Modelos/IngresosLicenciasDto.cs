/*
 * The licence counts LicenciasAvanzadoService.IngresosProyectadosAsync selects (written from its
 * query).
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class IngresosLicenciasDto
{
    public int TotalLicenciasPorVencer { get; set; }
    public int TotalVigentesOPorVencer { get; set; }
}
