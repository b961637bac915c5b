/*
 * Takes manual expenses for an existing trip and approvals of them, and also holds small helpers
 * and request shapes. AgregarGasto checks the trip and amount, then overwrites the fiscal and
 * origin fields so the expense starts pending with no invoice data. It then asks _tms whether the
 * trip can still be edited and only then saves. AprobarGasto hands the decision to _tms and turns
 * its result tuple into Ok or Conflict.
 */
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Tms.Controllers
{
    // [RequiresPermission("TMS")] en toda la clase.
    [Authorize(Policy = "Interno")]
    [ApiController]
    [Route("api/tms")]
    [RequiresModule("MOD_TMS", "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS")]
    [RequiresPermission("TMS")]
    // [AutoValidateAntiforgeryToken]: endpoints de escritura (cualquier POST/
    // PUT/DELETE) validan token CSRF.
    [AutoValidateAntiforgeryToken]
    public partial class TmsApiController : ControllerBase
    {
        private const decimal TOPE_TARIFA = 50000000m;

        // Agregar un gasto suelto a un viaje YA EXISTENTE: queda pendiente de
        // aprobar, sin XML todavía.
        [HttpPost("gasto")]
        [RequiresPermission("TMS_Gasto_Edit")]
        public async Task<IActionResult> AgregarGasto([FromBody] TmsGastoReal g)
        {
            if (g == null || g.ViajeId <= 0)
                return BadRequest(new { ok = false, error = "Viaje inválido" });
            // Both bounds are checked against the raw amount: 0.01 and 50000 pass, while 0 and
            // 50000.01 are rejected.
            if (g.Importe <= 0m || g.Importe > 50000m)
                return BadRequest(new { ok = false, error = "El importe debe ser mayor a 0 (máx 50,000)" });

            // Whatever the client sent in these fields is replaced. Every new expense is therefore
            // unreconciled, marked MANUAL, and has no CFDI data, attachment, subtotal or VAT.
            g.Conciliado = false;            // nace pendiente de aprobar
            g.UuidCFDI = "";
            g.RfcEmisor = "";
            g.FolioFiscal = "";
            g.Origen = "MANUAL";
            g.AdjuntoUrl = null;
            g.ChoferTelefono = null;         // lo pone el servidor (no se confía en el cliente)
            // A null concept becomes an empty string rather than being rejected.
            g.Concepto = (g.Concepto ?? "").Trim();
            g.Subtotal = null;
            g.Iva = null;

            // The edit lock is checked only after the body has been validated and normalised. A
            // reason starting with "COMPLEMENTO_" answers 409 and any other reason answers 400.
            var motivo = await _tms.MotivoNoEditableAsync(g.ViajeId);
            if (motivo != null)
                return motivo.StartsWith("COMPLEMENTO_") ? Conflict(new { ok = false, error = motivo })
                     : BadRequest(new { ok = false, error = motivo });

            // A non-positive id from the service means nothing was saved, and it is reported as
            // 409.
            int id = await _tms.AgregarGastoAsync(g, Usuario);
            if (id <= 0) return Conflict(new { ok = false, error = "No se pudo agregar el gasto" });
            return Ok(new { ok = true, id });
        }

        // Aprobar / rechazar un gasto MANUAL.
        [HttpPost("gasto/aprobar")]
        [RequiresPermission("TMS_Liquidar")]
        public async Task<IActionResult> AprobarGasto([FromBody] AprobarGastoDto dto)
        {
            if (dto == null || dto.Id <= 0)
                return BadRequest(new { ok = false, error = "Gasto inválido" });
            // The service's error text is forwarded unchanged, both for an approval (true) and for
            // a rejection (false).
            var (ok, error) = await _tms.AprobarGastoAsync(dto.Id, dto.Aprobado, Usuario);
            return ok ? Ok(new { ok = true }) : Conflict(new { ok = false, error });
        }

        /// <summary>
        /// Both limits are inclusive, so EnRango(5, 5, 10) is true.
        /// </summary>
        private static bool EnRango(decimal x, decimal min, decimal max) => x >= min && x <= max;

        // El campo solo acepta dígitos y nunca más de 18.
        private static string SoloDigitos(string t)
        {
            // A null input becomes an empty string, and every character that is not a digit is
            // dropped.
            var d = new string((t ?? "").Where(char.IsDigit).ToArray());
            // Past 18 digits only the last 18 are kept: a 20-digit input loses its first two
            // digits.
            return d.Length <= 18 ? d : d.Substring(d.Length - 18);
        }

        public sealed class UbicacionDestinoDto
        {
            public int ViajeId { get; set; }
            public long? UbicacionId { get; set; }
        }

        public sealed class EditarGastoDto
        {
            public int Id { get; set; }
            public string Concepto { get; set; }
            public string Descripcion { get; set; }
            public decimal Importe { get; set; }
            public DateTime? Fecha { get; set; }
        }

        public sealed class ConciliarDto
        {
            public List<string> Confirmar { get; set; }
        }

        public sealed class AprobarGastoDto
        {
            public int Id { get; set; }
            public bool Aprobado { get; set; }
        }

        public sealed class EstadoDto { public string Estado { get; set; } public bool? Entregado { get; set; } public bool? Liquidado { get; set; } public bool CtxFinForzado { get; set; } }

        public sealed class CartaPorteDto
        {
            public string Uuid { get; set; }
            public string Folio { get; set; }
            public decimal Monto { get; set; }
        }

        public sealed class CartaPorteDocumentoDto
        {
            public long DocumentId { get; set; }
        }

        public sealed class UnidadOperadorDto
        {
            public int? UnidadId { get; set; }
            public int? OperadorId { get; set; }
        }
    }
}
