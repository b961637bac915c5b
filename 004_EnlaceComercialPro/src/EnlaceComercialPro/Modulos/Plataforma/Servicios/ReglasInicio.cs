/*
 * Chooses the dashboard a user lands on and strips figures from the sections the user may not see.
 * Resolver and Redireccion walk the same order, preference first and then start module. Only
 * Resolver reports whether the preference won and falls back to the home board.
 * VaciarSeccionesSinPermiso changes the metrics object in place before it reaches the view.
 */
using System.Security.Claims;
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Reglas puras de inicio/acceso (testeables sin servidor/BD).</summary>
public static class ReglasInicio
{
    /// <summary>Tablero inicial: la preferencia (existe=true), luego el módulo de inicio,
    /// luego "inicio" si hay alguna sección visible.</summary>
    public static (bool existe, Tablero? sec) Resolver(ClaimsPrincipal u, string? pref, string? modInicio)
    {
        // Only a visible preference sets existe to true; a start module or the home fallback
        // always returns false.
        if (Tablero.De(pref) is { } p1 && u.PuedeVerTablero(p1))               return (true, p1);
        if (Tablero.De(modInicio) is { } p2 && u.PuedeVerTablero(p2))          return (false, p2);
        // The fallback checks TieneTablero over every catalogue section, not PuedeVerTablero on
        // home itself, so one visible section is enough.
        if (Tablero.De("inicio") is { } p3
            && TablerosCatalogo.Secciones.Any(s => u.TieneTablero(s)))         return (false, p3);
        return (false, null);                                                  // sin acceso
    }
    public static string? Redireccion(ClaimsPrincipal u, string? pref, string? modInicio)
    {
        foreach (var clave in new[] { pref, modInicio })
        {
            var t = Tablero.De(clave);
            if (t == null || !u.PuedeVerTablero(t)) continue;
            // A visible home board ends the search with no redirect, even when modInicio names
            // another board. Example: pref inicio and modInicio ventas, both visible, give null.
            if (t.Clave == "inicio") return null;
            return t.Ruta;
        }
        return null;
    }
    /// <summary>Secciones sin permiso: limpia métricas/series/listado (la vista oculta su sección).
    /// Devuelve false si se vació ventas.</summary>
    public static bool VaciarSeccionesSinPermiso(DashboardMetrics metricas, IReadOnlyDictionary<string, bool> dash)
    {
        bool inicio = true;
        // Needs ventas, cobranza, finanzas and comprobantes as keys; the dictionary indexer throws
        // for a missing one.
        if (!dash["ventas"])
        {
            metricas.VentasMes = metricas.VentasNetasMes = metricas.CanceladasMes = metricas.VentasCanceladasMesSiguiente = 0;
            metricas.VentasAño = metricas.VentasNetasAño = metricas.CanceladasAño = metricas.NotasCreditoAño = metricas.NotasCreditoMes = 0;
            metricas.MetaVentasMes = metricas.VentasMesAnteriorAnio = 0; metricas.TendenciaVentas = double.NaN;
            metricas.TopClientes = new(); metricas.TopClientesUnified = new();
            // Monthly rows are zeroed in place, so the list keeps its months and only the hidden
            // columns drop to zero.
            foreach (var a in metricas.AcumuladoMensual) a.Ventas = a.VentasCorte = 0;
            inicio = false;
        }
        if (!dash["cobranza"])
        {
            metricas.CobranzaMes = metricas.SaldoVigenteCR = metricas.SaldoVencidoCR = metricas.SaldoTotalCR = metricas.MetaCobranzaMes = metricas.SaldoVencidoFacturas = 0;
            metricas.CobranzaAño = metricas.SaldoTotalCRAnioAnterior = metricas.CobranzaMesAnteriorAnio = 0; metricas.TendenciaCobranza = double.NaN;
            metricas.TopClientesCR = new();
            foreach (var a in metricas.AcumuladoMensual) a.Cobranza = a.CobranzaCorte = 0;
        }
        if (!dash["finanzas"])
        {
            metricas.GastosMes = metricas.PagosMes = metricas.GastosAño = metricas.PagosAño = 0; metricas.ComprasMes = metricas.ComprasAño = 0;
            metricas.GastosMesAnteriorAnio = metricas.ComprasMesAnteriorAnio = 0;
            foreach (var a in metricas.AcumuladoMensual) { a.Gastos = a.Compras = 0; }
        }
        if (!dash["comprobantes"])
        {
            metricas.XmlIngresosMes = metricas.XmlPagosMes = metricas.XmlIngresosAño = metricas.XmlPagosAño = 0;
        }
        // Only the sales section decides the result; hiding cobranza, finanzas or comprobantes
        // leaves it true.
        return inicio;
    }
}
