/*
 * Tests the kardex report rules. ReglasKardexReportes.AplicarSaldos turns newest-first movements
 * into oldest-first rows with running balances, and KardexReportesServicio.ResolverAlmacen decides
 * which warehouse a user's set of branches lets them query.
 */
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using Microsoft.AspNetCore.Http;

namespace EnlaceComercialPro.Tests.Inventarios;

public class KardexTests
{
    [Fact]
    public void LosSaldosCorrenDesdeElSaldoAlCierreDelRango()
    {
        // As the kardex query returns them: newest first.
        var filas = new List<KardexMovimientoDto>
        {
            new() { DateTransaction = new DateTime(2026, 3, 3), Quantity = 5 },
            new() { DateTransaction = new DateTime(2026, 3, 2), Quantity = -2 },
            new() { DateTransaction = new DateTime(2026, 3, 1), Quantity = 0 },
        };

        // 10 is the balance at the close of the range. Balances are worked backwards from it: day
        // 3 ends at 10, day 2 at 10 − 5 = 5, and day 1 at 5 − (−2) = 7.
        var lista = ReglasKardexReportes.AplicarSaldos(filas, 10m);

        Assert.Equal(new[] { 1, 2, 3 }, lista.Select(f => f.DateTransaction.Day));
        Assert.Equal(new[] { 7m, 5m, 10m }, lista.Select(f => f.Saldo));
        // The movement type follows the sign of Quantity: zero gives "Sin movimiento", negative
        // gives "Salida" and positive gives "Entrada".
        Assert.Equal(new[] { "Sin movimiento", "Salida", "Entrada" }, lista.Select(f => f.TipoMovimiento));
    }

    [Fact]
    public void ElAlmacenSeLimitaALasSucursalesDelUsuario()
    {
        var una = new HashSet<int> { 3 };
        var varias = new HashSet<int> { 3, 5 };

        // A user with one branch gets that branch. With several branches and none requested the
        // result is 400, and a branch outside the set gives 403. An empty set also gives 403,
        // while a null set allows any branch.
        Assert.Equal(3, KardexReportesServicio.ResolverAlmacen(una, null).Almacen);
        Assert.Equal(StatusCodes.Status400BadRequest, KardexReportesServicio.ResolverAlmacen(varias, null).Estado);
        Assert.Equal(StatusCodes.Status403Forbidden, KardexReportesServicio.ResolverAlmacen(varias, 9).Estado);
        Assert.Equal(StatusCodes.Status403Forbidden, KardexReportesServicio.ResolverAlmacen(new HashSet<int>(), null).Estado);
        Assert.True(KardexReportesServicio.ResolverAlmacen(null, 9).Permitido);
    }
}
