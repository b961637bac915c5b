/*
 * Piece of Despacho written from its callers (ImportFitController.Incapacidades.cs: a card's branch, risk and control for its type
 * and whether it continues an earlier one), found in no Despacho file. Compile-only: the rule is not in
 * the source, so it answers the empty values.
 */
internal static partial class Despacho
{
    internal static (string, string, int) RamoRiesgoControlTarjeta(string a, bool b, int c) => ("", "", 0);
}
