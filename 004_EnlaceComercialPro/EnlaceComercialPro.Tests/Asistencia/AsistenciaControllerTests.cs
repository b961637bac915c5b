/*
 * Covers input checks, pure helpers and private resolvers of the attendance controller. Validation
 * cases expect BadRequest from a controller whose database cannot be reached, so each check must
 * run before data access. Helper cases work on nested rows and settings in memory. Private static
 * resolvers are invoked through reflection, and their out values are read back from the argument
 * array.
 */
using System.Reflection;
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Tests.Asistencia;

public class AsistenciaControllerTests
{
    /// <summary>
    /// Port 1 on localhost: any query fails, so the rejections asserted here come from validation.
    /// </summary>
    private static AsistenciaController Controlador() =>
        new(null!, null!, new PersonalFijo("DEMO", "Demo", "Server=127.0.0.1,1;Database=demo"),
            new ConfigurationBuilder().Build(), NullLogger<AsistenciaController>.Instance)
        {
            ControllerContext = new ControllerContext { HttpContext = new DefaultHttpContext() },
        };

    [Fact]
    public async Task Foto_de_una_checada_sin_registro_responde_404()
    {
        var r = await Controlador().FotoMarcacion(42);
        Assert.IsType<NotFoundResult>(r);
    }

    [Fact]
    public async Task Cambio_masivo_de_turno_pide_empleados_y_una_vigencia_entre_hoy_y_seis_meses()
    {
        var c = Controlador();
        // 0 and -3 are not valid employee ids, so the list counts as empty. A start yesterday or
        // 181 days ahead falls outside the allowed range of today to six months.
        var sinEmpleados = await c.CambiarTurnoMasivo(new AsistenciaController.AsignarTurnoDto { Expedientes = new() { 0, -3 } });
        var atrasada = await c.CambiarTurnoMasivo(new AsistenciaController.AsignarTurnoDto { Expedientes = new() { 5 }, Desde = DateTime.Today.AddDays(-1) });
        var lejana = await c.CambiarTurnoMasivo(new AsistenciaController.AsignarTurnoDto { Expedientes = new() { 5 }, Desde = DateTime.Today.AddDays(181) });

        Assert.IsType<BadRequestObjectResult>(sinEmpleados);
        Assert.IsType<BadRequestObjectResult>(atrasada);
        Assert.IsType<BadRequestObjectResult>(lejana);
    }

    [Fact]
    public async Task Guardar_turno_revisa_rotacion_horario_y_dias_antes_de_leer_el_catalogo()
    {
        var c = Controlador();
        async Task<string?> Mensaje(AsistenciaController.TurnoDto d)
        {
            var r = Assert.IsType<BadRequestObjectResult>(await c.TurnoGuardar(d));
            return r.Value!.GetType().GetProperty("mensaje")!.GetValue(r.Value) as string;
        }

        // Each DTO is valid up to the one field under test, so the message shows which check
        // fired: rotation length, then equal entry and exit, then the day code list.
        Assert.Contains("entre 2 y 6", await Mensaje(new() { Nombre = "Rotativo", Rotacion = new() { 4 } }));
        Assert.Contains("misma hora", await Mensaje(new() { Nombre = "Matutino", Entrada = "08:00", Salida = "08:00" }));
        Assert.Contains("M1..D7", await Mensaje(new() { Nombre = "Matutino", Entrada = "08:00", Salida = "16:00", Tolerancia = 10, Comida = 30, Dias = "M1,X1" }));
    }

    [Fact]
    public void Bono_de_asistencia_por_porcentaje_gana_al_monto_y_se_toma_del_sueldo_de_los_dias()
    {
        // Three day cells at 300 per day give a base of 900 for the percentage.
        var fila = new AsistenciaController.FilaSemana { SalarioDiario = 300m };
        foreach (var t in new[] { "Retardo", "Falta", "Retardo" })
            fila.Dias.Add(new AsistenciaController.Celda { Texto = t });
        var cfg = new AsistenciaController.CfgCierre { AsisMonto = 150m };

        Assert.Equal(150m, cfg.MontoAsis(fila));
        cfg.AsisPct = 10m;
        // A percentage overrides the fixed amount: 10% of 3 × 300 is 90. The Falta among the cells
        // does not cancel it here.
        Assert.Equal(90m, cfg.MontoAsis(fila));
        Assert.True(cfg.AsisActivo);
    }

    [Fact]
    public void Turno_nocturno_pasa_la_salida_al_dia_siguiente()
    {
        var h = new AsistenciaController.HorarioTurno
        {
            Turno = new AsistenciaCalculo.Turno { HoraEntrada = new TimeSpan(22, 0, 0), HoraSalida = new TimeSpan(6, 0, 0) },
            InicioMin = 22 * 60,
        };
        var dia = new DateTime(2026, 12, 14);

        // Minute 360 is below the 1320 start, so 06:00 belongs to the next calendar day; minute
        // 1380 stays on the same day. FormatoHora wraps -30 around midnight to 23:30.
        Assert.Equal(new DateTime(2026, 12, 15, 6, 0, 0), h.FechaHora(dia, 6 * 60));
        Assert.Equal(new DateTime(2026, 12, 14, 23, 0, 0), h.FechaHora(dia, 23 * 60));
        Assert.Equal("23:30", AsistenciaController.HorarioTurno.FormatoHora(-30));
    }

    /// <summary>
    /// Looked up once. The method is private static and returns an error string, or null on
    /// success.
    /// </summary>
    private static readonly MethodInfo ResolverHorarioEmpleado = typeof(AsistenciaController)
        .GetMethod("ResolverHorarioEmpleado", BindingFlags.NonPublic | BindingFlags.Static)!;

    private static (string? error, TurnoCentroRow? ex, string? clave) Resolver(AsistenciaController.HorarioXl h, string depto,
        Dictionary<string, (string nombre, AsistenciaController.HorarioXl horario, List<string> deptos)> nuevos,
        List<TurnoCentroRow> delCentro, HashSet<string> planeados)
    {
        // Positions 2 and 3 are out parameters, the existing row and the planned key, which Invoke
        // writes back into args.
        var args = new object?[] { h, depto, null, null, nuevos, delCentro, planeados };
        var error = (string?)ResolverHorarioEmpleado.Invoke(null, args);
        return (error, (TurnoCentroRow?)args[2], (string?)args[3]);
    }

    [Fact]
    public void Importar_horarios_reusa_el_turno_del_centro_y_planea_uno_nuevo_una_sola_vez()
    {
        var matutino = new TurnoCentroRow { Id = 7, Nombre = "T1", HoraEntrada = new(8, 0, 0), HoraSalida = new(17, 0, 0), ComidaMin = 60, Dias = "LUN,MAR,MIE,JUE,VIE", Activo = true };
        var delCentro = new List<TurnoCentroRow> { matutino };
        var nuevos = new Dictionary<string, (string nombre, AsistenciaController.HorarioXl horario, List<string> deptos)>();
        var planeados = new HashSet<string>();

        // Same times and meal as row 7 but with the days listed in reverse. The match ignores day
        // order and returns that very instance.
        var igual = new AsistenciaController.HorarioXl { Ent = new(8, 0, 0), Sal = new(17, 0, 0), Comida = 60, Dias = "VIE,JUE,MIE,MAR,LUN" };
        var r1 = Resolver(igual, "Ventas", nuevos, delCentro, planeados);
        Assert.Null(r1.error);
        Assert.Same(matutino, r1.ex);

        var noche = new AsistenciaController.HorarioXl { Ent = new(22, 0, 0), Sal = new(6, 0, 0), Comida = 30, Dias = "LUN,MAR" };
        // The night schedule is new, so the first call plans it as T2 under a key. The second call
        // finds the same key and adds its department, leaving nuevos with one entry that lists
        // both departments in call order.
        var r2 = Resolver(noche, "Almacén", nuevos, delCentro, planeados);
        var r3 = Resolver(noche, "Reparto", nuevos, delCentro, planeados);
        Assert.Null(r2.ex);
        Assert.Equal(r2.clave, r3.clave);
        Assert.Single(nuevos);
        Assert.Equal("T2", nuevos[r2.clave!].nombre);
        Assert.Equal(new[] { "Almacén", "Reparto" }, nuevos[r2.clave!].deptos);

        // Naming T1 with different hours clashes with the center's T1, so an error comes back and
        // no key is planned.
        var choca = new AsistenciaController.HorarioXl { Nombre = "T1", Ent = new(9, 0, 0), Sal = new(18, 0, 0), Comida = 60, Dias = "LUN" };
        var r4 = Resolver(choca, "Ventas", nuevos, delCentro, planeados);
        Assert.NotNull(r4.error);
        Assert.Null(r4.clave);
    }

    [Fact]
    public async Task Tabla_anual_de_un_anio_futuro_no_tiene_dias_reportables()
    {
        // All of next year lies ahead of today, so the yearly table has nothing to report.
        var r = Assert.IsType<BadRequestObjectResult>(await Controlador().Tabla(5, DateTime.Today.Year + 1, null));
        Assert.Equal("No hay días reportables en ese año.", r.Value!.GetType().GetProperty("mensaje")!.GetValue(r.Value));
    }

    [Fact]
    public async Task Trazabilidad_pide_ambas_fechas_en_orden_y_a_lo_mas_un_anio()
    {
        var c = Controlador();
        var d = new DateTime(2026, 1, 1);
        // A missing end, an end before the start, and a 366-day span are each refused.
        Assert.IsType<BadRequestObjectResult>(await c.TrazabilidadAsync(d, null, null));
        Assert.IsType<BadRequestObjectResult>(await c.TrazabilidadAsync(d, d.AddDays(-1), null));
        Assert.IsType<BadRequestObjectResult>(await c.TrazabilidadAsync(d, d.AddDays(366), null));
    }

    [Fact]
    public async Task Acta_de_faltas_pide_desde_y_hasta()
    {
        var m = typeof(AsistenciaController).GetMethod("PrepararActaFaltasAsync", BindingFlags.NonPublic | BindingFlags.Instance)!;
        // The arguments are employee 5, a null start and today as the end. The result tuple
        // carries the error and no document.
        var t = (Task<(IActionResult? Error, string? Documento, string? Nombre)>)m.Invoke(Controlador(), new object?[] { 5, null, DateTime.Today })!;
        var r = await t;
        Assert.IsType<BadRequestObjectResult>(r.Error);
        Assert.Null(r.Documento);
    }
}
