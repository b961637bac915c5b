/*
 * Exercises the automation engine's condition matching and its email action through reflection on
 * AutomationEngineService. Conditions arrive as a JSON array of field, operator and value, are
 * checked against an event-context dictionary, and all must hold. A missing field, a non-numeric
 * value for a numeric operator, an unknown operator or broken JSON each make the rule fail instead
 * of throwing.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Automatizacion;
using EnlaceComercialPro.Tests.Marketing;

namespace EnlaceComercialPro.Tests.Crm;

/// <summary>An automation runs only when every condition of its rule holds in the event's context.</summary>
public class AutomatizacionCondicionesTests
{
    /// <summary>
    /// Reaches CumpleCondiciones by its name, so a rename or signature change shows up only when
    /// the test runs.
    /// </summary>
    private static bool Cumple(string? json, Dictionary<string, object> ctx) =>
        Privados.Llamar<bool>(typeof(AutomationEngineService), "CumpleCondiciones", json, ctx);

    [Fact]
    public void Todas_las_condiciones_deben_cumplirse()
    {
        var ctx = new Dictionary<string, object> { ["Monto"] = 1500m, ["Etapa"] = "Propuesta" };
        Assert.True(Cumple(null, ctx));
        // Property names match in any letter case, 1500 > 1000 is compared as numbers, and
        // CONTIENE finds "prop" in "Propuesta" ignoring case.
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

    [Fact]
    public async Task Accion_email_deja_el_valor_legible_en_el_cuerpo()
    {
        var (outbox, registro) = EnlaceComercialPro.Tests.Soporte.Grabadora.Crear<EnlaceComercialPro.Modulos.Crm.Servicios.Outbox.IOutboxService>();
        var motor = new AutomationEngineService(null!, null!,
            Microsoft.Extensions.Logging.Abstractions.NullLogger<AutomationEngineService>.Instance, null!, null, outbox);
        var json = "[{\"Tipo\":\"EMAIL\",\"Params\":{\"Para\":\"ana@demo.mx\",\"Template\":\"<p>Hola {{Nombre}}</p>\"}}]";
        var m = typeof(AutomationEngineService).GetMethod("EjecutarAccionesAsync", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)!;
        await (Task)m.Invoke(motor, new object[] { 1, json, new Dictionary<string, object> { ["Nombre"] = "Ana López" } })!;
        var req = (EnlaceComercialPro.Modulos.Crm.Servicios.Outbox.EncolarEmailRequest)Assert.Single(registro.Llamadas).Args[0]!;
        // The body is HTML-decoded first, so the check holds whether or not the substituted value
        // is encoded in CuerpoHtml.
        Assert.Equal("<p>Hola Ana López</p>", System.Net.WebUtility.HtmlDecode(req.CuerpoHtml));
    }
}
