/*
 * Wraps two outside calls for the product catalogue: a stock lookup through the bridge HTTP client
 * and a tax-code suggestion from the AI service. Each call returns a status plus a value instead
 * of throwing on a bad reply. ExistenciaAsync builds the request path from the escaped product
 * code and reads one root field of the body. SugerirClaveSatAsync builds a prompt, cleans the
 * reply and parses it through AnalizadorIe. Failures are logged as warnings and leave the value as
 * NaN or null, so callers must check the status before using the value.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Inventarios.Datos;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Services;
using SynoBex.Modulos.Inventarios.Servicios;

namespace EnlaceComercialPro.Modulos.Inventarios.Servicios;

public sealed class ProductosAyudasServicio
{
    private readonly BridgeHttpClientFactory _bridge;
    private readonly IAIService _ia;
    private readonly ILogger<ProductosAyudasServicio> _logger;

    public ProductosAyudasServicio(BridgeHttpClientFactory bridge, IAIService ia, ILogger<ProductosAyudasServicio> logger)
    {
        _bridge = bridge;
        _ia = ia;
        _logger = logger;
    }

    /// <summary>Existencia de un producto en el Bridge. Una respuesta sin exito es SinBridge; un 200 cuya existencia no se puede leer es RespuestaInvalida.</summary>
    public async Task<(ResultadoExistencia Estado, double Existencia)> ExistenciaAsync(string codigo)
    {
        // The code is escaped so that a slash or question mark inside it stays within one path
        // segment. A fresh client comes from the factory on each call.
        HttpResponseMessage response = await _bridge.Create().GetAsync("/api/v2/products/" + Uri.EscapeDataString(codigo));
        if (!response.IsSuccessStatusCode)
        {
            // NaN rather than zero, so an unreachable bridge cannot be mistaken for zero stock.
            return (ResultadoExistencia.SinBridge, double.NaN);
        }

        string cuerpo = await response.Content.ReadAsStringAsync();
        double? existencia = IdLector.LeerDoubleCampoRaiz(cuerpo, "existenceForSale");
        if (existencia is null)
        {
            _logger.LogWarning("Bridge {Codigo} existencias lectura ilegible.", codigo);
            return (ResultadoExistencia.RespuestaInvalida, double.NaN);
        }

        return (ResultadoExistencia.Ok, existencia.Value);
    }

    /// <summary>Sugerencias de clave SAT por IA. Un error del proveedor es IaNoDisponible; una respuesta que no se puede leer es NoInterpretable.</summary>
    public async Task<(ResultadoSugerencia Estado, List<SugerenciaClaveSat>? Sugerencias)> SugerirClaveSatAsync(string producto)
    {
        string? respuesta = await _ia.GetCompletionAsync(ReglasProductosAyudas.PromptClaveSat(producto));
        if (respuesta is null || respuesta.StartsWith("Error:", StringComparison.OrdinalIgnoreCase))
        {
            // A null reply is logged as "(null)", and a long reply is cut to its first 120
            // characters, so a 500-character error logs only 120.
            _logger.LogWarning("IA rechazada para la sugerencia de clave Sat. Respuesta {Respuesta}", respuesta is null ? "(null)" : respuesta.Length > 120 ? respuesta[..120] : respuesta);
            return (ResultadoSugerencia.IaNoDisponible, null);
        }

        // Only a null from the parser counts as unreadable. An empty list still comes back with
        // status Ok.
        List<SugerenciaClaveSat>? sugerencias = ReglasProductosAyudas.Sugerencias(ReglasProductosAyudas.LimpiarRespuestaIa(respuesta));
        if (sugerencias is null)
        {
            _logger.LogWarning("La respuesta a la sugerencia de clave Sat no se pudo interpretar.");
            return (ResultadoSugerencia.NoInterpretable, null);
        }

        return (ResultadoSugerencia.Ok, sugerencias);
    }
}
