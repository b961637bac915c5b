/*
 * Piece of Despacho written from its callers (Personal's SincroniaPersonal), found in no Despacho file: a
 * dispatcher chosen by a hidden selector whose rule is not in the source, so it answers the empty value.
 */
internal static partial class Despacho
{
    internal static System.Threading.Tasks.Task<System.Collections.Generic.List<global::EnlaceComercialPro.Modulos.Personal.Servicios.MovimientoConstancia>> MovimientosConstanciaAsync(global::Microsoft.Data.SqlClient.SqlConnection a, int b)
        => System.Threading.Tasks.Task.FromResult(new System.Collections.Generic.List<global::EnlaceComercialPro.Modulos.Personal.Servicios.MovimientoConstancia>());
}
