/*
 * Table-name holder of the client table, written from its callers (FacturasSDKController). The
 * table and account column are those the same controller's own list query joins
 * (dpo_Clientes.Cuenta = dvc_Documentos.wCtaCliente); the e-mail column's name is not in the
 * source (compile-only "").
 */
namespace EnlaceComercialPro.Modules.Commercial.Data;

public static class CrmCliente
{
    public const string TableName = "dpo_Clientes";

    public static class Columns
    {
        public const string CTA_CLIENTE = "Cuenta";
        public const string EMAIL = "";
    }
}
