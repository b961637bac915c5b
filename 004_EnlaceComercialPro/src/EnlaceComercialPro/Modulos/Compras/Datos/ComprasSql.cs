/*
 * Compile-only stand-in for the statement fragments of the purchase lists (ComprasSql, read by
 * ComprasListadosDatos). Its contents are not in the source: every member answers "", so the
 * order and invoice lists do not run here.
 */
namespace EnlaceComercialPro.Modulos.Compras;

internal static class ComprasSql
{
    internal static string q001a => "";
    internal static string q002a => "";
    internal static string q003a => "";
    internal static string q004a => "";
    internal static string q005a => "";
    internal static string q006a => "";
    internal static string q007a => "";
    internal static string q008a => "";
    internal static string q009a => "";
    internal static string q010a => "";
    internal static string q011a => "";
    internal static string q012a => "";
    internal static string q013a => "";
    internal static string q014a => "";
    internal static string q015a => "";
    internal static string q016a => "";
    internal static string q017a => "";
    internal static string q018a => "";
    internal static string q019a => "";
    internal static string q020a => "";
    internal static string q021a => "";
    internal static string q022a => "";
    internal static string q023a => "";
    internal static string q024a => "";
    internal static string q025a => "";
    internal static string q026a => "";
    internal static string q027a => "";
    internal static string q028a => "";
    internal static string q029a => "";
    internal static string q030a => "";
    internal static string q031a => "";
    internal static string q033a => "";
    internal static string q035a => "";
    internal static string q036a => "";
    internal static string q037a => "";
    internal static string q038a => "";
    internal static string q040a => "";
}
