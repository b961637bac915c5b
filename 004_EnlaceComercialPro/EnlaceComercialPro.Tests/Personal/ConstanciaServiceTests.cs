/*
 * Tests how constancias are matched to movements by NSS, type and date, and when a rejection still
 * counts as new.
 */
using EnlaceComercialPro.Modulos.Personal.Servicios;

namespace EnlaceComercialPro.Tests.Personal;

public class ConstanciaServiceTests
{
    private static readonly DateTime Alta = new(2026, 3, 2);

    private static List<MovimientoConstancia> Constancias() =>
    [
        new() { Nss = "12345678901", Tipo = "08", Fecha = Alta, Lote = 7 },
        new() { Nss = "12345678901", Tipo = "02", Rechazado = true, Lote = 9, Recepcion = Alta.AddDays(3), Error = "NSS no vigente" },
    ];

    [Fact]
    public void LaConciliacionConfirmaLoOperadoYSoloAplicaUnRechazoNuevo()
    {
        // With the same NSS and type, five hours after the alta still finds lote 7, and a day
        // later finds nothing.
        Assert.Equal(7, ConstanciaService.EncontrarParaMovimiento(Constancias(), "12345678901", "08", Alta.AddHours(5))!.Lote);
        Assert.Null(ConstanciaService.EncontrarParaMovimiento(Constancias(), "12345678901", "08", Alta.AddDays(1)));
        // The lote 9 rejection is found when the last argument is null, but not when that argument
        // is a day after the rejection's Recepcion.
        Assert.Equal(9, ConstanciaService.EncontrarRechazoParaMovimiento(Constancias(), "12345678901", "02", Alta, 9, null)!.Lote);
        Assert.Null(ConstanciaService.EncontrarRechazoParaMovimiento(Constancias(), "12345678901", "02", Alta, 9, Alta.AddDays(4)));
    }
}
