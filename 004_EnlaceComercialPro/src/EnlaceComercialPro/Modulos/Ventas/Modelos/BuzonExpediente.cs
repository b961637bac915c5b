/*
 * Results of the PO inbox interface members EnviadoPorAsync and CerrarRevisadaAsync, which no
 * caller reads: written with the fields their documentation names.
 */
namespace EnlaceComercialPro.Modulos.Ventas.Modelos;

public class EnviadoPorInfo
{
    public int IdEntrante { get; set; }
    public string? Correo { get; set; }
    public string? Sku { get; set; }
    public List<BuzonEntradaResumen> Entradas { get; set; } = new();
}

public class CerrarExpedienteResultado
{
    public int IdEntrante { get; set; }
    public string? Estado { get; set; }
    public string? Error { get; set; }
}
