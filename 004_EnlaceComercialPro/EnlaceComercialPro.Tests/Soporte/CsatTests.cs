/*
 * Checks that CsatController turns away a rating outside 1 to 5. The service sits on SinBaseCrm,
 * which throws on every call, and a null second dependency, so the redirect to Gracias with
 * ok=false can only come from the range check.
 */
using EnlaceComercialPro.Modulos.Soporte.Controllers;
using EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Csat;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Tests.Soporte;

public class CsatTests
{
    [Fact]
    public async Task Una_calificacion_fuera_de_1_a_5_se_rechaza_sin_tocar_la_base()
    {
        var csat = new CsatController(new CsatService(SinBaseCrm.Crear(), null!));

        var r = Assert.IsType<RedirectToActionResult>(await csat.Responder("tk", 6, "bien"));

        Assert.Equal(nameof(CsatController.Gracias), r.ActionName);
        Assert.Equal(false, r.RouteValues!["ok"]);
    }
}
