/*
 * Compile-only member of Despacho (the general-price write of ProductosSDKController.PrecioGeneral.cs, whose route is
 * in the hidden table): its statement is not in the source, so it writes nothing and answers no
 * prior record and 0 rows.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<(object? Anterior, int Filas)> GuardarPrecioGeneralAsync(string a, long b, decimal c, decimal d, System.DateTime? e, System.DateTime? f, int g)
        => System.Threading.Tasks.Task.FromResult<(object?, int)>((null, 0));
}
