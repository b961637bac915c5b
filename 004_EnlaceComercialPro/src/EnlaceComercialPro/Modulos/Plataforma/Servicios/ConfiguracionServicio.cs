/*
 * Serves the Configuration menu for the active company. It reads and writes module switches,
 * builds two module catalogues marked with trial-licence blocks, reads recent audit rows, and
 * reads and saves the support WhatsApp number. Each call opens its own SqlConnection from the
 * company context. Writes record to the shared audit log through BitacoraServicio.RegistrarAsync,
 * and switch writes finish by calling Invalidar on ModuleToggleService when that service is
 * registered. The licence, toggle and bridge services are resolved from the service provider at
 * call time. Most reads return empty results instead of throwing when there is no connection
 * string or the query fails.
 */
using System.Collections.Concurrent;
using Microsoft.Data.SqlClient;
using Dapper;
using System.Linq;
using EnlaceComercialPro.Services;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios
{
    /// <summary>
    /// Datos y operaciones del menú de Configuración: interruptores de módulos, ÚLTIMOS
    /// MOVIMIENTOS de la bitácora (lectura) y número de WhatsApp para soporte (corazón
    /// compartido, Configuracion clave WHATSAPP_SOPORTE_JARVIS). Reutiliza la bitácora
    /// existente — no duplica la auditoría.
    /// </summary>
    public sealed class ConfiguracionServicio
    {
        /// <summary>
        /// The service provider is kept so that optional services are resolved per call; a missing
        /// optional registration only disables that step.
        /// </summary>
        private readonly ICompanyContext empresa; private readonly IServiceProvider sp; private readonly ILogger<ConfiguracionServicio> log;
        public ConfiguracionServicio(ICompanyContext empresa, IServiceProvider sp, ILogger<ConfiguracionServicio> log) { this.empresa = empresa; this.sp = sp; this.log = log; }
        /// <summary>
        /// Read from the company context on every access; an empty value makes the read methods
        /// return empty results early.
        /// </summary>
        private string Cadena => empresa.ConnectionString;
        // Código de la empresa activa (el del subdominio/sesión).
        public string EmpresaActual => empresa.EmpresaActual ?? "";
        /// <summary>
        /// GetService returns null when ModuleToggleService is not registered, and the ?. then
        /// makes this a no-op.
        /// </summary>
        private void Invalidar() => sp.GetService<EnlaceComercialPro.Services.ModuleToggleService>()?.Invalidar();
        /// <summary>
        /// The connection is handed to RegistrarAsync without being opened here, and any exception
        /// reaches the caller.
        /// </summary>
        public async Task BitacoraAsync(string usuario, string accion, string detalle)
        {
            using var cn = new Microsoft.Data.SqlClient.SqlConnection(Cadena);
            await Comun.Modulos.Bitacora.BitacoraServicio.RegistrarAsync(cn, usuario, accion, detalle);
        }
        /// <summary>
        /// Best-effort audit: it is skipped without a connection string and swallows every failure,
        /// so auditing never breaks the calling operation.
        /// </summary>
        public async Task BitacoraOpcionalAsync(string usuario, string accion, string detalle)
        {
            if (string.IsNullOrEmpty(Cadena)) return;
            try { await BitacoraAsync(usuario, accion, detalle); } catch (Exception) { }
        }
        // Estado de cada interruptor registrado: true sólo si su valor es "1".
        public async Task<Dictionary<string, bool>> InterruptoresAsync()
        {
            if (string.IsNullOrEmpty(Cadena)) return new Dictionary<string, bool>();
            using var cn = new Microsoft.Data.SqlClient.SqlConnection(Cadena);
            // ToDictionary throws if the query returns the same CLAVE twice, and any VALOR other
            // than exactly "1" (for example "0", "true" or null) becomes false.
            return (await cn.QueryAsync(Comun.Modulos.Sql.ModulosConfiguracionSql.InterruptoresModuloTodos))
                .ToDictionary(r => (string)r.CLAVE, r => (string)r.VALOR == "1");
        }
        // Catálogo de interruptores "EN DESARROLLO" enriquecido con: estado real, y si esta
        // empresa está en prueba (informativo: el bloqueo lo hace el guardia).
        public async Task<IEnumerable<object>> ModulosEnDesarrolloAsync()
        {
            // Case-insensitive so catalogue keys match stored keys whatever their case; here a
            // repeated key simply overwrites the earlier one.
            var estados = new Dictionary<string, bool>(StringComparer.OrdinalIgnoreCase);
            if (!string.IsNullOrEmpty(Cadena))
            {
                // Any query failure is swallowed, which leaves every catalogue entry shown as
                // inactive.
                try
                {
                    using var cn = new Microsoft.Data.SqlClient.SqlConnection(Cadena);
                    foreach (var r in await cn.QueryAsync(Comun.Modulos.Sql.ModulosConfiguracionSql.InterruptoresModuloTodos))
                    {
                        string clave = (string)r.CLAVE, valor = (string)r.VALOR;
                        estados[clave] = valor == "1";
                    }
                }
                catch { }
            }
            // Only the trial flag is used, so every entry gets the same bloqueado value: all
            // blocked during a non-Omega trial, none otherwise.
            var (prueba, _) = PruebaVigente();
            // CATÁLOGO ESTÁTICO (no query al menú).
            return ReglasConfiguracion.ModulosEnDesarrollo
                .Select(d => (object)new { clave = d.Item1, nombre = d.Item2,
                    activo = estados.TryGetValue(d.Item1, out var on) && on,
                    bloqueado = prueba })
                .ToList();
        }
        /// <summary>
        /// Catálogo para el Gestor de menú: cada módulo registrado con su familia, estado, si exige
        /// PIN, si aparece SÓLO en el menú y si lo bloquea la licencia de prueba.
        /// </summary>
        public async Task<IEnumerable<object>> ModulosGestorAsync()
        {
            // Returns empty without a connection string, but unlike ModulosEnDesarrolloAsync a
            // failing query propagates to the caller.
            if (string.IsNullOrEmpty(Cadena)) return System.Array.Empty<object>();
            using var cn = new Microsoft.Data.SqlClient.SqlConnection(Cadena);
            await cn.OpenAsync();
            var filas = await cn.QueryAsync<EnlaceComercialPro.Modulos.Plataforma.Modelos.ModuloGestorFila>(
                Comun.Modulos.Sql.ModulosConfiguracionSql.Gestor);
            // A module is marked blocked only when its key exactly matches an entry in the trial
            // list, using the default case-sensitive string equality.
            var (_, bloqueados) = PruebaVigente();
            return filas.Select(m => (object)new { clave = m.Clave, nombre = m.Nombre,
                activo = m.Activo, requierePin = m.RequierePin, familia = GestorModulosCatalogo.FamiliaDe(m.Clave),
                soloMenu = GestorModulosCatalogo.SoloMenu.Contains(m.Clave),
                // Bloqueado por la licencia de prueba: se enciende pero el guardia no deja USARLO.
                bloqueado = bloqueados.Contains(m.Clave) })
                .ToList();
        }
        /// <summary>
        /// The previous value is read before Upsert so the comparison sees the old state. When no
        /// row exists, antes is null, so creating a key always counts as a change and is audited.
        /// The read, write and audit do not share a transaction.
        /// </summary>
        public async Task CambiarInterruptorAsync(string clave, bool activo, string usuario)
        {
            using var cn = new Microsoft.Data.SqlClient.SqlConnection(Cadena);
            await cn.OpenAsync();
            string despues = activo ? "1" : "0";
            string? antes = await cn.ExecuteScalarAsync<string>(Comun.Modulos.Sql.ModulosConfiguracionSql.AntesPorClave, new { k = clave });
            await cn.ExecuteAsync(Comun.Modulos.Sql.ModulosConfiguracionSql.Upsert, new { k = clave, v = despues });
            // Auditoría (clave/antes/despues/usuario) — sólo si realmente cambia.
            if (antes != despues)
                await BitacoraModGestorAsync(cn, clave, antes, despues, usuario);
            // Runs even when the value did not change.
            Invalidar();
        }
        // Edita la fila del módulo: activo, nombre y si exige PIN.
        // Bitácora: sólo si el activo realmente cambia.
        public async Task<bool> GuardarModuloAsync(EnlaceComercialPro.Modulos.Plataforma.Modelos.ModuloConfigRequest req, string usuario)
        {
            using var cn = new Microsoft.Data.SqlClient.SqlConnection(Cadena);
            await cn.OpenAsync();
            // null means the request leaves activo unchanged, and it is sent to GuardarFila as
            // null.
            string? nuevo = req.Activo.HasValue ? (req.Activo.Value ? "1" : "0") : null;
            var antes = await cn.QueryFirstOrDefaultAsync<EnlaceComercialPro.Modulos.Plataforma.Modelos.ValorPrevio>(
                Comun.Modulos.Sql.ModulosConfiguracionSql.ValorPrevioModulo, new { k = req.Clave });
            // The ! relies on ValorPrevioModulo returning a row for every key. The call is
            // rejected only when the key does not exist and no activo was given; a missing key
            // that comes with an activo still goes on to GuardarFila.
            if (antes!.Existe != 1 && nuevo == null) return false;   // clave inexistente
            await cn.ExecuteAsync(Comun.Modulos.Sql.ModulosConfiguracionSql.GuardarFila, new {
                k = req.Clave, nuevo, nombre = string.IsNullOrWhiteSpace(req.Nombre) ? null : req.Nombre.Trim(),
                pin = req.RequierePin.HasValue ? (req.RequierePin.Value ? 1 : 0) : (int?)null });
            // Only activo changes are audited. For example, Valor "0" with nuevo "1" is logged,
            // while nuevo null, or a request that edits only the name or PIN, leaves no entry.
            if (nuevo != null && antes.Valor != nuevo)
                await BitacoraModGestorAsync(cn, req.Clave, antes.Valor, nuevo, usuario);
            Invalidar();
            return true;
        }
        // Auditoría del CAMBIO de activo por el Gestor, con la misma BitacoraServicio.RegistrarAsync —
        // no una auditoría paralela. Tolerante a bitácora desaparecida.
        private static async Task BitacoraModGestorAsync(Microsoft.Data.SqlClient.SqlConnection db, string clave, string? antes, string? despues, string usuario)
        {
            // Static, so it writes on the caller's already open connection; an audit failure is
            // swallowed and never undoes or fails the write that ran before it.
            try { await Comun.Modulos.Bitacora.BitacoraServicio.RegistrarAsync(db, usuario, Comun.Modulos.Sql.ModulosConfiguracionSql.AccGestorActivo, Comun.Modulos.Sql.ModulosConfiguracionSql.DetBitacoraActivo(clave, antes, despues)); }
            catch { }
        }
        // Aviso de prueba vigente ("licencia"), tolerante: el servicio puede no existir / no estar en
        // prueba. Bloqueados = los que la prueba veta.
        private (bool Prueba, IReadOnlyList<string> Bloqueados) PruebaVigente()
        {
            // When no ILicenseService is registered, lic is null and the company is treated as not
            // in trial.
            var lic = sp.GetService<EnlaceComercialPro.Services.ILicenseService>()?.GetCachedLicense();
            // A trial on the Omega plan (compared case-insensitively) is treated like a full
            // licence.
            bool prueba = lic != null && lic.IsTrial && !string.Equals(lic.Plan, Comun.Modulos.Planes.PlanCatalogo.Omega, StringComparison.OrdinalIgnoreCase);
            // A null TrialBlocked becomes an empty list, and outside a trial the list is always
            // empty.
            var bloqueados = prueba ? (lic?.TrialBlocked ?? new List<string>()) : (IReadOnlyList<string>)System.Array.Empty<string>();
            return (prueba, bloqueados);
        }
        // Últimos movimientos de la bitácora (sólo al ENTRAR a Configuración).
        public async Task<IEnumerable<object>> UltimosMovimientosAsync()
        {
            // Any failure, including a failed connection, yields an empty list; the rows come back
            // as dynamic objects.
            try { if (string.IsNullOrEmpty(Cadena)) return System.Array.Empty<object>();
                using var cn = new Microsoft.Data.SqlClient.SqlConnection(Cadena);
                return await cn.QueryAsync(Comun.Modulos.Sql.ModulosConfiguracionSql.MovimientosBitacora); }
            catch (Exception) { return System.Array.Empty<object>(); }
        }
        // Número de WhatsApp para soporte, corazón compartido Configuracion clave
        // WHATSAPP_SOPORTE_JARVIS, sólo sus dígitos.
        public async Task<string> NumeroWhatsAppAsync()
        {
            try { using var cn = new Microsoft.Data.SqlClient.SqlConnection(Cadena);
                // Reuses AntesPorClave with the support key. Any failure, including an empty
                // connection string, returns "" instead of throwing.
                return Personal.Servicios.NominaVinculo.SoloDigitos(await cn.ExecuteScalarAsync<string>(Comun.Modulos.Sql.ModulosConfiguracionSql.AntesPorClave, new { k = Comun.Modulos.Sql.ModulosConfiguracionSql.SoporteWhatsApp })); }
            catch { return ""; }
        }
        public async Task<EnlaceComercialPro.Modulos.Plataforma.Modelos.ResultadoNumeroWhatsApp> GuardarNumeroWhatsAppAsync(string numeroCrudo, string usuario)
        {
            // null input is treated as empty, and an empty number means the stored number is
            // cleared.
            string display = (numeroCrudo ?? "").Trim();
            string digitos = Personal.Servicios.NominaVinculo.SoloDigitos(display);
            // Non-empty input must keep its full length through Digitos and hold 8 to 15 digits. A
            // 13-character all-digit entry passes, while 7 digits, or any separator that Digitos
            // drops, is rejected. Empty input skips this check.
            if (display.Length > 0 && (digitos.Length != display.Length || digitos.Length < 8 || digitos.Length > 15))
                return new(false, digitos, "El número viene incompleto: escríbelo con tu código de país y, si puedes, el LADA o ciudad para localizarlo (ej. 5213312345678). En México los 10 dígitos los apunta un poquito más abajo hacia abajo. Solo se adelanta el 524 si de plano es de 10 cifras.", false);
            string? empresaActual = EmpresaActual;
            try {
                // Se lee EN VIVO el número de cada una de las OTRAS empresas del puente: si ya lo
                // tiene otra, se rechaza.
                if (digitos.Length > 0)
                {
                    // GetRequiredService throws if the registry is missing, and the outer catch
                    // turns that into a failed save.
                    var otras = sp.GetRequiredService<EnlaceComercialPro.Services.BridgePoolRegistry>().GetAll();
                    foreach (var ep in otras)
                    {
                        // The current company is skipped by comparing ids without regard to case.
                        if (string.Equals(ep.EmpresaId, empresaActual, System.StringComparison.OrdinalIgnoreCase)) continue; // sólo las OTRAS
                        try {
                            using var cnP = new Microsoft.Data.SqlClient.SqlConnection(empresa.GetConnectionStringFor(ep.EmpresaId));
                            // Each company gets a 5-second timeout. A failure is only logged, so
                            // an unreachable company neither blocks the save nor is checked.
                            string en = await cnP.ExecuteScalarAsync<string>(Comun.Modulos.Sql.ModulosConfiguracionSql.AntesPorClave, new { k = Comun.Modulos.Sql.ModulosConfiguracionSql.SoporteWhatsApp }, commandTimeout: 5);
                            // The first company whose stored digits equal the new digits ends the
                            // call with a rejection naming that office, and nothing is saved.
                            if (Personal.Servicios.NominaVinculo.SoloDigitos(en) == digitos)
                                return new(false, digitos, $"Ese número ya lo tiene la oficina «{ep.DisplayName}». El soporte de Jarvis es de una sola planta — escribe el celular directo del responsable de Plataforma para saber atenderte por aquí.", false);
                        } catch (Exception ex) { log.LogWarning(ex, "check soporte puente en vivo falló para {emp}", ep.EmpresaId); }
                    }
                }
                using var cn = new Microsoft.Data.SqlClient.SqlConnection(Cadena);
                // Stores the digits, or an empty string when the number is being cleared.
                await cn.ExecuteAsync(Comun.Modulos.Sql.ModulosConfiguracionSql.Upsert, new { k = Comun.Modulos.Sql.ModulosConfiguracionSql.SoporteWhatsApp, v = digitos });
                // An audit failure is swallowed because the number has already been saved.
                try { await Comun.Modulos.Bitacora.BitacoraServicio.RegistrarAsync(cn, usuario, Comun.Configuracion.NetaConfiguracion.AccionBitacoraWaSoporte, digitos.Length > 0 ? $"Se actualizó el número de WhatsApp de recepción a {digitos}." : "Se borró el número de WhatsApp de recepción."); } catch { }
                return new(true, digitos, null, false);
            } catch (Exception ex) { log.LogError(ex, "No se pudo guardar el número de soporte en Plataforma"); return new(false, digitos, "No se pudo guardar el número de soporte; la entrada de datos sigue ABIERTA. Intenta de nuevo y, si insiste, avisa a tu consultor.", true); }
        }
    }
}
