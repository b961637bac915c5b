/*
 * Pure rules for the inventory movement (kardex) report. They clamp request limits, turn the
 * user's dates into a start and an exclusive end, compute the balance after each movement, derive
 * stock metrics and decide which warehouse a user may query. Callers pass in rows that are already
 * read, and balances need those rows newest first plus the current stock. In the warehouse checks,
 * a null set of branches means no restriction and an empty set means no access.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public static class ReglasKardexReportes
{
    public const int KARDEX_MAX_FILAS = 2000;
    public const int KARDEX_DIAS_DEFAULT = 180;

    public const string SinSucursales = "No tienes sucursales autorizadas para consultar el kardex.";
    public const string AlmacenNoAutorizado = "Almacén no autorizado.";
    public const string EligeAlmacen = "Selecciona un almacén autorizado.";
    public const string FaltaProducto = "productoId requerido.";
    public const string RangoAlReves = "La fecha inicial no puede ser mayor que la final.";

    /// <summary>
    /// Each clamp is inclusive at both ends, so 0 or a negative value becomes 1 and 9999 days
    /// becomes 3650.
    /// </summary>
    public static int MaxBusqueda(int max) => Math.Clamp(max, 1, 500);
    public static int DiasHistorial(int dias) => Math.Clamp(dias, 1, 3650);
    public static int TopClientes(int top) => Math.Clamp(top, 1, 500);
    public static int DiasClientes(int dias) => Math.Clamp(dias, 1, 3650);

    /// <summary>
    /// An open end on either side never counts as an inverted range.
    /// </summary>
    public static bool RangoInvalido(DateTime? desde, DateTime? hasta) =>
        desde.HasValue && hasta.HasValue && desde.Value > hasta.Value;

    /// <summary>Desde: si el usuario no capturó, últimos 6 meses.</summary>
    public static DateTime Desde(DateTime? from, DateTime hoy) => from ?? hoy.AddDays(-180);

    /// <summary>Hasta capturado como fecha calendario => exclusivo al día siguiente 00:00.</summary>
    public static DateTime? HastaExclusivo(DateTime? to)
    {
        if (to is null) return null;
        // A value at exactly midnight is read as a whole calendar day, so the end moves to 00:00
        // of the next day. Any other time keeps that instant by adding one tick, so callers can
        // use it as a strict less-than bound.
        return to.Value.TimeOfDay == TimeSpan.Zero
            ? to.Value.Date.AddDays(1)
            : to.Value.AddTicks(1);
    }

    public static string TipoMovimiento(double cantidad) =>
        cantidad > 0 ? "Entrada" : cantidad < 0 ? "Salida" : "Sin movimiento";

    /// <summary>Calcula el saldo tras cada fila (lista trae los más recientes primero).</summary>
    public static List<KardexMovimientoDto> AplicarSaldos(List<KardexMovimientoDto> filasRecientesPrimero, decimal saldoFinal)
    {
        var lista = filasRecientesPrimero;
        // Reverse works in place, so the caller's own list is reordered and the same instance
        // comes back oldest first.
        lista.Reverse();
        var saldoPosterior = saldoFinal;
        // Walking back from the newest row, each row gets the balance after it, and then its
        // quantity is subtracted to give the balance before it. Example: rows newest first +5, -2
        // with a final balance of 10 give +5 a balance of 10 and -2 a balance of 5.
        for (var i = lista.Count - 1; i >= 0; i--)
        {
            var fila = lista[i];
            fila.Saldo = saldoPosterior;
            fila.TipoMovimiento = TipoMovimiento(fila.Quantity);
            saldoPosterior -= (decimal)fila.Quantity;
        }
        return lista;
    }

    /// <summary>Métricas operativas calculadas sobre las filas del kardex.</summary>
    public static KardexAnalisisDto Analizar(
        long productoId,
        IReadOnlyList<KardexFilaAnalisis> filas,
        int diasHistorial,
        decimal saldoActual,
        decimal entradas30d,
        decimal salidas30d,
        DateTime ahora)
    {
        var totalSalidas = 0m;
        var diasConSalida = new HashSet<DateTime>();
        foreach (var r in filas)
        {
            var q = (decimal)r.Quantity;
            if (q < 0)
            {
                totalSalidas += -q;
                diasConSalida.Add(r.DateTransaction.Date);
            }
        }

        // The average divides by the whole history window, not by the days that had outflow, so 90
        // units out over 180 days gives 0.5 per day. diasHistorial must not be 0, and
        // DiasHistorial ensures this.
        var promedioSalidasDia = diasConSalida.Count > 0
            ? Math.Round(totalSalidas / diasHistorial, 2)
            : 0m;

        int? cobertura = null;
        DateTime? fechaStockOut = null;
        // Coverage rounds up: 12 in stock at 0.5 per day gives 24 days, and the stock-out date is
        // 24 days after ahora. With no outflow or no stock, both values stay null.
        if (promedioSalidasDia > 0 && saldoActual > 0)
        {
            cobertura = (int)Math.Ceiling(saldoActual / promedioSalidasDia);
            fechaStockOut = ahora.AddDays(cobertura.Value);
        }

        var stock = saldoActual;
        // Outflow is divided by stock, with stock floored at 1, and then scaled from the window to
        // 365 days. Example: 90 out, stock 12 and 180 days give 15.21.
        var rotacion = stock > 0
            ? Math.Round(totalSalidas / Math.Max(stock, 1m) * 365m / diasHistorial, 2)
            : 0m;

        // One entry per calendar day that has movements, with the row count, inflow and outflow
        // summed separately (outflow as a positive amount), ordered by date.
        var heatmap = filas
            .GroupBy(r => r.DateTransaction.Date)
            .Select(g => new HeatmapDayDto
            {
                Fecha = g.Key,
                Movimientos = g.Count(),
                Entradas = (decimal)g.Where(x => (decimal)x.Quantity > 0).Sum(x => (double)(decimal)x.Quantity),
                Salidas = (decimal)g.Where(x => (decimal)x.Quantity < 0).Sum(x => -(double)(decimal)x.Quantity)
            })
            .OrderBy(x => x.Fecha)
            .ToList();

        return new KardexAnalisisDto
        {
            ProductoId = productoId,
            SaldoActual = saldoActual,
            Entradas30d = entradas30d,
            Salidas30d = salidas30d,
            PromedioSalidasDia = promedioSalidasDia,
            CoberturaDias = cobertura,
            RotacionMensual = rotacion,
            FechaStockOut = fechaStockOut,
            Heatmap = heatmap
        };
    }

    public static bool SinAcceso(IReadOnlySet<int>? sucursales) =>
        sucursales is not null && sucursales.Count == 0;

    public static ResolucionAlmacenKardex ResolverAlmacen(IReadOnlySet<int>? sucursales, long? almacen)
    {
        // Zero or negative warehouse ids count as no selection.
        if (almacen.HasValue && almacen.Value <= 0)
            almacen = null;

        // Status 0 marks success. A null set lets any request through and may return no warehouse
        // at all.
        if (sucursales is null)
            return new ResolucionAlmacenKardex(almacen, 0, null);

        if (sucursales.Count == 0)
            return new ResolucionAlmacenKardex(null, StatusCodes.Status403Forbidden, SinSucursales);

        if (almacen.HasValue)
        {
            if (!sucursales.Contains((int)almacen.Value))
                return new ResolucionAlmacenKardex(null, StatusCodes.Status403Forbidden, AlmacenNoAutorizado);
            return new ResolucionAlmacenKardex(almacen, 0, null);
        }

        // With no warehouse requested, a user with a single authorized branch gets that branch,
        // and a user with several gets a 400 asking for a choice.
        if (sucursales.Count == 1)
            return new ResolucionAlmacenKardex(sucursales.First(), 0, null);

        return new ResolucionAlmacenKardex(null, StatusCodes.Status400BadRequest, EligeAlmacen);
    }

    /// <summary>
    /// With no restriction the same list instance is returned. Otherwise a new list holds only the
    /// warehouses whose DepotID is in the set.
    /// </summary>
    public static List<AlmacenLookupDto> FiltrarAlmacenes(
        List<AlmacenLookupDto> lista,
        IReadOnlySet<int>? sucursales) =>
        sucursales is null
            ? lista
            : lista.Where(a => sucursales.Contains((int)a.DepotID)).ToList();
}
