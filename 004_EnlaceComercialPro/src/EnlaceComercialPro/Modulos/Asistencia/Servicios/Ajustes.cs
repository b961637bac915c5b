/*
 * The attendance setting the controller reads by key (Ajustes.GetAsync), written from its callers:
 * the module's key/value settings table ECP_AsistConfig, through AsistConfigDatos. A key with no row
 * answers null, so the caller keeps its default.
 */
using System.Data;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static class Ajustes
{
    public static Task<string?> GetAsync(IDbConnection db, string clave) => ConfigSistema.ValorAsync(db, clave);
}
