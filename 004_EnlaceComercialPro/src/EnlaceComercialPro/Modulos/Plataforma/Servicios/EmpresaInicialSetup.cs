/*
 * Registers the company database named in a connection string as the default endpoint of a bridge
 * pool, records the switch in a JSON status file and returns a short message for startup logging.
 * RegistrarAsync parses the connection string and reads the tax ID through a catalog picker. It
 * takes two values from any existing status file, writes the new file, then registers the endpoint
 * and marks it as the default. Every failure is caught and returned as a message, so the caller
 * never receives an exception.
 */
using System;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;
using System.Text.Json;
using EnlaceComercialPro.Services;
using EnlaceSuite.Shared;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios
{
    /// <summary>
    /// 🧭 EnlaceComercialPro.Modulos.Plataforma.Servicios.EmpresaInicialSetup — Configuración de la empresa inicial del operador.
    ///
    /// QUÉ HACE
    ///   - Toma la connection string de la empresa inicial y la registra como BridgeEndpoint default.
    ///   - Lee el RFC de la empresa y escribe estado.json para diagnóstico.
    /// </summary>
    public static class EmpresaInicialSetup
    {
        /// <summary>
        /// Construye la ruta absoluta al estado.json de la empresa inicial.
        /// </summary>
        public static string RutaEstado => System.IO.Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
            "panel-web", "panel-web", "estado.json");

        /// <summary>
        /// Puerto del agente HTTP con el que se registra el BridgeEndpoint de la empresa inicial.
        /// </summary>
        public const int PuertoAgente = 5001;

        /// <summary>
        /// Configura la empresa inicial como un BridgeEndpoint(IsDefault=true) usando la connection string
        /// recibida y escribe estado.json con metadata de identificacion (base de datos, origen, RFC) y
        /// los valores que el estado.json previo tenia.
        ///
        /// Retorna un mensaje corto describiendo lo que se hizo, util para logging diagnostico al startup.
        /// </summary>
        public static async System.Threading.Tasks.Task<string> RegistrarAsync(
            string conexionEmpresa, BridgePoolRegistry pool, Microsoft.Extensions.Logging.ILogger log, string? ruta = null)
        {
            // The outer catch also covers the file write and pool registration. If registration
            // fails after the write, the status file stays on disk even though no endpoint is
            // registered.
            try
            {
                // A malformed connection string throws here and ends up in the outer catch.
                var csb = new SqlConnectionStringBuilder(conexionEmpresa);
                var empresaId = csb.InitialCatalog;
                var dataSource = csb.DataSource;

                // With no database name there is no endpoint id, so nothing is written or
                // registered.
                if (string.IsNullOrWhiteSpace(empresaId))
                    return "Setup empresa inicial: InitialCatalog vacío en conexión. Skip.";

                if (ruta is null)
                    ruta = RutaEstado;
                // The tax ID starts empty and stays empty if the read fails. In that case the
                // returned message shows "(pendiente)" instead of a value.
                var rfc = "";
                try { var (rfcLeido, _) = await UI.PickerDatosCatalogo.LeerRfcAsync(conexionEmpresa); rfc = rfcLeido; }
                catch (Exception ex) { log.LogWarning(ex, "No pude leer Buro31/RegimenFiscal de Configuracion en la empresa inicial."); }
                // These stay null when the file is missing, cannot be parsed or lacks the
                // properties.
                string? nombreEmpresa = null;
                string? direccionEmpresaPre = null;
                if (System.IO.File.Exists(ruta))
                {
                    try
                    {
                        var json = await System.IO.File.ReadAllTextAsync(ruta);
                        using var doc = JsonDocument.Parse(json);
                        // GetString throws on a non-string value such as a number, and the catch
                        // below handles that the same way as a corrupt file.
                        if (doc.RootElement.TryGetProperty("nombre_empresa", out var n)) nombreEmpresa = n.GetString();
                        if (doc.RootElement.TryGetProperty("direccionEmpresa", out var d)) direccionEmpresaPre = d.GetString();
                    }
                    catch { /* JSON corrupto: se continua sin los valores previos */ }
                }

                // The SQL credentials are always written as null. The old file's nombre_empresa
                // and direccionEmpresa are carried into PreviousDbName and PreviousDataSource.
                var resultado = new
                {
                    DbName = empresaId,
                    DataSource = dataSource,
                    SqlUser = (string?)null,
                    SqlPassword = (string?)null,
                    Rfc = rfc,
                    SwitchedAtUtc = DateTime.UtcNow,
                    SwitchedBy = "BridgeEndpoint.IsDefault=true",
                    PreviousDbName = nombreEmpresa,
                    PreviousDataSource = direccionEmpresaPre,
                };
                // The file is written before the pool is changed, so it records the switch even if
                // registration fails afterwards.
                await ArchivoAtomico.EscribirAsync(
                    ruta,
                    JsonSerializer.Serialize(resultado, new JsonSerializerOptions { WriteIndented = true }),
                    null);

                // The database name is used as the id, display name and DbName. For example,
                // Initial Catalog=Ventas gives an endpoint with all three set to Ventas on port
                // 5001.
                pool.Register(new BridgePoolRegistry.BridgeEndpoint
                {
                    EmpresaId = empresaId,
                    DisplayName = empresaId,
                    Rfc = rfc,
                    DbName = empresaId,
                    DataSource = dataSource,
                    Port = PuertoAgente,
                    IsDefault = true,
                });
                // The id passed here is the same one just registered, so the new endpoint becomes
                // the default.
                pool.SetDefault(empresaId);

                log.LogInformation("Setup empresa inicial: BridgeEndpoint '{Id}' registrado como default (DataSource={Src}).",
                    empresaId, dataSource);
                return $"Empresa inicial registrada como default: '{empresaId}' en '{dataSource}'. RFC: {(string.IsNullOrWhiteSpace(rfc) ? "(pendiente)" : rfc)}.";
            }
            catch (Exception ex)
            {
                // The exception is logged and converted into a returned message, so startup
                // continues without the default endpoint.
                log.LogError(ex, "Setup empresa inicial falló. El panel arranca igual; el operador puede registrar empresa manualmente.");
                return "Setup empresa inicial: falló (el panel arranca; revisa los logs).";
            }
        }
    }
}
