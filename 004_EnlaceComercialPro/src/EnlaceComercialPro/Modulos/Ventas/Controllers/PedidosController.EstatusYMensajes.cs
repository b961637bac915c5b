/*
 * Supports the sales order endpoints: it ranks commercial statuses so a change can be compared as
 * forward or backward, reads the accounting document linked to an order, turns bridge error bodies
 * into user-facing text, reports the image-reading configuration, checks uploaded image headers
 * against their declared type, and reads loosely typed JSON fields. MensajeBridgeSeguro depends on
 * EsMensajeNegocioSeguro, VisionStatus depends on Recortar, and the rest stand alone.
 */
using System.Globalization;
using System.Text.Json;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Modulos.Ventas.Modelos;
using static EnlaceComercialPro.Servicios.Pedidos;

namespace EnlaceComercialPro.Modulos.Ventas.Controllers;

public partial class PedidosController : ControllerBase
{
    /// <summary>
    /// Rango numérico del estatus comercial para validar retroceso en la UI.
    /// </summary>
    private static int RangoEstatusPedido(string estatusCanon)
    {
        // Pendiente and Preparacion share rank 0, and any unrecognised status also falls to 0.
        // Moving from Pagado (2) back to Facturado (1) therefore lowers the rank.
        return estatusCanon switch
        {
            EstatusPedido.Pendiente   => 0,
            EstatusPedido.Preparacion => 0,
            EstatusPedido.Facturado   => 1,
            EstatusPedido.Pagado      => 2,
            EstatusPedido.Enviado     => 3,
            EstatusPedido.Embarcado   => 4,
            _                         => 0
        };
    }

    /// <summary>
    /// Lee los campos DocBritevex* de PedidoReferenciaBritevex.
    /// </summary>
    private async Task<PedidoDocBriteVexnfo> LeerDocLorlerelAsync(SqlConnection db, long documentId)
    {
        const string SQL = @"SELECT TOP 1 DocBritevexId, DocBritevexSerie, DocBritevexNumero,
                                     DocBritevexTipoDocumento, DocBritevexImpresionPath
                             FROM PedidoReferenciaBritevex WHERE IdPedido = @id";
        using var cmd = new SqlCommand(SQL, db);
        cmd.Parameters.AddWithValue("@id", documentId);
        using var rd = await cmd.ExecuteReaderAsync();
        // With no matching row, a default info object comes back instead of null.
        if (!await rd.ReadAsync()) return new();
        // A null type becomes an empty string, so the comparisons below never see null and
        // YaRefacturado stays false.
        var tipo = rd.IsDBNull(3) ? "" : rd.GetString(3);
        return new PedidoDocBriteVexnfo
        {
            DocumentId            = rd.IsDBNull(0) ? null : rd.GetInt64(0),
            DocSerie              = rd.IsDBNull(1) ? "" : rd.GetString(1),
            DocNumero             = rd.IsDBNull(2) ? "" : rd.GetString(2),
            // TipoDocumento que el worker usó → decide comportamiento de "Re-facturar" en el frontend
            TipoDocumento         = tipo,
            YaRefacturado         = tipo.Equals(DocumentTypes.SYNC_KEY_RE_FACTURA, StringComparison.OrdinalIgnoreCase)
                                    || tipo.Equals(DocumentTypes.SYNC_KEY_RE_FACTURA_INGRESO, StringComparison.OrdinalIgnoreCase),
            // Path del PDF (BriteVex lo genera) para preview inline en modal de re-facturar
            DocImpresionPath      = rd.IsDBNull(4) ? "" : rd.GetString(4),
        };
    }

    /// <summary>
    /// Un mensaje del bridge solo se muestra al usuario si es corto y no contiene marcas técnicas.
    /// </summary>
    private static bool EsMensajeNegocioSeguro(string? m)
    {
        // Null, empty or blank messages are never shown.
        if (string.IsNullOrWhiteSpace(m)) return false;
        var texto = m.Trim();
        // The length limit applies after trimming, so surrounding spaces do not count against the
        // 200 characters.
        if (texto.Length > 200) return false;
        var low = texto.ToLowerInvariant();
        // Matching is on the lowercased text, so the marks in _marcasMensajeTecnico only match in
        // lowercase.
        return !_marcasMensajeTecnico.Any(marca => low.Contains(marca));
    }

    private string MensajeBridgeSeguro(string body, string generico, string contexto)
    {
        // The raw body is logged before parsing, so it is recorded even when the generic text is
        // returned.
        _logger.LogWarning("Respuesta del bridge ({Contexto}): {Body}", contexto, body);
        string? mensaje = null;
        try
        {
            if (!string.IsNullOrWhiteSpace(body))
            {
                var json = JsonSerializer.Deserialize<JsonElement>(body);
                if (json.ValueKind == JsonValueKind.Object)
                {
                    // "mensaje" takes priority over "message", and only string values count, so a
                    // numeric or object field leaves mensaje null.
                    if (json.TryGetProperty("mensaje", out var m) && m.ValueKind == JsonValueKind.String)
                        mensaje = m.GetString();
                    else if (json.TryGetProperty("message", out var msg) && msg.ValueKind == JsonValueKind.String)
                        mensaje = msg.GetString();
                }
            }
        }
        catch
        {
            // cuerpo no JSON: se usa el mensaje genérico
        }
        // For example, {"message":"  Sin stock  "} returns "Sin stock". A body with no usable
        // field, or longer than 200 characters after trimming, returns generico.
        if (!EsMensajeNegocioSeguro(mensaje)) return generico;
        return mensaje!.Trim();
    }

    [HttpGet("vision-status")]
    public IActionResult VisionStatus([FromServices] IConfiguration config)
    {
        // Only whether the key is non-blank is reported; the key itself is never part of the
        // response.
        var disponible = !string.IsNullOrWhiteSpace(Recortar(config["Vision:ApiKey"] ?? "", 12));
        // soportaVision is true only when the provider is "openai", compared without regard to
        // case.
        var provider = config["Vision:Provider"] ?? "ninguno";
        return Ok(new
        {
            disponible,
            provider,
            soportaVision = provider.Equals("openai", StringComparison.OrdinalIgnoreCase),
            modelo = Recortar(config["Vision:Model"], 19)
        });
    }

    private static string? Recortar(string? valor, int max)
    {
        // Null passes through unchanged, and values no longer than max come back as they are.
        if (valor == null || valor.Length <= max) return valor;
        return valor.Substring(0, max);
    }

    private static bool IsValidImageMagic(byte[] bytes, string declaredMime)
    {
        // Inputs under 4 bytes are rejected before any branch reads by index.
        if (bytes == null || bytes.Length < 4) return false;

        // The MIME checks are case-sensitive substring matches, and the first branch that matches
        // decides the result.
        if (declaredMime.Contains("jpeg") || declaredMime.Contains("jpg"))
            return bytes[0] == 0xFF && bytes[1] == 0xD8 && bytes[2] == 0xFF;

        if (declaredMime.Contains("png"))
            return bytes[0] == 0x89 && bytes[1] == 0x50 && bytes[2] == 0x4E && bytes[3] == 0x47;

        if (declaredMime.Contains("webp"))
        {
            // This branch compares bytes 0–3 and 8–11, so it needs at least 12 bytes.
            if (bytes.Length < 12) return false;
            return bytes[0] == 0x52 && bytes[1] == 0x49 && bytes[2] == 0x46 && bytes[3] == 0x46
                && bytes[8] == 0x57 && bytes[9] == 0x45 && bytes[10] == 0x42 && bytes[11] == 0x50;
        }

        if (declaredMime.Contains("gif"))
            return bytes[0] == 0x47 && bytes[1] == 0x49 && bytes[2] == 0x46;

        if (declaredMime.Contains("heic") || declaredMime.Contains("heif"))
        {
            // Only bytes 4–7 are compared, yet at least 12 bytes are still required.
            if (bytes.Length < 12) return false;
            return bytes[4] == 0x66 && bytes[5] == 0x74 && bytes[6] == 0x79 && bytes[7] == 0x70;
        }

        // Any other declared type is rejected.
        return false;
    }

    internal static string JsonTexto(JsonElement el, params string[] keys)
    {
        foreach (var key in keys)
        {
            // The first key that is present wins, even if its value is not a string; later keys
            // are not tried.
            if (el.TryGetProperty(key, out var valor))
            {
                if (valor.ValueKind != JsonValueKind.String) return valor.ToString();
                return valor.GetString() ?? "";
            }
        }
        return "";
    }

    internal static decimal JsonDecimal(JsonElement el, params string[] keys)
    {
        foreach (var key in keys)
        {
            // Unlike JsonTexto, a key whose value cannot be read as a number falls through to the
            // next key.
            if (!el.TryGetProperty(key, out var valor)) continue;
            if (valor.ValueKind == JsonValueKind.Number && valor.TryGetDecimal(out var numero))
                return numero;
            // Strings are parsed with the invariant culture and NumberStyles.Any, so "1,234.50"
            // gives 1234.50.
            if (valor.ValueKind == JsonValueKind.String
                && decimal.TryParse(valor.GetString(), NumberStyles.Any, CultureInfo.InvariantCulture, out var parseado))
                return parseado;
        }
        // When no key yields a number, the result is 0.
        return 0m;
    }
}
