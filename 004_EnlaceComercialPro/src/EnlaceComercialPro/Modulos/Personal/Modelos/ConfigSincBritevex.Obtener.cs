/*
 * ConfigSincBritevex.ObtenerAsync, called by SincBritevexService: the single config row, read
 * through SincBritevexDatos.ConfigAsync.
 */
using System.Data;

namespace EnlaceComercialPro.Modulos.Personal.Modelos
{
    public sealed partial class ConfigSincBritevex
    {
        public static Task<ConfigSincBritevex> ObtenerAsync(IDbConnection db)
            => SynoBex.Modulos.Personal.Datos.SincBritevexDatos.ConfigAsync(db);
    }
}
