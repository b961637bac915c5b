/*
 * Compile-only stand-in for clave_sql, the key and transform BuzonOCCorreoDatos applies to the PO
 * mailbox password before storing it. Their contents are not in the source: both answer "", so a
 * mailbox password is not stored here.
 */
namespace EnlaceComercialPro.Modulos.Ventas.Datos;

internal static class clave_sql
{
    internal static string Llave => "";
    internal static string AplicarALN(string texto, string llave) => "";
}
