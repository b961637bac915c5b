/*
 * Validates and saves two groups of attendance settings as key/value pairs: the time-clock
 * settings (incentive amounts, percentages, concept codes, tolerances, Sunday premium, hour keys)
 * and the manual-entry rules. Each endpoint rejects out-of-range input with a 400 and a Spanish
 * message before it touches storage. When NominaAsync reports a resolved payroll database, the
 * time-clock endpoint first checks there that the concepts and hour keys it needs exist, and stops
 * at the first missing one. Both endpoints then turn the values into strings and pass one
 * dictionary to NominaConfiguracionBdService.GuardarCfgAsync. Errors while saving are logged and
 * returned as a 500.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Asistencia.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Controllers
{
    public partial class AsistenciaController : ControllerBase
    {
        // POST /api/rrhh/asistencia/checador/config -- guarda la configuracion del mini-checador
        [HttpPost("checador/config")]
        public async Task<IActionResult> GuardarConfigChecador([FromBody] CfgCierreDto d)
        {
            // d == null is tested first and || short-circuits, so the later checks never read
            // members of a null d. The bounds are inclusive, so 0 and 100000 both pass.
            if (d == null || d.PuntMonto < 0 || d.AsisMonto < 0 || d.PuntMonto > 100000 || d.AsisMonto > 100000)
                return BadRequest(new { mensaje = "Los montos de puntualidad y asistencia deben estar entre 0 y 100,000." });
            // All three incentive percentages share the inclusive 0..25 range, so 25 passes and
            // 25.5 is rejected.
            if (d.AsisPct < 0 || d.AsisPct > 25 || d.PuntPct < 0 || d.PuntPct > 25 || d.DespPct < 0 || d.DespPct > 25)
                return BadRequest(new { mensaje = "Los porcentajes de incentivo deben estar entre 0 y 25 (%)." });
            if (d.DespMonto < 0 || d.DespMonto > 100000 || d.DespConcepto is < 1 or > 9999)
                return BadRequest(new { mensaje = "El monto de despensa debe estar entre 0 y 100,000 y su concepto del 1 al 9999." });
            // AsisConcepto is nullable (it is read with ?. further down). A null value matches
            // neither range pattern, so a missing attendance concept passes this check. The
            // punctuality tolerance is also limited here, to 0..7.
            if (d.PuntConcepto is < 1 or > 9999 || d.AsisConcepto is < 1 or > 9999 || d.PuntTolerancia is < 0 or > 7)
                return BadRequest(new { mensaje = "Cada concepto de incentivo debe ser del 1 al 9999." });
            // Both tolerances are whole minutes from 0 to 240 inclusive.
            if (d.SalAntTol is < 0 or > 240 || d.ExcComTol is < 0 or > 240)
                return BadRequest(new { mensaje = "Las tolerancias de salida anticipada y exceso de comida deben estar entre 0 y 240 minutos." });
            if (d.PrimaDomPct < 0 || d.PrimaDomPct > 25) return BadRequest(new { mensaje = "La prima dominical debe estar entre 0 y 25 (%)." });
            // A null key becomes empty, and keys are trimmed and upper-cased before validation, so
            // " a " is both checked and stored as "A".
            var salAntClave = (d?.SalAntClave ?? "").Trim().ToUpperInvariant();
            var excComClave = (d?.ExcComClave ?? "").Trim().ToUpperInvariant();
            if (!ClaveHoraValida(salAntClave) || !ClaveHoraValida(excComClave))
                return BadRequest(new { mensaje = "Las claves deben ser una letra mayúscula (o vacío)." });
            // The allowed loss types are the keys of AsistenciaCalculo.TiposJustificante plus "J".
            // If "J" is already a key, the HashSet ignores the second copy.
            var tiposValidos = new HashSet<string>(AsistenciaCalculo.TiposJustificante.Keys) { "J" };
            // For [" j ", "J", null], each item becomes "J", "J" and "". "J" is kept once, and ""
            // is dropped unless it is a key.
            var asisPierde = (d.AsisPierde ?? new List<string>()).Select(x => (x ?? "").Trim().ToUpperInvariant()).Where(tiposValidos.Contains).Distinct().ToList();
            var nomina = await NominaAsync();
            // Existence checks run only when NominaAsync returns a non-null result with Resolved
            // true. Otherwise the values are saved without them.
            if (nomina?.Resolved == true)
            {
                // This payroll connection serves every existence check below. It is separate from
                // the local connection used for saving.
                using var db = new SqlConnection(nomina.ConnectionString);
                (decimal monto, int? con, string etiqueta)[] incentivos =
                {
                    (ConceptoCalculoService.Monto(d.PuntMonto, d.PuntPct), d.PuntConcepto, "Puntualidad"),
                    (ConceptoCalculoService.Monto(d.AsisMonto, d.AsisPct), d.AsisConcepto, "Asistencia"),
                    (ConceptoCalculoService.Monto(d.DespMonto, d.DespPct), d.DespConcepto, "Despensa"),
                };
                foreach (var (monto, con, etiqueta) in incentivos)
                {
                    // An incentive whose computed amount is zero or less, or that has no concept,
                    // is skipped. A switched-off incentive therefore never blocks the save over a
                    // concept missing from payroll.
                    if (monto <= 0 || con is null) continue;
                    if (!await NominaValidadorService.ExisteConceptoOrigenAsync(db, con))
                        return BadRequest(new { mensaje = $"En {nomina.Db}: el concepto {con} (incentivo de {etiqueta}) no existe en el catálogo de conceptos (CPT)." });
                }
                // Prima dominical — si está activa, el concepto que emite el trabajo en domingo
                // debe existir en CPT de NÓMINA.
                if (d.PrimaDomActivo)
                {
                    using var local = Db();
                    // The Sunday premium concept does not come from the request. It is read from
                    // the stored configuration through a local connection, so the check uses
                    // whatever CptPrimaDom is already saved.
                    var cfgNom = await CfgCierreAsync(local);
                    if (!await NominaValidadorService.ExisteConceptoOrigenAsync(db, cfgNom.CptPrimaDom))
                        return BadRequest(new { mensaje = $"En {nomina.Db}: el concepto {cfgNom.CptPrimaDom} (prima dominical) no existe en el catálogo de conceptos (CPT). Configúralo en Configuración." });
                }
                (bool activo, string clave, string etiqueta)[] clavesHora =
                {
                    (d.SalAntActivo, salAntClave, "salida anticipada"),
                    (d.ExcComActivo, excComClave, "exceso de comida"),
                };
                foreach (var (activo, clave, etiqueta) in clavesHora)
                {
                    // An hour key is checked only when its rule is active. An inactive rule is
                    // saved with its key even if payroll lacks that key.
                    if (activo && !await NominaValidadorService.ExisteClaveHoraAsync(db, clave))
                        return BadRequest(new { mensaje = $"En {nomina.Db}: la clave {clave} ({etiqueta}) no existe en el catálogo de claves de horas." });
                }
            }
            try
            {
                using var db = Db();
                // Guarda toda la configuración en un único upsert.
                var cfgPares = new Dictionary<string, string>
                {
                    ["PUNT_MONTO"]   = d.PuntMonto.ToString(System.Globalization.CultureInfo.InvariantCulture),
                    ["PUNT_CONCEPTO"] = d.PuntConcepto.ToString(),
                    ["PUNT_TOL"]     = d.PuntTolerancia.ToString(),
                    ["ASIS_MONTO"]   = d.AsisMonto.ToString(System.Globalization.CultureInfo.InvariantCulture),
                    ["ASIS_CLAVE"]   = d.AsisConcepto?.ToString() ?? "",
                    ["ASIS_PCT"]     = d.AsisPct.ToString(System.Globalization.CultureInfo.InvariantCulture),
                    ["PUNT_PCT"]     = d.PuntPct.ToString(System.Globalization.CultureInfo.InvariantCulture),
                    ["DESP_MONTO"]   = d.DespMonto.ToString(System.Globalization.CultureInfo.InvariantCulture),
                    ["DESP_PCT"]     = d.DespPct.ToString(System.Globalization.CultureInfo.InvariantCulture),
                    ["DESP_CLAVE"]   = d.DespConcepto.ToString(),
                    ["DESP_PIERDE"]  = string.Join(',', (d.DespPierde ?? new List<string>()).Select(x => (x ?? "").Trim().ToUpperInvariant()).Where(tiposValidos.Contains).Distinct()),
                    ["ASIS_PIERDE"]  = string.Join(',', asisPierde),
                    ["RET_DESCUENTA"]= d.RetDescuenta ? "SI" : "NO",
                    ["PRIMA_DOM_ACTIVO"] = d.PrimaDomActivo ? "SI" : "NO",
                    ["PRIMA_DOM_PCT"] = d.PrimaDomPct.ToString(System.Globalization.CultureInfo.InvariantCulture),
                    ["SAL_ANT_ACTIVO"] = d.SalAntActivo ? "SI" : "NO",
                    ["SAL_ANT_TOL"]    = d.SalAntTol.ToString(),
                    ["SAL_ANT_CLAVE"]  = salAntClave,
                    ["EXC_COM_ACTIVO"] = d.ExcComActivo ? "SI" : "NO",
                    ["EXC_COM_TOL"]    = d.ExcComTol.ToString(),
                    ["EXC_COM_CLAVE"]  = excComClave,
                };
                // Modo de cálculo de asistencia incompleta: se guarda en mayúsculas y solo si es un modo reconocido
                var inc = (d.IncompletaModo ?? "").Trim().ToUpperInvariant();
                // An empty or unrecognized mode adds no ASIS_INCOMP pair to the dictionary.
                if (ModosIncompleta.Contains(inc))
                    cfgPares["ASIS_INCOMP"] = inc;
                // No transaction is passed here, whereas the manual endpoint wraps its save in
                // one.
                await NominaConfiguracionBdService.GuardarCfgAsync(db, cfgPares, null);
                return Ok(new { ok = true, mensaje = "Configuración del checador guardada en la base de datos (compartida por usuarios de la empresa)." });
            }
            catch (Exception ex)
            {
                // The exception is logged in full, but the client only receives a generic message.
                _log.LogError(ex, "Error al guardar CHECADOR_CFG");
                return StatusCode(500, new { mensaje = "Error al guardar la configuración." });
            }
        }

        // POST /api/rrhh/asistencia/manual/config -- guarda las reglas de captura manual de asistencia
        [HttpPost("manual/config")]
        public async Task<IActionResult> GuardarConfigManual([FromBody] CfgManualDto d)
        {
            // A null Autoriza or Quien is looked up as "", so it fails unless "" is a listed mode.
            if (d == null || !ModosAutoriza.Contains(d.Autoriza ?? "") || !ModosQuien.Contains(d.Quien ?? ""))
                return BadRequest(new { mensaje = "Modo de autorización o de captura no válido." });
            if (d.Dias is < 1 or > 31)
                return BadRequest(new { mensaje = "Los días permitidos para captura manual deben ser del 1 al 31." });
            // A blank value defaults to "NORMAL". Otherwise the value is looked up as sent,
            // without trimming or upper-casing.
            var comida = string.IsNullOrWhiteSpace(d.Comida) ? "NORMAL" : d.Comida;
            if (!ModosComida.Contains(comida))
                return BadRequest(new { mensaje = "Modo de comida no válido." });
            // Limpio's null results are dropped. Duplicates are removed ignoring case, keeping the
            // first spelling, so ["Falta", "falta"] yields ["Falta"]. At most 20 distinct reasons
            // are kept.
            var motivos = (d.Motivos ?? new List<string>())
                .Select(x => Limpio(x, 60))
                .Where(x => x != null)
                .Select(x => x!)
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .Take(20)
                .ToList();
            try
            {
                using var db = Db();
                // The connection is opened explicitly because SqlConnection.BeginTransaction
                // requires an open connection.
                await db.OpenAsync();
                // If the configuration table is missing, SinTabla's response is returned before
                // anything is written.
                if (!await TablaCfgExisteAsync(db, null))
                    return SinTabla();
                var cfgPares = new Dictionary<string, string>
                {
                    ["MANUAL_AUTORIZA"] = d.Autoriza,
                    ["MANUAL_QUIEN"]    = d.Quien,
                };
                cfgPares["MANUAL_PROPIA"]  = d.Propia ? "SI" : "NO";
                cfgPares["MANUAL_DIAS"]    = d.Dias.ToString();
                cfgPares["MANUAL_MASIVO"]  = d.Masivo ? "SI" : "NO";
                // The reasons are stored as one string joined with "|", such as "Falta|Retardo".
                cfgPares["MANUAL_MOTIVOS"] = string.Join("|", motivos);
                cfgPares["MANUAL_COMIDA"]  = comida;
                // If GuardarCfgAsync throws, Commit is never reached, and disposing the
                // uncommitted SqlTransaction rolls back the partial writes.
                using var tx = db.BeginTransaction();
                await NominaConfiguracionBdService.GuardarCfgAsync(db, cfgPares, tx);
                tx.Commit();
                // The log records who saved and the chosen modes, but not the list of reasons.
                _log.LogInformation("Configuración de captura manual guardada por {Usuario}: autoriza={Autoriza}, quien={Quien}, propia={Propia}, dias={Dias}, masivo={Masivo}, comida={Comida}",
                    Usuario, d.Autoriza, d.Quien, d.Propia, d.Dias, d.Masivo, comida);
                return Ok(new { ok = true, mensaje = "Configuración de captura manual guardada." });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Error al guardar la configuración de captura manual");
                return StatusCode(500, new { mensaje = "Error al guardar la configuración." });
            }
        }
    }
}
