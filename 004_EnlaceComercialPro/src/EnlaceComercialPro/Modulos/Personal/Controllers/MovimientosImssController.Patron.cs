/*
 * Accepts admin-only POSTs that store the employer's filing settings and e-signature. Each action
 * first checks PuedeAdministrar, then normalizes and validates its input. It writes through the
 * connection returned by Db() and records an audit entry whose failure is ignored. The signature
 * action verifies the .cer/.key pair and password, compares its RFC with the company catalog,
 * seals the key and password with FielVaultProtector, and saves them in one transaction. The path
 * action stores the path, then reads it back through SuaService to report the employer name and
 * the active insured count.
 */
using EnlaceComercialPro.Modulos.Plataforma.Servicios;
using EnlaceComercialPro.Modulos.Personal.Servicios;
using static EnlaceComercialPro.Modulos.Personal.Servicios.FielPatron;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Personal.Controllers;

public partial class MovimientosImssController : ControllerBase
{
    /// <summary>Guarda el registro patronal, la guía y la UMF del patrón para los movimientos del SUA.</summary>
    [HttpPost("sua/patron")]
    public async Task<IActionResult> GuardarDatosPatronSua(string? registroPatronal, string? guia, string? umf)
    {
        if (!PuedeAdministrar())
            return StatusCode(403, new { mensaje = "Acceso restringido." });

        // Null becomes empty, and the registration is upper-cased before matching, so "
        // y1234567890 " is stored as "Y1234567890".
        registroPatronal = (registroPatronal ?? "").Trim().ToUpperInvariant();
        guia = (guia ?? "").Trim();
        umf = (umf ?? "").Trim();

        if (!System.Text.RegularExpressions.Regex.IsMatch(registroPatronal, @"^[A-Z0-9]{11}$"))
            return BadRequest(new { mensaje = "El registro patronal no tiene un formato válido." });

        if (!System.Text.RegularExpressions.Regex.IsMatch(guia, @"^\d{5}$"))
            return BadRequest(new { mensaje = "La guía no tiene un formato válido." });

        // The UMF is optional. An empty value skips the check and is saved as an empty string; any
        // other value must be one to three digits.
        if (umf.Length > 0 && !System.Text.RegularExpressions.Regex.IsMatch(umf, @"^\d{1,3}$"))
            return BadRequest(new { mensaje = "La UMF no tiene un formato válido." });

        try
        {
            using var loConexion = Db();
            await loConexion.GuardarParametroAsync("SUA_REGISTRO_PATRONAL", registroPatronal);
            await loConexion.GuardarParametroAsync("SUA_GUIA", guia);
            await loConexion.GuardarParametroAsync("SUA_UMF", umf);

            // The audit call sits in an empty catch so that a logging failure never turns a
            // completed save into an error.
            try { await loConexion.RegistrarBitacoraPersonalAsync(Usuario, "SUA_DATOS_PATRON", $"Registro patronal: {registroPatronal}, guía: {guia}, UMF: {umf}", Ip); } catch { }

            return Ok(new { success = true });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "MOVIMIENTOS-IMSS: Fallo al guardar los datos del patrón.");
            return StatusCode(500, new { mensaje = "Error interno al procesar la solicitud. Revisa el log." });
        }
    }

    /// <summary>Vincula la FIEL del patrón guardando la llave y su contraseña cifradas, sin exponerlas al cliente.</summary>
    [HttpPost("fiel/vincular")]
    public async Task<IActionResult> VincularFieldPatron(
        [FromForm] Microsoft.AspNetCore.Http.IFormFile cer,
        [FromForm] Microsoft.AspNetCore.Http.IFormFile key,
        [FromForm] string password)
    {
        if (!PuedeAdministrar())
            return StatusCode(403, new { mensaje = "Acceso restringido al perfil directivo." });

        if (cer == null || key == null || string.IsNullOrWhiteSpace(password))
            return BadRequest(new { mensaje = "Se requiere seleccionar de manera rigurosa el archivo .cer, la .key y su contraseña." });

        // Each file must hold between 1 and 1048576 bytes, so an empty upload is rejected here
        // just like an oversized one.
        if (cer.Length > 1048576 || cer.Length == 0 || key.Length > 1048576 || key.Length == 0)
            return BadRequest(new { mensaje = "Las dimensiones de los archivos SAT demandados rebasan el índice tolerado (máx. 1MB)." });

        byte[] lbCer, lbKey;
        using (var msCer = new System.IO.MemoryStream()) { await cer.CopyToAsync(msCer); lbCer = msCer.ToArray(); }
        using (var msKey = new System.IO.MemoryStream()) { await key.CopyToAsync(msKey); lbKey = msKey.ToArray(); }

        // Valida el par .cer/.key con su contraseña antes de almacenarlo.
        var lrDatos = FielService.VerificarVinculoFiel(lbCer, lbKey, password);
        // When the pair or the password fails verification, the service's own error text is
        // returned as a 400.
        if (!lrDatos.Ok)
            return BadRequest(new { mensaje = lrDatos.Error });

        // Comparativa con el RFC de la empresa registrada en el catálogo.
        var lrRfcListado = (Microsoft.Extensions.DependencyInjection.ServiceProviderServiceExtensions.GetRequiredService<INominaEmpresaCatalog>(HttpContext.RequestServices).Cached.FirstOrDefault(x => string.Equals(x.Db, _cs.Empresa, StringComparison.OrdinalIgnoreCase))?.Rfc ?? "").Trim().ToUpperInvariant();
        // The catalog entry is found by comparing its Db with _cs.Empresa, ignoring case. The RFC
        // comparison runs only when that entry's RFC has at least 12 characters, so with no entry
        // or an empty RFC it is skipped.
        if (lrRfcListado.Length >= 12 && !string.Equals(lrDatos.Rfc, lrRfcListado, StringComparison.OrdinalIgnoreCase))
        {
            return BadRequest(new { mensaje = $"Los identificadores fiscales emitidos por el sello ({lrDatos.Rfc}) divergen de los registrados en el órgano madre corporativo ({lrRfcListado})." });
        }

        // Cifrado de la llave privada y de su contraseña antes de almacenarlas.
        byte[] lbKeySellado, lbPasswordSellado;
        try
        {
            // Only the private key and the UTF-8 bytes of the password are sealed; the certificate
            // bytes are stored as uploaded.
            lbKeySellado = FielVaultProtector.ProtegerBytes(lbKey);
            lbPasswordSellado = FielVaultProtector.ProtegerBytes(System.Text.Encoding.UTF8.GetBytes(password));
        }
        catch (Exception lex)
        {
            _log.LogError(lex, "Desvanecimiento forzado al engastar materiales en FielVaultProtector.");
            return StatusCode(500, new { mensaje = "No pudimos completar el enclaustrado de seguridad de las firmas. Revisa el log." });
        }

        // Guardado transaccional del expediente FIEL.
        try
        {
            using var loConexion = Db();
            // The connection is opened explicitly because BeginTransaction requires an open
            // connection.
            await loConexion.OpenAsync();
            using var loTransaccion = loConexion.BeginTransaction();
            // The issuer text is cut to its first 500 characters before it is saved.
            await FielService.GuardarExpedienteFielAsync(
                loConexion,
                loTransaccion,
                lrDatos.Rfc,
                lbCer,
                lbKeySellado,
                lbPasswordSellado,
                lrDatos.NumeroCert,
                lrDatos.Emisor.Length > 500 ? lrDatos.Emisor.Substring(0, 500) : lrDatos.Emisor);
            // If the save throws, Commit is never reached, and the using disposes the transaction
            // uncommitted.
            loTransaccion.Commit();

            // The audit entry is written after the commit, so a failure here cannot undo the
            // stored record.
            try { await loConexion.RegistrarBitacoraPersonalAsync(Usuario, "FIEL_PATRON_VINCULADA", $"Certificado de patrón vinculado correctamente con RFC: {lrDatos.Rfc}, Serial: {lrDatos.NumeroCert}, Vence: {lrDatos.Vence:yyyy-MM-dd}", Ip); } catch { }

            _log.LogInformation("MOVIMIENTOS-IMSS: Vault aplicado user={U} rfc={R} cert={C} empresa={E}", Usuario, lrDatos.Rfc, lrDatos.NumeroCert, _cs.Empresa);
            return Ok(new { ok = true, mensaje = $"El expediente FIEL del patrón {lrDatos.Rfc} fue asegurado con éxito y su vigencia embarca hasta el {lrDatos.Vence:dd/MM/yyyy}." });
        }
        catch (Exception ex)
        {
            _log.LogError(ex, "MOVIMIENTOS-IMSS: Interrupción en enclavamiento.");
            return StatusCode(500, new { mensaje = "Error interno al procesar la solicitud. Revisa el log." });
        }
    }


    /// <summary>Guarda la ruta de la base del SUA y verifica su lectura devolviendo el patrón y sus asegurados activos.</summary>
    [HttpPost("sua/ruta")]
    public async Task<IActionResult> GuardarRutaSua(string? ruta)
    {
        if (!PuedeAdministrar()) return StatusCode(403, new { mensaje = "Acceso restringido." });

        // Trailing slashes and backslashes are removed, so "C:\SUA\" is saved as "C:\SUA".
        // ValidarRuta returns null when the path is accepted, otherwise the message to send back.
        ruta = (ruta ?? "").Trim().TrimEnd('\\', '/');
        var lsError = ValidarRuta(ruta, 260);
        if (lsError != null)
            return BadRequest(new { mensaje = lsError });

        try
        {
            using var loConexion = Db();
            await loConexion.GuardarParametroAsync("SUA_RUTA", ruta);

            try { await loConexion.RegistrarBitacoraPersonalAsync(Usuario, "SUA_RUTA_CONFIGURADA", "Se actualizó la ruta de la base del SUA.", Ip); } catch { }

            // The path just saved is read back at once, and the request's abort token cancels the
            // read if the client disconnects. A failed read still answers 200 with success false
            // and the service's error, while the path stays saved.
            var (ok, error, datos) = await SuaService.ObtenerDatosAsync(_cs.GetConexionIBC(), _log, true, HttpContext.RequestAborted);
            return Ok(new { 
                success = ok, 
                mensaje = ok ? $"Lectura del SUA correcta: patrón {datos!.NombrePatron}, {datos.Asegurados.Count(a => a.Activo)} asegurado(s) activos." : error 
            });
        }
        catch (System.Exception ex)
        {
            // Any failure while saving or reading is logged and answered with a generic 500, so no
            // exception detail reaches the client.
            _log.LogError(ex, "MOVIMIENTOS-IMSS: Fallo al guardar o leer la ruta del SUA.");
            return StatusCode(500, new { mensaje = "Error interno al procesar la solicitud. Revisa el log." });
        }
    }
}
