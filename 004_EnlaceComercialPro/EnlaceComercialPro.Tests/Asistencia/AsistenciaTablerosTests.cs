/*
 * Sets the static connection string AsistenciaCalculo.Cs to a loopback port with a 2-second
 * timeout, then checks that the day board lets the resulting SqlException escape instead of
 * turning it into a response.
 */
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Asistencia;

/// <summary>
/// The live attendance boards (the Tableros piece): a board reaches the company's base before anything else.
/// </summary>
public class AsistenciaTablerosTests
{
    [Fact]
    public async Task El_tablero_del_dia_sin_base_falla_al_abrir_la_conexion()
    {
        // A static value, so it stays set for any later test in the same process.
        AsistenciaCalculo.Cs = "Server=127.0.0.1,1;Database=demo;Connect Timeout=2";
        var c = new AsistenciaController(null!, null!, null!, new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };
        // All three filters null.
        await Assert.ThrowsAsync<SqlException>(() => c.TableroDia(null, null, null));
    }
}
