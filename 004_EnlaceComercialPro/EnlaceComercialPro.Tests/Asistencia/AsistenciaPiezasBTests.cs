using System.Reflection;
using EnlaceComercialPro.Modulos.Asistencia.Controllers;
using EnlaceComercialPro.Modulos.Asistencia.Modelos;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Tests.Asistencia;

public class AsistenciaPiezasBTests
{
    [Fact]
    public void Justificante_se_sirve_de_la_carpeta_donde_la_app_del_empleado_lo_guarda()
    {
        var cfg = new ConfigurationBuilder()
            .AddInMemoryCollection(new Dictionary<string, string?> { ["config:carpeta_trabajo"] = "/srv/ecp" }).Build();
        var guardado = Path.GetFullPath(Path.Combine(AsistenciaCalculo.RaizFotos(cfg, "Demo"), "justificantes", "5.pdf"));

        var servido = Path.GetFullPath(Path.Combine(AsistenciaHelper.RaizJustificantes(cfg, "Demo"), "justificantes/5.pdf"));

        Assert.Equal(guardado, servido);
    }

    [Fact]
    public async Task Horarios_del_dia_sin_empleados_no_consultan_la_base()
    {
        var m = typeof(AsistenciaController).GetMethod("HorariosHoyAsync", BindingFlags.NonPublic | BindingFlags.Static)!;
        var vacio = Array.Empty<(int, int?, int?)>();

        var r = await (Task<Dictionary<int, NomHora>>)m.Invoke(null, new object?[] { null, vacio, DateTime.Today })!;

        Assert.Empty(r);
    }
}
