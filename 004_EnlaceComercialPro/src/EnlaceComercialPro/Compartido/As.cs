/*
 * Compile-only stand-in for the code's hidden string table As.qax (used by Services/Tablero.cs).
 * Its contents are not in the source: every id answers "", so the screen catalogue's keys, names
 * and role names are empty here.
 */
internal static class As
{
    internal static string qax(int id) => "";
}
