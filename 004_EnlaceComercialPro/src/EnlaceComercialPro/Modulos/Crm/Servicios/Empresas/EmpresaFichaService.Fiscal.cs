/*
 * Three plain property bags with no logic: EmpresaFiscalDto holds a company's fiscal summary and
 * owns the lists of FacturaFiscalDto and PedidoFiscalDto rows. Nothing here computes or checks
 * values, so whatever fills them must keep figures such as TotalFacturas consistent with the rows
 * it adds.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas
{
    public class EmpresaFiscalDto
    {
        public bool Vinculado { get; set; }

        public long BusinessEntityId { get; set; }

        public decimal SaldoPorCobrar { get; set; }
        public int TotalFacturas { get; set; }
        public decimal Facturado12m { get; set; }
        public string RazonFiscal { get; set; }
        public string RfcFiscal { get; set; }
        public string RegimenFiscal { get; set; }
        public string UsoCFDI { get; set; }
        public string CalleFiscal { get; set; }
        public string ColoniaFiscal { get; set; }
        public string CiudadFiscal { get; set; }
        public string EstadoFiscal { get; set; }
        public string CpFiscal { get; set; }
        public string PaisFiscal { get; set; }
        public string EmailFiscal { get; set; }
        /// <summary>
        /// Both lists start empty rather than null, so a view can loop over them even when nothing
        /// was loaded.
        /// </summary>
        public List<FacturaFiscalDto> Facturas { get; set; } = new();
        public List<PedidoFiscalDto> Pedidos { get; set; } = new();

        public string? EmpresaOrigen { get; set; }
        public string Error { get; set; }
    }

    public class FacturaFiscalDto
    {
        public string Folio { get; set; }
        /// <summary>
        /// Fecha is nullable here and on PedidoFiscalDto, so a row may carry no date and any
        /// display must handle that.
        /// </summary>
        public DateTime? Fecha { get; set; }
        public decimal Total { get; set; }
        public decimal Saldo { get; set; }
        public bool Timbrada { get; set; }
    }

    public class PedidoFiscalDto
    {
        public int IdPedido { get; set; }
        public DateTime? Fecha { get; set; }
        public string Estatus { get; set; }
        public bool Facturado { get; set; }
    }
}
