/*
 * Piece of RelojAsistencia written from its callers (AsistenciaVigilanciaService): the attendance
 * settings read by key from ECP_AsistConfig, the zone map, and the folder of the attendance
 * captures, joined to AsistConfigDatos, MapaAsync and AsistenciaCalculo.RaizFotos.
 */
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class RelojAsistencia
{
    public static Task<string?> ObtenerValorAsync(IDbConnection db, string clave) => AsistConfigDatos.ValorAsync(db, clave);

    public static Task<Mapa> LeerZonasAsync(IDbConnection db) => MapaAsync(db);

    public static string CarpetaCapturas(IConfiguration config, string empresa) => AsistenciaCalculo.RaizFotos(config, empresa);
}
