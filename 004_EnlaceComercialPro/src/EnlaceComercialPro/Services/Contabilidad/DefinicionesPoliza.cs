/*
 * Fixed ids for accounting entry definitions, one per kind of event: sales, cancellations,
 * collections, supplier payments, credit notes, purchases, expenses, returns and global CFDI. The
 * values are not in sequence, so code should refer to them by name.
 */
namespace EnlaceComercialPro.Services.Contabilidad
{
    public static class DefinicionesPoliza
    {
        public const int VentaDiarioV = 31;
        public const int CancelacionVenta = 34;
        public const int CobroCliente = 17;
        public const int PagoProveedor = 18;
        public const int NotaCreditoCliente = 3;
        public const int CancelacionNotaCredito = 4;
        public const int Compra = 7;
        public const int Gasto = 8;
        public const int DevolucionCliente = 28;
        public const int CFDIGlobal = 30;
    }
}
