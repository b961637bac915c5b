/*
 * Maps license keys to configuration keys and readable module names from a fixed list, and answers
 * per-company on/off questions about modules from the Configuraciones table. ModuleToggleService
 * gets the company's connection string from ICompanyContext, and every query goes through
 * Snapshot. Snapshot reads the database at most once every two minutes per connection string and
 * shares the result across all instances through a static cache. Every public query catches errors
 * and returns a fixed fallback, so a missing connection string or a database failure never throws
 * to the caller. After switches are saved, Invalidar should be called so the next query rereads
 * the table.
 */
#nullable enable
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services;

/// <summary>Un módulo gateado por licencia: su <c>ConfigKey</c>, su <c>Token</c>,
/// la <c>LicenseKey</c> que lo activa y su nombre legible.</summary>
public sealed record ModuleDescriptor(string ConfigKey, string? Token, string? LicenseKey, string Name);

public static class ModuleCatalog
{
    /// <summary>Licencia → ConfigKey; si la licencia no se conoce, se devuelve tal cual.</summary>
    public static string LicenseToConfig(string licenseKey)
    {
        // Null or empty input comes back unchanged, so null stays null.
        if (string.IsNullOrEmpty(licenseKey)) return licenseKey;
        // The lookup key is trimmed and upper-cased, so " plan_de_cuentas " finds PLAN_DE_CUENTAS
        // and gives ModuloCuentas; an unknown key is returned exactly as given, untrimmed.
        return _byLicense.TryGetValue(licenseKey.Trim().ToUpperInvariant(), out var c) ? c : licenseKey;
    }

    /// <summary>Licencia → nombre legible.</summary>
    public static string NombreLegible(string licenseKey)
    {
        if (string.IsNullOrEmpty(licenseKey)) return "el módulo";
        var k = licenseKey.Trim().ToUpperInvariant();
        // Entries are matched on LicenseKey ignoring case; entries whose LicenseKey is null never
        // match.
        var found = Gateados.FirstOrDefault(
            x => string.Equals(x.LicenseKey, k, StringComparison.OrdinalIgnoreCase));
        if (found is not null) return found.Name;
        // Unlisted MOD_ keys get a name from the rest of the key: underscores are removed outright
        // and hyphens become spaces, so MOD_CAJA_CHICA gives CAJACHICA and MOD_CAJA-CHICA gives
        // CAJA CHICA.
        if (k.Length > 4 && k.StartsWith("MOD_"))
        {
            var s = k.Substring(4).Replace("_", "").Replace('-', ' ').Trim();
            // A remainder made only of underscores or hyphens, such as MOD___, trims to empty and
            // falls back to the generic text.
            return s.Length > 0 ? s : "el módulo";
        }
        return "el módulo";
    }

    // Módulos con licencia y su nombre legible.
    public static readonly IReadOnlyList<ModuleDescriptor> Gateados =
    [
        new("IMPUESTOS_RETENIDOS","ImpuestosRetenidosModulo","IMPUESTOS_RETENIDOS",     "Entradas"),
        new("BANCOS",            "BancosModulo",            "BANCOS",                      "Bancos"),
        new("TARJETAS_AMEX",     "TarjetasAmexModulo",      "TARJETAS_AMEX",               "Estado de Tarjetas Amex"),
        new("POLIZAS_COLA",      "POLIZAS_COLA",            "POLIZAS_COLA",                "Póliza Colectiva Automática"),
        new("VERIFICAR_POLIZAS", "VERIFICAR_POLIZAS",       "VERIFICAR_POLIZAS",           "Verificación de Pólizas"),
        new("CFDI_INGRESOS_SINCLIENTE","CFDI_INGRESOS_SINCLIENTE","CFDI_INGRESOS_SINCLIENTE","CFDI Ingresos sin Cliente"),
        new("ReorganizaCfdi",    "REORGANIZA_CFDI",         "REORGANIZA_CFDI",             "Reorganizador de CFDIs"),
        new("ModuloCuentas",     "ModuloCuentas",           "PLAN_DE_CUENTAS",             "Plan de Cuentas"),
        new("MOD_DEVOLUCIONES",  "Modulo de Devoluciones",  "MOD_DEVOLUCIONES",            "Modulo de Devoluciones"),
        new("TIMBRADO_CFDI4",    "VENTAS",                  "TIMBRADO_CFDI4",              "Timbrado CFDI 4.0"),
        new("PREDIAL",           "PredialMultisistema",     "PREDIAL",                     "Administración de predios"),
        new("COMEDOR",           "PredialMultisistema",     "COMEDOR",                     "Administración del comedor"),
        new("APP_MÓVIL",         "PredialMultisistema",     "APP_MÓVIL",                   "Aplicación móvil de Ventas"),
        new("NOM_FISICOS",       "NominaConsolidacion",     "NOM_FISICOS",                 "Generación de Nómina SFV"),
        new("PDV",               "PdvModulo",               "PDV",                         "Punto de venta"),
        new("APP_MOVIL",         "AppMovilModulo",          "APP_MOVIL",                   "Aplicación móvil"),
        new("APP_NOMINA",        "PredialMultisistema",     "APP_NOMINA",                  "Nómina CFDI"),
        new("EXPEDIENTE_DIGITAL", null,                     "EXPEDIENTE_DIGITAL",          "Expediente digital"),
        new("VISITAS_Y_TICKETS", "PredialMultisistema",     "VISITAS_Y_TICKETS",           "Visitas y tickets"),
        new("AppInspeccion",     null,                      "APP_INSPECCION_VIAL",         "Aplicación móvil de INSPECCIÓN VIAL"),
        new("DispersionBancaria","PredialMultisistema",     "DISPERSION_BANCARIA",         "Administración Dispersión Bancaria"),
    ];

    /// <summary>Seedeables: todos los módulos gateados.</summary>
    public static IEnumerable<ModuleDescriptor> Seedeables => Gateados;

    /// <summary>
    /// Built from Gateados, so it must stay below that field, because static initializers run in
    /// text order. Keys are trimmed and upper-cased to match LicenseToConfig. If two entries share
    /// a license key, GroupBy keeps the first entry's ConfigKey.
    /// </summary>
    private static readonly Dictionary<string, string> _byLicense = Gateados
        .Where(m => !string.IsNullOrEmpty(m.LicenseKey))
        .GroupBy(m => m.LicenseKey!.Trim().ToUpperInvariant())
        .ToDictionary(g => g.Key, g => g.First().ConfigKey);
}

/// <summary>
/// Interruptores por empresa leídos de la tabla <c>Configuraciones</c>. Cada interruptor está
/// activo por defecto: sólo se desactiva si la tabla lo trae en 0. Carga y cachea por empresa
/// con caída silenciosa (si no se puede leer, se consideran todos activos).
/// </summary>
public class ModuleToggleService
{
    // Caché concurrente por cadena de conexión.
    private sealed class ToggleSnapshot
    {
        /// <summary>
        /// Time the snapshot was taken; Snapshot may move it back so that the entry expires sooner.
        /// </summary>
        public DateTime Date;                                                  // UTC
        /// <summary>
        /// Keys whose APROPIADO value is exactly "0" after trimming; lookups ignore case.
        /// </summary>
        public HashSet<string> Inactivos = new(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Holds only keys starting with VENTAS_CFDI_MODULO_ESTATUS whose value is exactly "1".
        /// </summary>
        public HashSet<string> Habilitados = new(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Maps a key to its NOTAS text from the APROPIADO table and is read by NombreModulo; it is
        /// left empty when that read fails.
        /// </summary>
        public Dictionary<string, string> NombreAPROPIADO = new(StringComparer.OrdinalIgnoreCase);
    }
    /// <summary>
    /// Static, so all service instances share it. It is keyed by the full connection string, giving
    /// each company database its own entry.
    /// </summary>
    private static readonly ConcurrentDictionary<string, ToggleSnapshot> _cache = new();
    private static readonly TimeSpan _ttl = TimeSpan.FromMinutes(2);

    private readonly ICompanyContext _company;

    public ModuleToggleService(ICompanyContext company) => _company = company;

    /// <summary>
    /// True only when the trimmed key was read with value "0". An unknown key, empty input, a
    /// missing connection string or any failure all count as active.
    /// </summary>
    public bool EstaInactivo(string moduleKey)
    {
        try
        {
            if (string.IsNullOrEmpty(moduleKey)) return false;
            var cs = _company?.ConnectionString; if (string.IsNullOrEmpty(cs)) return false;
            string k = moduleKey.Trim();
            return Snapshot(cs).Inactivos.Contains(k);
        }
        catch { return false; }   // fail-open: jamás tumbar el arranque por un toggle
    }

    /// <summary>True si la clave de <c>Configuraciones</c> vale <c>"0"</c>.
    /// Caché por empresa; fail-open.</summary>
    public bool EstaInactivoConfig(string configKey)
    {
        try
        {
            if (string.IsNullOrEmpty(configKey)) return false;
            var cs = _company?.ConnectionString; if (string.IsNullOrEmpty(cs)) return false;
            return Snapshot(cs).Inactivos.Contains(configKey.Trim());
        }
        catch { return false; }   // fail-open
    }

    /// <summary>True si el interruptor de módulo está encendido (vale 1).
    /// False si la consulta falla.</summary>
    public bool DevHabilitado(string devKey)
    {
        try
        {
            if (string.IsNullOrEmpty(devKey)) return false;
            var cs = _company?.ConnectionString; if (string.IsNullOrEmpty(cs)) return false;
            // devKey is matched as given, without trimming. Here the fallback is false, meaning
            // not enabled.
            return Snapshot(cs).Habilitados.Contains(devKey);
        }
        catch { return false; }   // no ofrecer el apagado si no se pudo leer
    }

    private static ToggleSnapshot Snapshot(string cs)
    {
        // Reuses an entry younger than two minutes. An expired entry stays in snap so that a
        // failed reload can fall back on it.
        if (_cache.TryGetValue(cs, out var snap) && DateTime.UtcNow - snap.Date < _ttl) return snap;

        var fresh = new ToggleSnapshot { Date = DateTime.UtcNow };
        // Set only when the first query succeeds. It decides whether names are loaded and whether
        // the new snapshot or the old one is used.
        bool okClaves = false;

        try
        {
            using var conn = new SqlConnection(cs);
            conn.Open();
            using var cmd = conn.CreateCommand();
            // The five-second timeout limits how long a caller waits on a slow database.
            cmd.CommandTimeout = 5;
            // Rows outside these key patterns are never read, so a switch stored under any other
            // key always counts as active.
            cmd.CommandText = @"SELECT [CLAVE],[APROPIADO] FROM [dbo].[Configuraciones]
                                WHERE ([CLAVE] LIKE 'VENTAS_CFDI_ESTATUS' OR [CLAVE] LIKE 'VENTAS_CFDI_MODULO_ESTATUS' OR [CLAVE] LIKE 'VENTAS_MODULO_ESTATUS')
                                   OR ([CLAVE] LIKE 'VENTAS_CFDI_%' OR [CLAVE] LIKE '%ModuloCuentas%' OR [CLAVE] LIKE 'VENTAS_%'
                                       OR UPPER([CLAVE]) LIKE '%PREDIAL%'
                                       OR UPPER([CLAVE]) LIKE '%COMEDOR%'
                                       OR UPPER([CLAVE]) LIKE '%IMPUESTOS_RETENIDOS%'
                                       OR UPPER([CLAVE]) LIKE '%BANCOS%'
                                       OR UPPER([CLAVE]) LIKE '%TARJETAS_AMEX%'
                                       OR UPPER([CLAVE]) LIKE '%POLIZAS_COLA%'
                                       OR UPPER([CLAVE]) LIKE '%VERIFICAR_POLIZAS%'
                                       OR UPPER([CLAVE]) LIKE '%INGRESOS_SINCLIENTE%'
                                       OR UPPER([CLAVE]) LIKE '%REORGANIZA_CFDI%')";
            using var rd = cmd.ExecuteReader();
            while (rd.Read())
            {
                // Rows with a null key are skipped. A null value is read as empty text, which is
                // neither "0" nor "1".
                if (rd.IsDBNull(0)) continue;
                string c = rd.GetString(0);
                string val = rd.IsDBNull(1) ? "" : rd.GetString(1).Trim();
                // These switches work the other way round: only "1" counts and goes into
                // Habilitados, and they never enter Inactivos, even when the value is "0".
                if (c.StartsWith("VENTAS_CFDI_MODULO_ESTATUS", StringComparison.OrdinalIgnoreCase))
                { if (val == "1") fresh.Habilitados.Add(c); continue; }
                // Any value other than exactly "0", such as "1", "" or "no", leaves the key
                // active.
                if (val == "0") fresh.Inactivos.Add(c);
            }
            okClaves = true;
        }
        catch { }

        // Names are read only after the switches have loaded. A failure here clears the names but
        // keeps the switch data.
        if (okClaves)
        {
            try
            {
                using var conn = new SqlConnection(cs);
                conn.Open();
                using var cmd = conn.CreateCommand();
                cmd.CommandTimeout = 5;
                cmd.CommandText = "SELECT [CLAVE],[NOTAS] FROM [dbo].[APROPIADO] WHERE [CLAVE] LIKE '%_MODULO_ESTATUS'";
                using var rd = cmd.ExecuteReader();
                while (rd.Read())
                {
                    if (rd.IsDBNull(0) || rd.IsDBNull(1)) continue;
                    // If a key appears more than once, the last row read wins.
                    fresh.NombreAPROPIADO[rd.GetString(0)] = rd.GetString(1);
                }
            }
            catch { fresh.NombreAPROPIADO.Clear(); }
        }

        // On failure with an earlier entry, its Date is set to now minus 2 minutes plus 30
        // seconds. The entry then counts as 90 seconds old and is retried after 30 seconds,
        // instead of being replaced by an empty snapshot that would mark every module active.
        if (!okClaves && snap != null)
        {
            // Error transitorio: conserva el snapshot anterior con un reintento próximo.
            snap.Date = DateTime.UtcNow - _ttl + TimeSpan.FromSeconds(30);
            return snap;
        }
        // Sin snapshot previo: se publica el vacío con TTL corto.
        if (!okClaves) fresh.Date = DateTime.UtcNow - _ttl + TimeSpan.FromSeconds(30);

        // Concurrent misses may each run the queries; the last write to the cache wins.
        _cache[cs] = fresh;
        return fresh;
    }

    /// <summary>Nombre comercial (NOTAS) de un interruptor
    /// <c>*_MODULO_ESTATUS</c>, o <paramref name="porDefecto"/> si no hay (o falla la DB).</summary>
    public string NombreModulo(string clave, string porDefecto)
    {
        try
        {
            var cs = _company?.ConnectionString;
            if (string.IsNullOrEmpty(cs) || string.IsNullOrEmpty(clave)) return porDefecto;
            var dict = Snapshot(cs).NombreAPROPIADO;
            // The key is trimmed and matched ignoring case. A stored name that is empty also
            // returns porDefecto.
            return dict.TryGetValue(clave.Trim(), out var n) && !string.IsNullOrEmpty(n) ? n : porDefecto;
        }
        catch { return porDefecto; }   // fail-open: nunca tumbar la pantalla por un toggle
    }

    /// <summary>Descarta la caché de esta empresa (tras guardar los interruptores).</summary>
    public void Invalidar()
    {
        try
        {
            var cs = _company?.ConnectionString;
            // Removes only this company's entry; the next query for it reloads from the database.
            if (!string.IsNullOrEmpty(cs)) _cache.TryRemove(cs, out ToggleSnapshot? _);
        }
        catch { }
    }
}
