/*
 * Works out attendance local time by reading the company zone and the per-centre zones from the
 * database into a Mapa, then picking a zone for each centre. Both MapaAsync overloads swallow read
 * errors, so callers always get a Mapa, possibly with a null company zone and no centres.
 */
using Dapper;
using System.Data;
using EnlaceComercialPro.Modulos.Asistencia.Datos;
using EnlaceComercialPro.Modulos.Plataforma.Servicios;

namespace EnlaceComercialPro.Modulos.Asistencia.Servicios;

public static partial class RelojAsistencia
{

    public const string Clave = "ZONA_HORARIA";
    public static (string id, string nombre)[] Zonas => ZonasHorarias.Lista;

    public static bool EsValida(string? id) => ZonasHorarias.EsValida(id);

    public static TimeZoneInfo Zona(string? id) => ZonasHorarias.Zona(id) ?? TimeZoneInfo.Local;

    public static DateTime Ahora(string? zonaId, DateTime? utc = null) => ZonasHorarias.Ahora(zonaId, utc);


    public static async Task<Mapa> MapaAsync(IDbConnection db)
    {
        string? empresa = null; IReadOnlyDictionary<int, string> centros = new Dictionary<int, string>();
        // The company zone is read only when the config store is available; an exception leaves it
        // null without stopping the centre read below.
        try { if (await AsistConfigDatos.ExisteAsync(db)) empresa = await AsistConfigDatos.ValorAsync(db, Clave); } catch { }
        try { centros = await ZonasDatos.PorCentroAsync(db); } catch { }
        return new Mapa { Empresa = empresa, Centros = centros };
    }


    public sealed class Mapa
    {
        public string? Empresa { get; init; }
        public IReadOnlyDictionary<int, string> Centros { get; init; } = new Dictionary<int, string>();

        public string? De(int? centroId)
        {
            // Example: centre 3 mapped to a valid, non-empty zone uses that zone; a centre of 0 or
            // null, an unmapped centre, or an invalid zone falls back to the company zone.
            if (centroId is { } c && c > 0 && Centros.TryGetValue(c, out var z) && EsValida(z) && z.Length > 0)
                return z;                                                          // jornada manda
            return EsValida(Empresa) ? Empresa : null;                             // huso de la empresa
        }
        public DateTime Ahora(int? centroId, DateTime? utc = null) => ZonasHorarias.Ahora(De(centroId), utc);


        public DateTime MasAtrasada(DateTime? utc = null)
        {
            var u = utc ?? DateTime.UtcNow;
            // Empresa is always in the list, so Min never sees an empty sequence, and every zone
            // uses the same instant u.
            return new[] { Empresa }.Concat(Centros.Values)
                .Select(z => ZonasHorarias.Ahora(EsValida(z) ? z : null, u)).Min();
        }
    }

    public static async Task<DateTime> AhoraAsync(IDbConnection db, int? centroId = null) => (await MapaAsync(db)).Ahora(centroId);
    public static async Task<Mapa> MapaAsync(string conn)
    {
        try
        {
            using var cx = new Microsoft.Data.SqlClient.SqlConnection(conn);
            await cx.OpenAsync();
            return await MapaAsync(cx);
        }
        catch { return new Mapa(); }
    }
}
