/*
 * Tests the FIT processing and close-restore actions for a period id of 0, and the conversion of a
 * serialized weekly attendance close into a payroll part. The close is built with the attendance
 * controller's own nested types and serialized to JSON, the same form ParteDe reads.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Nomina.Controllers;

namespace EnlaceComercialPro.Tests.Nomina;

public class ImportFitProcesarTests
{
    /// <summary>
    /// Resolved follows the constructor flag.
    /// </summary>
    private sealed class Empresa(bool resuelta) : EnlaceComercialPro.Modulos.Plataforma.Servicios.INominaCompanyContext
    {
        public bool Resolved => resuelta;
        public string Db => "NOM_PRUEBA";
        public string ConnectionString => "Server=127.0.0.1,1;Database=NOM_PRUEBA;Connect Timeout=1";
        public string RfcEmpresa => "";
        public string RfcNomina => "";
        public bool? CorrespondeAEmpresa => true;
        public string? DbDeLaEmpresa => null;
    }

    [Fact]
    public async Task Procesar_RechazaElPeriodoSinIdAntesDeAbrirLaBase()
    {
        // Period 0 gives 400 before any database work.
        var r = await ImportFitPrueba.Crear(new Empresa(true)).Procesar(0);
        Assert.Equal(400, (r as Microsoft.AspNetCore.Mvc.ObjectResult)?.StatusCode);
    }

    [Fact]
    public async Task PeriodoCierre_NoRestauraUnPeriodoSinIdAntesDeAbrirLaBase()
        => Assert.Equal(400, ((await ImportFitPrueba.Crear(new Empresa(true)).PeriodoCierre(0)) as Microsoft.AspNetCore.Mvc.ObjectResult)?.StatusCode);

    [Fact]
    public void ParteDe_LeeCodigosRetardosFaltasYBonosGanadosDelResumenDelCierre()
    {
        // The punctuality bonus uses payroll concept 15.
        var semana = new AsistenciaController.Semana();
        semana.Cfg.PuntConcepto = 15;
        // Employee E1 has 2 late arrivals, earned punctuality (100) but not attendance (50), an
        // absence on 2 March and an attended day on 3 March.
        semana.Filas.Add(new AsistenciaController.FilaSemana
        {
            Codigo = "E1", Retardos = 2, Puntualidad = true, MontoPuntualidad = 100m, Asistencia = false, MontoAsistencia = 50m,
            Dias = { new AsistenciaController.Celda { Fecha = "2026-03-02", Codigo = "FALTA" }, new AsistenciaController.Celda { Fecha = "2026-03-03", Codigo = "A" } },
        });
        // Only the FALTA day becomes an incident and only the earned punctuality becomes a payment
        // ('P', concept 15, 100); the unearned attendance bonus adds none.
        var parte = ImportFitController.ParteDe(9, JsonSerializer.Serialize(semana));
        Assert.Equal(["E1"], parte.Codigos);
        Assert.Equal(2, parte.Retardos["E1"]);
        Assert.Equal(new DateTime(2026, 3, 2), Assert.Single(parte.Incidencias).Fecha);
        Assert.Equal(new EnlaceComercialPro.Modulos.Nomina.Servicios.CierresCombinados.Pago("E1", 'P', 15, 100m), Assert.Single(parte.Pagos));
        // Text that is not JSON gives a part with no codes.
        Assert.Empty(ImportFitController.ParteDe(9, "no es json").Codigos);
        Assert.Equal("E1", ImportFitController.FilasDelCierre(JsonSerializer.Serialize(semana))[0]);
    }
}
