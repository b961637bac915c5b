/*
 * Compile-only stand-in for the requisition states ComprasFlujoController compares against
 * (Politicas.Aprobando, Aparta, PresupInsuf). Their stored values are not in the source, so each
 * answers "" and no requisition is seen in those states here.
 */
namespace EnlaceComercialPro.Modulos.Compras.Controllers;

internal static class Politicas
{
    internal const string Aprobando = "";
    internal const string Aparta = "";
    internal const string PresupInsuf = "";
}
