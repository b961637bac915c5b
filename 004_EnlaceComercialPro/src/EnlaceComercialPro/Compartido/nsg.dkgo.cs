/*
 * Piece of nsg written from its callers (ImportFitController.12: a card's branch, risk and control for its type
 * and whether it continues an earlier one), found in no nsg file. Compile-only: the rule is not in
 * the source, so it answers the empty values.
 */
internal static partial class nsg
{
    internal static (string, string, int) dkgo(string a, bool b, int c) => ("", "", 0);
}
