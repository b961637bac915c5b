/*
 * Reads the quote assistant's shared settings from configuration: the inbox folder, the ingest
 * token and the extension id. Meta reads meta.json from that folder, and Id takes the configured
 * id first and falls back to the meta value.
 */
using System.Text.Json;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios
{
    // Configuración compartida del Asistente de Cotización: carpeta de entrada,
    // token de ingesta y metadatos de la extensión (meta.json en la carpeta de entrada).
    // config: SaasLicencia:Cotizador:CarpetaEntrada (default CALRABEX-COTIZACIONES en la carpeta temporal),
    // SaasLicencia:Cotizador:IngestToken y SaasLicencia:Cotizador:ExtensionId.
    public static class ExtensionCotizador
    {
        public static string Carpeta(IConfiguration config)
        {
            var c = config["SaasLicencia:Cotizador:CarpetaEntrada"];
            return string.IsNullOrWhiteSpace(c) ? Path.Combine(Path.GetTempPath(), "CALRABEX-COTIZACIONES") : c;
        }

        public static MetaCrx? Meta(IConfiguration config)
        {
            try
            {
                var src = Path.Combine(Carpeta(config), "meta.json");
                // A missing meta.json gives null, and so does any read or JSON error caught below.
                if (!File.Exists(src)) return null;
                return JsonSerializer.Deserialize<MetaCrx>(File.ReadAllText(src));
            }
            catch { return null; }
        }

        public static string IngestToken(IConfiguration config)
            => (config["SaasLicencia:Cotizador:IngestToken"] ?? "").Trim();

        public static string Secreto(IConfiguration config)
            => IngestToken(config).Trim();

        /// <summary>
        /// The meta id is used only when the ExtensionId key is absent.
        /// </summary>
        public static string? Id(IConfiguration config, MetaCrx? meta)
            => config["SaasLicencia:Cotizador:ExtensionId"] ?? meta?.id;
    }
}
