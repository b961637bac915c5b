/*
 * What WhatsAppWebhookServicio calls on the shared webhook utility, joined to where each part stands:
 * the Meta checks in WhatsAppWebhookSecurity, the per-number split and the number-to-company map in
 * WhatsAppNumeros, and the console lines in ReglasWhatsAppWebhook. A channel's log (CanalWebhook.Bitacora)
 * is a file name; Add appends a line to it. Written from its caller.
 */
using System.Text.Json;
using EnlaceComercialPro.Services;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.WhatsAppWebhook;

public static class WhatsAppWebhookUtil
{
    public static bool VerificarSuscripcion(IConfiguration cfg, string mode, string verifyToken, ILogger log)
        => WhatsAppWebhookSecurity.VerifyChallenge(cfg, mode, verifyToken, log);

    public static bool VerificarPeticion(IConfiguration cfg, Microsoft.AspNetCore.Http.HttpRequest request, string rawBody, ILogger log)
        => WhatsAppWebhookSecurity.VerifyMetaSignature(cfg, request, rawBody, log);

    public static List<(string numero, string cadena)> SepararPorNumero(string rawBody) => WhatsAppNumeros.DividirPorNumero(rawBody);

    public static Task<string> ResolverEmpresaAsync(string numero, BridgePoolRegistry registry, ICompanyContext company, IConfiguration cfg, ILogger log)
        => WhatsAppNumeros.EmpresaDeNumeroAsync(numero, registry, company, cfg, log);

    public static string LineaRecepcion(DateTime ahora, int largo, CanalWebhook canal) => ReglasWhatsAppWebhook.LineaRecibido(ahora, largo, canal);

    public static string LineaSinEmpresa(DateTime ahora, string numero) => ReglasWhatsAppWebhook.LineaDescartado(ahora, numero);

    public static string LineaResumen(DateTime ahora, string resumen, string empresa) => ReglasWhatsAppWebhook.LineaEvento(ahora, resumen, empresa);

    public static string Resumen(JsonElement root) => ReglasWhatsAppWebhook.ResumenEvento(root);

    public static void Add(this string bitacora, string linea) => WhatsAppWebhookSecurity.AppendLog(bitacora, linea);
}
