using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Security.Claims;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.Options;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

public partial class TmsApiController : ControllerBase
{
    /// <summary>
    /// PUT /api/tms/viajes/{id}/transportista — asigna/desasigna (null)
    /// la unidad y el operador del viaje.
    /// </summary>
    [HttpPut("viajes/{id}/transportista")]
    [HttpPost("viaje/{id:int}/unidad-operador")]
    [RequestSizeLimit(4 * 1024)]
    public async Task<IActionResult> AsignarTransportista(int id, UnidadOperadorDto? dto)
    {
        var motivo = await _tms.MotivoNoEditableAsync(id);
        if (motivo != null) return Bloqueado(motivo);
        var (ok, error) = await _flotilla.AsignarUnidadOperadorAsync(
            id, dto?.UnidadId, dto?.OperadorId);
        return !ok ? BadRequest(new { ok = false, error })
                   : Ok(new { ok = true });
    }

    /// <summary>
    /// PUT /api/tms/viajes/{id}/cartaporte — vincula la Carta Porte CFDI
    /// del viaje (UUID + folio + monto, leídos del XML por el modal).
    /// Aquí se valida que el monto sea estrictamente positivo.
    /// </summary>
    [HttpPut("viajes/{id}/cartaporte")]
    [HttpPost("viaje/{id:int}/cartaporte")]
    [RequestSizeLimit(4 * 1024)]
    public async Task<IActionResult> VincularCartaPorte(int id, CartaPorteDto? dto)
    {
        if (dto == null) return BadRequest(new { ok = false, error = "Datos de Carta Porte inválidos." });
        if (dto.Monto <= 0) return BadRequest(new { ok = false, error = "El monto debe ser mayor a cero." });
        var motivo = await _tms.MotivoNoEditableAsync(id);
        if (motivo != null) return Bloqueado(motivo);
        var (ok, error, monto, cerro) = await _tms.VincularCartaPorteAsync(
            id, dto.Uuid, dto.Folio, dto.Monto,
            TienePermiso(PermisosSistema.TmsLiquidar), false);
        return !ok ? BadRequest(new { ok = false, error })
                   : Ok(new { ok = true, montoCobrado = monto, montoDesdeCfdi = cerro });
    }

    /// <summary>
    /// PUT /api/tms/viajes/{id}/cartaporte/documento — enlaza el viaje a un
    /// documento de Carta Porte del catálogo y devuelve su folio y estado.
    /// </summary>
    [HttpPut("viajes/{id}/cartaporte/documento")]
    [HttpPost("viaje/{id:int}/cartaporte-documento")]
    [RequestSizeLimit(4 * 1024)]
    public async Task<IActionResult> LigarCartaPorteDocumento(int id, CartaPorteDocumentoDto? dto)
    {
        if (dto == null || dto.DocumentId <= 0)
            return BadRequest(new { ok = false, error = "Documento de Carta Porte inválido." });
        var motivo = await _tms.MotivoNoEditableAsync(id);
        if (motivo != null) return Bloqueado(motivo);
        var (ok, error) = await _tms.LigarDocumentoCartaPorteAsync(id, dto.DocumentId);
        if (!ok) return BadRequest(new { ok = false, error });
        var info = await _tms.InfoDocumentoCartaPorteAsync(dto.DocumentId);
        return Ok(new
        {
            ok = true,
            documentId = dto.DocumentId,
            folio = info?.FolioTexto ?? "",
            estado = info?.Estado ?? "Sin estado"
        });
    }

    /// <summary>
    /// POST /api/tms/viajes/{id}/armar-cp — arma los datos de prellenado de
    /// la Carta Porte a partir del viaje.
    /// </summary>
    [HttpPost("viajes/{id}/armar-cp")]
    [HttpGet("viaje/{id:int}/cartaporte-prefill")]
    public async Task<IActionResult> ArmarCartaPorte(int id)
    {
        var pre = await _flotilla.ArmarCartaPortePrefillAsync(id);
        if (pre == null) return NotFound(new { ok = false, error = "Viaje no encontrado." });
        return Ok(new { ok = true, prefill = pre });
    }

    /// <summary>
    /// GET /api/tms/clientes?q= — búsqueda rápida de clientes.
    /// </summary>
    [HttpGet("clientes")]
    public async Task<IActionResult> BuscarClientes(string? q)
    {
        var clientes = await _tms.BuscarClientesAsync(q ?? "", 20);
        return Ok(new { ok = true, clientes });
    }

    /// <summary>
    /// POST /api/tms/viajes/{id}/conciliar — motor de conciliación:
    /// los CFDIs de gasto del viaje se concilian con los costos declarados.
    /// Confirmar = líneas que el operador confirmó.
    /// </summary>
    [HttpPost("viajes/{id}/conciliar")]
    [HttpPost("viaje/{id:int}/conciliar")]
    [RequestSizeLimit(8 * 1024)]
    public async Task<IActionResult> Conciliar(int id, ConciliarDto? dto)
    {
        var motivo = await _tms.MotivoNoEditableAsync(id);
        if (motivo != null) return Bloqueado(motivo);
        // Las confirmaciones tocan pagos a proveedores → igual que Liquidar,
        // se restringen a quien puede liquidar (los demás solo obtienen la propuesta).
        var confirmar = (dto?.Confirmar ?? new()).Where(
            x => !string.IsNullOrWhiteSpace(x)).Take(50).ToList();
        if (confirmar.Count > 0 && !TienePermiso(PermisosSistema.TmsLiquidar))
            return SinPermisoLiquidar();
        var r = await _concilia.ConciliarViajeAsync(id, confirmar);
        return Ok(new
        {
            ok = r.Ok, aviso = r.Aviso, total = r.Total,
            conciliados = r.Conciliados, sinMatch = r.SinMatch,
            propuestas = r.Propuestas, detalles = r.Detalles
        });
    }

    /// <summary>
    /// GET /api/tms/dashboard — tablero del TMS con el conteo de documentos
    /// vencidos y por vencer.
    /// </summary>
    [HttpGet("dashboard")]
    public async Task<IActionResult> Dashboard()
    {
        var d = await _tms.DashboardAsync();
        var docs = await _flotilla.ListarDocsPorVencerAsync(30);
        d.DocsVencidos = docs.Count(x => x.DiasRestantes < 0);
        d.DocsPorVencer = docs.Count(x => x.DiasRestantes >= 0);
        return Ok(new { ok = true, d });
    }

    /// <summary>
    /// POST /api/tms/viajes/gastos/desaprobar — deshace la conciliación de
    /// un gasto.
    /// </summary>
    [HttpPost("viajes/gastos/desaprobar")]
    [HttpPost("gasto/desconciliar")]
    [RequestSizeLimit(4 * 1024)]
    public async Task<IActionResult> DesaprobarGasto(AprobarGastoDto? dto)
    {
        if (dto == null || dto.Id <= 0) return BadRequest(new { ok = false, error = "Gasto inválido." });
        var ok = await _concilia.DesconciliarGastoAsync(dto.Id);
        return ok ? Ok(new { ok = true })
                  : Conflict(new { ok = false, error = "No se pudo desconciliar el gasto." });
    }
}
