/*
 * Handles the messaging platform's webhook. The GET check is decided by the shared utility against
 * configuration. The POST path validates the request and splits the raw body into per-number
 * payloads. Each number is mapped to a company, and unmatched numbers are logged and skipped. Each
 * matched payload is parsed once, saved to chat history, and then passed to the assistant or to
 * the rule engine, with that choice made once per request.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat;
using EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppWebhook;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppChat;
using Microsoft.AspNetCore.Http;
using Microsoft.Extensions.Logging;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppWebhook
{
    /// <summary>
    /// Recibe el webhook de WhatsApp: verifica la suscripcion (GET) y procesa
    /// los mensajes entrantes (POST).
    ///
    /// Por cada mensaje resuelve la empresa por el numero de telefono, lo persiste
    /// en el chat y lo entrega al agente de IA o al servicio de reglas.
    /// </summary>
    public sealed class WhatsAppWebhookServicio
    {
        private readonly Microsoft.Extensions.Configuration.IConfiguration _config;
        private readonly Microsoft.Extensions.Logging.ILogger<WhatsAppWebhookServicio> _logger;
        private readonly IWhatsAppService _reglas;
        private readonly IWhatsAppAIService _ia;
        private readonly IWhatsAppChatService _chat;
        private readonly BridgePoolRegistry _registry;
        private readonly ICompanyContext _company;
        public WhatsAppWebhookServicio(
            Microsoft.Extensions.Configuration.IConfiguration config,
            Microsoft.Extensions.Logging.ILogger<WhatsAppWebhookServicio> logger,
            IWhatsAppService reglas,
            IWhatsAppAIService ia,
            IWhatsAppChatService chat,
            BridgePoolRegistry registry,
            ICompanyContext company)
        {
            _config = config; _logger = logger; _reglas = reglas; _ia = ia; _chat = chat;
            _registry = registry; _company = company;
        }

        /// <summary>GET de verificacion de la suscripcion. Devuelve true si es valido.</summary>
        public bool VerificarSuscripcion(string mode, string verifyToken, CanalWebhook canal)
        {
            if (!WhatsAppWebhookUtil.VerificarSuscripcion(_config, mode, verifyToken, _logger)) return false;
            _logger.LogInformation("Webhook {Canal}: suscripcion verificada", canal.Etiqueta);
            return true;
        }

        /// <summary>POST: valida la peticion, persiste y entrega los mensajes entrantes. Devuelve false si la peticion no es valida.</summary>
        public async Task<bool> RecibirAsync(HttpContext http, string rawBody, CanalWebhook canal)
        {
            // An invalid request returns false before anything is written to the channel log or
            // delivered.
            if (!WhatsAppWebhookUtil.VerificarPeticion(_config, http.Request, rawBody, _logger)) return false;
            canal.Bitacora.Add(WhatsAppWebhookUtil.LineaRecepcion(DateTime.Now, rawBody.Length, canal));
            // GetValue falls back to true when the key is missing, so the assistant is the
            // default; a channel with SiempreIa always uses it, whatever the configuration says.
            bool ConIa = canal.SiempreIa || Microsoft.Extensions.Configuration.ConfigurationBinder.GetValue<bool>(_config, "Gateway:AutoReplyWhatsApp", true);
            foreach (var p in WhatsAppWebhookUtil.SepararPorNumero(rawBody))
            {
                string Telefono = p.Item1;
                // A null result means no company serves this number.
                string IdEmp = await WhatsAppWebhookUtil.ResolverEmpresaAsync(Telefono, _registry, _company, _config, _logger);
                if (IdEmp == null)
                {
                    _logger.LogInformation("Webhook {Canal}: ninguna empresa atiende el numero {Telefono}", canal.Etiqueta, Telefono);
                    canal.Bitacora.Add(WhatsAppWebhookUtil.LineaSinEmpresa(DateTime.Now, Telefono));
                    continue;
                }
                // Each pass overwrites these entries, so while the calls below run they hold the
                // current number's company and phone.
                http.Items["WA_IdEmpresa"] = IdEmp;
                // The key is removed for an empty phone so that an earlier number's phone is not
                // left attached to this message.
                if (Telefono.Length > 0)
                    http.Items["WA_Telefono"] = Telefono; else http.Items.Remove("WA_Telefono");
                string InsertJson = p.Item2;
                // Parsing throws on malformed JSON, which ends the loop and skips the remaining
                // numbers. The root element is only valid until the document is disposed, so every
                // use stays inside this block.
                using (var Documento = JsonDocument.Parse(InsertJson, default(JsonDocumentOptions)))
                {
                    if (canal.ConResumen) canal.Bitacora.Add(WhatsAppWebhookUtil.LineaResumen(DateTime.Now, WhatsAppWebhookUtil.Resumen(Documento.RootElement), IdEmp));
                    // History is saved before routing, so if saving throws, no handler is called
                    // for this message.
                    await _chat.RegistrarDesdeWebhookAsync(Documento.RootElement);
                    if (ConIa) await _ia.HandleIncomingWebHookAsync(Documento.RootElement); else await _reglas.HandleIncomingWebHookAsync(Documento.RootElement);
                }
            }
            // True is returned even when no number matched a company.
            return true;
        }
    }
}
