/*
 * Body of a manual licence status change (written from its callers).
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class CambiarEstatusLicenciaReq
{
    public string NuevoEstatus { get; set; } = "";
    public string Motivo { get; set; } = "";
}
