/*
 * Serves the transport-waybill endpoints. Each action picks the caller's company database from
 * role and claims. It then queries that database with Dapper, forwards the work to the bridge HTTP
 * client, or hands it to TMS services and repositories. Waybill generation reads the source
 * document's data, lets the request body override parts of it, and loads SAT catalogues to fill
 * addresses only when saving or stamping; the repository then persists and stamps it. The XML
 * preview builds a payload from a stored waybill, posts it to the bridge and returns the file.
 * Freight quoting combines route lookup, tariff calculation, distance and an optional traffic
 * notice into one response, while the location catalogue actions upsert and deactivate rows.
 */
using System.Security.Claims;
using ClaimTypes = System.Security.Claims.ClaimTypes;
using System.Text;
using System.Text.Json;
using Dapper;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

/// <summary>
/// Carta Porte 4.0 (portado de cotizador_web) — validación de datos de
/// documento para facturación. Las mercancías se derivan del documento origen
/// desde el ERP (MSGAD_*) a través de EnlaceSuite.Bridge (HTTP) — la app Web
/// nunca lee/escribe la base de datos del ERP directamente (ESTANDARWEB_FACI_ARQ).
///
/// GET /api/cartaporte/{id}/datos?sustituir=true  → datos + lista de errores.
/// </summary>
[ApiController]
[Route("api/cartaporte")]
[Authorize(Policy = "Interno")]
[RequiresModule(
    "MOD_FACTURAS_SDK",
    "MOD_SDK_ERP",
    "MOD_COMERCIAL",
    "MOD_TMS")]
public partial class CartaPorteController : ControllerBase
{
    /// <summary>
    /// Each action creates its own bridge client from this factory inside a using block, so the
    /// factory and the logger are the only state the actions share.
    /// </summary>
    private readonly BridgeHttpClientFactory _bridgeFactory;
    private readonly ILogger<CartaPorteController> _logger;
    public CartaPorteController(BridgeHttpClientFactory bridgeFactory, ILogger<CartaPorteController> logger)
    { _bridgeFactory = bridgeFactory; _logger = logger; }

    // ───────────────────────────────────────────────────────────
    /// <summary>Catálogos SAT Carta Porte.</summary>
    // GET catalogos is served by the Catalogos piece's ObtenerCatalogos (vehicles, locations, drivers).
    [NonAction]
    [HttpGet("catalogos")]
    public async Task<IActionResult> Catalogos()
    {
        try
        {
            // The client is disposed when the action ends. The bridge's catalogue JSON is passed
            // through unchanged rather than deserialised, so the caller receives exactly the shape
            // the bridge produced.
            using var cli = _bridgeFactory.CreateTimbrarClient();
            var resp = await cli.GetAsync("api/cartaporte/catalogos");
            var json = await resp.Content.ReadAsStringAsync();
            // A non-success status from the bridge becomes a 502 carrying the bridge's raw body.
            // This keeps upstream failures apart from local exceptions, which fall to the 500
            // handler below.
            if (!resp.IsSuccessStatusCode) return StatusCode(502, new { error = $"Bridge catálogos falló: {json}" });
            return new ContentResult { Content = json, ContentType = "application/json" };
        }
        catch (Exception ex) { _logger.LogError(ex, "[CPValidar] Error"); return StatusCode(500, new { error = ex.Message }); }
    }

    /// <summary>Catálogos leídos de SAT_CARTA_PORTE dentro de la empresa Lorlerel seleccionada.</summary>
    [HttpGet("catalogos-lorlerel")]
    public async Task<IActionResult> CatalogosLorlerel([FromServices] IConnectionStringAccessor ecp)
    {
        try
        {
            // Only the exact role string "Administrador" gets the enterprise connection. Every
            // other role goes through the per-user lookup, which takes idEmpresa, then
            // empresaDbId, then an empty string, plus numeroBaseDatos or an empty string. The
            // other actions in this controller repeat the same selection.
            var role = User.FindFirst(ClaimTypes.Role)?.Value ?? "";
            var db = role == "Administrador"
                ? await ecp.ConnectLorlerelEnterpriseDbAsync()
                : await ecp.ConnectLorlerelForUserDbAsync(
                    User.FindFirst("idEmpresa")?.Value ?? User.FindFirst("empresaDbId")?.Value ?? "",
                    User.FindFirst("numeroBaseDatos")?.Value ?? "");

            // The connection is opened once here, and every catalogue query in the local functions
            // below runs on it.
            using var src = new SqlConnection(db.ConnectionString);
            await src.OpenAsync();
            // One query at a time on the shared connection.
            using var gate = new SemaphoreSlim(1, 1);

            // Reads the key and trimmed description from the named table, keeps rows with ESTATUS
            // of zero or more, and orders them by key; a null column becomes an empty string. The
            // table name is placed directly into the SQL text and is only ever one of the fixed
            // names listed below.
            async Task<IEnumerable<object>> Items(string tabla)
            {
                await gate.WaitAsync();
                try
                {
                    var rows = await src.QueryAsync(
                        $"SELECT CVECLAVE AS clave, RTRIM(DESNOMBRE) AS descripcion FROM dbo.[{tabla}] WHERE ESTATUS>=0 ORDER BY 1");
                    return rows.Select(r => new
                    {
                        clave = ((string)r.clave ?? "").Trim(),
                        descripcion = ((string)r.descripcion ?? "").Trim(),
                    }).ToList();
                }
                finally { gate.Release(); }
            }

            // Countries use the alphabetic key column and DESPAIS instead of CVECLAVE and
            // DESNOMBRE, so they need a query of their own.
            async Task<IEnumerable<object>> Paises()
            {
                await gate.WaitAsync();
                try
                {
                    var rows = await src.QueryAsync(
                        "SELECT CVECLAVEALPHA AS clave, RTRIM(DESPAIS) AS descripcion FROM dbo.[SAT_CARTA_PORTE_CAT_PAIS] WHERE ESTATUS>=0 ORDER BY 1");
                    return rows.Select(r => new
                    {
                        clave = ((string)r.clave ?? "").Trim(),
                        descripcion = ((string)r.descripcion ?? "").Trim(),
                    }).ToList();
                }
                finally { gate.Release(); }
            }

            // Task.WhenAll returns its results in argument order, so the indexes 0 to 19 used in
            // the response must stay aligned with this list. Inserting a catalogue in the middle
            // means shifting every index after it.
            var data = await Task.WhenAll(
                Items("SAT_CARTA_PORTE_CAT_CLAVESUNIDAD"),
                Items("SAT_CARTA_PORTE_CAT_CLASEPESOAUTO"),
                Items("SAT_CARTA_PORTE_CAT_CLASEVEHICULAUTO"),
                Items("SAT_CARTA_PORTE_CAT_CONFIGVEHICULAUTO"),
                Items("SAT_CARTA_PORTE_CAT_ESTADOS"),
                Items("SAT_CARTA_PORTE_CAT_FIGURATRANSPORTE"),
                Items("SAT_CARTA_PORTE_CAT_LOCALIDADES"),
                Items("SAT_CARTA_PORTE_CAT_MARCAAUTO"),
                Items("SAT_CARTA_PORTE_CAT_MATERIALPELIGROSO"),
                Items("SAT_CARTA_PORTE_CAT_MODELOAUTO"),
                Items("SAT_CARTA_PORTE_CAT_MUNICIPIOS"),
                Items("SAT_CARTA_PORTE_CAT_PAQUETEMERCANCIA"),
                Items("SAT_CARTA_PORTE_CAT_PERMISOSAUTOPAN"),
                Items("SAT_CARTA_PORTE_CAT_PERMISOSAUTOTM"),
                Items("SAT_CARTA_PORTE_CAT_TIPOCOMPONENTE"),
                Items("SAT_CARTA_PORTE_CAT_TIPOESTACION"),
                Items("SAT_CARTA_PORTE_CAT_TIPOPERMISO"),
                Items("SAT_CARTA_PORTE_CAT_TIPOSRPORTE"),
                Items("SAT_CARTA_PORTE_CAT_UNIDADPESO"),
                Paises());

            // Besides the catalogues, the response reports which source and database were read, so
            // the client can show where the data came from.
            return Ok(new
            {
                Items = new
                {
                    clavesUnidad = data[0],
                    clasesPesoAuto = data[1],
                    clasesVehiculoAuto = data[2],
                    configsVehiculoAuto = data[3],
                    estados = data[4],
                    figurasTransporte = data[5],
                    localidades = data[6],
                    marcasAuto = data[7],
                    materialesPeligrosos = data[8],
                    modelosAuto = data[9],
                    municipios = data[10],
                    paquetesMercancia = data[11],
                    permisosRecoleccionAuto = data[12],
                    permisosRemolqueAuto = data[13],
                    tiposComponente = data[14],
                    tiposEstacion = data[15],
                    tiposPermiso = data[16],
                    tiposSRPorte = data[17],
                    unidadesPeso = data[18],
                    paises = data[19],
                },
                Source = db.Source,
                DatasourceName = db.DatasourceName,
                DatabaseName = db.DatabaseName,
            });
        }
        catch (Exception ex) { _logger.LogError(ex, "[CPCatalogosLorlerel] Error"); return StatusCode(500, new { error = ex.Message }); }
    }
    // ───────────────────────────────────────────────────────────
    // GET /api/cartaporte/lista

    /// <summary>
    /// Rol TMS en la empresa activa: Administrador/Operador (GESTIÓN) o
    /// Consultor (sólo consulta). Sin empresa activa o sin rol → sin acceso.
    /// Las rutas destructivas usan [RequiresPermission(Actions.TmsConfig)].
    /// </summary>
    private bool TienePermisoTms()
    {
        // Authenticated users with an administration, Operador or Consultor role pass at once.
        // Anyone else passes only if the comma-separated permissions claim contains Actions.Tms,
        // compared without regard to case. Each entry is trimmed and empty entries are dropped, so
        // a claim of " a, ,b" yields "a" and "b".
        var principal = User;
        if (principal?.Identity == null || !principal.Identity.IsAuthenticated) return false;
        var rol = principal.FindFirst(ClaimTypes.Role)?.Value ?? "";
        if (RoleCatalog.EsAdministracion(rol) || RoleCatalog.Es(rol, RoleCatalog.Operador)
            || RoleCatalog.Es(rol, RoleCatalog.Consultor)) return true;
        var perms = (principal.FindFirst("permissions")?.Value ?? "")
            .Split(',', StringSplitOptions.RemoveEmptyEntries | StringSplitOptions.TrimEntries);
        return perms.Contains(Actions.Tms, StringComparer.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Bitácora CFDI 4.0: todas las cartas porte con su folio fiscal (UUID) y estado de
    /// timbrado, al estilo del consolidado del SDK. El UUID se rellena cuando el
    /// complemento se timbra por el MSGAD conectado vía Bridge.
    /// </summary>
    [HttpGet("lista")]
    public async Task<IActionResult> Lista([FromServices] IConnectionStringAccessor ecp)
    {
        try
        {
            // Permission is checked before any database connection is made, and a failed check
            // ends in 403 through Forbid.
            if (!TienePermisoTms()) return Forbid();
            var role = User.FindFirst(ClaimTypes.Role)?.Value ?? "";
            var db = role == "Administrador"
                ? await ecp.ConnectLorlerelEnterpriseDbAsync()
                : await ecp.ConnectLorlerelForUserDbAsync(
                    User.FindFirst("idEmpresa")?.Value ?? User.FindFirst("empresaDbId")?.Value ?? "",
                    User.FindFirst("numeroBaseDatos")?.Value ?? "");

            // Every filter is optional, and a missing parameter stays null. An estatus or cliente
            // value that does not parse as a number is dropped rather than rejected, so
            // "estatus=abc" lists all statuses.
            var q = Request.Query;
            var desde = q.TryGetValue("desde", out var vDesde) ? vDesde.ToString() : null;
            var hasta = q.TryGetValue("hasta", out var vHasta) ? vHasta.ToString() : null;
            int? estatus = null;
            if (q.TryGetValue("estatus", out var vEst) && int.TryParse(vEst, out var estV)) estatus = estV;
            long? cliente = null;
            if (q.TryGetValue("cliente", out var vCli) && long.TryParse(vCli, out var cliV)) cliente = cliV;
            // Blank or whitespace-only search text counts as no search; otherwise the text is
            // trimmed.
            string? buscar = q.TryGetValue("q", out var vBus) && !string.IsNullOrWhiteSpace(vBus)
                ? vBus.ToString().Trim() : null;

            using var conn = new SqlConnection(db.ConnectionString);
            // The request host and port go to the repository with the filters, with port 80 when
            // the Host header carries none. The repository returns both the column metadata and
            // the rows, and they are sent back together.
            var (rows, cols) = await CpRepositorio.ListarCPxAsync(
                conn, Request.Host.Host, Request.Host.Port ?? 80,
                desde, hasta, estatus, cliente, buscar);
            return Ok(new { Columns = cols, Rows = rows, Source = db.Source,
                            DatasourceName = db.DatasourceName, DatabaseName = db.DatabaseName });
        }
        catch (Exception ex) { _logger.LogError(ex, "[CPLista] Error"); return StatusCode(500, new { error = ex.Message }); }
    }
    // GET /api/cartaporte/{id}/xml
    // Genera el XML del complemento Carta Porte 4.0 SIN timbrar (validación SAT).
    [HttpGet("{id:long}/xml")]
    public async Task<IActionResult> XmlComplemento(long id, [FromServices] IConnectionStringAccessor ecp)
    {
        try
        {
            var role = User.FindFirst(ClaimTypes.Role)?.Value ?? "";
            var db = role == "Administrador"
                ? await ecp.ConnectLorlerelEnterpriseDbAsync()
                : await ecp.ConnectLorlerelForUserDbAsync(
                    User.FindFirst("idEmpresa")?.Value ?? User.FindFirst("empresaDbId")?.Value ?? "",
                    User.FindFirst("numeroBaseDatos")?.Value ?? "");

            using var conn = new SqlConnection(db.ConnectionString);
            // The waybill is loaded by its primary key, and a missing row ends in 404 before any
            // bridge call is made.
            var row = await conn.QueryFirstOrDefaultAsync<EnlaceComercialPro.Modulos.Tms.Modelos.CpCartaPorteRow>(
                "SELECT * FROM dbo.CP_CARTAPORTE WHERE CP_CARTAPORTE_ID=@id", new { id });
            if (row == null) return NotFound($"CP_CARTAPORTE {id} no encontrada.");

            // The bridge payload is rebuilt from the stored row on every call, so the XML reflects
            // the row as it is in the database now.
            var body = await PayloadDesdeDb.ConstruirAsync(conn, row,
                Request.Host.Host, Request.Host.Port ?? 80);
            using var cli = _bridgeFactory.CreateTimbrarClient();
            // The bridge produces the complement XML without stamping it. A failed status returns
            // 502 with the bridge's raw body.
            var resp = await cli.PostAsync("api/cartaporte/comprobante-facturacion",
                new StringContent(JsonSerializer.Serialize(body), Encoding.UTF8, "application/json"));
            var json = await resp.Content.ReadAsStringAsync();
            if (!resp.IsSuccessStatusCode) return StatusCode(502, new { error = json });

            using var doc = JsonDocument.Parse(json);
            // A response without an xml property yields an empty string, so the download is an
            // empty file rather than an error.
            var xml = doc.RootElement.TryGetProperty("xml", out var xe) ? (xe.GetString() ?? "") : "";
            // UUID a importar, devuelto en la cabecera X-CartaPorte-Uuid.
            var uuid = doc.RootElement.TryGetProperty("uuidImportar", out var ue) ? (ue.GetString() ?? "") : "";
            // The header is always added, with an empty value when the bridge returned no
            // uuidImportar.
            Response.Headers.Append("X-CartaPorte-Uuid", uuid);
            return File(Encoding.UTF8.GetBytes(xml), "application/xml", $"CartaPorte_{id}.xml");
        }
        catch (Exception ex) { _logger.LogError(ex, "[CPXml] Error"); return StatusCode(500, new { error = ex.Message }); }
    }
    // POST /api/cartaporte/generar — flujo completo, timbrado
    // Persiste CP_CARTAPORTE a partir de los datos/mercancías validados y, si se pide,
    // lo timbra.
    // ───────────────────────────────────────────────────────────
    [HttpPost("generar")]
    [RequiresPermission("TMS", "FacturasSDK")]
    public async Task<IActionResult> Generar([FromBody] JsonElement body,
        [FromServices] IConnectionStringAccessor ecp)
    {
        try
        {
            var role = User.FindFirst(ClaimTypes.Role)?.Value ?? "";
            var db = role == "Administrador"
                ? await ecp.ConnectLorlerelEnterpriseDbAsync()
                : await ecp.ConnectLorlerelForUserDbAsync(
                    User.FindFirst("idEmpresa")?.Value ?? User.FindFirst("empresaDbId")?.Value ?? "",
                    User.FindFirst("numeroBaseDatos")?.Value ?? "");

            // documentId is required: GetProperty throws when it is absent, and the catch turns
            // that into a 500. sustituir and timbrar default to false, while guardar is false only
            // when the body sends false. Non-boolean values for any of these flags make GetBoolean
            // throw.
            long docId = body.GetProperty("documentId").GetInt64();
            bool sustituir = body.TryGetProperty("sustituir", out var sj) && sj.GetBoolean();
            bool guardar = !body.TryGetProperty("guardar", out var gj) || gj.GetBoolean();
            bool timbrar = body.TryGetProperty("timbrar", out var tj) && tj.GetBoolean();

            using var conn = new SqlConnection(db.ConnectionString);

            // ── Nivel de timbrado por cliente (bloqueante) ──
            // Acuse/Borrador impiden CP40 (complemento).
            if (timbrar)
            {
                // A document with no row, or with a null CLIENTEID, gives customer 0, which is
                // still passed to the level query.
                long beidCli = await conn.ExecuteScalarAsync<long?>(
                    "SELECT CLIENTEID FROM dbo.ADMDOCUMENTOS WHERE DOCUMENTOID=@id", new { id = docId }) ?? 0;
                var nivelCte = await CpRepositorio.NivelTimbradoClienteAsync(conn, beidCli);
                // Only the Acuse and Borrador levels block stamping. In that case the request
                // stops with 409, reporting the level code and customer id, before any data is
                // built or saved.
                if (nivelCte is (int)NivelTimbrado.Acuse or (int)NivelTimbrado.Borrador)
                {
                    var nombreNivel = NivelTimbradoExt.FromCode(nivelCte).ToString();
                    return Conflict(new { nivelTimbrado = nivelCte, cliente = beidCli,
                        error = $"El cliente {beidCli} tiene nivel de timbrado {nombreNivel}: no puede emitir con complemento Carta Porte 4.0. Cambie el nivel de timbrado del cliente en Datos Generales de BriteVex Comercial (Nivel 1 = Sólo pago o Con factura)." });
                }
            }

            // Builds the waybill data and goods from the source document. The SAT pass runs only
            // for substitute waybills, and no catalogue service is supplied at this stage.
            var (datos, mercancias) = await CpDatosService.ConstruirAsync(
                conn, docId, Request.Host.Host, Request.Host.Port ?? 80, correrSat: sustituir, sat: null);
            // El usuario puede corregir mercancías / parámetros en la UI → sobreescribe.
            if (body.TryGetProperty("mercancias", out var mj)) mercancias = mj;
            // Each field below is overwritten only when it appears in the body. A string field
            // that is present but null sets null, and pesoBrutoTotal must be a JSON number or
            // GetDouble throws.
            if (body.TryGetProperty("pesoBrutoTotal", out var pb)) datos.PesoBrutoTotal = pb.GetDouble();
            if (body.TryGetProperty("codigoTransporte", out var ct)) datos.CodigoTransporte = ct.GetString();
            if (body.TryGetProperty("numeroGuiaIdentificacion", out var ng)) datos.NumeroGuiaIdentificacion = ng.GetString();
            if (body.TryGetProperty("nombreIdentificacion", out var ni)) datos.NombreIdentificacion = ni.GetString();
            // facturar can only switch billing on; sending false leaves whatever the built data
            // already had.
            if (body.TryGetProperty("facturar", out var fc) && fc.GetBoolean()) datos.Facturar = true;
            if (body.TryGetProperty("notasFactura", out var nf)) datos.NotasFactura = nf.GetString();
            if (body.TryGetProperty("poblacion", out var po)) datos.Poblacion = po.GetString();
            // ── Documento origen de la carta porte ──
            // Sin lista previa: se respeta el override de 1 documento (documentoOrigenId/documentoOrigen).
            long? docOrigenOverride = null;
            string? origenOverride = null;
            if (body.TryGetProperty("documentoOrigenId", out var doid))
                docOrigenOverride = doid.GetInt64();
            if (body.TryGetProperty("documentoOrigen", out var dn))
                origenOverride = dn.GetString();
            // The override id and name are used only when the built data has no origin-document
            // list; if a list exists, both overrides are ignored. Without an override id, the
            // single fallback entry points at the data's own DocumentoId with Orden 1.
            if (datos.DocumentoOrigen == null || datos.DocumentoOrigen.Count == 0)
                datos.DocumentoOrigen = new List<CpDocOrigenEntry>
                {
                    new() { Orden = 1, DocumentoId = docOrigenOverride ?? datos.DocumentoId, Documento = origenOverride }
                };

            // The recorded user is codUsuario, then the email claim, then an empty string.
            var usuario = User.FindFirst("codUsuario")?.Value ?? User.FindFirst(ClaimTypes.Email)?.Value ?? "";

            // SAT catalogues are loaded only when saving or stamping, because only then are
            // addresses filled in; a validation-only request passes sat as null.
            CpSatCatalogosService? sat = null;
            if (guardar || timbrar)
            {
                sat = new CpSatCatalogosService();
                await sat.CargarTablaSatAsync();
                sat.LlenarDomicilios(datos);
            }

            // The repository reports whether stamping succeeded. The guardar flag is not passed to
            // it, and the response's Guardado field echoes the flag as read from the body.
            bool timbrado = await CpRepositorio.PersistirAsync(conn, datos, mercancias,
                usuario, sustituir: sustituir, timbrar: timbrar, sat: sat);

            // The message is chosen in this order: substitute first, then stamped, then stamping
            // requested but not done, then whether the user counts as active for the ERP. For
            // example, sustituir=false, timbrar=true and timbrado=false give the pending-stamp
            // text.
            var msg = sustituir
                ? (timbrar ? "Carta Porte sustitutiva generada y timbrada ante el SAT." : "Carta Porte sustitutiva generada (CFDI de egreso Tipo Relación=04).")
                : (timbrado ? "Carta Porte validada/generada y timbrada ante el SAT."
                   : timbrar ? "Carta Porte validada/generada (timbrado pendiente — revise conectividad/parámetros)."
                   : CpDatosService.EsActivo(usuario) ? "Carta Porte validada y generada (guardado en el ERP, sin timbrar)."
                   : "Carta Porte validada (sin guardar — requiere sesión activa del ERP).");
            // This suffix is appended whenever stamping was requested but did not complete,
            // whatever message was picked above.
            if (timbrar && !timbrado) msg += " (XML guardado; revise timbrado pendiente).";
            // The possibly overridden data and goods are returned, so the client sees the values
            // that were actually used.
            return Ok(new { Datos = datos, Mercancias = mercancias, Guardado = guardar, Timbrado = timbrado, Message = msg });
        }
        catch (Exception ex) { _logger.LogError(ex, "[CPGenerar] Error"); return StatusCode(500, new { error = ex.Message }); }
    }

    /// <summary>
    /// Projects an address row into the lower-camel-case shape used in JSON responses, copying each
    /// field unchanged.
    /// </summary>
    private static object DomJson(CpDomRow d)
    {
        return new
        {
            cp = d.Cp,
            estadoCode = d.EstadoCode,
            municipioCode = d.MunicipioCode,
            coloniaCode = d.ColoniaCode,
            localidadCode = d.LocalidadCode,
            calle = d.Calle,
            numeroExterior = d.NumeroExterior,
            numeroInterior = d.NumeroInterior,
            pais = d.Pais,
        };
    }

    /// <summary>
    /// Builds a freight invoice that refers to waybills. It collects their fiscal UUIDs, converts
    /// the request's concepts into payer concepts, lets CfdiFleteService assemble the CFDI, and
    /// creates the document through ClonarCfdiController. Builder errors return 400 joined with " |
    /// ", an InvalidOperationException also returns 400 with its message, and any other failure
    /// returns 500.
    /// </summary>
    private async Task<IActionResult> CrearFacturaFleteAsync(
        SqlConnection db,
        CpCrearDocReq req,
        CpSrcDocRow src)
    {
        try
        {
            // Referir el UUID de la CP (timbrada por el pluggin a nombre del CLIENTE).
            async Task<string?> UuidDeAsync(long rid)
            {
                // An id of zero or below means no waybill and returns null without a query; a
                // missing row also gives null. An existing row without a folio gives an empty
                // string because of ISNULL.
                if (rid <= 0) return null;
                return await db.ExecuteScalarAsync<string?>(
                    "SELECT TOP 1 ISNULL(FOLIOFISCAL,'') FROM dbo.CP_CARTAPORTE WHERE CP_CARTAPORTE_ID=@id", new { id = rid });
            }
            var uuids = new List<string?>();
            // The first UUID falls back to the source document's waybill only when the request's
            // id gives null; an empty-string folio does not trigger the fallback. For example,
            // request id 0 with source id 15 looks up 15, while request id 7 with a blank folio
            // keeps "". The list can therefore hold null entries.
            uuids.Add(await UuidDeAsync(req.CpCartaPorteId) ?? await UuidDeAsync(src.CpCartaPorteId));
            // Extra waybill ids are appended in request order, after the primary one.
            if (req.CpCartaPorteIds != null)
                foreach (var x in req.CpCartaPorteIds) uuids.Add(await UuidDeAsync(x));
            var paga = CfdiFleteService.AConceptosPaga(req.PagaPorConceptos, req.Conceptos);
            var flete = CfdiFleteService.Construir(
                src.Ruta,
                uuids,
                src.ClienteBeid,
                src.Moneda,
                req.Conceptos,
                paga);
            var cfdi   = flete.Cfdi;
            var errores = flete.Errores;
            if (errores.Count > 0)
                return BadRequest(new { Success = false, Message = string.Join(" | ", errores) });

            // Reached only when the builder reported no errors. The log records the new document
            // id and the UUIDs the builder reports as referred.
            long newDoc = await ClonarCfdiController.CrearFacturaDesdePayloadAsync(db, cfdi);
            _logger.LogInformation("[CFDISDK] FacturaFlete creada DOCUMENTOID={Doc} UUIDs={U}",
                newDoc, string.Join(",", flete.UuidsReferidos));
            // TipoFile and MetodoPago are fixed values in this response, not read back from the
            // created document.
            return Ok(new { Success = true, DocumentoId = newDoc, TipoFile = "CPAFLE", MetodoPago = "PPD" });
        }
        catch (InvalidOperationException vex)
        {
            return BadRequest(new { Success = false, Message = vex.Message });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "[CFDISDK][FacturaFlete] Error");
            return StatusCode(500, new { Success = false, Message = ex.Message });
        }
    }

    /// <summary>En el timbrado automático asegura TIPOTRASLADO=01 (traslado al destinatario) en los COMPLEMENTOS:
    /// el pluggin del ERP lo deja 02/03 (destino base) y el SAT rechaza CP40156 (origen!=destino).</summary>
    private async Task AjustarTrasladoAsync(SqlConnection db, long docId)
    {
        // Sets TIPOTRASLADO to 01 on every complement of every waybill whose origin document is
        // docId, touching only rows that are currently 02 or 03; a NULL is compared as empty and
        // left alone. Any database error is swallowed, so callers cannot tell whether the update
        // ran.
        try
        {
            await db.ExecuteAsync(@"UPDATE c SET TIPOTRASLADO='01' FROM dbo.CP_CARTAPORTECOMPLEMENTO c
                                     JOIN dbo.CP_CARTAPORTE p ON p.CP_CARTAPORTE_ID=c.CP_CARTAPORTE_ID
                                     WHERE p.DOCUMENTOORIGENID=@d AND ISNULL(c.TIPOTRASLADO,'') IN ('02','03')",
                new { d = docId });
        }
        catch { /* best-effort */ }
    }

    // ───────────────────────────────────────────────────────────
    // CATÁLOGO MAESTRO DE VEHÍCULOS — PlacaVM / ConfigVehicular / PermisoSCT / TipoPermiso.

    // ───────────────────────────────────────────────────────────
    // POST /api/cartaporte/vehiculos/guardar — Alta/edición manual + import ERP.
    [HttpPost("vehiculos/guardar")]
    [RequiresPermission("TMS_Config")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> VehiculoGuardar([FromBody] CpVehGuardarReq req,
        [FromServices] IConnectionStringAccessor ecp, [FromServices] ITmsFlotillaService flotilla)
    {
        try
        {
            // Uses the same role-based connection choice as the other actions. The connection is
            // handed unopened to the fleet service, which carries all the save logic.
            var role = User.FindFirst(ClaimTypes.Role)?.Value ?? "";
            var cp = role == "Administrador"
                ? await ecp.ConnectLorlerelEnterpriseDbAsync()
                : await ecp.ConnectLorlerelForUserDbAsync(
                    User.FindFirst("idEmpresa")?.Value ?? User.FindFirst("empresaDbId")?.Value ?? "",
                    User.FindFirst("numeroBaseDatos")?.Value ?? "");
            using var conn = new SqlConnection(cp.ConnectionString);

            // The service returns a success flag and an error text. On failure the same text is
            // sent as both error and message, so the client can read either field.
            var (ok, ex) = await flotilla.GuardarVehiculoAsync(conn, req);
            return ok ? Ok(new { message = "Vehículo guardado." })
                      : BadRequest(new { error = ex, message = ex });
        }
        catch (Exception ex) { _logger.LogError(ex, "[CPVehGuardar] Error"); return StatusCode(500, new { error = ex.Message }); }
    }

    /// <summary>Código SIBUAC de la configuración vehicular: "L…" → 2; si no, suma de dígitos + 7 (fuera de 2..19 → 29).</summary>
    private static int VehiculoSibuac(string config)
    {
        // Null becomes empty and the text is upper-cased first, so "l…" also returns 2. "T3S2"
        // sums its digits to 5 and returns 12, "C2" sums to 2 and returns 9, and "T3S2R4" sums to
        // 9 and returns 16. A value with no digits sums to 0 and returns 29, as does any sum above
        // 19.
        var c = (config ?? "").Trim().ToUpperInvariant();
        if (c.StartsWith("L")) return 2;
        var n = c.Where(char.IsDigit).Sum(ch => ch - '0');
        if (n < 2 || n > 19) return 29;   // desconocido
        return n + 7;
    }

    /// <summary>
    /// Uses the same role shortcut as TienePermisoTms, but the fallback is a Permission claim whose
    /// value equals nombre exactly, rather than the comma-separated permissions list.
    /// </summary>
    private bool TienePermiso(string nombre)
    {
        var principal = User;
        if (principal?.Identity == null || !principal.Identity.IsAuthenticated) return false;
        var rol = principal.FindFirst(ClaimTypes.Role)?.Value ?? "";
        if (RoleCatalog.EsAdministracion(rol) || RoleCatalog.Es(rol, RoleCatalog.Operador)
            || RoleCatalog.Es(rol, RoleCatalog.Consultor)) return true;
        return principal.HasClaim("Permission", nombre);
    }

    // GET /api/cartaporte/ruta-tarifa?cpOrigen=&cpDestino= → un click para el papel verde.
    // Resuelve la ruta (PROVEEDORTA) y el tabulador vigente a la fecha. Nunca 500 por
    // "no hay": es dato, no fallo; el front decide si es avisa-y-sigue o bloquea.
    [HttpGet("ruta-tarifa")]
    [RequiresPermission("TMS", "FacturasSDK")]
    [Microsoft.AspNetCore.RateLimiting.EnableRateLimiting("HeavyOpPolicy")]
    public async Task<IActionResult> RutaTarifa(
        [FromQuery] string? cpOrigen, [FromQuery] string? cpDestino,
        [FromQuery] string? colOrigen, [FromQuery] string? colDestino,
        [FromQuery] string? config, [FromQuery] bool soloTarifa,
        [FromServices] IConnectionStringAccessor ecp,
        [FromServices] ICotizadorFletesService cotizador,
        [FromServices] ITmsService tms)
    {
        // Origin and destination postal codes are required; colonies and config are optional. This
        // action has no catch block, so failures after this check propagate as unhandled
        // exceptions.
        if (string.IsNullOrWhiteSpace(cpOrigen) || string.IsNullOrWhiteSpace(cpDestino))
            return BadRequest(new { error = "Se requieren CP de origen y destino." });
        var role = User.FindFirst(ClaimTypes.Role)?.Value ?? "";
        var db = role == "Administrador"
            ? await ecp.ConnectLorlerelEnterpriseDbAsync()
            : await ecp.ConnectLorlerelForUserDbAsync(
                User.FindFirst("idEmpresa")?.Value ?? User.FindFirst("empresaDbId")?.Value ?? "",
                User.FindFirst("numeroBaseDatos")?.Value ?? "");
        using var conn = new SqlConnection(db.ConnectionString);

        // Without config, the quote uses the current year and month, load type "S" and no
        // proximity. With config, the values parsed by the cotizador replace all four.
        int anio = DateTime.Now.Year, mes = DateTime.Now.Month; string tipoCarga = "S", prox = "";
        if (!string.IsNullOrWhiteSpace(config))
        {
            var p = await cotizador.ProcesarConfiguracionAsync(config);
            anio = p.Anio; mes = p.Mes; tipoCarga = p.TipoCarga; prox = p.Proximidad;
        }
        // Paridad con el cotizador: agrupación por CONSOLIDADO_VALORES cuando existe;
        // la custodia NO agrupa.
        bool custodia = tipoCarga == "C";
        // Custody loads skip grouping entirely: agrupacion stays null and no grouping query runs.
        var agrupacion = custodia ? null
            : await tms.ObtenerCodigoAgrupacionAsync(conn, cpDestino, cpDestino, new[] { colDestino ?? "" });
        // The high-sierra flag needs both a "remoto" proximity and the destination code in the
        // returned list. Because && short-circuits, the list is fetched only when the proximity
        // matches.
        bool lerdo = prox == "remoto" && (await tms.ObtenerCpsAltaSierraAsync(conn)).Contains(cpDestino);

        // Aviso externo de tráfico/clima: se consulta sólo con soloTarifa=false.
        AvisoTrafico? aviso = null; string? avisoError = null;
        // A failed traffic lookup does not stop the quote: its message goes into traficoError and
        // the tariff is still returned. The route text uses codes cut to five characters, so
        // "76000-1" becomes "76000".
        if (!soloTarifa)
        {
            try { aviso = await EnlaceTraficoClient.ObtenerAvisoAsync(
                    $"{Corta(cpOrigen, 5)} - {Corta(cpDestino, 5)}"); }
            catch (Exception ex) { avisoError = "Tráfico/clima: " + ex.Message; }
        }

        // The tariff calculation and the distance lookup use the full postal codes, not the
        // shortened ones.
        var r = await cotizador.CalcularAsync(conn, cpOrigen, cpDestino, colOrigen, colDestino,
            anio, mes, agrupacion, custodia: custodia);
        // The distance feeds the km block. At 150 km tripleAplica is true, at 138 or less it is
        // false, and a null or non-positive distance gives km as null.
        var km = await tms.ObtenerKmRutaAsync(conn, cpOrigen, cpDestino);

        // A missing route or tariff is reported as data, never as an error status: rutaEncontrada
        // is false, tarifa is null and semaforo is red. An exact route gives green and a non-exact
        // one gives amber. fleteBase falls back to flete when no tariff-only figure exists.
        return Ok(new {
            configuracion = new { anio, mes, tipoCarga, proximidad = prox },
            rutaEncontrada = r.RutasEncontradas.Count > 0, exacta = r.RutaExacta,
            rutas = r.RutasEncontradas.Select(x => new { cpOrigen = x.Origen, cpDestino = x.Destino, proveedor = x.Proveedor, tipo = x.Tipo }),
            tarifa = r.Tarifa is { } t ? new { origen = t.OrigenCP, destino = t.DestinoCP, proveedor = t.Proveedor,
                flete = t.CostoFlete, unidad = t.Unidad, anio = t.Anio, envases = t.Envases, maniobras = t.Maniobras } : null,
            // Consistencia flete/tarifas: el flete que SUGIERE es el mismo integro que luego
            // guarda (flete trae la maniobra de entrada adentro cuando Maniobras es Si).
            // fleteBase = tarifa sin maniobra; maniobraEntrada = el sobreprecio que añade.
            resumen = new { flete = r.Flete, iva = r.Iva, retencionIva = r.RetencionIva,
                retencionIsr = r.RetencionIsr, total = r.TotalCarta,
                fleteBase = r.TarifaFlete ?? r.Flete, maniobraEntrada = r.Sobreprecio },
            sugerencias = new { iva = r.SugerirIva, retencionIva = r.SugerirRetencionIva, retencionIsr = r.SugerirRetencionIsr },
            sobreprecioMeta = new { tipo = r.SobreprecioMetaTipo, valor = r.SobreprecioMetaValor,
                costoFletePurePdf = r.CostoFletePurePdf ?? 0 },
            sobreprecios = new { aplica = r.AplicaSobreprecios, agrupacion, lerdoVerificado = lerdo,
                lerdoSugerido = r.LerdoPorPatron },
            calculo = r.DesgloseHtml,
            // Si el viaje pasa de 138 km el costo se triplica; se informa el kilometraje del proveedor.
            km = km is > 0 ? new { provedor = km.Value, limiteTriple = 138, tripleAplica = km.Value > 138 } : null,
            trafico = aviso,
            traficoError = avisoError,
            destinacion = await ConsultarDestinacionAsync(conn),
            // Semáforo de riesgo del viaje según la ruta encontrada.
            semaforo = r.RutasEncontradas.Count == 0 ? "rojo" : (r.RutaExacta ? "verde" : "amarillo"),
            simboloMoneda = "$",
        });
    }

    private static string Corta(string? s, int max)
    {
        // Null becomes empty; the text is then trimmed, the case-sensitive ", QUERETARO" is
        // removed, and the result is cut to max characters. For example, "Centro, QUERETARO" with
        // max 5 gives "Centr". The same helper also limits column lengths when saving locations.
        s = (s ?? "").Trim().Replace(", QUERETARO", "", StringComparison.InvariantCulture);
        return s.Length <= max ? s : s[..max];
    }

    // GET /api/cartaporte/ubicaciones — catálogo manual de ubicaciones (colonias).
    [HttpGet("ubicaciones")]
    [RequiresPermission("TMS", "FacturasSDK")]
    public async Task<IActionResult> UbicacionesLista([FromServices] IConnectionStringAccessor ecp)
    {
        try
        {
            var role = User.FindFirst(ClaimTypes.Role)?.Value ?? "";
            var db = role == "Administrador"
                ? await ecp.ConnectLorlerelEnterpriseDbAsync()
                : await ecp.ConnectLorlerelForUserDbAsync(
                    User.FindFirst("idEmpresa")?.Value ?? User.FindFirst("empresaDbId")?.Value ?? "",
                    User.FindFirst("numeroBaseDatos")?.Value ?? "");
            using var conn = new SqlConnection(db.ConnectionString);
            // Lists every location, deactivated ones included; the Activo column is returned so
            // the client can tell them apart.
            var rows = await conn.QueryAsync(
                "SELECT Cp, EstadoCode, MunicipioName, LocalidadName, Colonia, Activo FROM dbo.CP_CatalogoUbicacion ORDER BY Cp");
            return Ok(new { rows });
        }
        catch (Exception ex) { _logger.LogError(ex, "[Ubicaciones] Error"); return StatusCode(500, new { error = ex.Message }); }
    }

    // POST /api/cartaporte/ubicaciones/guardar — alta/edición de una ubicación.
    [HttpPost("ubicaciones/guardar")]
    [RequiresPermission("TMS", "FacturasSDK")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> UbicacionGuardar([FromBody] CpUbicGuardarReq req,
        [FromServices] IConnectionStringAccessor ecp)
    {
        try
        {
            // CP and colony name are required; state, municipality and locality may be empty.
            if (req == null || string.IsNullOrWhiteSpace(req.Cp) || string.IsNullOrWhiteSpace(req.Colonia))
                return BadRequest(new { error = "CP y nombre de colonia son obligatorios." });
            var role = User.FindFirst(ClaimTypes.Role)?.Value ?? "";
            var db = role == "Administrador"
                ? await ecp.ConnectLorlerelEnterpriseDbAsync()
                : await ecp.ConnectLorlerelForUserDbAsync(
                    User.FindFirst("idEmpresa")?.Value ?? User.FindFirst("empresaDbId")?.Value ?? "",
                    User.FindFirst("numeroBaseDatos")?.Value ?? "");
            using var conn = new SqlConnection(db.ConnectionString);
            // Upserts on CP plus colony among active rows only. An active match is updated in
            // place, but a match that was deactivated leads to a new active row inserted with
            // CtrlVer 1. The colony used for matching is trimmed and cut to 80 characters, so
            // names that differ only beyond that point hit the same row, and a null municipality
            // or locality is stored as an empty string.
            await conn.ExecuteAsync(@"
                IF EXISTS (SELECT 1 FROM dbo.CP_CatalogoUbicacion WHERE Cp=@Cp AND Colonia=@Colonia AND Activo=1)
                    UPDATE dbo.CP_CatalogoUbicacion SET EstadoCode=@EstadoCode, MunicipioName=@MunicipioName,
                        LocalidadName=@LocalidadName, FECHAULTIMAMODIF=GETDATE()
                    WHERE Cp=@Cp AND Colonia=@Colonia AND Activo=1
                ELSE
                    INSERT INTO dbo.CP_CatalogoUbicacion (Cp,EstadoCode,MunicipioName,LocalidadName,Colonia,Activo,CtrlVer,FechaAlta,FECHAULTIMAMODIF)
                    VALUES (@Cp,@EstadoCode,@MunicipioName,@LocalidadName,@Colonia,1,1,GETDATE(),GETDATE())",
                new { Cp = req.Cp.Trim(), req.EstadoCode, MunicipioName = Corta(req.MunicipioName, 120),
                      LocalidadName = Corta(req.LocalidadName, 80), Colonia = Corta(req.Colonia, 80) });
            return Ok(new { message = "Ubicación guardada." });
        }
        catch (Exception ex) { _logger.LogError(ex, "[Ubicaciones] Guardar error"); return StatusCode(500, new { error = ex.Message }); }
    }

    // POST /api/cartaporte/ubicaciones/baja — soft-delete (Activo=0).
    [HttpPost("ubicaciones/baja")]
    [RequiresPermission("TMS", "FacturasSDK")]
    [ValidateAntiForgeryToken]
    public async Task<IActionResult> UbicacionBaja([FromBody] CpUbicBajaReq req,
        [FromServices] IConnectionStringAccessor ecp)
    {
        try
        {
            // A null body or a blank CP is rejected; a null colony is matched as an empty string.
            if (string.IsNullOrWhiteSpace(req?.Cp)) return BadRequest(new { error = "CP obligatorio." });
            var role = User.FindFirst(ClaimTypes.Role)?.Value ?? "";
            var db = role == "Administrador"
                ? await ecp.ConnectLorlerelEnterpriseDbAsync()
                : await ecp.ConnectLorlerelForUserDbAsync(
                    User.FindFirst("idEmpresa")?.Value ?? User.FindFirst("empresaDbId")?.Value ?? "",
                    User.FindFirst("numeroBaseDatos")?.Value ?? "");
            using var conn = new SqlConnection(db.ConnectionString);
            // Deactivates every row with that CP and colony, including rows already inactive, and
            // reports success even when no row matched.
            await conn.ExecuteAsync("UPDATE dbo.CP_CatalogoUbicacion SET Activo=0, FECHAULTIMAMODIF=GETDATE() WHERE Cp=@Cp AND Colonia=@Col",
                new { Cp = req.Cp.Trim(), Col = req.Colonia ?? "" });
            return Ok(new { message = "Baja exitosa." });
        }
        catch (Exception ex) { _logger.LogError(ex, "[Ubicaciones] Baja error"); return StatusCode(500, new { error = ex.Message }); }
    }
}
