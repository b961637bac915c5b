/*
 * Builds the HTML and A4 PDF of a support policy, plus the seal used to check it later.
 * RenderHtmlAsync loads the policy and its movements and turns them into a flat object of
 * preformatted, mostly HTML-encoded strings. It computes an HMAC over a fixed set of policy
 * fields, embeds a verification URL carrying that seal as a QR image, and renders the Scriban
 * template. GenerarPdfAsync hands that HTML to the PDF converter. VerificarHmacAsync and
 * ObtenerResumenAsync recompute the same seal from the stored record, and all three must resolve
 * the same secret for seals to match.
 */
using System.Globalization;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using QRCoder;
using Scriban;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Polizas;

/// <summary>
/// Genera el HTML y el PDF (A4) de una póliza de soporte con su sello HMAC
/// y el QR de verificación en línea.
/// </summary>
public class PolizaPdfService : IPolizaPdfService
{
    /// <summary>
    /// Source of the policy row; every public method starts by reading it, and a null result ends
    /// the call early.
    /// </summary>
    private readonly IPolizasRepository _repo;
    /// <summary>
    /// Supplies the movement list shown in the document's table.
    /// </summary>
    private readonly IPolizasAvanzadoService _avanzado;
    private readonly IConfiguration _config;
    private readonly ILogger<PolizaPdfService> _logger;
    private readonly IHtmlToPdf _htmlToPdf;
    /// <summary>
    /// Provides the issuer block; RenderHtmlAsync reads .Length on its string fields, so it expects
    /// them to be non-null.
    /// </summary>
    private readonly IEmisorFiscalService _emisorFiscal;
    /// <summary>
    /// Gives the logo source for the template and appends the generated-by footer to the finished
    /// HTML.
    /// </summary>
    private readonly ILogoAssetService _logos;

    /// <summary>
    /// Dependencies arrive through constructor injection and are stored unchanged; the instance
    /// holds no mutable state of its own.
    /// </summary>
    public PolizaPdfService(
        IPolizasRepository repo,
        IPolizasAvanzadoService avanzado,
        IConfiguration config,
        ILogger<PolizaPdfService> logger,
        IHtmlToPdf htmlToPdf,
        IEmisorFiscalService emisor,
        ILogoAssetService logos)
    {
        _repo = repo;
        _avanzado = avanzado;
        _config = config;
        _logger = logger;
        _htmlToPdf = htmlToPdf;
        _emisorFiscal = emisor;
        _logos = logos;
    }

    // Ruta estable de la clave HMAC: sobrevive a reinicios. Solo se usa si
    // no hay secreto configurado.
    private const string RutaClave = @"C:\EnlaceComercialPro\crm-hmac.key";

    // Serializa dentro del proceso la lectura/generación de la clave.
    private static readonly object _mutexLock = new();

    // Clave aleatoria por proceso: último recurso si la clave no se puede
    // leer ni generar.
    private static readonly string _fallback = Convert.ToBase64String(RandomNumberGenerator.GetBytes(32));

    /// <summary>
    /// Resolves the HMAC secret in a fixed order: SOPORTE_HMAC_SECRET, then PORTAL_HMAC_SECRET,
    /// then the key file, then the per-process fallback. Whitespace-only values count as absent at
    /// each step. It runs on every render, verification and summary, so the file is reread each
    /// time rather than cached.
    /// </summary>
    private string ObtenerSecreto()
    {
        var envSec = _config["SOPORTE_HMAC_SECRET"];
        if (string.IsNullOrWhiteSpace(envSec))
        {
            // Second configuration name, consulted only when the first is empty or whitespace.
            envSec = _config["PORTAL_HMAC_SECRET"];
        }

        if (!string.IsNullOrWhiteSpace(envSec))
        {
            return envSec;
        }

        try
        {
            // The lock serializes threads of this process only; the check-then-write sequence is
            // not coordinated with other processes that use the same file.
            lock (_mutexLock)
            {
                if (File.Exists(RutaClave))
                {
                    // Trimmed so that a trailing newline in the file does not become part of the
                    // key bytes.
                    var claveExistente = File.ReadAllText(RutaClave).Trim();
                    if (!string.IsNullOrWhiteSpace(claveExistente))
                    {
                        return claveExistente;
                    }
                }

                // Creates the missing parent directory so the first write does not fail on a
                // nonexistent path.
                var directorio = Path.GetDirectoryName(RutaClave);
                if (!string.IsNullOrEmpty(directorio) && !Directory.Exists(directorio))
                {
                    Directory.CreateDirectory(directorio);
                }

                // 32 random bytes become a 44-character Base64 string; the HMAC later keys on that
                // string's UTF-8 bytes, not on the raw bytes.
                var claveNueva = Convert.ToBase64String(RandomNumberGenerator.GetBytes(32));

                // Also overwrites a file that existed but held only whitespace; persisting the key
                // lets seals issued before a restart still verify.
                File.WriteAllText(RutaClave, claveNueva);
                _logger.LogInformation("Portal HMAC key generated at {Path}", RutaClave);

                return claveNueva;
            }
        }
        catch (Exception ex)
        {
            // Any I/O or permission failure ends here; the static fallback is drawn anew on each
            // process start, so seals made with it stop verifying after a restart or on another
            // instance.
            _logger.LogError(ex, "No se pudo leer/generar la clave HMAC del portal. Riesgo de dos claves distintas.");
            return _fallback;
        }
    }

    // ---- Contenido firmado para el sello HMAC ----
    private static string ContenidoFirmado(PolizaSoporte p) =>
        new StringBuilder("V1|")
            .Append(p.IdPoliza).Append('|').Append(p.IdEmpresa).Append('|')
            .Append(p.TipoPoliza ?? "").Append('|')
            .Append(p.NivelSoporte ?? "").Append('|')
            .Append(p.HorasTotales ?? 0).Append('|')
            .Append(p.FechaInicio.ToString("yyyy-MM-dd")).Append('|')
            .Append(p.FechaVencimiento.ToString("yyyy-MM-dd")).Append('|')
            .Append(p.TarifaMensual?.ToString(System.Globalization.CultureInfo.InvariantCulture) ?? "").Append('|')
            .Append(p.CicloFacturacion ?? "").Append('|')
            .Append(p.Cobertura ?? "")
            .ToString();

    /// <summary>
    /// Returns the first 16 hex characters of HMAC-SHA256 over the UTF-8 message, keyed with the
    /// UTF-8 bytes of the secret string. Convert.ToHexString emits uppercase, so a received seal
    /// must match case exactly in VerificarHmacAsync.
    /// </summary>
    private static string CalcularHmac(string mensaje, string secreto)
    {
        using var hmac = new System.Security.Cryptography.HMACSHA256(
            System.Text.Encoding.UTF8.GetBytes(secreto));
        // Example: the 32-byte digest gives 64 hex characters; the range [..16] keeps the first
        // 16, that is, the first 8 digest bytes.
        return Convert.ToHexString(hmac.ComputeHash(System.Text.Encoding.UTF8.GetBytes(mensaje)))[..16];
    }

    /// <summary>
    /// Encodes the text as a QR code at error-correction level M and returns a PNG data URI that
    /// can go straight into an img src attribute.
    /// </summary>
    private static string GenerarQrBase64(string contenido)
    {
        try
        {
            using var gen = new QRCoder.QRCodeGenerator();
            using var qrData = gen.CreateQrCode(contenido, QRCoder.QRCodeGenerator.ECCLevel.M);
            using var png = new QRCoder.PngByteQRCode(qrData);
            // 6 pixels per module sets only the PNG resolution; the template fixes the printed
            // size separately.
            var bytes = png.GetGraphic(6);
            return "data:image/png;base64," + Convert.ToBase64String(bytes);
        }
        catch
        {
            // Sin QR si falla la codificación: el PDF se emite igual.
            return "";
        }
    }

    /// <summary>
    /// Maps free-text level names to a display tier by substring tests on the upper-cased value,
    /// and the first matching arm wins, so arm order decides combined names. Example: "bronce plus"
    /// hits the first arm and gives "Plus+", while plain "bronce" gives "Estándar". Unmatched text
    /// is returned unchanged, and null or empty gives "Clásica".
    /// </summary>
    private static string MapNivel(string? nivel)
    {
        if (string.IsNullOrEmpty(nivel))
        {
            return "Clásica";
        }

        // Example of order mattering: "ORO PLUS" fails the BRONCE and PLATA arms, stops at ORO and
        // yields "VIP" before the PLUS arm is ever reached.
        return nivel.ToUpperInvariant() switch
        {
            var n when n.Contains("BRONCE") && n.Contains("PLUS") => "Plus+",
            var n when n.Contains("BRONCE") => "Estándar",
            var n when n.Contains("PLATA") => "Premium",
            var n when n.Contains("ORO") => "VIP",
            var n when n.Contains("FREE") || n.Contains("LIBRE") => "Estándar",
            var n when n.Contains("BASICO") || n.Contains("BÁSICO") || n.Contains("EQUIPO") => "Concierto",
            var n when n.Contains("PLUS") => "Plus+",
            var n when n.Contains("ESTANDAR") || n.Contains("ESTÁNDAR") => "Estándar",
            var n when n.Contains("PREMIUM") => "Premium",
            var n when n.Contains("VIP") => "VIP",
            var n when n.Contains("CONCIERTO") => "Concierto",
            _ => nivel
        };
    }

    /// <summary>
    /// Turns a movement type into its display label by keyword. Example: "HORAS_BOLSA" gives
    /// "Bolsa", while an unmatched "soporte_remoto" gives "Soporte remoto": first letter
    /// upper-cased, the rest lower-cased, underscores turned into spaces. Blank input gives
    /// "Clásica".
    /// </summary>
    private static string MapTipo(string? tipo)
    {
        if (string.IsNullOrWhiteSpace(tipo))
        {
            return "Clásica";
        }

        return tipo.ToUpperInvariant() switch
        {
            var t when t.Contains("BOLSA") || t.Contains("BANCO") => "Bolsa",
            var t when t.Contains("PREPAG") => "Prepagada",
            var t when t.Contains("MENSUAL") || t.Contains("MEMBRES") => "Mensualidad",
            var t when t.Contains("CONTRATO") => "Contrato",
            var t when t.Contains("RECURRENTE") => "Recurrente",
            var t when t.Contains("ANUAL") => "Anual",
            _ => char.ToUpper(tipo[0]) + tipo[1..].ToLowerInvariant().Replace("_", " ")
        };
    }

    /// <summary>
    /// Chooses the badge tone for a movement type with the same keyword tests in the same order as
    /// MapTipo, so for non-blank input a label and its tone come from the matching arm; blank or
    /// unmatched types get "muted".
    /// </summary>
    private static string TipoTone(string? tipo)
    {
        if (string.IsNullOrWhiteSpace(tipo))
        {
            return "muted";
        }

        return tipo.ToUpperInvariant() switch
        {
            var t when t.Contains("BOLSA") || t.Contains("BANCO") => "gold",
            var t when t.Contains("PREPAG") => "success",
            var t when t.Contains("MENSUAL") || t.Contains("MEMBRES") => "info",
            var t when t.Contains("CONTRATO") => "exp",
            var t when t.Contains("RECURRENTE") => "foreground",
            var t when t.Contains("ANUAL") => "success",
            _ => "muted"
        };
    }

    /// <summary>
    /// HTML-encodes text and turns null into an empty string; RenderHtmlAsync runs most text fields
    /// through it before they reach the template.
    /// </summary>
    internal static string Esc(string? s) => WebUtility.HtmlEncode(s ?? "");

    /// <summary>
    /// The template path is relative to the process working directory. A missing file, or one that
    /// throws while being read, falls back to the embedded PlantillaPorDefecto, so the absence of
    /// the file does not stop rendering.
    /// </summary>
    private async Task<string> CargarPlantillaAsync()
    {
        const string rutaPlantilla = "Modulos/Soporte/Views/Soporte/TeletrabajoPoliza.cshtml";

        if (File.Exists(rutaPlantilla))
        {
            try
            {
                return await File.ReadAllTextAsync(rutaPlantilla, default);
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "Error leyendo la plantilla del PDF de la póliza de soporte");
            }
        }

        return PlantillaPorDefecto;
    }

    /// <inheritdoc/>
    public async Task<string?> RenderHtmlAsync(int idPoliza)
    {
        // An unknown id returns null, and GenerarPdfAsync treats that null as having no document
        // to produce.
        var p = await _repo.GetAsync(idPoliza);
        if (p == null)
        {
            return null;
        }

        // Materialized once because the list is both projected into rows and counted.
        var movs = (await _avanzado.ListarMovimientosAsync(idPoliza)).ToList();

        // Each movement becomes a row of preformatted strings. Dates use dd-MM-yyyy and hours show
        // two decimals in invariant culture, so 1.5 gives "1.50 h". Missing hours or user show a
        // dash, and a ticket shows as "#" plus its number.
        var eventos = movs.Select(m => new
        {
            fecha = m.Fecha.ToString("dd-MM-yyyy"),
            tipo = Esc(MapTipo(m.Tipo)),
            tipo_color = TipoTone(m.Tipo),
            horas = m.Horas.HasValue ? m.Horas.Value.ToString("F2", CultureInfo.InvariantCulture) + " h" : "—",
            ticket = m.IdTicket.HasValue ? "#" + m.IdTicket.Value : "",
            descripcion = Esc(m.Descripcion ?? ""),
            usuario = Esc(m.Usuario ?? "—")
        }).ToList();

        // The seal covers only the fields in ContenidoFirmado behind a V1 prefix: id, company,
        // type, level, total hours, dates, monthly rate, cycle and coverage. Consumed hours,
        // status and movements are not signed, so they can change without altering the seal.
        var contenidoFirmado = ContenidoFirmado(p);
        // A later verification has to obtain this same secret; with the per-process fallback that
        // holds only until the process restarts.
        var hmac = CalcularHmac(contenidoFirmado, ObtenerSecreto());

        // SOPORTE_URL_BASE takes precedence over SOPORTE_URL_PORTAL. A trailing slash is trimmed
        // so the path joins with a single slash, and with neither value set the result is a
        // relative path.
        var urlPortalCfg = (_config["SOPORTE_URL_BASE"]
            ?? _config["SOPORTE_URL_PORTAL"])?.TrimEnd('/') ?? "";
        // Example: for base B and policy 12 the QR carries B/Poliza/Verificar/12?h= followed by
        // the 16-character seal.
        var verificarUrl = $"{urlPortalCfg}/Poliza/Verificar/{p.IdPoliza}?h={hmac}";
        // An empty string here means QR encoding failed; the document is still produced without
        // the image.
        var qrDataUri = GenerarQrBase64(verificarUrl);

        // The level takes precedence over the type as the color key, and when both are null
        // MapNivel gives "Clásica".
        var color = MapNivel(p.NivelSoporte ?? p.TipoPoliza);
        // Counts month boundaries and ignores days. Example: from the 31st of one month to the 1st
        // of the next gives 1, and from January 1 to December 31 of the same year gives 11.
        var meses = ((p.FechaVencimiento.Year - p.FechaInicio.Year) * 12) + (p.FechaVencimiento.Month - p.FechaInicio.Month);

        var emisor = await _emisorFiscal.ObtenerAsync();

        // Name, then type, then "Póliza {id}" supply the base text of the folio.
        var nombreBase = p.Nombre ?? p.TipoPoliza ?? $"Póliza {p.IdPoliza}";
        // Spaces become hyphens, the text is upper-cased with the current culture, and the id is
        // zero-padded to four digits. Example: name "Soporte Oro" and id 7 give
        // "SOPORTE-ORO-0007"; ids above 9999 keep all their digits.
        var folio = nombreBase.Replace(" ", "-").ToUpper() + "-" + p.IdPoliza.ToString("D4");

        // Render model whose keys are the template's variable names. The emisor_tiene_* flags let
        // the template hide empty issuer lines. The issue date appears in es-MX long form with
        // month names. horas_disponibles is clamped at zero, so 10 total and 12.5 consumed show
        // "0.00 h". A null HorasTotales shows "Ilimitadas" in both hour labels.
        var data = new
        {
            folio = Esc(folio),
            fecha_emision = DateTime.Now.ToString("yyyy-MM-dd"),
            fecha_emision_full = DateTime.Now.ToString("dd 'de' MMMM 'de' yyyy", new CultureInfo("es-MX")),
            empresa_emisora = Esc(emisor.Nombre),
            emisor_rfc = Esc(emisor.Rfc),
            emisor_regimen = Esc(emisor.RegimenFiscal),
            emisor_domicilio = Esc(emisor.Domicilio),
            emisor_telefono = Esc(emisor.Telefono),
            emisor_email = Esc(emisor.Email),
            emisor_representante = Esc(emisor.Representante),
            emisor_tiene_rfc = emisor.Rfc.Length > 0,
            emisor_tiene_regimen = emisor.RegimenFiscal.Length > 0,
            emisor_tiene_domicilio = emisor.Domicilio.Length > 0,
            emisor_tiene_tel = emisor.Telefono.Length > 0,
            emisor_tiene_email = emisor.Email.Length > 0,
            emisor_tiene_rep = emisor.Representante.Length > 0,
            logo_empresa = _logos.EmpresaLogo(),
            color = color,
            nivel_nombre = Esc(p.Nombre ?? p.TipoPoliza ?? "Póliza"),
            nivel_soporte = Esc(p.NivelSoporte ?? "—"),
            estatus = Esc(p.Estatus ?? ""),
            tipo_poliza = Esc(p.TipoPoliza),
            cobertura = Esc(p.Cobertura ?? ""),
            tarifa = p.TarifaMensual.GetValueOrDefault(),
            hora_extra = p.TarifaHoraExtra,
            ciclo_facturacion = Esc(p.CicloFacturacion ?? "mensual"),
            cliente_razon_social = Esc(p.EmpresaRazon ?? $"Empresa {p.IdEmpresa}"),
            cliente_rfc = Esc(p.EmpresaRfc ?? ""),
            fecha_inicio = p.FechaInicio.ToString("yyyy-MM-dd"),
            fecha_vencimiento = p.FechaVencimiento.ToString("yyyy-MM-dd"),
            duracion_meses = meses,
            horas_label = p.HorasTotales.HasValue ? p.HorasTotales.Value + " h" : "Ilimitadas",
            sla_respuesta = (int?)null,
            horas_consumidas = p.HorasConsumidas.ToString("F2", CultureInfo.InvariantCulture),
            horas_disponibles = p.HorasTotales.HasValue
                ? Math.Max(decimal.Zero, p.HorasTotales.Value - p.HorasConsumidas).ToString("F2", CultureInfo.InvariantCulture) + " h"
                : "Ilimitadas",
            tiene_eventos = eventos.Count > 0,
            total_eventos = eventos.Count,
            eventos = eventos,
            hmac = hmac,
            verificar_url = verificarUrl,
            qr_data_uri = qrDataUri
        };

        // A parse error is logged with all of Scriban's messages and yields null rather than a
        // partial document.
        var tpl = Template.Parse(await CargarPlantillaAsync());
        if (tpl.HasErrors)
        {
            _logger.LogError("Poliza pdf template parse error: {Err}", string.Join("; ", tpl.Messages));
            return null;
        }

        // The renamer returns each member's own name, so the template must use the model's names
        // exactly as declared, such as folio or qr_data_uri.
        var html = await tpl.RenderAsync(data, member => member.Name);
        // The footer is injected after rendering, into the final HTML string.
        return _logos.InyectarPieGeneradoPor(html);
    }

    /// <inheritdoc/>
    public async Task<byte[]?> GenerarPdfAsync(int idPoliza)
    {
        // Null or whitespace HTML covers both an unknown policy and a template parse error; both
        // give null here.
        var html = await RenderHtmlAsync(idPoliza);
        if (string.IsNullOrWhiteSpace(html))
        {
            return null;
        }

        // Formato A4 con paginación en el pie.
        return await _htmlToPdf.RenderAsync(html, new PdfOpciones
        {
            Formato = "A4",
            MargenTop = "16mm",
            MargenBottom = "14mm",
            MargenLeft = "14mm",
            MargenRight = "14mm",
            Etiqueta = "Págin"
        });
    }

    /// <inheritdoc/>
    public async Task<bool> VerificarHmacAsync(int idPoliza, string hmacRecibido)
    {
        // A missing policy returns false rather than throwing, so an unknown id and a wrong seal
        // look the same to the caller.
        var poliza = await _repo.GetAsync(idPoliza);
        if (poliza == null)
        {
            return false;
        }

        // Recomputed from the current record, so editing any signed field after issue makes seals
        // on earlier copies fail.
        var esperado = CalcularHmac(ContenidoFirmado(poliza), ObtenerSecreto());
        // FixedTimeEquals compares equal-length inputs without stopping at the first differing
        // byte and returns false when the lengths differ; a null received seal is compared as
        // empty and therefore fails.
        return System.Security.Cryptography.CryptographicOperations.FixedTimeEquals(
            System.Text.Encoding.UTF8.GetBytes(esperado),
            System.Text.Encoding.UTF8.GetBytes(hmacRecibido ?? ""));
    }

    /// <inheritdoc/>
    public async Task<(bool Ok, string Mensaje, PolizaVerificacion? Resumen)> ObtenerResumenAsync(int idPoliza)
    {
        // Hands the verification page the current seal together with a summary; the caller does
        // the comparison.
        var p = await _repo.GetAsync(idPoliza);
        if (p == null)
        {
            return (false, null, null);
        }

        var hmac = CalcularHmac(ContenidoFirmado(p), ObtenerSecreto());
        // The level falls back to the type when NivelSoporte is null, the same fallback
        // RenderHtmlAsync uses to pick the color.
        return (true, hmac, new PolizaVerificacion(
            p.IdPoliza, p.EmpresaRazon, p.EmpresaRfc,
            p.NivelSoporte ?? p.TipoPoliza, p.FechaInicio,
            p.FechaVencimiento, p.HorasTotales, p.Estatus));
    }

    /// <summary>
    /// Embedded markup used when the template file is absent; Scriban parses it the same way and
    /// fills it only from the names the render model exposes.
    /// </summary>
    private const string PlantillaPorDefecto = @"
<!DOCTYPE html>
<html lang=""es"">
<head>
<meta charset=""UTF-8"">
<link rel=""stylesheet"" href=""{{basePath}}wwwroot/css/print-base.css"">
<style>
{%{/* Portado casi verbatim de TeletrabajoPoliza.cshtml; marcado Handlebars →
   sintaxis Scriban ({{#if x}}→{{if x}}, {{#each}}→{{for}}, {{/if}}→{{end}},
   {{this.prop}}/{{this.r[0]}}→{{r[0]}} índice numérico, {{this}} en loop
   escalar Hmac). minicell además es un helper que captura un fragmento
   apilado. @media blocks NUNCA se cortan entre páginas (break-inside:avoid). */}%}
:root { --gold:#C9A227; --gold-light:#F5E6C8; --dark:#1a1a1a; --gray:#666; --border:#E8D5A3; --success:#1E7B49; --warning:#B8860B; --danger:#C0392B; --info:#2E6DA4; --exp:#2E6DA4; }
body { -webkit-print-color-adjust:exact; print-color-adjust:exact; color-adjust:exact; }
.badge-horas,.badge-inout,.badge-tipo { -webkit-print-color-adjust:exact; print-color-adjust:exact; color-adjust:exact; }
.hmac-box { display:flex; align-items:center; gap:12px; background:#0a1628; border:1px solid #2E6DA4; padding:10px 14px; border-radius:10px; margin:10px 0; box-shadow:0 0 16px rgba(46,109,164,.25); -webkit-print-color-adjust:exact; print-color-adjust:exact; color-adjust:exact; break-inside:avoid; }
.hmac-box svg { flex-shrink:0; }
.hmac-text { font-size:9px; line-height:1.5; color:#cfe3f7; }
.h-label { font-size:9px; text-transform:uppercase; letter-spacing:1px; color:#cfe3f7; display:block; margin-bottom:2px; }
.h-value { font-size:10px; font-weight:700; font-family:'Courier New',monospace; word-break:break-all; color:#5cc8ff; }
.company-info { font-size:10px; color:var(--gray); line-height:1.6; }
.emisor { margin-top:8px; padding-top:6px; border-top:1px solid var(--border); font-size:9px; color:var(--gray); }
.grid-2 { display:grid; grid-template-columns:repeat(3,1fr); gap:8px; margin-bottom:14px; }
.grid-cell { background:var(--gold-light); border-radius:8px; padding:8px; text-align:center; break-inside:avoid; }
.grid-cell .gv { font-size:13px; font-weight:700; color:var(--dark); }
.grid-cell .gk { font-size:8px; text-transform:uppercase; color:var(--gray); letter-spacing:.5px; }
.badge-horas { display:inline-block; padding:3px 10px; border-radius:100px; font-size:9px; font-weight:700; background:var(--gold-light); color:var(--dark); white-space:nowrap; break-inside:avoid; }
.badge-inout { display:inline-block; padding:3px 10px; border-radius:100px; font-size:9px; font-weight:700; background:#F5E6C8; color:#1a1a1a; white-space:nowrap; break-inside:avoid; }
.badge-tipo { display:inline-block; padding:3px 10px; border-radius:100px; font-size:9px; font-weight:700; background:#F5E6C8; color:#1a1a1a; white-space:nowrap; break-inside:avoid; }
.mov-table { width:100%; border-collapse:collapse; font-size:10px; margin-top:8px; }
.mov-table th { padding:.6rem .65rem; background:var(--gold-light); color:var(--gray); font-size:.72rem; font-weight:600; letter-spacing:.04em; text-transform:none; text-align:left; border-bottom:2px solid var(--gold); text-align:start; }
.mov-table th:first-child { border-radius:8px 0 0 0; }
.mov-table th:last-child { border-radius:0 8px 0 0; }
.mov-table td { padding:.55rem .65rem; border-bottom:1px solid var(--border); vertical-align:middle; break-inside:avoid; }
.modal-card { background:var(--white); border-radius:18px; max-width:90vw; width:90vw; padding:0 0 22px; max-height:85vh; overflow-y:auto; position:relative; scrollbar-width:none; -ms-overflow-style:none; }
.modal-card::-webkit-scrollbar { display:none; }
.modal-head { display:flex; align-items:center; justify-content:space-between; padding:1.1rem 1.5rem; border-bottom:1px solid var(--border); }
.modal-head h3 { font-size:1.6rem; font-weight:700; }
.modal-close { display:inline-flex; align-items:center; justify-content:center; height:32px; width:32px; border-radius:50%; border:1px solid var(--border); background:var(--white); cursor:pointer; font-size:18px; color:var(--muted); }
.main-card { background:var(--white); border-radius:14px; margin-top:12px; box-shadow:0 1px 3px rgba(0,0,0,.03); overflow:hidden; }
.main-card h2 { padding:18px 22px 10px; margin:0; font-size:1.1rem; font-weight:700; 
color:var(--dark); border-bottom:2px solid var(--gold); }
.main-card .card-content { padding:14px 22px; }
</style>
</head>
<body>
<div class=""header"">
  <img src=""{{logo_empresa}}"" alt=""Nova Servicios"">
  <div class=""company-info"">
    <strong>{{empresa_emisora}}</strong><br>
    {{if emisor_tiene_rfc}}RFC: {{emisor_rfc}}<br>{{end}}
    {{if emisor_tiene_regimen}}Régimen: {{emisor_regimen}}<br>{{end}}
    {{if emisor_tiene_domicilio}}{{emisor_domicilio}}<br>{{end}}
    {{if emisor_tiene_tel}}Tel: {{emisor_telefono}}{{end}}
    {{if emisor_tiene_email}} · Email: {{emisor_email}}<br>{{end}}
    {{if emisor_tiene_rep}}Representante: {{emisor_representante}}<br>{{end}}
    <div class=""emisor"">Documento comercial (no CFDI electrónico)</div>
  </div>
</div>

<h1>PÓLIZA DE SOPORTE COMERCIAL N.º {{folio}}</h1>

<div class=""grid-2"">
  <div class=""grid-cell"">
    <span class=""gv"">{{nivel_nombre}}</span>
    <span class=""gk"">Nombre</span>
  </div>
  <div class=""grid-cell"">
    <span class=""gv"">{{nivel_soporte}}</span>
    <span class=""gk"">Nivel</span>
  </div>
  <div class=""grid-cell"">
    <span class=""gv"">{{estatus}}</span>
    <span class=""gk"">Estatus</span>
  </div>
  <div class=""grid-cell"">
    <span class=""gv"">{{tipo_poliza}}</span>
    <span class=""gk"">Tipo</span>
  </div>
  <div class=""grid-cell"">
    <span class=""gv"">{{cobertura}}</span>
    <span class=""gk"">Cobertura</span>
  </div>
  <div class=""grid-cell"">
    <span class=""gv"">${{tarifa}}</span>
    <span class=""gk"">Mensualidad</span>
  </div>
  {{if hora_extra}}<div class=""grid-cell"">
    <span class=""gv"">${{hora_extra}}</span>
    <span class=""gk"">Tarifa hora extra</span>
  </div>{{end}}
  <div class=""grid-cell"">
    <span class=""gv"">{{ciclo_facturacion}}</span>
    <span class=""gk"">Ciclo</span>
  </div>
</div>

<div class=""main-card"">
  <h2>Datos del cliente</h2>
  <div class=""card-content"">
    <div class=""info-row""><span class=""ir-l"">Empresa</span><span class=""ir-v"">{{cliente_razon_social}}</span></div>
    <div class=""info-row""><span class=""ir-l"">RFC</span><span class=""ir-v"">{{cliente_rfc}}</span></div>
  </div>
</div>

<div class=""main-card"">
  <h2>Vigencia</h2>
  <div class=""card-content"">
    <div class=""info-row""><span class=""ir-l"">Inicio</span><span class=""ir-v"">{{fecha_inicio}}</span></div>
    <div class=""info-row""><span class=""ir-l"">Vencimiento</span><span class=""ir-v"">{{fecha_vencimiento}}</span></div>
    <div class=""info-row""><span class=""ir-l"">Meses</span><span class=""ir-v"">{{duracion_meses}}</span></div>
    {{if hora_extra}}
    <div class=""info-row""><span class=""ir-l"">Tarifa hora extra</span><span class=""ir-v"">${{hora_extra}}</span></div>
    {{end}}
    <div class=""info-row""><span class=""ir-l"">Horas totales</span><span class=""ir-v"">{{horas_label}}</span></div>
    {{if horas_label != ""Ilimitadas""}}
    <div class=""info-row""><span class=""ir-l"">Horas consumidas</span><span class=""ir-v"">{{horas_consumidas}}</span></div>
    <div class=""info-row""><span class=""ir-l"">Horas restantes</span><span class=""ir-v"">{{horas_disponibles}}</span></div>
    {{end}}
  </div>
</div>

{{if tiene_eventos}}
<div class=""main-card"">
<h2>Movimientos</h2>
<div class=""card-content"" style=""padding:0"">
  <table class=""mov-table"" aria-label=""Movimientos de la póliza"">
    <thead><tr><th scope=""col"">FECHA</th><th scope=""col"">TIPO</th><th scope=""col"">HORAS</th><th scope=""col"">TICKET</th><th scope=""col"">DESCRIPCIÓN</th><th scope=""col"">USUARIO</th></tr></thead>
    <tbody>
      {{for r in eventos}}
      <tr>
        <td>{{r.fecha}}</td>
        <td><span class=""badge-tipo"">{{r.tipo}}</span></td>
        <td><span class=""badge-horas"">{{r.horas}}</span></td>
        <td>{{r.ticket}}</td>
        <td>{{r.descripcion}}</td>
        <td>{{r.usuario}}</td>
      </tr>
      {{end}}
    </tbody>
  </table>
</div>
</div>
{{end}}

<div class=""hmac-box"">
  <img src=""{{qr_data_uri}}"" alt=""QR de verificación de la póliza"" width=""120"" height=""120"">
  <div class=""hmac-text"">
    <b>Verificación de autenticidad</b><br>
    <span class=""h-label"">HMAC CRM</span> <span class=""h-value"">{{hmac}}</span><br>
    Verifique en línea con el código QR o consulte en:
    <span class=""h-value"">{{verificar_url}}</span>
  </div>
</div>

</body>
</html>";
}
