/*
 * Validates and saves a vehicle's Carta Porte record, and serves the trailer catalogue and
 * gross-weight recalculation. Guardar first checks the request fields by unit type, then checks
 * the SAT catalogues on an open connection. It then locks the plate, rejects a duplicate, and
 * updates or inserts inside one transaction. Only after the commit does it optionally copy a road
 * unit into the fleet service. Every endpoint builds its own connection from the injected
 * accessor.
 */
using EnlaceComercialPro.Modulos.Tms.Modelos;
using EnlaceComercialPro.Modulos.Tms.Servicios;
using EnlaceComercialPro.Services;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Tms.Controllers;

/// <summary>
/// Carta Porte por vehículo.
/// La operación depende del tipo:
///   Autotransporte → guarda los datos SAT del vehículo (configuración vehicular, permiso SCT,
///     seguros, año y pesos) y, si se pide, replica la unidad en el módulo TMS.
///   Marítimo → guarda la unidad con su subtipo de remolque.
/// </summary>
public partial class CartaPorteController
{
    [HttpPost("guardar")]
    public async Task<IActionResult> Guardar([FromBody] CpVehGuardarReq req,
        [FromServices] IConnectionStringAccessor ecp,
        [FromServices] ITmsFlotillaService flotilla)
    {
        if (req == null) return BadRequest(new { ok = false, error = "Datos no válidos." });

        // Any value other than "maritimo", compared case-insensitively, including a null Tipo, is
        // handled as road transport.
        bool maritimo = string.Equals(req.Tipo, "maritimo", StringComparison.OrdinalIgnoreCase);
        string nombre = Corta(req.Nombre, 200);
        if (nombre.Length < 3) return BadRequest(new { ok = false, error = "El nombre del vehículo es obligatorio (mín. 3)." });

        // The plate is uppercased and has its spaces and slashes removed before the pattern check,
        // so " gt g09/uao" becomes "GTG09UAO"; this normalized form is what gets locked, compared
        // and stored.
        string placa = Corta(req.Placa, 18).ToUpperInvariant().Replace(" ", "").Replace("/", "");
        if (!RxPlaca.IsMatch(placa)) return BadRequest(new { ok = false, error = "Captura la placa en formato de seguridad pública, p. ej. GT-G09-UAO-G12" });

        // ── Datos del tipo de unidad ──────────────────────────────────────────────────
        // Autotransporte: configuración vehicular, permiso SCT, seguros, año y pesos.
        // Marítimo: solo el subtipo de remolque.
        var faltantes = new List<string>();
        int? anio = null;
        string cfg = "", permSct = "", numPerm = "", aseResp = "", polResp = "", subTipoRem = "";

        if (maritimo)
        {
            subTipoRem = Corta(req.SubTipoRem, 18).ToUpperInvariant();
            if (subTipoRem.Length == 0) faltantes.Add("subtipo de remolque");
        }
        else
        {
            cfg = Corta(req.ConfigVehicular, 18).ToUpperInvariant();
            permSct = Corta(req.PermSCT, 18).ToUpperInvariant();
            numPerm = Corta(req.NumPermisoSCT, 200);
            aseResp = Corta(req.AseguraRespCivil, 200);
            polResp = Corta(req.PolizaRespCivil, 100);

            if (cfg.Length == 0) faltantes.Add("configuración vehicular");
            if (permSct.Length == 0) faltantes.Add("permiso SCT");
            if (numPerm.Length == 0) faltantes.Add("número de permiso SCT");
            if (aseResp.Length < 3) faltantes.Add("aseguradora de resp. civil");
            if (polResp.Length < 3) faltantes.Add("póliza de resp. civil");

            // A null year becomes an empty string and fails to parse; " 2000 " is trimmed and
            // accepted. The upper bound is next calendar year, recomputed on each request.
            if (!int.TryParse((req.AnioModeloVM ?? "").Trim(), out int anioTmp) || anioTmp < 1990 || anioTmp > DateTime.Today.Year + 1)
                faltantes.Add("año del modelo (1990–" + (DateTime.Today.Year + 1) + ")");
            else anio = anioTmp;

            // Zero is rejected and 99.99 is accepted, so the valid range is greater than zero up
            // to 99.99.
            if (req.PesoBrutoVehicular <= 0m || req.PesoBrutoVehicular > 99.99m) faltantes.Add("Peso Bruto Vehicular del autotransporte (0.01–99.99)");
            // The code accepts any premium above zero up to 99.9.
            if (req.PrimaSeguro <= 0 || req.PrimaSeguro > 99.9m) faltantes.Add("Prima de seguro del autotransporte (0.1–99.9)");
        }

        // Every problem is collected before this point, so the client gets all missing fields in
        // one space-joined message rather than one at a time.
        if (faltantes.Count > 0)
            return BadRequest(new { ok = false, error = string.Join(" ", faltantes) });

        try
        {
            using var erp = new SqlConnection(ecp.GetConexionIBC());
            await erp.OpenAsync();

            // ── Validar los datos contra los catálogos SAT ──────
            var entrada = new CartaPorteCatalogosSat.Entrada { ConfigVehicular = cfg, PermSCT = permSct };
            // For road units the subtype list stays empty and only cfg and permSct are checked;
            // for maritime units those two are empty strings and only the subtype is added.
            if (subTipoRem.Length > 0) entrada.SubTipoRem.Add(subTipoRem);
            // A non-empty result means some value is outside the catalogue; the list goes back to
            // the client as errores. This check runs before any transaction is opened.
            var subtipos = await CartaPorteCatalogosSat.SubTiposRemolqueAsync(erp, entrada);
            if (subtipos.Count > 0)
                return BadRequest(new { ok = false, errores = subtipos, error = "Los datos SAT del vehículo no están dentro del catálogo del SAT." });

            using var trans = erp.BeginTransaction();

            // Serializa el registro de una misma placa dentro de la transacción.
            await CpVehSql.BloquearAsync(erp, trans, "cartaporte:placa:" + placa, 10000);

            // ¿La placa ya está registrada en otra unidad?
            long existente = await CpVehSql.TomarSiExisteAsync(erp, trans, maritimo, placa, req.Id);
            if (existente > 0)
            {
                // Rolling back ends the transaction before the 409, and the existing Id is
                // returned so the client can point at that unit.
                trans.Rollback();
                return Conflict(new { ok = false, existenteId = existente,
                    error = $"Ya existe una unidad de {(maritimo ? "maritimo" : "autotransporte")} con la placa {placa}." });
            }

            // Marítimo: las columnas SAT de Autotransporte quedan nulas y se usa el subtipo de remolque.
            // Autotransporte: ocurre al revés.
            var p = new
            {
                nombre,
                placa,
                cfg = maritimo ? null : cfg,
                perm = maritimo ? null : permSct,
                numPerm = maritimo ? null : numPerm,
                anio,
                peso = maritimo ? (double?)null : (double)req.PesoBrutoVehicular,
                aseg = maritimo ? null : aseResp,
                pol = maritimo ? null : polResp,
                prima = maritimo ? (double?)null : (double)req.PrimaSeguro,
                asegMA = maritimo ? null : Corta(req.AseguraMedAmbiente, 200),
                polMA = maritimo ? null : Corta(req.PolizaMedAmbiente, 100),
                asegC = maritimo ? null : Corta(req.AseguraCarga, 200),
                polC = maritimo ? null : Corta(req.PolizaCarga, 100),
                sub = maritimo ? subTipoRem : null,
                placaVM = maritimo ? null : placa,
                placaRem = maritimo ? placa : null,
                id = req.Id
            };

            long uid;
            // ── Actualizar una unidad existente ───────────────────────────
            if (req.Id > 0)
            {
                int afectadas = await CpVehSql.ActualizarAsync(erp, trans, maritimo, p);
                // Zero affected rows means the Id matched no row, so the transaction is undone and
                // 404 is returned instead of silently inserting.
                if (afectadas == 0)
                {
                    trans.Rollback();
                    return NotFound(new { ok = false, error = "La unidad ya no existe." });
                }
                uid = req.Id;
            }
            // ── Crear la unidad ────
            else
            {
                uid = await CpVehSql.InsertarAsync(erp, trans, p);
            }

            // The SAT record is committed before the TMS copy, so an exception in the copy still
            // reaches the catch and answers 500 even though the unit is already saved.
            trans.Commit();

            // ── Opcional: reflejar la unidad de autotransporte en el módulo TMS ──
            // Requiere el permiso TMS.ADMIN; sin él solo se omite esta parte.
            string tmsMsg = "";
            int tmsId = 0;
            if (!maritimo && req.TambienTms)
            {
                if (!TienePermiso("TMS.ADMIN"))
                {
                    tmsMsg = " (permiso TMS.ADMIN no asignado: no se replicó la unidad en el módulo TMS — GPS Tracker no estará activo)";
                }
                else
                {
                    var flt = await flotilla.ListarUnidadesAsync(false);
                    var u = flt.FirstOrDefault(x => string.Equals(x.PlacaVM, placa, StringComparison.OrdinalIgnoreCase) && !x.EsAjeno);
                    if (u == null) u = new TmsUnidad { Activo = true };
                    // These fields overwrite the fleet unit's values. Corta is called with 120,
                    // 150 and 50 here, not the 200, 200 and 100 used for the SAT record.
                    u.Nombre = Corta(nombre, 120);
                    u.PlacaVM = placa;
                    u.ConfigVehicular = cfg;
                    u.AnioModeloVM = anio;
                    u.PesoBrutoVehicular = req.PesoBrutoVehicular;
                    u.PermSCT = permSct;
                    u.NumPermisoSCT = numPerm;
                    u.AseguraRespCivil = Corta(aseResp, 150);
                    u.PolizaRespCivil = Corta(polResp, 50);
                    u.PrimaSeguro = req.PrimaSeguro;
                    // tmsId stays 0 whenever no copy is made, whether the unit is maritime, the
                    // copy was not requested, or the permission is missing.
                    tmsId = await flotilla.GuardarUnidadAsync(u);
                }
            }

            _logger.LogInformation("CartaPorte/Guardar → {Tipo} {Id} placa {Placa} por {User} · tms {TmsId}",
                maritimo ? "maritimo" : "autotransporte", uid, placa, User?.Identity?.Name ?? "", tmsId);
            // A missing TMS permission still returns ok=true; the reason only appears in aviso.
            return Ok(new { ok = true, id = uid, nombre, placa, unidadTmsId = tmsId, aviso = tmsMsg });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "CartaPorte/Guardar");
            return StatusCode(500, new { ok = false, error = "No se pudo registrar la unidad en EnlaceSuite." });
        }
    }

    [HttpGet("remolques")]
    public async Task<IActionResult> Remolques([FromServices] IConnectionStringAccessor ecp)
    {
        try
        {
            // The connection is handed over unopened; opening it is left to the catalogue query.
            using var erp = new SqlConnection(ecp.GetConexionIBC());
            var filas = await CartaPorteCatalogosSat.TraslFletesRemAsync(erp);
            return Ok(new { ok = true, items = filas });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "CartaPorte/Remolques");
            return StatusCode(500, new { ok = false, error = "Ocurrió un error interno al consultar los remolques." });
        }
    }

    [HttpGet("recalcularPeso")]
    public async Task<IActionResult> RecalcularPeso([FromServices] IConnectionStringAccessor ecp, long id)
    {
        try
        {
            using var erp = new SqlConnection(ecp.GetConexionIBC());
            var xml = await CartaPorteCatalogosSat.RecalcularPesoBrutoAsync(erp, id);
            // An empty or whitespace result is read as a unit that does not exist.
            if (string.IsNullOrWhiteSpace(xml)) return Ok(new { ok = false, error = "La unidad no existe." });
            return Ok(new { ok = true, xml });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "CartaPorte/RecalcularPeso {Id}", id);
            // Unlike Guardar, failures here answer HTTP 200 with ok=false, so callers must check
            // the ok flag rather than the status code.
            return Ok(new { ok = false, error = "No se pudo recalcular el peso bruto." });
        }
    }

}
