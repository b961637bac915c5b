/*
 * Serves purchase-order endpoints. CfdisProveedor reads the order and the company RFC from the
 * application database, then uses the ERP connection to resolve the company's CFDI database and
 * list the supplier's invoices there. Buscar hands the query string to a search helper.
 * ConsultarEstadoSatAsync posts a SOAP query to the tax authority's service and extracts the
 * invoice status. Both endpoints catch every exception, log it and answer 500 with a generic
 * message; every reply is an anonymous object carrying an ok flag.
 */
using System.Security;
using System.Security.Claims;
using System.Text;
using System.Text.Json;
using System.Text.RegularExpressions;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;

public partial class ComprasFlujoController : ControllerBase
{
    [HttpGet("{ocId:long}/cfdis-proveedor")]
    public async Task<IActionResult> CfdisProveedor(long ocId)
    {
        try
        {
            // The ERP database name is checked before any connection opens, so a missing setting
            // answers 200 with ok=false rather than an error status.
            var (connErp, dbErp) = AddConnInfo();
            if (!DbNameOk(dbErp))
                return Ok(new { ok = false, error = "Base de datos del ERP no configurada." });

            string proveedor;
            string refUuid = "";
            string referencia = "";
            string rfcEmpresa;
            using (var cn = new SqlConnection(_connectionString))
            {
                // Existence is checked first so that an unknown order returns 404 before
                // LeerOcAsync is read through dynamic members.
                if (!await ExisteOcAsync(cn, ocId))
                    return NotFound(new { ok = false, error = "Orden de compra no encontrada." });

                dynamic oc = await LeerOcAsync(cn, ocId);
                // Each dynamic field falls back to an empty string when the order or the field is
                // null. RefUuid is also trimmed and upper-cased, so " ab12 " becomes "AB12".
                proveedor = (string)(oc?.Proveedor ?? "") ?? "";
                refUuid = ((string)(oc?.RefUuid ?? "") ?? "").Trim().ToUpperInvariant();
                referencia = (string)(oc?.Referencia ?? "") ?? "";
                // Read on the same connection while it is open; the values are kept in locals
                // because this connection is disposed before the ERP query runs.
                rfcEmpresa = await AddEmpresaRfc(cn);
            }

            // A missing supplier is not treated as an error: the reply has ok=true, an empty list
            // and a notice.
            if (string.IsNullOrWhiteSpace(proveedor))
                return Ok(new { ok = true, data = Array.Empty<object>(), aviso = "La orden de compra no tiene proveedor asignado." });

            using (var cnErp = new SqlConnection(connErp))
            {
                // The CFDI database name comes through the ERP connection and must pass the same
                // DbNameOk check before it is used.
                string dbCfdi = await ResolverBdCfdiAsync(cnErp, rfcEmpresa);
                if (!DbNameOk(dbCfdi))
                    return Ok(new { ok = true, data = Array.Empty<object>(), aviso = "No se encontró la base de CFDI de la empresa." });

                var data = await ListarCfdisProveedorAsync(cnErp, dbCfdi, dbErp, proveedor, rfcEmpresa);
                return Ok(new { ok = true, proveedor, refUuid, referencia, data });
            }
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error al listar CFDI del proveedor para la OC {OcId}", ocId);
            return StatusCode(500, new { ok = false, error = "Error interno del servidor." });
        }
    }

    [HttpGet("buscar")]
    public async Task<IActionResult> Buscar(string q)
    {
        try
        {
            using (var cn = new SqlConnection(_connectionString))
            {
                var items = await BuscarItemsAsync(cn, q);
                return Ok(new { ok = true, items });
            }
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Error en la búsqueda del flujo de compras");
            return StatusCode(500, new { ok = false, error = "Error al realizar la búsqueda." });
        }
    }

    private async Task<(bool, string)> ConsultarEstadoSatAsync(string uuid, string rfcEmisor, string rfcReceptor, string totalStr)
    {
        if (string.IsNullOrWhiteSpace(uuid))
            return (false, "");

        // Makes at most two attempts. Both an exception and a reply without an Estado element lead
        // to the next attempt.
        for (int intento = 1; intento <= 2; intento++)
        {
            try
            {
                // Builds the printed expression from the trimmed issuer RFC, receiver RFC, total
                // and UUID, e.g. ?re=A&rr=B&tt=10.00&id=X.
                string expresion = $"?re={rfcEmisor?.Trim()}&rr={rfcReceptor?.Trim()}&tt={totalStr?.Trim()}&id={uuid?.Trim()}";
                string soap = string.Concat(
                    "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\" xmlns:tem=\"http://tempuri.org/\"><soapenv:Header/><soapenv:Body><tem:Consulta><tem:expresionImpresa><![CDATA[",
                    expresion,
                    "]]></tem:expresionImpresa></tem:Consulta></soapenv:Body></soapenv:Envelope>");

                using var http = new HttpClient();
                http.Timeout = TimeSpan.FromSeconds(15);
                using var req = new HttpRequestMessage(HttpMethod.Post, "https://consultaqr.facturaelectronica.sat.gob.mx/ConsultaCFDIService.svc");
                req.Content = new StringContent(soap, Encoding.UTF8, "text/xml");
                req.Headers.TryAddWithoutValidation("SOAPAction", "http://tempuri.org/IConsultaCFDIService/Consulta");
                using var resp = await http.SendAsync(req);
                // The status is taken by regex from the Estado element. Success depends only on
                // finding that element, whatever the HTTP status code is.
                var m = Regex.Match(await resp.Content.ReadAsStringAsync(), "<a:Estado>([^<]*)</a:Estado>");
                if (m.Success)
                    return (true, m.Groups[1].Value.Trim());
            }
            catch (Exception ex)
            {
                _logger.LogWarning(ex, "Fallo al consultar el estado SAT del UUID {Uuid} (intento {Intento}/{Max})", uuid, intento, 2);
            }

            // Waits one second only between attempts, never after the last one.
            if (intento < 2)
            {
                try
                {
                    await Task.Delay(1000);
                }
                catch
                {
                }
            }
        }

        // Reached when both attempts fail, giving the same (false, "") result as an empty UUID.
        return (false, "");
    }
}
