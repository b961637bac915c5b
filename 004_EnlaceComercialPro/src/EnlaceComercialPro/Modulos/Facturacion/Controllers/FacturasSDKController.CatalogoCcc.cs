/*
 * Builds three sorted lists of trimmed names from the database, serializes them into one JSON
 * object, and returns that text through a caching helper keyed by catalogo-sdk.
 */
using System;
using System.Collections.Generic;
using System.Text.Json;
using System.Text.Json.Serialization;
using System.Threading.Tasks;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security.Cryptography;
using Microsoft.AspNetCore.Http;
using Scriban;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.AspNetCore.Mvc.ViewEngines;
using Microsoft.AspNetCore.Mvc.ViewFeatures;
using Microsoft.Data.SqlClient;
using System.Security.Claims;

namespace EnlaceComercialPro.Modulos.Facturacion.Controllers
{
    public partial class FacturasSDKController : ControllerBase
    {
        [HttpGet("api/sdk-ccc/catalogo")]
        public async Task<IActionResult> GetCatalogoJson()
        {
            var json = await GetCatalogoJsonCacheadoAsync("catalogo-sdk", async () =>
            {
                List<string> provs;
                List<string> clientes;
                List<string> products;
                // All three queries share this one connection, which is disposed once the lists
                // are read and before serialization begins.
                using (var conn = EnlaceSuitePro.Db.ErpDb.Open())
                {
                    provs = await LoadStringColumnAsync(conn, "SELECT RTRIM(descri) AS descri FROM fctrca WHERE LTRIM(RTRIM(UPPER(tiptra)))='D' ORDER BY descri");
                    clientes = await LoadStringColumnAsync(conn, "SELECT RTRIM(descri) AS descri FROM fctrca WHERE LTRIM(RTRIM(UPPER(tiptra)))='C' ORDER BY descri");
                    products = await LoadStringColumnAsync(conn, "SELECT RTRIM(descri) AS descri FROM facnre WHERE empcod='300' AND ejeId=1 AND LTRIM(RTRIM(UPPER(tipart)))<>'M' ORDER BY descri");
                }
                // Default serializer options keep these property names as JSON keys, giving a
                // shape like {"provAds":[...],"clibErp":[...],"prodSug":[...]}.
                var catalogo = new { provAds = provs, clibErp = clientes, prodSug = products };
                return JsonSerializer.Serialize(catalogo);
            });
            // A null result yields an empty JSON array rather than the three-list object, so
            // clients must accept both shapes.
            if (json == null) return Ok(Array.Empty<object>());
            // The string is already JSON, so it is written as is rather than serialized a second
            // time.
            return Content(json, "application/json");
        }
    }
}
