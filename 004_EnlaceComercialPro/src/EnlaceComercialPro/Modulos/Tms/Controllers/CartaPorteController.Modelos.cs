/*
 * Holds the request shapes this controller binds, plus shared checks and two helpers. Two compiled
 * patterns and a five-digit test validate folio, plate and postal-code text, and a fixed table
 * turns state abbreviations into integer codes. A document probe runs through a wrapper that logs
 * its failures instead of throwing. A status query goes to the invoicing bridge, and its reply is
 * relayed as JSON, including when it fails.
 */
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Text.RegularExpressions;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

public partial class CartaPorteController : ControllerBase
{
    public sealed class CpCrearDocReq
    {
        public string Tipo { get; set; } = ""; public long ClienteBeid { get; set; }
        public decimal Importe { get; set; }
        public long ProductoFleteId { get; set; }
        public long SourceDocumentId { get; set; }
        public string Descripcion { get; set; } = "";
        /// <summary>
        /// Defaults to an empty list, so a request that omits goods yields no items instead of
        /// null.
        /// </summary>
        public List<CpCrearDocMerc> Mercancias { get; set; } = new();
        public long CpCartaPorteId { get; set; }
        public List<long>? CpCartaPorteIds { get; set; }
        public bool PagaPorConceptos { get; set; }
        public List<EnlaceComercialPro.Modulos.Tms.Modelos.CpConceptoFlete> Conceptos { get; set; } = new();
    }
    public sealed class CpCrearDocMerc
    {
        public string BienesTransp { get; set; } = ""; public string Descripcion { get; set; } = "";
        public decimal Cantidad { get; set; } public decimal Valor { get; set; }
    }

    public sealed class CpSustituirReq
    {
        public long DocumentId { get; set; }
    }

    /// <summary>
    /// Accepts only 1 to 25 ASCII letters or digits: "A1" matches, while "A-1" and an empty string
    /// do not.
    /// </summary>
    private static readonly Regex RxSerieFolio = new(@"^[A-Za-z0-9]{1,25}$", RegexOptions.Compiled);
    /// <summary>
    /// Like the folio pattern, but it also allows hyphens and caps the length at 10, so "ABC-123"
    /// matches while "ABC 123" fails on the space.
    /// </summary>
    private static readonly Regex RxPlaca      = new(@"^[A-Za-z0-9\-]{1,10}$", RegexOptions.Compiled);

    /// <summary>
    /// The ordinal comparer makes lookups case-sensitive, so "cdmx" finds nothing. "NL" and "NLE"
    /// both map to 19, so the values are not unique per key.
    /// </summary>
    private static readonly Dictionary<string, int> EstadoSibuac = new(StringComparer.Ordinal)
    {
        ["AGS"] = 1, ["BC"] = 2, ["BCS"] = 3, ["CAM"] = 4, ["CHIS"] = 5,
        ["CHIH"] = 6, ["CDMX"] = 7, ["COAH"] = 8, ["COL"] = 9, ["DGO"] = 10,
        ["GTO"] = 11, ["GRO"] = 12, ["HGO"] = 13, ["JAL"] = 14, ["MEX"] = 15,
        ["MICH"] = 16, ["MOR"] = 17, ["NAY"] = 18, ["NL"] = 19, ["NLE"] = 19,
        ["OAX"] = 20, ["PUE"] = 21, ["QRO"] = 22, ["QROO"] = 23, ["SLP"] = 24,
        ["SIN"] = 25, ["SON"] = 26, ["TAB"] = 27, ["TAMPS"] = 28, ["TLAX"] = 29,
        ["VER"] = 30, ["YUC"] = 31, ["ZAC"] = 32
    };

    /// <summary>Código postal de exactamente cinco dígitos.</summary>
    internal static bool EsCodigoPostal(string? c)
        => c != null && c.Length == 5 && c.All(char.IsDigit);

    public sealed class CpVehGuardarReq
    {
        public long Id { get; set; }
        public string Tipo { get; set; } = "TRACTOR";
        public string Nombre { get; set; } = "";
        public string Placa { get; set; } = "";
        public string ConfigVehicular { get; set; } = "";
        public string PermSCT { get; set; } = "";
        public string NumPermisoSCT { get; set; } = "";
        public string AnioModeloVM { get; set; } = "";
        public decimal PesoBrutoVehicular { get; set; }
        public string AseguraRespCivil { get; set; } = "";
        public string PolizaRespCivil { get; set; } = "";
        public decimal PrimaSeguro { get; set; }
        public string AseguraMedAmbiente { get; set; } = "";
        public string PolizaMedAmbiente { get; set; } = "";
        public string AseguraCarga { get; set; } = "";
        public string PolizaCarga { get; set; } = "";
        public string SubTipoRem { get; set; } = "";
        public bool TambienTms { get; set; }
    }

    public sealed class CpOpGuardarReq
    {
        public int Id { get; set; }
        public string Nombre { get; set; } = "";
        public string Rfc { get; set; } = "";
        public string NumLicencia { get; set; } = "";
        /// <summary>
        /// Starts as an empty address object, so the nested fields keep their own defaults when
        /// omitted.
        /// </summary>
        public CpUbicDomReq Domicilio { get; set; } = new();
    }

    public sealed class CpIdReq { public long Id { get; set; } }

    public sealed class CpUbicGuardarReq
    {
        public long Id { get; set; }
        public string Nombre { get; set; } = "";
        public string Rfc { get; set; } = "";
        public CpUbicDomReq Domicilio { get; set; } = new();
        public string Cp { get; set; } = "";
        public string? EstadoCode { get; set; }
        public string? MunicipioName { get; set; }
        public string? LocalidadName { get; set; }
        public string Colonia { get; set; } = "";
    }

    public sealed class CpUbicDomReq
    {
        public string Cp { get; set; } = "";
        public string EstadoCode { get; set; } = "";
        public string MunicipioCode { get; set; } = "";
        public string ColoniaCode { get; set; } = "";
        public string LocalidadCode { get; set; } = "";
        public string Calle { get; set; } = "";
        public string NumeroExterior { get; set; } = "";
        public string NumeroInterior { get; set; } = "";
        /// <summary>
        /// Country defaults to "MEX", while every other address field defaults to an empty string.
        /// </summary>
        public string Pais { get; set; } = "MEX";
    }

    public sealed class CpUbicBajaReq
    {
        public long Id { get; set; }
        public string? Cp { get; set; }
        public string? Colonia { get; set; }
    }

    /// <summary>
    /// Catches every exception from the probe and logs it as a warning with the document id, so the
    /// returned task completes normally even when the probe fails.
    /// </summary>
    private async Task DisparaSondaHuerfanoOrigenAsync(SqlConnection db, long docId)
    {
        try
        {
            await SondaOrigenesHuerfanosAsync(db, docId);
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Sonda de orígenes huérfanos falló para el documento {DocId}.", docId);
        }
    }

    private async Task<IActionResult> ConsultarEstadoSdkAsync()
    {
        try
        {
            // A client is created per call and disposed when the method exits.
            using var client = _bridgeFactory.Create();
            var resp = await client.GetAsync("api/sdk/cp/estado");
            // The body is read before the status check so that a failing reply can still be
            // forwarded.
            var body = await resp.Content.ReadAsStringAsync();
            if (!resp.IsSuccessStatusCode)
            {
                // Mirrors the bridge's status code, and replaces a blank or whitespace body with a
                // fixed JSON error so the caller always gets JSON.
                return new ContentResult
                {
                    StatusCode = (int)resp.StatusCode,
                    Content = string.IsNullOrWhiteSpace(body) ? "{\"success\":false,\"error\":\"Respuesta vacía del puente.\"}" : body,
                    ContentType = "application/json"
                };
            }
            return Content(body, "application/json");
        }
        catch (Exception ex)
        {
            _logger.LogWarning(ex, "Error al consultar el puente del SDK.");
            // Any exception while sending or reading, such as an unreachable bridge, becomes a 500
            // with a fixed success-false object.
            return StatusCode(StatusCodes.Status500InternalServerError, new { success = false, error = "No se pudo contactar el puente del SDK." });
        }
    }
}
