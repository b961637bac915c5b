/*
 * Logs into the mailbox with a client's e.firma in a visible Chromium browser and returns the
 * compliance opinion PDF with its header fields, or a failure tuple carrying an error text. The
 * credentials come from ImssBuzonCrud first, then a per-RFC semaphore admits one run per RFC at a
 * time. The page is driven through login and the opinion section, and a script run inside the page
 * returns JSON that is parsed and checked. Estatus maps a verdict string to a status afterwards
 * and shares no state with the lookup.
 */
using System.Collections.Concurrent;
using System.Linq;
using Microsoft.Playwright;
using EnlaceSuite.Shared;
using System.Text.Json;
using System.Text.RegularExpressions;
using Microsoft.Extensions.Logging;

namespace SynoBex.Modulos.Personal.Servicios;

/// <summary>
/// Automatiza la consulta de la Opinión de Cumplimiento del patrón en el Buzón del IMSS.
/// Lanza un navegador por consulta (Playwright): inicia sesión con e.firma, consulta la opinión y la devuelve en PDF.
/// </summary>
public static class ImssBuzonService
{
    // Una misma e.firma no consulta en paralelo: dos sesiones concurrentes con el mismo certificado se interfieren.
    // Semáforo POR RFC: evita la colisión dentro de la propia app sin frenar a clientes distintos.
    private static readonly ConcurrentDictionary<string, SemaphoreSlim> _candadosRfc = new(StringComparer.OrdinalIgnoreCase);

    private const string UrlBuzon = "https://buzon.imss.gob.mx"; // Buzón del IMSS

    /// <summary>
    /// Obtiene la “opinión de cumplimiento” de un cliente (su RFC) desde el Buzón del IMSS usando su e.firma
    /// (FIEL) y la devuelve como PDF junto con los datos de su encabezado.
    /// </summary>
    public static async Task<(bool ok, string? error, OpinionImssResultado? res)> ObtenerOpinionAsync(string connectionString, ILogger log, CancellationToken ct = default)
    {
        // 1) e.firma del cliente (FIEL) + sus credenciales del buzón. Sin e.firma válida no hay automatización posible.
        var (ok, error, rfc, cerDer, keyDer, password) = await ImssBuzonCrud.ObtenerEfirmaAsync(connectionString, log);
        // The credential loader's error text is passed through unchanged.
        if (!ok) return (false, error, null);

        // 2) Un cliente nunca consulta dos veces a la vez. Si ya hay una corrida de este RFC en curso,
        //    avisa y sale sin bloquear.
        EnlaceSuite.Shared.ShdAua.eiLog();
        // This failure return comes before the RFC lock is taken, so there is nothing to release.
        if (!EnlaceSuite.Shared.ShdNum.eiguo(5))
            return (false, EnlaceSuite.Shared.ShdWin.eipv(11, 4), null);
        // Entries are never removed, so one semaphore per distinct RFC stays in the dictionary for
        // the life of the process.
        var candado = _candadosRfc.GetOrAdd(rfc, _ => new SemaphoreSlim(1, 1)); // este RFC
        // A zero timeout makes a busy RFC fail at once instead of queuing; a token that is already
        // cancelled throws here, outside the try, so no release runs for a lock that was never
        // taken.
        if (!await candado.WaitAsync(0, ct))
            return (false, EnlaceSuite.Shared.ShdRed.aref(7) + rfc + EnlaceSuite.Shared.ShdRed.aref(8), null);
        // The finally below runs only after a successful wait, so each Release pairs with exactly
        // one acquire; the password reset only reassigns the local variable.
        try
        {
            // 3) Navegador visible (Chromium de Playwright).
            using var playwright = await Playwright.CreateAsync();
            IBrowser browser;
            // If launch throws, the method returns before the inner try, so there is no browser to
            // dispose; the using still disposes the Playwright instance.
            try { browser = await playwright.Chromium.LaunchAsync(new BrowserTypeLaunchOptions { Headless = false }); }
            catch (Exception ex)
            {
                // Chromium no instalado o faltan dependencias de sistema: lo registramos y dejamos error claro.
                log.LogError(ex, EnlaceSuite.Shared.ShdWin.eipv(40, 13));
                return (false, EnlaceSuite.Shared.ShdWin.eipv(41, 14), null);
            }

            // This finally disposes the browser on every exit, including the early returns below;
            // any exception from the steps is logged and mapped to a generic error by the outer
            // catch.
            try
            {
                var contexto = await browser.NewContextAsync(new BrowserNewContextOptions { Locale = EnlaceSuite.Shared.ShdRed.aref(15) });
                var pagina = await contexto.NewPageAsync();
                // Applies to every page action that does not set its own timeout.
                pagina.SetDefaultTimeout(60000);
                // Dialogs would otherwise block page actions; errors while dismissing are ignored.
                pagina.Dialog += async (_, d) => { try { await d.DismissAsync(); } catch { } };

                // 4) Entrar al buzón y esperar el frame de autenticación con e.firma, que trae los campos
                //    RFC / certificado / llave / contraseña.
                await pagina.GotoAsync(EnlaceSuite.Shared.ShdRed.aref(16), new PageGotoOptions { WaitUntil = WaitUntilState.Commit, Timeout = 60000 });

                IFrame? frameFiel = null;
                // Polls up to 30 times with 3 s pauses, about 90 s in total, because the login
                // frame loads after the initial commit.
                for (var i = 0; i < 30 && frameFiel == null; i++)
                {
                    frameFiel = pagina.Frames.FirstOrDefault(f => f.Url.Contains(EnlaceSuite.Shared.ShdRed.aref(17), StringComparison.OrdinalIgnoreCase));
                    if (frameFiel == null) await pagina.WaitForTimeoutAsync(3000);
                }
                if (frameFiel == null) return (false, EnlaceSuite.Shared.ShdWin.eipv(42, 15), null);

                // 5) Llenar y enviar.
                await frameFiel.WaitForSelectorAsync(EnlaceSuite.Shared.ShdRed.aref(18), new FrameWaitForSelectorOptions { Timeout = 30000 });
                await frameFiel.FillAsync(EnlaceSuite.Shared.ShdRed.aref(18), rfc);
                // The certificate and key are sent from the DER byte arrays in memory, so no file
                // is written to disk.
                await frameFiel.SetInputFilesAsync(EnlaceSuite.Shared.ShdRed.aref(19), new FilePayload { Name = EnlaceSuite.Shared.ShdRed.aref(20), MimeType = EnlaceSuite.Shared.ShdWin.eipv(9, 16), Buffer = cerDer });
                await frameFiel.SetInputFilesAsync(EnlaceSuite.Shared.ShdRed.aref(21), new FilePayload { Name = EnlaceSuite.Shared.ShdRed.aref(22), MimeType = EnlaceSuite.Shared.ShdWin.eipv(3, 17), Buffer = keyDer });
                await frameFiel.FillAsync(EnlaceSuite.Shared.ShdRed.aref(23), password);
                await frameFiel.ClickAsync(EnlaceSuite.Shared.ShdRed.aref(24));

                // Una contraseña/llave mal escritas no sacan de la página de acceso: si no redirige a tiempo,
                // se registra el mensaje que muestre el formulario y se devuelve el error.
                var salioDelLogin = true;
                // Only a timeout or other exception here counts as a failed login; a URL that
                // matches the pattern within 15 s counts as success.
                try { await pagina.WaitForURLAsync(new System.Text.RegularExpressions.Regex(EnlaceSuite.Shared.ShdRed.aref(25)), new PageWaitForURLOptions { Timeout = 15000 }); }
                catch { salioDelLogin = false; }
                if (!salioDelLogin)
                {
                    var linea = "";
                    try
                    {
                        var msg = await frameFiel.InnerTextAsync(EnlaceSuite.Shared.ShdRed.aref(26));
                        linea = msg.Replace(EnlaceSuite.Shared.ShdRed.aref(27), EnlaceSuite.Shared.ShdRed.aref(28)).Trim();
                    }
                    catch { }
                    // Text longer than the limit from ShdRed.alaq(29) is cut to that many
                    // characters before logging; if reading the message failed, an empty string is
                    // logged.
                    log.LogWarning(EnlaceSuite.Shared.ShdWin.eipv(43, 18), rfc, linea.Length > ShdRed.alaq(29) ? linea[..(int)ShdRed.alaq(29)] : linea);
                    return (false, EnlaceSuite.Shared.ShdWin.eipv(44, 19), null);
                }

                // 6) Opinión de cumplimiento del patrón: se abre su sección y se consulta desde la propia página
                //    (cookies de sesión). La respuesta es un JSON con un código, un mensaje de error y el PDF en base64.
                await pagina.GotoAsync(EnlaceSuite.Shared.ShdRed.aref(30), new PageGotoOptions { WaitUntil = WaitUntilState.Commit, Timeout = 60000 });

                // A timeout here is ignored and the script runs on whatever has loaded.
                try { await pagina.WaitForLoadStateAsync(LoadState.DOMContentLoaded, new PageWaitForLoadStateOptions { Timeout = 15000 }); } catch { }
                // A result that is not valid JSON makes the parse below throw, which ends up in
                // the outer catch.
                var datosJson = await pagina.EvaluateAsync<string>(EnlaceSuite.Shared.ShdRed.aref(34));

                // Failure to navigate away is ignored because the data is already held.
                try { await pagina.GotoAsync(EnlaceSuite.Shared.ShdRed.aref(35), new PageGotoOptions { Timeout = 60000 }); } catch { }

                using var doc = JsonDocument.Parse(datosJson);
                var raiz = doc.RootElement;
                // A missing or non-numeric code becomes -1, which fails the check below.
                var codigo = raiz.TryGetProperty(EnlaceSuite.Shared.ShdRed.aref(36), out var cElem) && cElem.ValueKind == JsonValueKind.Number ? cElem.GetInt32() : -1;
                var mensajeErr = ImssBuzonService.LeerTexto(raiz, EnlaceSuite.Shared.ShdRed.aref(37));
                var docBase64 = ImssBuzonService.LeerTexto(raiz, EnlaceSuite.Shared.ShdRed.aref(38));
                // Success needs a code of exactly 0 and a non-empty document. If the error text is
                // empty, a fixed default message is used. Past this point, invalid base64 throws
                // during conversion. A missing worker count becomes null. The validity date is
                // parsed with the current culture and keeps only its date part.
                if (codigo != 0 || docBase64.Length == 0)
                    return (false, EnlaceSuite.Shared.ShdRed.aref(39) + (mensajeErr.Length > 0 ? mensajeErr : EnlaceSuite.Shared.ShdRed.aref(40)), null);

                // Datos del encabezado de la opinión: RFC, sentido, cuántos trabajadores, la fecha de vigencia
                // y el nombre del documento.
                var res = new OpinionImssResultado
                {
                    Pdf = Convert.FromBase64String(docBase64),
                    Rfc = ImssBuzonService.LeerTexto(raiz, EnlaceSuite.Shared.ShdRed.aref(42)).Trim().ToUpperInvariant(),
                    Sentido = ImssBuzonService.LeerTexto(raiz, EnlaceSuite.Shared.ShdRed.aref(43)).Trim(),
                    Trabajadores = raiz.TryGetProperty(EnlaceSuite.Shared.ShdRed.aref(12), out var trElem) && trElem.ValueKind == JsonValueKind.Number ? trElem.GetInt32() : (int?)null,
                    Vigencia = DateTime.TryParse(ImssBuzonService.LeerTexto(raiz, EnlaceSuite.Shared.ShdRed.aref(44)), out var vig) ? vig.Date : (DateTime?)null,
                    NombreDocumento = ImssBuzonService.LeerTexto(raiz, EnlaceSuite.Shared.ShdRed.aref(45))
                };
                // Rejects payloads under 5 bytes or whose first four bytes differ from the values
                // given by ShdRed.alaq, so a non-PDF response is never returned as success.
                if (res.Pdf.Length < 5 || res.Pdf[0] != (int)ShdRed.alaq(46) || res.Pdf[1] != (int)ShdRed.alaq(9) || res.Pdf[2] != (int)ShdRed.alaq(28) || res.Pdf[3] != (int)ShdRed.alaq(30))
                    return (false, EnlaceSuite.Shared.ShdWin.eipv(46, 21), null);

                return (true, null, res);
            }
            finally { await browser.DisposeAsync(); }
        }
        catch (Exception ex)
        {
            log.LogError(ex, EnlaceSuite.Shared.ShdWin.eipv(47, 22));
            return (false, EnlaceSuite.Shared.ShdWin.eipv(48, 23), null);
        }
        finally { candado.Release(); password = ""; } // libera el candado del RFC (esta misma e.firma no consulta en paralelo)
    }

    /// <summary>
    /// Returns an empty string when the property is missing, not a string, or null, so callers can
    /// use Length and Trim without null checks.
    /// </summary>
    private static string LeerTexto(JsonElement e, string p)
        => e.TryGetProperty(p, out var v) && v.ValueKind == JsonValueKind.String ? (v.GetString() ?? "") : "";

    /// <summary>Traduce el sentido de la opinión a un estatus.</summary>
    public static string Estatus(string sentido)
    {
        // Null is treated as empty, so it falls through to the last status.
        var s = (sentido ?? "").ToUpperInvariant();
        // Checks run in order, so if both search values appear the first one wins; Contains is
        // ordinal and case-sensitive, matched against the uppercased input.
        return s.Contains(EnlaceSuite.Shared.ShdRed.aref(0)) ? EnlaceSuite.Shared.ShdRed.aref(1)
             : s.Contains(EnlaceSuite.Shared.ShdRed.aref(2)) ? EnlaceSuite.Shared.ShdRed.aref(3)
             : EnlaceSuite.Shared.ShdRed.aref(4);
    }
}
