using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Asistencia;

/// <summary>
/// The live attendance boards (part .8): the monthly card's absence level rests on the article 47
/// rule of FaltasAcumuladas over the calculated days, and a board reaches the company's base
/// before anything else.
/// </summary>
public class AsistenciaTablerosTests
{
    private static AsistenciaCalculo.Dia Dia(DateTime f, string estado) => new() { Fecha = f, Estado = estado };

    [Fact]
    public void El_mensual_marca_art47_con_cuatro_faltas_en_treinta_dias_y_riesgo_con_tres()
    {
        var d0 = new DateTime(2026, 11, 2);
        var dias = new[] { 0, 5, 12, 20 }.Select(i => Dia(d0.AddDays(i), "Falta"))
            .Append(Dia(d0.AddDays(21), "Asistencia")).ToList();
        var r = FaltasAcumuladas.Calcular(dias);
        Assert.Equal((4, FaltasAcumuladas.NivelCausal), (r.Total, r.Nivel));

        dias[0].Estado = "Asistencia";
        Assert.Equal(FaltasAcumuladas.NivelRiesgo, FaltasAcumuladas.Calcular(dias).Nivel);
    }

    [Fact]
    public async Task El_tablero_del_dia_sin_base_falla_al_abrir_la_conexion()
    {
        AsistenciaCalculo.Cs = "Server=127.0.0.1,1;Database=demo;Connect Timeout=2";
        var c = new AsistenciaController(null!, null!, null!, new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };
        await Assert.ThrowsAsync<SqlException>(() => c.TableroDia(null, null, null));
    }
}
