/*
 * The supplier CFDI and the company's CFDI requirements as ComprasFlujoController's ValidacionCfdi piece checks them
 * (admission rules), written from their callers: only the fields the checks read.
 */
namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal sealed class CfdiDatos
{
    public string Uuid { get; set; } = "";
    public string RfcEmisor { get; set; } = "";
    public string RfcReceptor { get; set; } = "";
    public string TipoComprobante { get; set; } = "";
    public decimal Total { get; set; }
    public string Moneda { get; set; } = "";
    public string? FormaPago { get; set; }
    public string? MetodoPago { get; set; }
    public string? UsoCfdi { get; set; }
}

internal sealed class RequisitosCfdi
{
    public bool Bloquear { get; set; }
    public string? UsoCfdi { get; set; }
    public string? MetodoPago { get; set; }
    public string? FormaPago { get; set; }
    public bool ValidarEfos { get; set; }
    public string[] EfosBloqueo { get; set; } = [];
    public bool OpinionRequerida { get; set; }
    public string? OpinionSentido { get; set; }
    public DateTime? OpinionVigencia { get; set; }

    /// <summary>Hay algo que revisar: bloqueo, algún dato fiscal exigido, EFOS u opinión.</summary>
    public bool Any => Bloquear || ValidarEfos || OpinionRequerida
        || !string.IsNullOrWhiteSpace(UsoCfdi) || !string.IsNullOrWhiteSpace(MetodoPago) || !string.IsNullOrWhiteSpace(FormaPago);
}
