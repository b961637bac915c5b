using EnlaceComercialPro.Modulos.Ventas.Modelos;

namespace EnlaceComercialPro.Modulos.Ventas.Servicios.BuzonOC;

/// <summary>
/// Lo que se leyó de un PDF de orden de compra: datos de cabecera y líneas, más la
/// verificación de totales.
/// </summary>
public class OcExtraida
{
    /// <summary>Número de OC como lo imprime el documento.</summary>
    public string? NumeroOC { get; set; }

    /// <summary>Número de requisición del cliente.</summary>
    public string? Requisicion { get; set; }

    /// <summary>Fecha como venía escrita, antes de normalizar.</summary>
    public string? FechaTexto { get; set; }

    /// <summary>Fecha de la OC ya interpretada.</summary>
    public DateTime? Fecha { get; set; }

    /// <summary>RFCs encontrados en el documento.</summary>
    public List<string> Rfcs { get; set; } = new();

    /// <summary>Nombre del cliente como aparece en la OC.</summary>
    public string? NombreCliente { get; set; }

    /// <summary>Moneda de la OC.</summary>
    public string? Moneda { get; set; }

    /// <summary>Importe antes de descuento e IVA.</summary>
    public decimal? Subtotal { get; set; }

    /// <summary>Descuento aplicado al subtotal.</summary>
    public decimal? Descuento { get; set; }

    /// <summary>Porcentaje de IVA.</summary>
    public decimal? IvaPorcentaje { get; set; }

    /// <summary>Monto de IVA.</summary>
    public decimal? Iva { get; set; }

    /// <summary>Total de la OC.</summary>
    public decimal? Total { get; set; }

    /// <summary>Período de servicio que cubre la OC, si viene.</summary>
    public string? Periodo { get; set; }

    /// <summary>Partidas de la OC.</summary>
    public List<OcLinea> Lineas { get; set; } = new();

    /// <summary>Observaciones de la extracción.</summary>
    public List<string> Observaciones { get; set; } = new();

    /// <summary>Indica si los importes de la OC cuadran.</summary>
    public bool Cuadra { get; set; }
    public bool TieneCanal { get; set; }
    public string? OrigenDoto { get; set; }
}
