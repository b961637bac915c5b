/*
 * Compile-only stand-in for the hidden numbered SQL table that CartaPorteCatalogosDatos reads
 * (Q.Sel). Its contents are not in the source: every id answers "", so those catalogue jobs do not
 * work here.
 */
namespace EnlaceComercialPro.Modulos.Tms.Datos;

internal static class Q
{
    internal static string Sel(int id) => "";
}
