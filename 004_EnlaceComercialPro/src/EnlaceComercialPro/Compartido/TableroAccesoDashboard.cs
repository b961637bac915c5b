/*
 * The claim helpers of the SynoBex home dashboard, written from its callers over the screen
 * catalogue (TablerosCatalogo), the scope resolver (DashboardScopeResolver) and the start rules
 * (ReglasInicio): the client scope decides the client of the data, a section is permitted as
 * TablerosCatalogo.PuedeSeccion says, and the start route is ReglasInicio.Redireccion.
 */
using System.Security.Claims;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Services;

public static class TableroAccesoDashboard
{
    public static bool EsCliente(this ClaimsPrincipal u) => TablerosCatalogo.EsClienteExterno(u);

    public static bool SeccionPermitida(this ClaimsPrincipal u, string seccion) => TablerosCatalogo.PuedeSeccion(u, seccion);

    public static (DashboardScopeResolver.Alcance alcance, int clienteId) AlcanceDataset(this ClaimsPrincipal u) =>
        DashboardScopeResolver.Resolver(u);

    public static bool DebeVerTablero(this ClaimsPrincipal u, Tablero t) => TablerosCatalogo.Puede(u, t);

    public static List<Tablero> TablerosDisponibles(this ClaimsPrincipal u) => TablerosCatalogo.Disponibles(u);

    public static string? RutaDeInicio(this ClaimsPrincipal u, string? clavePreferida, string? claveDefault) =>
        ReglasInicio.Redireccion(u, clavePreferida, claveDefault);

    /// <summary>Client whose data a request may read: a client scope reads only its own client, a
    /// global scope the requested one, and a denied scope none (null).</summary>
    public static int? FiltroPorCliente(this ClaimsPrincipal u, int clienteId)
    {
        var (alcance, propio) = DashboardScopeResolver.Resolver(u);
        return alcance switch
        {
            DashboardScopeResolver.Alcance.Cliente => propio,
            DashboardScopeResolver.Alcance.Global => clienteId,
            _ => null
        };
    }

    /// <summary>Clears the figures of the sections the user may not see; false when the sales
    /// section is hidden, so the chart and recent movements are not shown either.</summary>
    public static bool HayDatosVisibles(this DashboardMetrics metricas, IReadOnlyDictionary<string, bool> secciones) =>
        ReglasInicio.VaciarSeccionesSinPermiso(metricas, secciones);
}
