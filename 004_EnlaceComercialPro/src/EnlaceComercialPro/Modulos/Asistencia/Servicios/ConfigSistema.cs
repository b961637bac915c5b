/*
 * The system settings the face check reads by key, written from its caller (RostroVerificacion):
 * the module's key/value settings table, ECP_AsistConfig, through AsistConfigDatos. A key with no
 * row answers null, so the caller keeps its default.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

internal static class ConfigSistema
{
    internal static async Task<string?> ValorAsync(IDbConnection db, string clave)
    {
        if (!await AsistConfigDatos.ExisteAsync(db)) return null;
        var d = await AsistConfigDatos.LeerAsync(db, clave);
        return d.TryGetValue(clave, out var v) ? v : null;
    }
}
