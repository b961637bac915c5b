namespace EnlaceComercialPro.Modulos.Facturacion.Datos;

/// <summary>
/// Predicados SQL fijos (sin valores) sobre dbo.docDocument con alias <c>d</c> para los reportes comerciales.
/// </summary>
internal static class Enlace
{
    internal static class DocFilters
    {
        public const string NOT_CANCELLED = "d.CancelledOn IS NULL AND d.DeletedOn IS NULL";
        public const string DOMESTIC_INVOICE = "d.ModuleID = 21";
        public const string INVOICE_TYPES_FILTER = "d.ModuleID IN (21,77,274,1233,1242,1243)";
    }
}
