/*
 * Plain mutable data holders for the billing reports: headline totals, per-customer and
 * per-product rankings, month-by-month sums, receivables split into age bands, and documents still
 * waiting to be stamped. They hold no logic, and each property is set by whatever code fills them.
 * String properties that have an empty default start as empty text rather than null. Money is kept
 * as decimal and identifiers as long.
 */
using System;

namespace EnlaceComercialPro.Modulos.Facturacion.Modelos
{
    /// <summary>
    /// A single summary row, with counts as int and amounts as decimal.
    /// </summary>
    public class KpisDto
    {
        public decimal TotalFacturado { get; set; }
        public decimal IvaTotal { get; set; }
        public int NumFacturas { get; set; }
        public int NumClientes { get; set; }
        public decimal TicketPromedio { get; set; }
        public decimal SaldoPorCobrar { get; set; }
        public int NumCanceladas { get; set; }
        /// <summary>CFDI aún no timbrados: conteo y suma.</summary>
        public int NumSinTimbrar { get; set; }
        public decimal TotalSinTimbrar { get; set; }
    }

    public class TopClienteDto
    {
        /// <summary>
        /// This key has the same name and type as the one in AgingDto, so rows from both lists can
        /// be matched by customer.
        /// </summary>
        public long BusinessEntityID { get; set; }
        public string Cliente { get; set; } = "";
        public decimal Facturado { get; set; }
        public decimal Iva { get; set; }
        public int NumFacturas { get; set; }
        public decimal TicketPromedio { get; set; }
    }

    public class AgingDto
    {
        public long BusinessEntityID { get; set; }
        public string Cliente { get; set; } = "";
        public decimal Total { get; set; }
        public decimal Dias_0_30 { get; set; }
        public decimal Dias_31_60 { get; set; }
        public decimal Dias_61_90 { get; set; }
        public decimal Dias_Mas_90 { get; set; }
        public int NumFacturas { get; set; }
        /// <summary>
        /// Unlike the decimal amount bands above it, this is a whole number of days.
        /// </summary>
        public int MaxDias { get; set; }
    }

    public class TopProductoDto
    {
        public string ProductKey { get; set; } = "";
        public string Description { get; set; } = "";
        public decimal Cantidad { get; set; }
        public decimal Importe { get; set; }
    }

    public class FacturadoMesDto
    {
        /// <summary>
        /// Year and month are kept as text rather than integers, so any numeric handling needs
        /// parsing first.
        /// </summary>
        public string PeriodYear { get; set; } = "";
        public string PeriodMonth { get; set; } = "";
        // ReportesComercialDatos.FacturadoPorMesAsync reads the month as Anio, Mes (in that order).
        public int Anio { set => PeriodYear = value.ToString(); }
        public int Mes { set => PeriodMonth = $"{PeriodYear}{value:00}"; }
        public decimal SubTotal { get; set; }
        public decimal Iva { get; set; }
        public decimal Retencion { get; set; }
        public decimal Total { get; set; }
    }

    /// <summary>CFDI en limbo: aún no timbrados.</summary>
    public class CfdiLimboDto
    {
        public long DocumentID { get; set; }
        public string Folio { get; set; }
        public string OfficialName { get; set; }
        public DateTime DateDocument { get; set; }
        public string Title { get; set; }
        public string CFDStatus { get; set; }
        /// <summary>
        /// Only the status id and the fiscal folio are declared nullable here.
        /// </summary>
        public long? CFDStatusID { get; set; }
        public string? CFDIFolioFiscal { get; set; }
        public decimal Total { get; set; }
        public string ModuleName { get; set; }
        /// <summary>Días desde DateDocument hasta hoy.</summary>
        public int DiasAntiguedad { get; set; }
    }
}
