/*
 * Saves a freight shipment location after checking the request in a fixed order: name, country,
 * postal code, state, optional RFC, then the SAT catalogues read over an open SQL connection. The
 * name is then checked for duplicates under a lock inside one transaction. The location is either
 * inserted with a new or reused address detail, or updated, with its existing detail row changed
 * in place when allowed. A second endpoint returns location statistics from the same repository,
 * and both endpoints turn any exception into a 500 JSON response.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

public partial class CartaPorteController : ControllerBase
{
    [HttpPost("ubicacion/guardar")]
    public async Task<IActionResult> GuardarUbicacion([FromBody] CpUbicGuardarReq req, [FromServices] IConnectionStringAccessor? ecp = null)
    {
        if (req == null) return BadRequest(new { ok = false, error = "Datos no recibidos." });

        // The value returned by Corta with limit 255 must still have at least three characters, so
        // a two-letter name gets a 400.
        var nombre = Corta(req.Nombre, 255);
        if (nombre.Length < 3) return BadRequest(new { ok = false, error = "Nombre mínimo 3 caracteres." });

        var dom = req.Domicilio ?? new CpUbicDomReq();
        var pais = Corta(dom.Pais, 3).ToUpperInvariant();
        // An empty country defaults to MEX, and any other value is rejected after upper-casing, so
        // "usa" becomes "USA" and returns 400.
        if (pais.Length == 0) pais = "MEX";
        if (pais != "MEX") return BadRequest(new { ok = false, error = "Solo México soportado." });

        var cp = Corta(dom.Cp, 5);
        // The postal code must be exactly five digits, so "0612" or "06A00" fails here.
        if (cp.Length != 5 || !cp.All(char.IsDigit)) return BadRequest(new { ok = false, error = "Código postal ausente" });

        var edo = Corta(dom.EstadoCode, 10).ToUpperInvariant();
        if (edo.Length == 0) return BadRequest(new { ok = false, error = "Estado (clave SAT) ausente" });

        var rfc = Corta(req.Rfc, 30).ToUpperInvariant();
        // The RFC is optional and is only pattern-checked when present.
        if (rfc.Length > 0 && !TaxIdPattern.Detect(rfc).EsValido) return BadRequest(new { ok = false, error = "RFC inválido" });

        try
        {
            // The connection is opened inside the try, so any failure here, including a missing
            // accessor, ends in the generic 500 response.
            using var conn = new SqlConnection(ecp!.GetConexionIBC());
            await conn.OpenAsync();

            // Validar domicilio contra catálogos SAT; si no pasa, se rechaza con 400.
            var errs = await CartaPorteCatalogosSat.ValidarUbicacionesAsync(conn, new CartaPorteCatalogosSat.Entrada
            {
                Ubicaciones =
                {
                    new CartaPorteCatalogosSat.Ubic
                    {
                        // The check always sends a single fiscal-address entry with the country
                        // fixed to MEX, whatever the request's country field held.
                        Tipo = "DomicilioFiscal",
                        Rfc = rfc,
                        Domicilio = new CartaPorteCatalogosSat.Dom
                        {
                            Cp = cp,
                            Estado = edo,
                            Municipio = Corta(dom.MunicipioCode, 10),
                            Colonia = Corta(dom.ColoniaCode, 10),
                            Pais = "MEX"
                        }
                    }
                }
            });
            // The response returns the catalogue error list together with a summary message.
            if (errs.Count > 0) return BadRequest(new { ok = false, errores = errs, error = "Datos no pasan validación de catálogos SAT" });

            long colonoCod = 0;
            string colonoDesc = "";
            // Without an RFC, colonoCod stays 0 and colonoDesc stays empty; a null description is
            // also stored as empty.
            if (rfc.Length > 0)
            {
                var (cod, desc) = await MirrorRepositorio.VerificarRfcColonoTmsAsync(conn, rfc);
                colonoCod = cod;
                colonoDesc = desc ?? "";
            }

            var resolved = await MirrorRepositorio.ResolverNombresCpAsync(conn, cp, Corta(dom.ColoniaCode, 10));
            // A null lookup result is replaced by an empty row, so the name fields below still
            // read from an object.
            var resolvedInfo = resolved ?? new CpNombresCpRow();
            // The catalogue, RFC and postal-code reads run before the transaction begins, so they
            // are not part of it.
            using var tx = conn.BeginTransaction();

            // The key is built from the upper-cased name, so "Bodega" and "BODEGA" share one lock
            // key. The lock is taken before the duplicate lookup and any write.
            await MirrorRepositorio.AdquirirLockAplicacionAsync(conn, tx, "cp_ubic_nombre:" + nombre.ToUpperInvariant(), 5540);

            var existenteNombre = await MirrorRepositorio.GetIdByNombreAsync(conn, tx, nombre, req.Id);
            // Any positive id means another location holds the name. The transaction is rolled
            // back before the 409 is returned.
            if (existenteNombre > 0)
            {
                tx.Rollback();
                return Conflict(new { ok = false, existenteId = existenteNombre, error = $"Ya existe una ubicación con el nombre '{nombre}'." });
            }

            var det = new
            {
                cp,
                edo,
                edoN = Corta(resolvedInfo.Estado, 15),
                mun = Corta(dom.MunicipioCode, 10),
                munN = Corta(resolvedInfo.Municipio, 255),
                col = Corta(dom.ColoniaCode, 10),
                colN = Corta(resolvedInfo.Colonia, 255),
                loc = Corta(dom.LocalidadCode, 10),
                calle = Corta(dom.Calle, 255),
                ext = Corta(dom.NumeroExterior, 15),
                inte = Corta(dom.NumeroInterior, 15)
            };

            long infoId;
            long detalleId;
            // A positive request id takes the update path; zero or a negative id inserts a new
            // location.
            if (req.Id > 0)
            {
                var diAnterior = await MirrorRepositorio.GetDomicilioInfoPorIdAsync(conn, tx, req.Id);
                if (diAnterior == null)
                {
                    tx.Rollback();
                    return NotFound(new { ok = false, error = "Ubicación no encontrada." });
                }
                long idDetAnterior = diAnterior.AddressDetailId;
                // Because of the && short-circuit, the existence check runs only when the record
                // already has a detail id.
                bool detalleCompartido = idDetAnterior > 0
                    && await MirrorRepositorio.ExisteDomicilioDetalleAsync(conn, tx, idDetAnterior, diAnterior.Id);

                // With no detail id, or when the check returns true, a detail is obtained or
                // created instead of editing the existing row in place.
                if (idDetAnterior <= 0 || detalleCompartido)
                {
                    detalleId = await MirrorRepositorio.ObtenerOCrearDetalleParaCpUbicAsync(conn, tx, det);
                }
                else
                {
                    // The same values as det are sent, plus a, which names the detail row to
                    // overwrite.
                    await MirrorRepositorio.ActualizarDetalleParaCpUbicAsync(conn, tx, new
                    {
                        det.cp,
                        det.edo,
                        det.edoN,
                        det.mun,
                        det.munN,
                        det.col,
                        det.colN,
                        det.loc,
                        det.calle,
                        det.ext,
                        det.inte,
                        a = idDetAnterior
                    });
                    detalleId = idDetAnterior;
                }

                await MirrorRepositorio.ActualizarDomicilioInfoAsync(conn, tx,
                    diAnterior.Id, nombre, colonoCod, detalleId);

                infoId = diAnterior.Id;
            }
            else
            {
                detalleId = await MirrorRepositorio.ObtenerOCrearDetalleParaCpUbicAsync(conn, tx, det);

                infoId = await MirrorRepositorio.InsertarDomicilioInfoAsync(conn, tx,
                    nombre, colonoCod, detalleId);
            }

            // This is the only commit. Early returns roll back explicitly, and an exception leaves
            // the transaction uncommitted when it is disposed.
            tx.Commit();

            _logger.Trace("Carta Porte ubic guardada id={Id} nombre={Nombre} user={User} nombreTms={NombreTms}",
                infoId, nombre, User?.Identity?.Name ?? "", colonoCod);

            // The aviso text appears only when an RFC was sent but the lookup returned code 0.
            return Ok(new
            {
                ok = true,
                id = infoId,
                nombre = nombre,
                empresaLigada = colonoDesc,
                aviso = rfc.Length > 0 && colonoCod == 0
                    ? "Solicitud de verificación enviada a tráfico."
                    : ""
            });
        }
        catch (Exception ex)
        {
            _logger.Error(ex, "Error guardando ubicación Carta Porte");
            return StatusCode(500, new { ok = false, error = "Error guardando ubicación" });
        }
    }

    [HttpGet("ubicacion/estadisticas")]
    public async Task<IActionResult> EstadisticasUbicaciones([FromServices] IConnectionStringAccessor? ecp = null)
    {
        try
        {
            // No OpenAsync call is made here before the connection is handed to the repository.
            using var conn = new SqlConnection(ecp!.GetConexionIBC());

            var stats = await MirrorRepositorio.ListarUbicacionesEstadisticasCartaPorteAsync(conn);

            return Ok(new { ok = true, items = stats });
        }
        catch (Exception ex)
        {
            _logger.Error(ex, "Error obteniendo estadísticas de ubicaciones Carta Porte");
            return StatusCode(500, new { ok = false, error = "Error interno del servidor" });
        }
    }
}
