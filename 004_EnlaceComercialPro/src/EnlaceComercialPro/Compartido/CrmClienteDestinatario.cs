/*
 * Table-name holder of the client-recipient table, written from its callers (FacturasSDKController).
 * Its table and column names are not in the source: compile-only, each answers "".
 */
namespace EnlaceComercialPro.Modules.Commercial.Data;

public static class CrmClienteDestinatario
{
    public const string TableName = "";

    public static class Columns
    {
        public const string CTA_CLIENTE = "";
        public const string NUM_DESTINATARIO = "";
        public const string RAZON_SOCIAL = "";
        public const string EMAIL = "";
    }
}
