/*
 * Reports whether remote control is available for a company by requesting /estado through the HTTP
 * bridge and turning the reply into an anonymous status object. Every result, failures included,
 * is cached per company for SegundosEnMemoria seconds. The cache is a static dictionary shared by
 * all instances. When the reply carries the pool-empty header, a second request to the default
 * bridge decides the answer, flagged with sinComercial. A success status whose body holds a
 * not-ready marker still reports not connected.
 */
using System;
using System.Net.Http;
using System.Text.Json;
using System.Threading.Tasks;
using System.Collections.Concurrent;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Crm.Servicios.Auth;
using EnlaceComercialPro.Services;
using EnlaceComercialPro.Services.EscritorioRemoto;

namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

/// <summary>Estado del SDK remoto consultado a través del puente HTTP, con una caché
/// breve por empresa para amortiguar el polling.</summary>
public sealed class EstadoSdkServicio
{
    public const int SegundosEnMemoria = 5;
    /// <summary>
    /// Hasta holds the moment the entry was written, and the age check measures elapsed time from
    /// it.
    /// </summary>
    private static readonly ConcurrentDictionary<string, (DateTime Hasta, object Valor)> _enMemoria = new();

    private readonly BridgeHttpClientFactory _bridge;

    /// <summary>Detecta respuestas correctas cuyo cuerpo indica que el SDK no está listo.</summary>
    public static bool CuerpoConError(string contenido)
        => contenido.Contains("instance pool is empty") || contenido.Contains("SDK NOT READY")
           || contenido.Contains("killApp");

    public EstadoSdkServicio(BridgeHttpClientFactory bridge)
    {
        _bridge = bridge;
    }

    /// <summary>Consulta el estado del SDK; si el pool del puente está vacío, prueba el puente
    /// por defecto.</summary>
    public async Task<object> EstadoAsync(string empresa)
    {
        // Example: an entry written 3 seconds ago is returned as is, while one 5 or more seconds
        // old leads to a new bridge request. Concurrent misses may each query, and the last write
        // wins.
        if (_enMemoria.TryGetValue(empresa, out var mem) && (DateTime.UtcNow - mem.Hasta).TotalSeconds < SegundosEnMemoria)
            return mem.Valor;

        try
        {
            var client = _bridge.Create(null);
            // The 10-second timeout is set on the returned client before its first request.
            client.Timeout = TimeSpan.FromSeconds(10);
            var directUrl = "/estado";
            var resp = await client.GetAsync(directUrl);
            var contenido = await resp.Content.ReadAsStringAsync();

            // The pool-empty header is checked before the status code, so it decides the outcome
            // whatever the status is.
            if (resp.Headers.Contains(BridgeHttpClientFactory.BridgePoolEmptyHeader))
            {
                var okBase = false;
                // Any failure reaching the default bridge is swallowed and leaves okBase false,
                // which reports not available.
                try
                {
                    using var clientBase = _bridge.CreateForDefaultBridge(TimeSpan.FromSeconds(10));
                    var respBase = await clientBase.GetAsync(directUrl);
                    okBase = respBase.IsSuccessStatusCode;
                }
                catch
                {
                }
                object valorPool = okBase
                    ? new { success = true, connected = true, sinComercial = true, message = "Control remoto disponible." }
                    : new { success = false, connected = false, sinComercial = true, message = "El control se iniciará cuando el cliente habilite la escucha (ocurre al iniciar el escritorio)." };
                // The default-bridge answer is cached like the others, so the fallback runs at
                // most once per window per company.
                _enMemoria[empresa] = (DateTime.UtcNow, valorPool);
                return valorPool;
            }

            object valor;
            // A success status with a marker in the body gives the not-ready reply without
            // sinComercial, and a failure status gives the waiting message.
            if (resp.IsSuccessStatusCode)
            {
                valor = CuerpoConError(contenido)
                    ? new { success = false, connected = false, message = "El control se iniciará cuando el cliente habilite la escucha (ocurre al iniciar el escritorio)." }
                    : new { success = true, connected = true, message = "Control remoto disponible." };
            }
            else
            {
                valor = new { success = false, connected = false, message = "Control remoto en espera. Inicia el escritorio del cliente para habilitarlo." };
            }
            _enMemoria[empresa] = (DateTime.UtcNow, valor);
            return valor;
        }
        catch
        {
            // Timeouts, network errors and read failures land here and are cached too, so a
            // failing bridge is queried at most once per window per company.
            var valor = new { success = false, connected = false, message = "El control sigue el estado real de conexión; usa Estado para actualizar." };
            _enMemoria[empresa] = (DateTime.UtcNow, valor);
            return valor;
        }
    }

}
