/*
 * Plain row models for supplier invoices and payments, with no behavior and no references between
 * them. They cover supplier CFDI requirements and the 32-D opinion, invoice identity, balance and
 * approvers, received base and VAT, supplier notes and RFC-to-entity pairs.
 */
using System;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Modelos
{
    public sealed class CfdiRequisitoProveedorFila
    {
        public string? ReqFormaPago { get; set; }
        public string? ReqUsoCFDI { get; set; }
        public string? ReqMetodoPago { get; set; }
        public string? Opinion32D { get; set; }
        /// <summary>
        /// Nullable, so a row may carry an opinion without a validity date.
        /// </summary>
        public DateTime? Opinion32DVigencia { get; set; }
    }
    public sealed class FacturaPagoFila
    {
        public long DocumentID { get; set; }
        /// <summary>
        /// Starts as an empty string rather than null.
        /// </summary>
        public string Folio { get; set; } = "";
        public long? IdReqAut { get; set; }
        public long ProvId { get; set; }
        public DateTime Fecha { get; set; }
    }
    public sealed class FacturaSaldoFila
    {
        public long DocumentID { get; set; }
        public decimal Saldo { get; set; }
    }
    public sealed class FacturaAutorizadorFila
    {
        public long DocumentID { get; set; }
        /// <summary>
        /// AutorizadoPor and PrimerAutorizador are separate nullable values, and either one may be
        /// missing without the other.
        /// </summary>
        public string? AutorizadoPor { get; set; }
        public string? PrimerAutorizador { get; set; }
    }
    public sealed class BaseRecibidaFila
    {
        public decimal Base { get; set; }
        public decimal Iva { get; set; }
    }
    public sealed class NotaProveedorFila
    {
        /// <summary>
        /// ModuleID is an int, while the document and supplier identifiers here are long.
        /// </summary>
        public int ModuleID { get; set; }
        public long ProvId { get; set; }
        public decimal Total { get; set; }
    }

    public sealed class RfcEntidadFila
    {
        /// <summary>
        /// Num and Key both start as empty strings, not null.
        /// </summary>
        public string Num { get; set; } = "";
        public string Key { get; set; } = "";
    }
}
