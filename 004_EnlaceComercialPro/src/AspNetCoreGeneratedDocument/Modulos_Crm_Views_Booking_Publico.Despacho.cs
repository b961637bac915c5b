/*
 * Compile-only holder for the helper the dispatcher Despacho.DoubleVistaReservas names on the precompiled view
 * Modulos/Crm/Views/Booking/Publico, written from that call. That view is not in the repository, no
 * built action asks for it and nothing calls Despacho.DoubleVistaReservas, so what afuy computes is not known: it
 * answers 0. It is no view (no RazorCompiledItem).
 */
namespace AspNetCoreGeneratedDocument
{
    internal static class Modulos_Crm_Views_Booking_Publico
    {
        internal static double afuy(int a) => 0;
    }
}
