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

        [HttpPost("liquidacion")]
        [RequiresPermission("TMS_Liquidar")]
        public async Task<IActionResult> LiqCrear([FromBody] TmsLiquidacionCrear dto)
        {
            if (dto == null || dto.OperadorId <= 0 || dto.Items == null)
                return BadRequest(new { ok = false, error = "Datos incompletos" });
            int uid = Usuario;
            var r = await _tms.CrearLiquidacionRfcAsync(dto.OperadorId, uid, dto, dto.SoloPendientes);
            return r.ok ? Ok(new { ok = true, id = r.id }) : BadRequest(new { ok = false, error = r.error });
        }

        [HttpGet("liquidaciones")]
        public async Task<IActionResult> Liquidaciones([FromQuery] int? operadorId = null,
            [FromQuery] string? estado = null)
        {
            return Ok(await _tms.ListarLiquidacionesAsync(operadorId, estado));
        }

        [HttpGet("liquidacion/{id:int}")]
        public async Task<IActionResult> Liquidacion(int id)
        {
            var liq = await _tms.ObtenerLiquidacionAsync(id);
            if (liq == null) return NotFound();
            var items = await _tms.ItemsPorLiquidacionAsync(id);
            return Ok(new { liq, items });
        }

        [HttpPost("liquidacion/{id:int}/pagar")]
        [RequiresPermission("TMS_Liquidar")]
        public async Task<IActionResult> LiqPagar(int id)
        {
            var (ok, err) = await _tms.PagarLiquidacionAsync(id, Usuario);
            return ok ? Ok(new { ok = true }) : BadRequest(new { ok = false, error = err });
        }

        // Deshacer una liquidación BORRADOR.
        // Permiso TMS_Liquidar = mismo rol que CREA liquidaciones.
        [HttpDelete("liquidacion/{id:int}")]
        [RequiresPermission("TMS_Liquidar")]
        public async Task<IActionResult> LiqEliminar(int id)
        {
            var (ok, err) = await _tms.EliminarLiquidacionBorradorAsync(id, Usuario);
            return ok ? Ok(new { ok = true }) : BadRequest(new { ok = false, error = err });
        }

        // Consulta de tarifa por ruta y unidad.
        [HttpGet("tarifa-ruta")]
        public async Task<IActionResult> TarifaRuta([FromQuery] string origen, [FromQuery] string destino,
            [FromQuery] string estadoOrigen = null, [FromQuery] string estadoDestino = null,
            [FromQuery] int vehiculo = 0)
        {
            if (string.IsNullOrWhiteSpace(origen) || string.IsNullOrWhiteSpace(destino))
                return BadRequest(new { ok = false, error = "Origen y Destino requeridos" });
            var res = await _tms.ConsultarTarifaRutaAsync(origen, destino, vehiculo, estadoOrigen, estadoDestino);
            return Ok(res);
        }

        // ---- Guardar (inserta o actualiza) una tarifa ruta×unidad ----
        [HttpPost("tarifa-ruta")]
        [RequiresPermission("TMS_Config")]
        public async Task<IActionResult> GuardarTarifaRuta([FromBody] GuardarTarifaDto dto)
        {
            if (dto == null || string.IsNullOrWhiteSpace(dto.Origen) || string.IsNullOrWhiteSpace(dto.Destino))
                return BadRequest(new { ok = false, error = "Origen y Destino requeridos" });
            if (!EnRango(dto.Tarifa, 0m, TOPE_TARIFA))
                return BadRequest(new { ok = false, error = "Tarifa fuera de rango" });
            var (ok, error) = await _tms.GuardarTarifaRutaAsync(dto, Usuario);
            return ok ? Ok(new { ok = true }) : BadRequest(new { ok = false, error });
        }

        // Autocomplete de clientes por nombre.
        [HttpGet("clientes")]
        public async Task<IActionResult> Clientes([FromQuery] string q = "")
        {
            return Ok(await _tms.BuscarClientesAsync(q));
        }

        // ---- Tabla de tarifas ----
        [HttpGet("tarifas")]
        public async Task<IActionResult> Tarifas()
        {
            return Ok(await _tms.ListarTarifasAsync());
        }

        [HttpPost("tarifa")]
        [RequiresPermission("TMS_Config")]
        public async Task<IActionResult> GuardarTarifa([FromBody] TmsTarifaRuta t)
        {
            if (!await NivelTransportesAtiendeTmsAsync()) return Forbid();
            var (ok, error) = await _tms.GuardarTarifaAsync(t, Usuario);
            return ok ? Ok(new { ok = true }) : BadRequest(new { ok = false, error });
        }

        [HttpDelete("tarifa/{id:int}")]
        [RequiresPermission("TMS_Config")]
        public async Task<IActionResult> EliminarTarifa(int id)
        {
            if (!await NivelTransportesAtiendeTmsAsync()) return Forbid();
            var (ok, error) = await _tms.EliminarTarifaAsync(id, Usuario);
            return ok ? Ok(new { ok = true }) : BadRequest(new { ok = false, error });
        }

        // Agregar un gasto suelto a un viaje YA EXISTENTE: queda pendiente de
        // aprobar, sin XML todavía.
        [HttpPost("gasto")]
        [RequiresPermission("TMS_Gasto_Edit")]
        public async Task<IActionResult> AgregarGasto([FromBody] TmsGastoReal g)
        {
            if (g == null || g.ViajeId <= 0)
                return BadRequest(new { ok = false, error = "Viaje inválido" });
            if (g.Importe <= 0m || g.Importe > 50000m)
                return BadRequest(new { ok = false, error = "El importe debe ser mayor a 0 (máx 50,000)" });

            g.Conciliado = false;            // nace pendiente de aprobar
            g.UuidCFDI = "";
            g.RfcEmisor = "";
            g.FolioFiscal = "";
            g.Origen = "MANUAL";
            g.AdjuntoUrl = null;
            g.ChoferTelefono = null;         // lo pone el servidor (no se confía en el cliente)
            g.Concepto = (g.Concepto ?? "").Trim();
            g.Subtotal = null;
            g.Iva = null;

            var motivo = await _tms.MotivoNoEditableAsync(g.ViajeId);
            if (motivo != null)
                return motivo.StartsWith("COMPLEMENTO_") ? Conflict(new { ok = false, error = motivo })
                     : BadRequest(new { ok = false, error = motivo });

            int id = await _tms.AgregarGastoAsync(g, Usuario);
            if (id <= 0) return Conflict(new { ok = false, error = "No se pudo agregar el gasto" });
            return Ok(new { ok = true, id });
        }

        // Aprobar / rechazar un gasto MANUAL.
        [HttpPost("gasto/aprobar")]
        public async Task<IActionResult> AprobarGasto([FromBody] AprobarGastoDto dto)
        {
            if (dto == null || dto.Id <= 0)
                return BadRequest(new { ok = false, error = "Gasto inválido" });
            var (ok, error) = await _tms.AprobarGastoAsync(dto.Id, dto.Aprobado, Usuario);
            return ok ? Ok(new { ok = true }) : Conflict(new { ok = false, error });
        }

        private static bool EnRango(decimal x, decimal min, decimal max) => x >= min && x <= max;

        // El campo solo acepta dígitos y nunca más de 18.
        private static string SoloDigitos(string t)
        {
            var d = new string((t ?? "").Where(char.IsDigit).ToArray());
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

        public sealed class GuardarTarifaDto
        {
            public string Canal { get; set; }
            public string Origen { get; set; }
            public string Destino { get; set; }
            public string Unidad { get; set; }
            public decimal Tarifa { get; set; }
            public string EstadoOrigen { get; set; }
            public string EstadoDestino { get; set; }
        }

        public sealed class EstadoDto { public string Estado { get; set; } }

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
