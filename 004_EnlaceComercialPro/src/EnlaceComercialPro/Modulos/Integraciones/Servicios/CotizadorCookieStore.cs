/*
 * Holds the marketplace session cookie for the whole application. A manually saved value wins,
 * then configuration, then the BRITEVEX_MARKETPLACE_SESSION environment variable. SetCookie also
 * records when the cookie was saved and where it came from.
 */
using System;
using Microsoft.Extensions.Configuration;

namespace EnlaceComercialPro.Modulos.Integraciones.Servicios
{
    /// <summary>
    /// Cookie de sesión del marketplace. Puede guardarse en memoria (guardado manual) o
    /// venir de la configuración (Britevex:Marketplace:SessionCookie).
    /// </summary>
    public class CotizadorCookieStore : ICotizadorCookieStore
    {
        private readonly Microsoft.Extensions.Configuration.IConfiguration         _config;
        /// <summary>
        /// Marked volatile so that a cookie saved during one request is seen by reads on other
        /// threads.
        /// </summary>
        private volatile string?                _cookie;
        private DateTime?               _actualizadaUtc;
        private string?                _origen;

        public CotizadorCookieStore(Microsoft.Extensions.Configuration.IConfiguration config) => _config = config;

        /// <summary>
        /// Cookie activa. Prioridad: memoria (guardado manual) > configuración
        /// (Britevex:Marketplace:SessionCookie).
        /// </summary>
        public string? GetCookie()
        {
            // The field is read once into a local, so the check and the return use the same value
            // even if SetCookie runs at the same time.
            var mem = _cookie;
            if (!string.IsNullOrWhiteSpace(mem)) return mem;
            var viaSql = _config["Britevex:Marketplace:SessionCookie"];
            if (!string.IsNullOrWhiteSpace(viaSql)) return viaSql;
            // A blank environment value is treated as absent, so the method returns null and not
            // whitespace.
            var env = Environment.GetEnvironmentVariable("BRITEVEX_MARKETPLACE_SESSION");
            return string.IsNullOrWhiteSpace(env) ? null : env;
        }

        /// <summary>Guarda la cookie manual. La siguiente consulta ya la usa.</summary>
        public void SetCookie(string cookie, string? origen = null)
        {
            // The value is not checked: saving a blank cookie makes GetCookie fall back to
            // configuration and TieneCookieEnMemoria false, but the time and origin are still
            // updated.
            _cookie = cookie; _actualizadaUtc = DateTime.UtcNow; _origen = origen;
        }

        public bool TieneCookieEnMemoria => !string.IsNullOrWhiteSpace(_cookie);

        public DateTime? UltimaActualizacionUtc => _actualizadaUtc;
        public string?  Origen                 => _origen;
    }
}
