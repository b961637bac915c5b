/*
 * Handles four endpoints of the affiliation-movement controller: one builds the movement file for
 * a movement type, and three read the setup, the certificate and the crossmatch status for the UI.
 * Generation runs in one transaction: it takes an application lock, reads the pending rows, checks
 * them, writes the file, marks the rows as sent and then commits. The read endpoints only query,
 * and each reports whether the caller may administer so the UI can show or hide actions. Every
 * endpoint turns an unexpected exception into a logged 500 with a generic message.
 */
using System.Text;
using System.Text.Json;
using System.Text.Json.Serialization;
using Dapper;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.DependencyInjection;
using EnlaceComercialPro.Filters;
using EnlaceComercialPro.Modulos.Personal.Datos;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class MovimientosImssController
{
    [HttpPost("validar")]
    public async Task<IActionResult> Validar([FromQuery] string tipo)
    {
        // Authorization is checked before any input parsing or database work, so
        // non-administrators never touch the lock or the rows.
        if (!PuedeAdministrar())
            return StatusCode(403, new { mensaje = "Solo el Administrador pueden ejecutar esta acción." });

        // A null type becomes an empty string and surrounding spaces are dropped, so " X " and "X"
        // select the same key in the format's type table.
        tipo = (tipo ?? "").Trim();
        if (!Servicios.DispmagFormato.Tipos.ContainsKey(tipo))
            return BadRequest(new { mensaje = "Tipo de movimiento IMSS inválido." });

        try
        {
            // The connection and transaction are disposed on every exit, so each early return
            // below rolls back the uncommitted transaction.
            using var conn = Db();
            await conn.OpenAsync();
            using var tx = conn.BeginTransaction();

            // Mutex app-level para evitar doble generación desde el botón
            if (await MovimientosImssDatos.BloqueoAplicacionAsync(conn, tx, "MovimientosImss_" + tipo, 0) < 0)
                return Conflict(new { mensaje = "Ya hay un proceso de validación IMSS en curso." });

            // Una sola consulta trae el patrón (RegPat o FPatron de la subsidiaria) +
            // todos los campos que el generador necesita. Sin query N+1.
            var filas = (await MovimientosImssDatos.PendientesParaArchivoAsync<MovimientoFilaDb>(conn, tx, tipo)).ToList();

            // With no pending rows the request is rejected before any file or folder is created.
            if (filas.Count == 0)
                return BadRequest(new { mensaje = "No hay movimientos pendientes válidos para generar el archivo." });

            // ——— Filtrar por patrón: un archivo .suaitx = un solo registro patronal ———
            var patronesPresentes = filas.Select(f => f.RegistroPatronal).Distinct().ToList();
            // Every row must share one employer registration; for example rows from A, A and B
            // give two distinct values and the whole request is refused.
            if (patronesPresentes.Count > 1)
            {
                // Nothing is marked here, so the user must narrow the selection and run again once
                // per registration.
                return BadRequest(new
                {
                    mensaje = "❌ Múltiples registros patronales detectados. " +
                              "Genera un archivo por patrón: marca o desmarca filas hasta dejar solo las de un patrón en cada ciclo."
                });
            }

            // Each database row is converted to the model that both the structural check and the
            // file generator consume.
            var modelos = filas.Select(AModelo).ToList();

            // Validación estructural antes de generar el archivo
            var erroresValidadorSua = modelos.SelectMany(m => m.ValidarEstructura()).ToList();
            // Errors from all rows are gathered together, so the response lists every problem at
            // once instead of stopping at the first bad row.
            if (erroresValidadorSua.Count > 0)
                return BadRequest(new { mensaje = "El archivo IMSS no pasó la validación del sistema. Verifica: ", errores = erroresValidadorSua });

            // The file content is built only after every row has passed validation.
            var contenido = Servicios.DispmagFormato.GenerarArchivo(modelos);
            // Safe to index because the count check above leaves exactly one registration.
            var patron   = patronesPresentes[0];

            // The output folder is created if missing; CreateDirectory does nothing when it
            // already exists.
            var raiz = RaizDispmag();
            Directory.CreateDirectory(raiz);

            // The name combines registration, type and the local date, so a second run on the same
            // day for the same pair overwrites the earlier file.
            var nombre = $"MovimientosImss_{patron}_{tipo}_{DateTime.Now:yyyyMMdd}.suaitx";
            var ruta = Path.Combine(raiz, nombre);
            // UTF-8 is written without a byte-order mark, and the same bytes are later returned in
            // the download.
            var bytes = new UTF8Encoding(false).GetBytes(contenido);
            await System.IO.File.WriteAllBytesAsync(ruta, bytes);

            // The file is written before the rows are marked; if marking or commit fails the rows
            // stay pending and can be generated again.
            await MovimientosImssDatos.MarcarEnviadosAsync(conn, tx, tipo, patron, nombre, ruta,
                filas.Select(f => f.Id).ToArray(), Usuario);

            // Only after commit are the rows definitively recorded as sent with this file name and
            // path.
            tx.Commit();

            // An audit-log failure is swallowed because the transaction is already committed and
            // the user must still receive the file.
            try
            {
                await Bitacora.RegistrarAsync(conn, Usuario, "ValidadorSua_Movimientos", $"{nombre}: {modelos.Count} filas enviadas a IMSS", Ip, null);
            }
            catch { }

            return File(bytes, "application/octet-stream", nombre);
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error generando movimientos IMSS");
            return StatusCode(500, new { mensaje = "No se pudo completar la operación. Revisa la bitácora." });
        }
    }

    // ==================================================================
    //  GET /api/movimientos-imss/config
    // ==================================================================
    /// <summary>
    /// Devuelve el registro patronal, la guía y la UMF configurados (para el UI).
    /// Si no hay registro patronal, sugiere uno.
    /// </summary>
    [HttpGet("config")]
    public async Task<IActionResult> Config()
    {
        try
        {
            using var conn = Db();
            // A suggested registration is looked up only when the configured one is blank;
            // otherwise it stays null in the response.
            var (registroPatronal, guia, umf) = await MovimientosImssDatos.ObtenerConfigAsync(conn);
            var registroSugerido = string.IsNullOrWhiteSpace(registroPatronal)
                ? await MovimientosImssDatos.RegistroPatronalSugeridoAsync(conn)
                : null;

            return Ok(new
            {
                registroPatronal,
                guia,
                umf,
                registroSugerido,
                puedeAdministrar = PuedeAdministrar(),
                tabla            = await TablaAsync(conn)
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error leyendo configuración IMSS");
            return StatusCode(500, new { mensaje = "No se pudo completar la operación. Revisa la bitácora." });
        }
    }

    // ==================================================================
    //  GET /api/movimientos-imss/certificado
    // ==================================================================
    /// <summary>
    /// Devuelve el certificado usado para el IMSS: el propio de la empresa o,
    /// si no hay, el de la empresa comercial con el mismo RFC.
    /// </summary>
    [HttpGet("certificado")]
    public async Task<IActionResult> Certificado()
    {
        try
        {
            var catalogo = HttpContext.RequestServices.GetRequiredService<INominaEmpresaCatalog>();
            // The payroll RFC comes from the cached company catalog, matched case-insensitively on
            // the current database name; when there is no match it is empty, otherwise trimmed and
            // upper-cased.
            var rfcNomina = (catalogo.Cached
                .FirstOrDefault(x => string.Equals(x.Db, _cs.Empresa, StringComparison.OrdinalIgnoreCase))?.Rfc ?? "")
                .Trim().ToUpperInvariant();

            using var conn = Db();
            await conn.OpenAsync();

            // A null first element means the company has no certificate of its own.
            var propio = await MovimientosImssDatos.ObtenerCertificadoAsync(conn);
            if (propio.Item1 != null)
            {
                return Ok(new
                {
                    origen      = "propio",
                    rfc         = propio.Item1,
                    numero      = propio.Item2,
                    vence       = MovimientosImssDatos.VencimientoCertificado(propio.Item3),
                    actualizada = propio.Item4,
                    rfcNomina,
                    puedeAdministrar = PuedeAdministrar()
                });
            }

            var personal = HttpContext.RequestServices.GetRequiredService<PersonalBases>();
            // Fallback: the commercial company with the same RFC is consulted only when no own
            // certificate exists.
            var comercial = personal.ComercialMismoRfc(_cs.Empresa);
            if (comercial != null)
            {
                // Without a commercial connection string the lookup is skipped and the response
                // falls through to "ninguno".
                var cadena = personal.ConexionComercialPara(_cs.GetConexionIBC());
                if (cadena != null)
                {
                    using var connComercial = new SqlConnection(cadena);
                    // The certificate is searched in the commercial database by the payroll RFC
                    // computed above.
                    var deComercial = await MovimientosImssDatos.CertificadoPorRfcAsync(connComercial, rfcNomina);
                    if (deComercial.Item1 != null)
                    {
                        return Ok(new
                        {
                            origen = "comercial",
                            comercial,
                            rfc    = deComercial.Item1,
                            numero = deComercial.Item2,
                            vence  = MovimientosImssDatos.VencimientoCertificado(deComercial.Item3),
                            rfcNomina,
                            puedeAdministrar = PuedeAdministrar()
                        });
                    }
                }
            }

            // Reached when neither source yields a certificate; the payroll RFC is still returned
            // for display.
            return Ok(new
            {
                origen = "ninguno",
                rfcNomina,
                puedeAdministrar = PuedeAdministrar()
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error leyendo certificado IMSS");
            return StatusCode(500, new { mensaje = "No se pudo completar la operación. Revisa la bitácora." });
        }
    }

    // ==================================================================
    //  GET /api/movimientos-imss/cruce
    // ==================================================================
    /// <summary>
    /// Devuelve si la carpeta del cruce está configurada y el resultado del último cruce.
    /// La ruta solo se muestra a administradores.
    /// </summary>
    [HttpGet("cruce")]
    public async Task<IActionResult> Cruce()
    {
        try
        {
            using var conn = Db();
            var ruta = await MovimientosImssDatos.RutaCruceAsync(conn);
            // The last crossmatch result is kept as a JSON text parameter.
            var json = await MovimientosImssDatos.LeerParametroAsync(conn, "MovimientosImss.UltimoCruce");

            object? ultimoCruce = null;
            if (!string.IsNullOrWhiteSpace(json))
            {
                // Malformed JSON is ignored, leaving the result null instead of failing the
                // request.
                try { ultimoCruce = JsonSerializer.Deserialize<JsonElement>(json); } catch { }
            }

            return Ok(new
            {
                configurado      = ruta.Length > 0,
                ruta             = PuedeAdministrar() ? ruta : "",
                ultimoCruce,
                puedeAdministrar = PuedeAdministrar()
            });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "Error leyendo configuración del cruce IMSS");
            return StatusCode(500, new { mensaje = "No se pudo completar la operación. Revisa la bitácora." });
        }
    }
}
