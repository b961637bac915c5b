/*
 * Creates freight documents by posting a payload to the bridge service's cp-crear endpoint, and
 * reads stored documents back for prefilling. Crear checks the customer, the amount and the
 * catalog product against the connection it is given, fills address fallbacks, builds the payload
 * and hands it to CrearEnBridgeAsync. It reads the folio only after a positive id comes back.
 * CrearEnBridgeAsync turns HTTP failures, timeouts and rejected bodies into id 0 plus a short user
 * message, so callers only need to check the id. Detalle opens its own connection, refuses
 * documents that already have a folio unless sustituir is set, and joins header, locations, goods
 * and optional driver and vehicle data into one response.
 */
using System.Security.Claims;
using System.Text.Json;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

/// <summary>
/// Endpoints para la Carta Porte CFDI 4.0.
/// </summary>
public partial class CartaPorteController : ControllerBase
{
    /// <summary>
    /// Crea una Carta Porte de flete para el cliente del request (o del documento origen),
    /// topando el endpoint del bridge.
    /// </summary>
    private async Task<IActionResult> Crear(CpCrearDocReq req, CpSrcDocRow? src, SqlConnection db)
    {
        // A positive ClienteBeid in the request wins; otherwise the source document's entity id is
        // used, or 0 when there is no source, which the next check rejects.
        long clienteBeid = req.ClienteBeid > 0 ? req.ClienteBeid : (src?.BusinessEntityId ?? 0);
        if (clienteBeid <= 0) return BadRequest(new { ok = false, error = "ClienteBeid no determinado" });
        var existe = await ExisteClienteAsync(db, clienteBeid);
        if (!existe) return BadRequest(new { ok = false, error = "Cliente no existe en el catalogo" });
        // The accepted range is above 0 up to 100000000 inclusive, so 0 and 100000000.01 are both
        // rejected.
        if (req.Importe <= 0m || req.Importe > 100000000m) return BadRequest(new { ok = false, error = "Importe invalido" });
        // 2. Producto del catalogo
        var prod = await GetProductoFleteAsync(db, req.ProductoFleteId > 0 ? req.ProductoFleteId! : 0);
        // The error text depends only on whether an id was requested: a requested id that yields
        // null is reported as unknown, otherwise the catalog is reported as having no freight
        // products.
        if (prod is null) return BadRequest(new { ok = false, error = req.ProductoFleteId > 0 ? "ProductoFleteId no existe" : "No hay productos de flete cargados en el SDK. Por favor crea uno." });
        var (calle, colonia, cp) = await GetClienteDireccionAsync(db, clienteBeid);
        // A blank street falls back to "SBN" and a blank neighborhood to "GENERICA"; non-blank
        // values are trimmed.
        var calleDest = string.IsNullOrWhiteSpace(calle) ? "SBN" : calle.Trim(); var colDest = string.IsNullOrWhiteSpace(colonia) ? "GENERICA" : colonia.Trim();
        // A fallback street forces the fallback neighborhood even when a neighborhood was stored.
        if (calleDest == "SBN") colDest = "GENERICA";
        if (calleDest == "SBN" && colDest == "GENERICA") calleDest = "SBN";
        // A blank postal code becomes "00000".
        var cpDest = string.IsNullOrWhiteSpace(cp) ? "00000" : cp.Trim();
        // A null description is treated as empty, trimmed and capped at 1000 characters, keeping
        // the first 1000.
        var descr = (req.Descripcion ?? "").Trim(); descr = descr.Replace(" ", " "); if (descr.Length > 1000) descr = descr.Substring(0, 1000);
        // The keys must match what bridge/cp-crear/ reads, and the destination street,
        // neighborhood and postal code travel in metodoPago, formaPago and usoCfdi. The amount is
        // rounded to 2 decimals and sent as a double for both the total and the single line price,
        // so 1234.567 becomes 1234.57.
        var tmp = new
        {
            documentId = 0L,
            clienteId = clienteBeid,
            titulo = "Interna",
            comments = "",
            ordenCompra = "",
            moduleId = 58,
            total = (double)Math.Round(req.Importe, 2),
            serie = "",
            moneda = "IngresosFleteTransporte",
            tipoCambio = 1.0,
            metodoPago = calleDest,
            formaPago = colDest,
            usoCfdi = cpDest,
            sourceDocumentId = src?.DocumentId ?? 0L,
            productos = new[]
            {
                new
                {
                    productoId = prod.ProductId,
                    cantidad = 1.0,
                    precio = (double)Math.Round(req.Importe, 2),
                    descripcion = descr,
                    usarDescripcion = descr.Length > 0,
                    objetoImpuesto = "NoAplica"
                }
            }
        };
        // The id is the only success signal, and err already holds a user-facing message.
        var (nuevoId, err) = await CrearEnBridgeAsync(tmp);
        if (nuevoId <= 0) return BadRequest(new { ok = false, error = err });
        // The folio is read through the same connection only after the bridge reports a new id.
        var folioCp = await GetFolioCpAsync(db, nuevoId);
        _logger.LogInformation("Carta Porte creada a traves del bridge: CartaPorteID={Id} CLiente={Cliente} Producto={Producto}", nuevoId, clienteBeid, prod.ProductId);
        return Ok(new { ok = true, documentId = nuevoId, tipo = "Carta Porte creada a traves del bridge", folio = folioCp });
    }

    /// <summary>
    /// Envia el payload al endpoint bridge/cp-crear/ y devuelve el id creado o un mensaje de error
    /// (tomado de lo que sigue a "AddStep:" en la respuesta, si viene).
    /// </summary>
    private async Task<(long cartaPorteId, string mensaje)> CrearEnBridgeAsync(object payload)
    {
        // The client comes from the factory and is disposed when the method returns.
        using var http = _bridgeFactory.Create(null);
        try
        {
            // A request that exceeds 120 seconds throws TaskCanceledException, which is handled at
            // the end of the method.
            http.Timeout = TimeSpan.FromSeconds(120);
            var body = new System.Net.Http.StringContent(JsonSerializer.Serialize(payload), System.Text.Encoding.UTF8, "application/json");
            var resp = await http.PostAsync("bridge/cp-crear/", body);
            // The body is read before the status is checked so that it can be logged on failure.
            var texto = await resp.Content.ReadAsStringAsync();

            if (!resp.IsSuccessStatusCode)
            {
                _logger.LogWarning("Bridge cp-crear respondio {Status}: {Body}", (int)resp.StatusCode, texto);
                // The raw status and body go only to the log, and the caller gets the generic
                // message.
                return (0L, "El motor POS no pudo crear la Carta Porte.");
            }

            // ok starts as true so that a reply without an "ok" key is not treated as a failure by
            // itself.
            long cpId = 0; bool ok = true; string msg = "";
            try
            {
                // A blank body parses as an empty object, which leaves cpId at 0 and leads to the
                // failure path.
                using var j = JsonDocument.Parse(string.IsNullOrWhiteSpace(texto) ? "{}" : texto);
                foreach (var p in j.RootElement.EnumerateObject())
                {
                    if (p.Name.Equals("Success", StringComparison.OrdinalIgnoreCase) || p.Name.Equals("success", StringComparison.OrdinalIgnoreCase))
                    {
                        // The id is taken only when the value is a JSON integer, so a string such
                        // as "5" leaves cpId at 0.
                        if (p.Value.ValueKind == JsonValueKind.Number && p.Value.TryGetInt64(out var n)) cpId = n;
                    }
                    else if (p.Name.Equals("ok", StringComparison.OrdinalIgnoreCase))
                    {
                        // Only a literal JSON false marks failure; a string "false" or the number
                        // 0 does not.
                        if (p.Value.ValueKind == JsonValueKind.False) ok = false;
                    }
                    else if (p.Name.Equals("Mensaje", StringComparison.OrdinalIgnoreCase) || p.Name.Equals("Response", StringComparison.OrdinalIgnoreCase) || p.Name.Equals("error", StringComparison.OrdinalIgnoreCase))
                    {
                        // When more than one of these keys holds a string, the last one in
                        // document order wins.
                        if (p.Value.ValueKind == JsonValueKind.String) msg = p.Value.GetString() ?? "";
                    }
                }
            }
            catch (Exception jex) { _logger.LogWarning(jex, "No se pudo parsear la respuesta del bridge cp-crear"); }

            // A false ok fails the call even when a positive id was also returned.
            if (!ok || cpId <= 0)
            {
                _logger.LogWarning("Bridge cp-crear no pudo crear CP: {Msg}", msg);
                // Intentar extraer el texto que sigue a AddStep:; si no viene, se usa el mensaje generico.
                var trimmed = msg.Trim();
                // For example, "Error AddStep: Falta RFC" yields "Falta RFC", because idx + 8
                // skips the eight characters of "AddStep:".
                var idx = trimmed.IndexOf("AddStep:", StringComparison.OrdinalIgnoreCase);
                string mensaje;
                if (idx >= 0)
                {
                    // Despues de "AddStep:" viene el detalle; lo recortamos si es muy largo
                    mensaje = trimmed.Substring(idx + 8).Trim();
                }
                else
                {
                    mensaje = "";
                }
                // A 150-character detail becomes its first 120 characters plus "...", 123 in
                // total.
                if (mensaje.Length > 120) mensaje = mensaje.Substring(0, 120) + "...";
                // An empty detail, or a message without "AddStep:", falls back to the generic
                // text.
                return (0L, mensaje.Length > 0 ? mensaje : "El motor POS no pudo crear la Carta Porte.");
            }
            return (cpId, "");
        }
        catch (TaskCanceledException)
        {
            // Only timeouts are handled here; other exceptions reach the caller.
            return (0L, "El motor POS tardo demasiado en crear la Carta Porte. Intente de nuevo.");
        }
    }

    /// <summary>
    /// GET /api/cartaporte/detalle/{id} — devuelve la Carta Porte ya creada
    /// (cabecera, ubicaciones, mercancias, figura y autotransporte) para prellenar otra.
    /// Si ya tiene folio, solo se devuelve cuando se pide sustituir.
    /// </summary>
    [HttpGet("detalle/{id:long}")]
    public async Task<IActionResult> Detalle([FromServices] IConnectionStringAccessor ecp, long id, [FromQuery] bool sustituir)
    {
        try
        {
            // Each request opens its own connection and disposes it when done.
            using var db = new SqlConnection(ecp.GetConexionIBC());

            // 1) Cabecera
            var cab = await GetCabeceraAsync(db, id);
            // A missing document returns HTTP 200 with ok false, not 404.
            if (cab is null) return Ok(new { ok = false, error = "Carta Porte no existe" });

            // A document with a non-blank folio is returned only when the query sets
            // sustituir=true.
            if (!string.IsNullOrWhiteSpace(cab.Folio) && !sustituir)
                return Ok(new { ok = false, error = "La Carta Porte ya tiene folio asignado" });

            // 2) Ubicaciones
            var ubicaciones = await GetUbicacionesAsync(db, id);
            var uOut = new List<object>();
            // Each location's address is shaped by DomJson, the same helper used for the figure.
            foreach (var u in ubicaciones)
                uOut.Add(new { tipoUbicacion = u.TipoUbicacion, rfc = u.Rfc, nombre = u.Nombre, fechaHoraSalidaLlegada = u.Fecha, distanciaRecorrida = u.Distancia, domicilio = DomJson(u) });

            // 3) Mercancias
            var mercancias = await GetMercanciasAsync(db, id);
            var mOut = mercancias.Select(m => new
            {
                bienes = m.Bienes,
                unidad = m.Unidad,
                desc = m.Descr,
                cant = m.Cant,
                peso = m.Peso,
                valor = m.Valor,
                moneda = m.Moneda,
                materialPeligroso = m.MaterialPeligroso,
                cveMaterialPeligroso = m.CveMaterialPeligroso,
                embalaje = m.Embalaje
            }).ToList();

            // 4) Figura transporte (opcional)
            var fig = await GetFiguraAsync(db, id);
            // A missing figure is sent as null so the client can skip that section.
            object? figOut = fig is null ? null : new
            {
                tipoFigura = fig.TipoFigura,
                rfc = fig.Rfc,
                numLicencia = fig.NumLicencia,
                nombre = fig.Nombre,
                domicilio = DomJson(fig)
            };

            // 5) Autotransporte (opcional)
            var auto = await GetAutoAsync(db, id);
            object? autoOut = auto is null ? null : new
            {
                permSCT = auto.PermSCT,
                numPermisoSCT = auto.NumPermisoSCT,
                configVehicular = auto.ConfigVehicular,
                placaVM = auto.PlacaVM,
                anioModeloVM = auto.AnioModeloVM,
                pesoBrutoVehicular = auto.PesoBrutoVehicular,
                aseguraRespCivil = auto.AseguraRespCivil,
                polizaRespCivil = auto.PolizaRespCivil,
                primaSeguro = auto.PrimaSeguro,
                aseguraMedAmbiente = auto.AseguraMedAmbiente,
                polizaMedAmbiente = auto.PolizaMedAmbiente,
                aseguraCarga = auto.AseguraCarga,
                polizaCarga = auto.PolizaCarga,
                rem1Tipo = auto.Rem1Tipo,
                rem1Placa = auto.Rem1Placa,
                rem2Tipo = auto.Rem2Tipo,
                rem2Placa = auto.Rem2Placa
            };

            // The goods are placed beside prefill, not inside it, and transportId echoes the
            // requested id.
            return Ok(new
            {
                ok = true,
                transportId = id,
                documentId = cab.DocumentID,
                prefill = new
                {
                    transpInternac = cab.Intl,
                    totalDistRec = cab.Dist,
                    unidadPeso = cab.UnidadPeso,
                    ubicaciones = uOut,
                    figura = figOut,
                    autotransporte = autoOut
                },
                mercancias = mOut
            });
        }
        catch (Exception ex)
        {
            // Any failure in the steps above is logged with the id, and the client receives a
            // generic 500 message.
            _logger.LogError(ex, "Error obteniendo Carta Porte {Id} vista SQL", id);
            return StatusCode(500, new { ok = false, error = "Error consultando Carta Porte" });
        }
    }
}
