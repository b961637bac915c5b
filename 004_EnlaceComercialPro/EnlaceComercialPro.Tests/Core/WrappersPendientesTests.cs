/*
 * Exercises licence, DISPMAG and period helpers, each called with a trailing 0 selector, plus a
 * folio-table parser and a submission that has no portal to reach.
 */
using EnlaceComercialPro.Models;
using EnlaceComercialPro.Tests.Plataforma;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace EnlaceComercialPro.Tests.Core;

public class WrappersPendientesTests
{
    [Fact]
    public void CupoTrabajadores_sin_licencia_valida_no_da_lugares()
    {
        // An invalid licence yields zero seats, while a valid one yields exactly its MaxWorkers.
        Assert.Equal(0, Intermediarios.CupoTrabajadores(LicenciaFalsa.Invalida(), 0));
        Assert.Equal(5, Intermediarios.CupoTrabajadores(new LicenciaFalsa(new LicenseInfo { IsValid = true, MaxWorkers = 5 }, 0), 0));
    }

    [Fact]
    public void CaracterDispmag_toma_la_inicial_normalizada_o_X()
    {
        // Leading spaces are skipped and the accent is removed, so "  ángel" gives 'A'. An empty
        // name gives 'X'.
        Assert.Equal('A', Intermediarios.CaracterDispmag("  ángel", 0));
        Assert.Equal('X', Intermediarios.CaracterDispmag("", 0));
    }

    [Fact]
    public void Cuatrimestre_da_el_periodo_y_vence_el_17_del_mes_siguiente()
    {
        // Period 3 of 2025 runs from 1 September to 31 December, opens on 1 January 2026 and is
        // due on the 17th. Period 4 throws because only three periods exist.
        var (inicio, fin, apertura, limite) = AccesoModulos.Cuatrimestre(2025, 3, 0);
        Assert.Equal(new DateTime(2025, 9, 1), inicio);
        Assert.Equal(new DateTime(2025, 12, 31), fin);
        Assert.Equal(new DateTime(2026, 1, 1), apertura);
        Assert.Equal(new DateTime(2026, 1, 17), limite);
        Assert.Throws<ArgumentOutOfRangeException>(() => AccesoModulos.Cuatrimestre(2025, 4, 0));
    }

    [Fact]
    public void ParsearTablaFolios_lee_filas_ignora_encabezados_y_deja_el_ultimo_folio_repetido()
    {
        // Only the header row is counted as ignored. The second row repeats the first folio in
        // lowercase, so folios match regardless of case, the later row replaces the earlier one,
        // and the folio comes out uppercase. Period texts map to 1 and 2, both day-first and ISO
        // dates parse, and missing type and state become Normal and Terminado.
        var texto = "Folio\tAño\tCuatrimestre\tFecha\tTipo\tEstado\n"
                  + "SISUB123456\t2025\t1\t15/05/2025\tNormal\tTerminado\n"
                  + "sisub123456\t2025\tPrimer cuatrimestre\t16/05/2025 10:30\tComplementaria\n"
                  + "SISUB777777\t2025\tMayo-Agosto\t2025-09-10\n";

        var (filas, ignoradas, repetidos) = AccesoModulos.ParsearTablaFolios(texto, 0);

        Assert.Equal(1, ignoradas);
        Assert.True(repetidos);
        Assert.Equal(2, filas.Count);
        Assert.Equal((2025, 1, "SISUB123456", new DateTime(2025, 5, 16, 10, 30, 0), "Complementaria", "Terminado"), filas[0]);
        Assert.Equal((2025, 2, "SISUB777777", new DateTime(2025, 9, 10), "Normal", "Terminado"), filas[1]);
    }

    [Fact]
    public async Task PresentarDispmag_sin_portal_idse_no_presenta()
    {
        // With no IDSE portal available, the call reports not ok and nothing sent, with a message
        // naming IDSE.
        var (ok, enviado, mensaje, _, _, _) = await AccesoModulos.PresentarDispmagAsync("dispmag.txt", NullLogger.Instance, "AAA010101AAA", "u", default, false, 0);
        Assert.False(ok);
        Assert.False(enviado);
        Assert.Contains("IDSE", mensaje);
    }
}
