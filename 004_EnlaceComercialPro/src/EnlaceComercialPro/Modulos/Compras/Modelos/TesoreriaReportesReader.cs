/*
 * Row models for treasury reports. CxpFila holds one accounts-payable document with its supplier,
 * amounts, schedule, authorization and aging fields. ModSrcRow pairs a module identifier with a
 * source document identifier. They carry data only.
 */
using System;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Modelos
{
    #region Fila CXP

    /// <summary>
    /// Fila de cuentas por pagar (CXP).
    /// </summary>
    public sealed class CxpFila
    {
        public long DocumentID { get; set; }
        public string Folio { get; set; } = "";
        public int Modulo { get; set; }
        public long ProveedorId { get; set; }
        public string Proveedor { get; set; } = "";
        public string? Rfc { get; set; }
        public DateTime FechaDoc { get; set; }
        public decimal Total { get; set; }
        public decimal Saldo { get; set; }
        /// <summary>
        /// Defaults to MXN when no currency is assigned.
        /// </summary>
        public string Moneda { get; set; } = "MXN";
        /// <summary>
        /// The schedule, term, authorization and credit-limit fields are nullable, so a document
        /// may lack any of them.
        /// </summary>
        public DateTime? ProxAgenda { get; set; }
        public DateTime? FechaPlazo { get; set; }
        public string? Plazo { get; set; }
        public string? AutEstado { get; set; }
        public DateTime? AutFechaPago { get; set; }
        public decimal? LimiteCredito { get; set; }
        // Vencimiento/aging
        public DateTime Vence { get; set; }
        /// <summary>
        /// Unlike the schedule fields above, FechaPagoEsperada is not nullable, and neither is
        /// Vence.
        /// </summary>
        public DateTime FechaPagoEsperada { get; set; }
        /// <summary>
        /// DiasVencido is a whole number of days, and Tramo starts as an empty string.
        /// </summary>
        public int DiasVencido { get; set; }
        public string Tramo { get; set; } = "";
    }
    #endregion

    #region ModuleID → origen

    /// <summary>
    /// Par ModuleID → documento de origen.
    /// </summary>
    public sealed class ModSrcRow
    {
        public int ModuleID { get; set; }
        /// <summary>
        /// Src is a long and ModuleID an int, matching the types used in the other row models.
        /// </summary>
        public long Src { get; set; }
    }
    #endregion
}
