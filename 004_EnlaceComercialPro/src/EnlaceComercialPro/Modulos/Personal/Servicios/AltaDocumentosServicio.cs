/*
 * Runs the AI-assisted onboarding steps and returns each result to the controller as an (HTTP
 * status, payload) pair instead of throwing. EstadoIa reads AI:* configuration flags to report
 * whether the assistant is usable, with a reason. ExtraerAsync checks a PDF's page count against
 * LectorDocumentosPersonal's per-call limit, sends the bytes to the vision model, and hands the raw reply
 * to LectorDocumentosPersonal. Separar cuts a PDF into page groups, so a PDF over that limit can be sent in
 * batches.
 */
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Personal.Servicios;

public sealed class AltaDocumentosServicio
{
    private readonly IConfiguration                   _config;
    private readonly IAIService                       _ia;
    private readonly ILogger<AltaDocumentosServicio> _logger;

    public AltaDocumentosServicio(IConfiguration config, IAIService ia, ILogger<AltaDocumentosServicio> log)
    {
        _config = config; _ia = ia; _logger = log;
    }

    /// <summary>
    /// A missing AI:Enabled setting reads as false, so the assistant is off unless it is
    /// configured.
    /// </summary>
    public bool IaHabilitada => _config.GetValue<bool>("AI:Enabled");

    public object EstadoIa()
    {
        var provider = _config["AI:Provider"] ?? "ninguno";
        var hasKey   = _config.GetValue<bool>("AI:HasApiKey");
        var enabled  = IaHabilitada;
        // Availability depends only on Enabled and HasModel; HasApiKey is reported as
        // soportaVision and otherwise only selects the reason text.
        var usable   = enabled && _config.GetValue<bool>("AI:HasModel");
        // The reason conditions are tested in order and the first match wins, e.g. Enabled=true,
        // HasApiKey=true, HasModel=false gives the missing-model text.
        return new { disponible = usable, provider, soportaVision = hasKey,
            motivo = usable ? $"IA operativa ({provider})"
                    : enabled && !hasKey ? $"IA desactivada: falta la API key de '{provider}'. Configúrala en AI:ApiKey o como variable de entorno AI__ApiKey."
                    : enabled ? "IA desactivada: AI:Model no configurado."
                    : "Asistente de IA desactivado (AI:Enabled=false)" };
    }

    // Extraccion. Devuelve (statusCode, payload) para que el controller pase el resultado tal cual.
    public async Task<(int status, object payload)> ExtraerAsync(byte[] bytes, bool esPdf, string? mimeImagen)
    {
        // For images the caller's mimeImagen is used as given and must be non-null.
        string mime;
        // Stays 0 for images, so Parsear receives 0 and totalPaginas reports 0.
        int n = 0;
        if (esPdf)
        {
            try { n = LectorDocumentosPersonal.ContarPaginas(bytes); }
            catch (Exception ex)
            {
                _logger.LogError(ex, "No se pudieron contar las paginas del PDF.");
                return (400, new { success = false, error = "No se pudo leer el PDF." });
            }
            // An oversized PDF is rejected before the model is called; the client must split it
            // with Separar first.
            if (n > LectorDocumentosPersonal.MaxPaginas)
                return (400, new { success = false,
                    error = $"El PDF tiene {n} paginas; el maximo por envio es {LectorDocumentosPersonal.MaxPaginas}. Usa 'Repartir en lotes' en el paso anterior para dividirlo (cada lote se procesa entero)." });
            mime = "application/pdf";
        }
        else mime = mimeImagen!;

        // Any exception from the vision call or from parsing is caught below and becomes a 502,
        // unlike the 400s returned above.
        try
        {
            var raw = await _ia.GetVisionCompletionAsync(LectorDocumentosPersonal.PROMPT_VARIOS, bytes, mime);

            if (ReglasDocumentoAlta.RespuestaIaInservible(raw))
            {
                _logger.LogInformation("IA declaró ninguna página legible: {Raw}", raw?.Length ?? 0);
                // 422 = Unprocessable Entity: el documento no es legible. Distinto de error técnico.
                return (422, new { success = false, error = "Los documentos parecen estar en blanco, dañados o no ser expedientes oficiales.", iaNoDisponible = true });
            }

            // Null means the reply could not be interpreted, which is a 422 because the call
            // itself succeeded.
            var docs = LectorDocumentosPersonal.Interpretar(raw, n);
            if (docs == null)
            {
                _logger.LogWarning("Respuesta IA no parseable ({Len} chars)", raw.Length);
                return (422, new { success = false, error = "No se pudo interpretar la respuesta de la IA (JSON inválido)." });
            }

            // The flat datos block mirrors only the first document; documentos carries the full
            // list.
            var d = docs[0];
            _logger.LogInformation("Vision IA: {N} documentos ({P} páginas), tipos: [{Tipos}]", docs.Count, n, string.Join(", ", docs.Select(d => d.TipoExpediente)));
            return (200, new { success = true,
                datos = new { tipoDoc = d.TipoDoc, nombre = d.Nombre, rfc = d.Rfc, curp = d.Curp, nss = d.Nss, cp = d.Cp, regimenFiscal = d.RegimenFiscal, entidad = d.Entidad, fechaInicioOperaciones = d.FechaInicioOperaciones },
                documentos = docs, totalPaginas = n });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "Vision IA falló");
            return (502, new { success = false, error = "La IA no pudo procesar los documentos. Intenta de nuevo." });
        }
    }

    // Corta el PDF por los grupos indicados y los devuelve en base64.
    public (int status, object payload) Separar(byte[] bytes, string grupos)
    {
        try
        {
            int n = LectorDocumentosPersonal.ContarPaginas(bytes);
            // Null means the plan was rejected; per the error text, e.g. "1,2; 3" is a valid
            // plan for a 3-page file.
            var plan = LectorDocumentosPersonal.LeerGrupos(grupos, n);
            if (plan == null)
                return (400, new { success = false, error = $"Lotes inválidos. Escribe las páginas (1-based) de cada lote separadas por ';', por ejemplo 1,2; 3, dentro de las {n} páginas." });
            // Each group becomes its own base64-encoded PDF, kept in plan order.
            var archivos = plan.Select(p => Convert.ToBase64String(LectorDocumentosPersonal.ExtraerPaginas(bytes, p))).ToList();
            return (200, new { success = true, partes = archivos });
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, "No se pudo separar el PDF");
            return (500, new { success = false, error = "No se pudo separar el documento." });
        }
    }
}
