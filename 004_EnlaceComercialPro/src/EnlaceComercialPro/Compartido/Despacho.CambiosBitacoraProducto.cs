/*
 * Member of Despacho missing from every Despacho file, written from its callers (ProductosSDKController.PrecioGeneral.cs):
 * the product log's change records from (field, old, new) tuples, through BitacoraProducto.Diff.
 */
internal static partial class Despacho
{
    internal static System.Collections.Generic.List<EnlaceComercialPro.Modulos.Inventarios.Controllers.BitacoraProductoCambio> CambiosBitacoraProducto(System.ValueTuple<string, object, object>[] a, int b)
        => EnlaceComercialPro.Modulos.Inventarios.Controllers.BitacoraProducto.Diff(System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Select(a, t => (t.Item1, (object?)t.Item2, (object?)t.Item3))));
}
