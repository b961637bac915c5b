/*
 * Body of a licence transfer to another customer company (written from its callers).
 */
namespace EnlaceComercialPro.Modulos.Soporte.Modelos;

public class TransferirLicenciaReq
{
    public int IdEmpresaDestino { get; set; }
    public string? Motivo { get; set; }
}
