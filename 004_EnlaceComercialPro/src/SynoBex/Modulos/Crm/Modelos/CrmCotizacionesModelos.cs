/*
 * Quote shapes. Cotizacion is the header with totals and status. CotizacionPartida is one line
 * item, tied to its header by IdCotizacion. CotizacionDetalle bundles one header with its line
 * items. The header keeps subtotal, discount, tax and grand total as separate stored fields, and
 * each line item keeps its own subtotal, discount and tax amounts.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Crm.Modelos;

public class Cotizacion
{
    public int IdCotizacion { get; set; }
    public int IdProspecto { get; set; }
    public string? FolioWeb { get; set; }
    public DateTime FechaCreacion { get; set; }
    public decimal Subtotal { get; set; }
    public decimal DescuentoTotal { get; set; }
    public decimal IvaTotal { get; set; }
    public decimal ImporteTotal { get; set; }
    /// <summary>
    /// New quotes start with status "BORRADOR".
    /// </summary>
    public string Estatus { get; set; } = "BORRADOR";
    public string? CreadoPor { get; set; }
    public string? NotasAdicionales { get; set; }
    /// <summary>
    /// Defaults to 365 days of validity.
    /// </summary>
    public int VigenciaDias { get; set; } = 365;

    public string? ProspectoNombre { get; set; }
    public string? ProspectoEmpresa { get; set; }
    public int? IdPlantilla { get; set; }
    public int? IdPedidoGenerado { get; set; }
    public string? FacturaFolio { get; set; }
    public string? Origen { get; set; }
    /// <summary>
    /// Nullable, so a quote may have no expiry for its hash.
    /// </summary>
    public DateTime? HashExpira { get; set; }
}

public class CotizacionPartida
{
    public int IdPartida { get; set; }
    public int IdCotizacion { get; set; }
    public int? ProductID { get; set; }
    public string? CodigoProducto { get; set; }
    public string Descripcion { get; set; } = "";
    /// <summary>
    /// Quantity defaults to 1.
    /// </summary>
    public decimal Cantidad { get; set; } = 1;
    public decimal PrecioUnitario { get; set; }
    public decimal DescuentoPorcentaje { get; set; }
    public decimal DescuentoImporte { get; set; }
    public decimal Subtotal { get; set; }
    /// <summary>
    /// Tax rate is held as a fraction: 0.16 rather than 16.
    /// </summary>
    public decimal IvaPorcentaje { get; set; } = 0.16m;
    public decimal IvaImporte { get; set; }
    /// <summary>
    /// Optional link to a license.
    /// </summary>
    public int? IdLicencia { get; set; }
    public string? Comentario { get; set; }
}

public class CotizacionDetalle
{
    /// <summary>
    /// Both members are created on construction, so a new detail never has a null header or a null
    /// item list.
    /// </summary>
    public Cotizacion Cabecera { get; set; } = new();
    public List<CotizacionPartida> Partidas { get; set; } = new();
}
