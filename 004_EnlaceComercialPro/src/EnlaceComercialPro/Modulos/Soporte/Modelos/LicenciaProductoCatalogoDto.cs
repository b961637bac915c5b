/*
 * A product of the licence catalogue (dbo.LICENCIA_PRODUCTO) as LicenciasAvanzadoService selects it
 * (written from its query).
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class LicenciaProductoCatalogoDto
{
    public int Id { get; set; }
    public int? IdProductoOrigen { get; set; }
    public string? Nombre { get; set; }
    public string? Clave { get; set; }
    public string? Notas { get; set; }
    public bool Activo { get; set; }
}
