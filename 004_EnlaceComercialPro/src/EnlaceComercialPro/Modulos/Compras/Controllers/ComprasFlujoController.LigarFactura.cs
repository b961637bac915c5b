/*
 * Runs the invoice-linking core on the raw JSON body, logs the outcome, and returns the core's
 * result unchanged.
 */
using System.Text.Json;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class ComprasFlujoController : ControllerBase
    {
        [HttpPost("ligar-factura-aoc")]
        [HttpPost("ligar-oc")]
        [ValidateAntiForgeryToken]
        [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
        [RequestSizeLimit(2_000_000)]
        public async Task<IActionResult> LigarFacturaAOC([FromBody] JsonElement body)
        {
            var path = ReqPath();
            var inId = JsonLong(body, "fc_refac_recid");
            var r = await LigarFacturaAOCCore(body);
            var info = InfoResultado(r);
            // Linked id and amount come from the third item of the result info, not from the
            // request.
            await BitacoraDeResultadoAsync(path, r, inId, JsonLong(info.Item3, "fl_refac_recid"), JsonDec(info.Item3, "pg_refac_monto"), null);
            return r;
        }
    }
}
