/*
 * Validates and saves fleet drivers, and builds a route quote plus a stored rate between two
 * postal codes, as two endpoints of a partial controller. Saving runs every field through Corta,
 * checks the RFC structure, license length and optional postal code, and cross-checks the address
 * with AlertasCecoweAsync. Only then does it test RFC uniqueness and load or create the record.
 * The quote opens a connection only to resolve both codes, then calls the quoting and rate
 * services. Both endpoints answer with anonymous JSON carrying an ok flag and turn unexpected
 * exceptions into a 500.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

public partial class CartaPorteController : Microsoft.AspNetCore.Mvc.ControllerBase
{

    /// <summary>Guarda/actualiza un operador de flotilla. Requiere sesión interna.</summary>
    [HttpPost("cp-operador-guardar")]
    public async Task<IActionResult> CpOperadorGuardar([FromBody] CpOpGuardarReq? req, [FromServices] IConnectionStringAccessor ecp, [FromServices] ITmsFlotillaService flotilla)
    {
        // A missing body is rejected before any field is read.
        if (req is null) return BadRequest(new { ok = false, error = "Datos del operador requerido." });
        var nombre = Corta(req.Nombre, 200);
        // A name shorter than three characters after Corta, such as "Al", is rejected.
        if (nombre.Length < 3) return BadRequest(new { ok = false, error = "El nombre del operador es requerido." });

        // The RFC is uppercased before validation, so the stored value and the exact == duplicate
        // comparison below use the same case.
        var rfc = Corta(req.Rfc, 13).ToUpperInvariant();
        var val = RfcValidator.ValidarEstructura(rfc);
        // Both structurally invalid and generic RFCs are refused, and a null Mensaje falls back to
        // "inválido".
        if (!val.EsValido || val.EsGenerico)
            return BadRequest(new { ok = false, error = "RFC del operador no válido: " + (val.Mensaje ?? "inválido") });

        var lic = Corta(req.NumLicencia, 20).ToUpperInvariant();
        // The license must be 6 to 20 characters, so "AB123" (5 characters) is rejected.
        if (lic.Length < 6 || lic.Length > 20)
            return BadRequest(new { ok = false, error = "El número de licencia de conducir es obligatorio (mínimo 6 caracteres) por la normatividad del pedimento de carretera." });

        // A missing address becomes an empty request, so the dom fields below can be read without
        // null checks.
        var dom = req.Domicilio ?? new CpUbicDomReq();
        var domCp = Corta(dom.Cp, 5);
        // The postal code is optional: empty passes, otherwise it must be exactly five digits, so
        // "0610" and "06l00" both fail.
        if (domCp.Length > 0 && (domCp.Length != 5 || !domCp.All(char.IsDigit)))
            return BadRequest(new { ok = false, error = "CP del operador inválido." });

        try
        {
            // The using declaration keeps this connection open until the try block ends, so it
            // stays open through the flotilla calls as well.
            await using var c = R(ecp.GetConexionIBC());

            // Cotejo CCP3 de refuerzo.
            if (domCp.Length > 0)
            {
                // The catalog cross-check runs only when a postal code was given, with the country
                // fixed to MEX and the state uppercased, as they are stored later.
                var alertas = await AlertasCecoweAsync(c, new CartaPorteCatalogosSat.Entrada
                {
                    RfcFigura = rfc,
                    DomFigura = new CartaPorteCatalogosSat.Dom
                    {
                        Cp = domCp,
                        Estado = Corta(dom.EstadoCode, 10).ToUpperInvariant(),
                        Municipio = Corta(dom.MunicipioCode, 10),
                        Colonia = Corta(dom.ColoniaCode, 10),
                        Pais = "MEX"
                    }
                });
                // Any single alert rejects the save, and the full list goes back as errores.
                if (alertas.Count > 0) return BadRequest(new { ok = false, errores = alertas, error = "El domicilio (operador) no cotejó contra CCP3 del SAT. Verifica los datos." });
            }

            // Verificar si el RFC ya existe con otro Id (análogo CP4)
            var existente = (await flotilla.ListarOperadoresAsync(false)).FirstOrDefault(o => o.Rfc == rfc && o.Id != req.Id);
            // Any operator with the same RFC and a different Id counts as a duplicate. Editing Id
            // 7 with an RFC already held by Id 7 passes, but if Id 9 holds it, the answer is 409
            // with existenteId 9.
            if (existente is not null)
            {
                return Conflict(new
                {
                    ok = false,
                    existenteId = existente.Id,
                    error = $"El operador '{existente.Nombre}' ya existe con RFC '{rfc}'. Edita el existente para no crear duplicados."
                });
            }

            TmsOperador? op;
            // A positive Id means edit, and the record must exist or the answer is 404. Zero or a
            // negative Id creates a new active operator.
            if (req.Id > 0)
            {
                op = await flotilla.ObtenerOperadorAsync(req.Id);
                if (op is null) return NotFound(new { ok = false, error = "El operador no existe." });
            }
            else
            {
                op = new TmsOperador { Activo = true };
            }

            // Every field is overwritten from the request, so on edit an omitted address replaces
            // the stored address fields. Activo is left as loaded.
            op.Nombre = nombre;
            op.Rfc = rfc;
            op.NumLicencia = lic;
            op.DomCp = domCp;
            op.DomEstadoCode = Corta(dom.EstadoCode, 10).ToUpperInvariant();
            op.DomMunicipioCode = Corta(dom.MunicipioCode, 10);
            op.DomColoniaCode = Corta(dom.ColoniaCode, 10);
            op.DomCalle = Corta(dom.Calle, 200);
            op.DomNumExt = Corta(dom.NumeroExterior, 20);
            op.DomNumInt = Corta(dom.NumeroInterior, 20);
            // The country is always MEX, matching Pais in the catalog check.
            op.DomPais = "MEX";

            // The id returned by the service, not req.Id, is logged and sent back, so a new
            // operator's id comes from here.
            var id = await flotilla.GuardarOperadorAsync(op);
            _logger.LogInformation("CartaPorte CP17 operador guardado Id={Id} por usuario={U}", id, User?.Identity?.Name ?? "");
            return Ok(new { ok = true, id, nombre });
        }
        catch (Exception ex)
        {
            // Any failure, including the catalog check, logs a warning and returns a generic 500
            // without exception details.
            _logger.LogWarning(ex, "CartaPorte CP17 operador guardar falló");
            return StatusCode(500, new { ok = false, error = "No se pudo guardar el operador." });
        }
    }

    /// <summary>Cotización de flete + datos de ruta y tarifa entre dos CP.</summary>
    [HttpGet("cp-flete")]
    public async Task<IActionResult> CpFlete(string? cpOrigen, string? cpDestino, string? colOrigen, string? colDestino, string? config, bool soloTarifa, [FromServices] IConnectionStringAccessor ecp, [FromServices] ICotizadorFletesService cotizador, [FromServices] ITmsService tms)
    {
        // Both codes must pass Sql.EsNombrePbaValido with a limit of 30, or the request gets a
        // 400.
        if (!SynoBex.Services.Sql.EsNombrePbaValido(cpOrigen, 30) || !SynoBex.Services.Sql.EsNombrePbaValido(cpDestino, 30))
            return BadRequest(new { ok = false, error = "CP origen/destino inválido." });
        try
        {
            CpCpRow? origen, destino;
            // The connection covers only the two catalog lookups and is disposed before the
            // external quoting and rate calls.
            await using (var c = R(ecp.GetConexionIBC()))
            {
                // The colony is optional, and null is passed as an empty string.
                origen = await ResolverCpCpAsync(c, cpOrigen!, colOrigen ?? "");
                destino = await ResolverCpCpAsync(c, cpDestino!, colDestino ?? "");
            }

            // An unresolved code answers 200 with ok false. If both fail, the origin code is the
            // one named.
            if (origen is null || destino is null)
                return Ok(new { ok = false, error = $"CP {(origen is null ? cpOrigen : cpDestino)} no resuelto en el catálogo SAT — no se puede cotizar." });

            // The vehicle value is derived once, so the quote and the rate lookup use the same
            // one.
            var veh = VehiculoSibuac(config ?? "");

            // This placeholder stays when soloTarifa is true, so ruta then reports ok false with
            // an empty error.
            object flete = new { ok = false, error = "" };
            if (!soloTarifa)
            {
                // Both state codes must map through EstadoSibuac. Because of short-circuiting, siD
                // is assigned only after the origin maps.
                if (!EstadoSibuac.TryGetValue(origen.EstadoCode, out var siO) || !EstadoSibuac.TryGetValue(destino.EstadoCode, out var siD))
                    flete = new { ok = false, error = "El estado de origen/destino no resuelve a un código SCT — no se cotiza." };
                else
                {
                    var input = new CotizacionFleteRequest
                    {
                        EstadoOrigen = siO.ToString(),
                        CiudadOrigen = origen.Municipio,
                        EstadoDestino = siD.ToString(),
                        CiudadDestino = destino.Municipio,
                        Vehiculo = veh,
                        IdaYVuelta = false,
                        Detallada = false
                    };
                    // The quote is requested one way and not detailed.
                    var r = await cotizador.CotizarAsync(input);
                    // Distance is rounded to one decimal and tolls to two, so 512.46 km gives
                    // 512.5. A failure with a blank error gets a fallback message.
                    flete = r.Ok
                        ? new
                        {
                            ok = true,
                            distanciaKm = Math.Round(r.DistanciaKm, 1),
                            casetas = Math.Round(r.PeajeTotal, 2),
                            tiempo = r.Tiempo ?? "",
                            fuente = r.FuenteRuta ?? "",
                            vehiculo = r.Vehiculo ?? "",
                            origen = r.Origen ?? "",
                            destino = r.Destino ?? "",
                            error = ""
                        }
                        : new { ok = false, error = string.IsNullOrWhiteSpace(r.Error) ? "Sin respuesta de tarifas ahora." : r.Error };
                }
            }

            // tarifa stays null without TMS permission, and permisoTarifa is derived from that
            // null.
            object? tarifa = null;
            if (TienePermisoTms())
            {
                // The rate is looked up by municipality and state code of both ends plus the
                // vehicle.
                var t = await tms.BuscarTarifaAsync(origen.Municipio, destino.Municipio, origen.EstadoCode, destino.EstadoCode, veh);
                // A hit needs both Encontrada and a Tarifa value. Otherwise a zeroed object with
                // the same keys is returned, so clients always read the same shape.
                tarifa = t.Encontrada && t.Tarifa is not null
                    ? new
                    {
                        encontrada = true,
                        tarifa = t.Tarifa.Value,
                        ruta = t.RutaTarifa ?? "",
                        unidad = t.Unidad ?? "",
                        canal = t.Canal ?? "",
                        revisar = t.Revisar,
                        nota = t.Nota ?? "",
                        variantes = t.Variantes,
                        exacta = t.Exacta
                    }
                    : new
                    {
                        encontrada = false,
                        tarifa = 0m,
                        ruta = "",
                        unidad = "",
                        canal = "",
                        revisar = false,
                        nota = "",
                        variantes = 0,
                        exacta = false
                    };
            }

            // The cp values are echoed as received. puedeGuardarTarifa comes from a separate
            // permission check than the one that gates tarifa.
            return Ok(new
            {
                ok = true,
                origen = new { cp = cpOrigen, estado = origen.Estado, estadoCode = origen.EstadoCode, municipio = origen.Municipio },
                destino = new { cp = cpDestino, estado = destino.Estado, estadoCode = destino.EstadoCode, municipio = destino.Municipio },
                vehiculoSibuac = veh,
                ruta = flete,
                tarifa,
                permisoTarifa = tarifa is not null,
                puedeGuardarTarifa = TienePermiso("9999")
            });
        }
        catch (Exception ex)
        {
            // Both codes are logged, so a failing pair can be identified.
            _logger.LogWarning(ex, "CartaPorte CP16 cp-flete {O}->{D}", cpOrigen, cpDestino);
            return StatusCode(500, new { ok = false, error = "No se pudo calcular la cotización ahora." });
        }
    }
}
