/*
 * Checks validation and planning in the shift and geolocation endpoints of the attendance
 * controller. Each test builds a controller whose connection string points at port 1 on localhost
 * with a one-second timeout. A rejection returned without error therefore shows the check ran
 * before any query, and a query surfaces quickly as SqlException. Private planning types and
 * methods are reached by reflection.
 */
using System.Reflection;
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;

namespace EnlaceComercialPro.Tests.Asistencia;

// The standard-shift change (cambiar-turno), the per-department shift plan (turnos-depto) and the
// geolocation settings reader (geo) of AsistenciaController.
public class AsistenciaCambioTurnoGeoTests
{
    /// <summary>
    /// A default HttpContext gives each action a request with no signed-in user.
    /// </summary>
    private static AsistenciaController Controlador() =>
        new(null!, null!, new PersonalFijo("DEMO", "Demo", "Server=127.0.0.1,1;Database=demo;Connect Timeout=1"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        { ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() } };

    /// <summary>
    /// Error bodies are anonymous objects, so the mensaje property has to be read by reflection.
    /// </summary>
    private static string? Mensaje(IActionResult r) =>
        ((ObjectResult)r).Value!.GetType().GetProperty("mensaje")!.GetValue(((ObjectResult)r).Value) as string;

    [Fact]
    public async Task Cambiar_turno_rechaza_un_turno_que_entra_y_sale_a_la_misma_hora()
    {
        var r = await Controlador().CambiarTurnoEstandar(new AsistenciaController.TurnoEstandarDto
            { Zona = " guardia ", Entrada = "08:00", Salida = "08:00", Dias = "1111100" });

        Assert.IsType<BadRequestObjectResult>(r);
        Assert.Equal("Configuración de turno inválida.", Mensaje(r));
    }

    [Fact]
    public async Task Cambiar_turno_no_aplica_en_una_fecha_pasada()
    {
        var r = await Controlador().CambiarTurnoEstandar(new AsistenciaController.TurnoEstandarDto
            { Zona = "MIXTA", Entrada = "08:00", Salida = "17:00", Comida = 60, Desde = DateTime.Today.AddDays(-1) });

        Assert.Equal("La vigencia debe ser igual o posterior a hoy.", Mensaje(r));
    }

    [Fact]
    public async Task Turnos_por_departamento_no_aceptan_un_nombre_con_dos_horarios()
    {
        // Both departments use the name Matutino, once with a 07:00 entry and once with 08:00,
        // which makes the plan ambiguous across the center.
        AsistenciaController.TurnoDeptoDto T(string ent) => new() { Nombre = "Matutino", Entrada = ent, Salida = "15:00" };
        var d = new AsistenciaController.TurnosDeptoDto
        {
            CentroId = 1,
            Deptos = new()
            {
                new() { Departamento = "Ventas", Turnos = new() { T("07:00") } },
                new() { Departamento = "Almacén", Turnos = new() { T("08:00") } },
            },
        };

        var r = await Controlador().TurnosDelDepartamento(d);

        Assert.IsType<BadRequestObjectResult>(r);
        Assert.Equal("El turno 'Matutino' aparece con dos horarios distintos.", Mensaje(r));
    }

    [Fact]
    public void Plan_de_turnos_reusa_el_fijo_del_centro_y_comparte_el_nuevo_entre_departamentos()
    {
        var tipo = typeof(AsistenciaController);
        // SimContext carries the center's existing shifts in delCentro and the planning state
        // between calls. One instance is shared by all three Decidir calls so later calls see what
        // earlier ones planned.
        var sim = Activator.CreateInstance(tipo.GetNestedType("SimContext", BindingFlags.NonPublic)!)!;
        var delCentro = (List<TurnoCentroRow>)sim.GetType().GetField("delCentro")!.GetValue(sim)!;
        // An existing 7:00–15:00 shift named T1 with id 4.
        delCentro.Add(new TurnoCentroRow { Id = 4, Nombre = "T1", HoraEntrada = new(7, 0, 0), HoraSalida = new(15, 0, 0),
            ComidaMin = 30, Dias = "1111100", Rotacion = "Fija", HorarioDias = "si", Activo = true });
        var decidir = tipo.GetMethod("DecidirTurnoNuevo", BindingFlags.NonPublic | BindingFlags.Static)!;
        var nuevo = tipo.GetNestedType("NuevoTurnoDto", BindingFlags.NonPublic)!;
        object Turno(int ent, int sal)
        {
            var t = Activator.CreateInstance(nuevo)!;
            nuevo.GetProperty("Ent")!.SetValue(t, TimeSpan.FromHours(ent));
            nuevo.GetProperty("Sal")!.SetValue(t, TimeSpan.FromHours(sal));
            nuevo.GetProperty("Comida")!.SetValue(t, 30);
            nuevo.GetProperty("Dias")!.SetValue(t, "1111100");
            return t;
        }
        (object? existente, string? clave) Decidir(object t, string depto)
        {
            // The arguments are shift, department, two out slots and the context. Reflection
            // writes the out values back into this array, and a null return means no error.
            var a = new[] { t, depto, null, null, sim };
            Assert.Null(decidir.Invoke(null, a));
            return (a[2], (string?)a[3]);
        }

        // 7–15 matches row 4. 15–23 is new and gets the next name, T2. The same hours for a second
        // department reuse that planned key instead of creating another shift.
        var igual = Decidir(Turno(7, 15), "Ventas");
        var ventas = Decidir(Turno(15, 23), "Ventas");
        var almacen = Decidir(Turno(15, 23), "Almacén");

        Assert.Equal(4, ((TurnoCentroRow)igual.existente!).Id);
        Assert.Equal("T2", ventas.clave);
        Assert.Equal(ventas.clave, almacen.clave);
    }

    [Fact]
    public async Task Geo_lee_su_configuracion_de_la_base_de_la_empresa()
    {
        // The connection attempt itself fails, which shows Geo reads its settings from the company
        // database rather than from configuration.
        await Assert.ThrowsAnyAsync<SqlException>(() => Controlador().Geo());
    }
}
