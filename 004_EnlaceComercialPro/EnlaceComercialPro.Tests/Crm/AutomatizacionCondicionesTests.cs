using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Tests.Marketing;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>C18: an automation runs only when every condition of its rule holds in the event's context.</summary>
public class AutomatizacionCondicionesTests
{
    private static bool Cumple(string? json, Dictionary<string, object> ctx) =>
        Privados.Llamar<bool>(typeof(AutomationEngineService), "CumpleCondiciones", json, ctx);

    [Fact]
    public void Todas_las_condiciones_deben_cumplirse()
    {
        var ctx = new Dictionary<string, object> { ["Monto"] = 1500m, ["Etapa"] = "Propuesta" };
        Assert.True(Cumple(null, ctx));
        Assert.True(Cumple("[{\"campo\":\"Monto\",\"operador\":\">\",\"valor\":\"1000\"},{\"Campo\":\"Etapa\",\"Operador\":\"CONTIENE\",\"Valor\":\"prop\"}]", ctx));
        Assert.False(Cumple("[{\"Campo\":\"Monto\",\"Operador\":\">\",\"Valor\":\"1000\"},{\"Campo\":\"Etapa\",\"Operador\":\"=\",\"Valor\":\"Ganado\"}]", ctx));
    }

    [Fact]
    public void Campo_ausente_operador_desconocido_o_json_roto_no_cumplen()
    {
        var ctx = new Dictionary<string, object> { ["Monto"] = "abc" };
        Assert.False(Cumple("[{\"Campo\":\"Origen\",\"Operador\":\"=\",\"Valor\":\"\"}]", ctx));
        Assert.False(Cumple("[{\"Campo\":\"Monto\",\"Operador\":\"<=\",\"Valor\":\"10\"}]", ctx));
        Assert.False(Cumple("[{\"Campo\":\"Monto\",\"Operador\":\"like\",\"Valor\":\"abc\"}]", ctx));
        Assert.False(Cumple("{no es json", ctx));
    }
}
