/*
 * Looks up, saves and deletes freight tariffs in dbo.TmsTarifaRuta, and wraps client search,
 * expense approval, expense upsert and trip status changes. BuscarTarifaAsync loads every active
 * tariff through ListarTarifasAsync, then filters and ranks them in memory. Vehicle class comes
 * from two classifiers that map a SIBUAC code or free tariff text onto the same SENCILLO, TRAILER
 * or empty values, so the two must stay in step. Each call opens and disposes its own connection,
 * either from Db.AbrirAsync for Dapper SQL or as a new SqlConnection for the Sp* helpers, so only
 * the static tables are shared.
 */
using System.IO.Compression;
using System.Net.Http;
using System.Text.Json;
using System.Text.RegularExpressions;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Tms.Servicios;

public sealed partial class TmsService : ITmsService
{
    #region Lookup tarifa (fletes)
    /// <summary>
    /// Captures the digits after an RR, RR- or KM prefix and drops leading zeros, so KM045 captures
    /// 45; matching is case-sensitive, so km045 does not match.
    /// </summary>
    private static readonly Regex _rxKm = new(@"(?:RR-?|KM)0*(\d+)", RegexOptions.Compiled);
    public static readonly string[] Conceptos =
        { "Flete/Proyectado", "Peajes", "Combustible", "Operador", "Viáticos", "Otros" };

    public static readonly string[] EstadosViaje =
        { "Creado", "En proceso", "Cerrado", "Cancelado" };

    private static readonly HashSet<string> s_stop = new(StringComparer.OrdinalIgnoreCase)
    {
        "dxb","talratra","garsalin","c.m.","sdm","siberia","soumaya","km","ca","refrigerado","seco","paraiso"
    };

    /// <summary>Clase base de la unidad a partir del código SIBUAC: SENCILLO, TRAILER o "" si no se reconoce.</summary>
    public static string ClaseUnidadSibuac(int codigo) => codigo switch
    {
        >= 31 and <= 33 => "SENCILLO",
        29 or 30 => "TRAILER",
        _ => ""
    };

    /// <summary>Clase base de una unidad de tarifa (texto libre): "...sencillo/rabón..." o "...refrigerado..." o "" (ambos).</summary>
    public static string ClaseUnidadTarifa(string? unidad)
    {
        // The checks run in order, so text naming both classes, such as SENCILLO REFRIGERADO,
        // gives SENCILLO. Null or unrecognised text gives empty, which the lookup treats as
        // compatible with any vehicle.
        var u = (unidad ?? "").Trim().ToUpperInvariant();
        if (u.Contains("SENCILLO") || u.Contains("RABON")) return "SENCILLO";
        if (u.Contains("REFRIGER")) return "TRAILER";
        return "";
    }

    /// <summary>
    /// Busca la mejor tarifa del catálogo para un viaje. El match es por ORIGEN/DESTINO + ESTADO
    /// (comparación case-insensitive del estado). La clase de vehículo solo descarta cuando ambas clases
    /// se conocen y son distintas. Puntaje: coincidencia exacta de origen y de destino; luego menos "Revisar"
    /// y, a igualdad, la más barata.
    /// Conservador: prefiere no devolver nada antes que devolver un flete equivocado.
    /// </summary>
    public async Task<TmsTarifaMatch?> BuscarTarifaAsync(string? origen, string? destino, string? estadoOrigen = null, string? estadoDestino = null, int vehiculoSibuac = 0)
    {
        var claseVeh = ClaseUnidadSibuac(vehiculoSibuac);                  // SENCILLO / TRAILER / "" (sin SIBUAC → no se descarta por clase)
        var oq = Toks(origen);
        var dq = Toks(destino);
        // A null state becomes empty. An empty state here, or a tariff with no state, does not
        // discard the tariff.
        var eo = (estadoOrigen ?? "").Trim();
        var edd = (estadoDestino ?? "").Trim();

        // Example: vehiculoSibuac 30 gives TRAILER, so a "Sencillo" tariff is dropped while "Caja
        // seca" (empty class) is kept. A vehicle code of 0 keeps every tariff.
        bool ClaseCompatible(string? unidadTarifa)
        {
            var cl = ClaseUnidadTarifa(unidadTarifa);
            if (cl.Length == 0 || claseVeh.Length == 0) return true;
            return cl == claseVeh;
        }

        var tarifas = await ListarTarifasAsync();
        // Score 2 means the origin and destination token sets are both equal, 1 means one is equal
        // and 0 means both only overlap by containment. Within a score, a Revisar value of null
        // counts the same as false. A null Tarifa2026 sorts as 0, so at equal score and Revisar it
        // comes before priced rows.
        var mejor = tarifas
            .Where(f => TokensCoinciden(oq, Toks(f.Origen)) && TokensCoinciden(dq, Toks(f.Destino))
                        && RutaCoincide(f.EstadoOrigen, eo)
                        && RutaCoincide(f.EstadoDestino, edd)
                        && ClaseCompatible(f.Unidad))
            .OrderByDescending(f => (oq.SetEquals(Toks(f.Origen)) ? 1 : 0) + (dq.SetEquals(Toks(f.Destino)) ? 1 : 0))
            .ThenBy(f => f.Revisar == true ? 1 : 0)
            // A igualdad de lugar, la más barata
            .ThenBy(f => f.Tarifa2026.GetValueOrDefault())
            .FirstOrDefault();
        // Null when no tariff passes every filter, including when the origin or destination has no
        // tokens.
        if (mejor is null) return null;

        var mm = new TmsTarifaMatch
        {
            TarifaId = mejor.Id, Origen = mejor.Origen, Destino = mejor.Destino, Unidad = mejor.Unidad,
            EstadoOrigen = mejor.EstadoOrigen, EstadoDestino = mejor.EstadoDestino,
            ProyCostoFijo = mejor.ProyCostoFijo, ProyOperador = mejor.ProyOperador, ProyPeajes = mejor.ProyPeajes,
            ProyCombustible = mejor.ProyCombustible, ProyViaticos = mejor.ProyViaticos, ProyOtros = mejor.ProyOtros
        };
        // When the tariff has no Tarifa2026, the match keeps whatever value TmsTarifaMatch starts
        // with.
        if (mejor.Tarifa2026.HasValue) mm.Tarifa2026 = mejor.Tarifa2026.Value;
        return mm;
    }

    /// <summary>
    /// Guarda (crea o actualiza) una tarifa. <c>TarifaBase</c> y <c>TarifaIp</c> se persisten en 0.
    /// </summary>
    public async Task<int> GuardarTarifaAsync(TmsTarifaRuta t, string usuario)
    {
        // The OUTPUT clause returns no row when no tariff has that Id. ExecuteScalar then yields
        // null and the method returns 0; no insert happens.
        const string upd = @"UPDATE dbo.TmsTarifaRuta SET [Origen]=@o,[Destino]=@d,[EstadoOrigen]=@eo,[EstadoDestino]=@ed,
 [Unidad]=@u,[ProyCostoFijo]=@cf,[ProyOperador]=@op,[ProyPeajes]=@pe,[ProyCombustible]=@co,[ProyViaticos]=@v,[ProyOtros]=@ot,
 [Tarifa2026]=@t2,[TarifaExtra]=@te,[BaseCalculo]=@bc,
 [TarifaBase]=0,[TarifaIp]=0,
 [Revisar]=@rev,[Origen2026]=@o26,[UltimaModificacion]=SYSDATETIME(),[Observacion]=@obs
              OUTPUT INSERTED.Id WHERE Id=@id;";
        // New rows always get TenantId 1. SCOPE_IDENTITY returns the Id created in this same
        // batch.
        const string ins = @"INSERT INTO dbo.TmsTarifaRuta([TenantId],[Origen],[Destino],[EstadoOrigen],[EstadoDestino],[Unidad],
 [ProyCostoFijo],[ProyOperador],[ProyPeajes],[ProyCombustible],[ProyViaticos],[ProyOtros],
 [Tarifa2026],[TarifaExtra],[BaseCalculo],[TarifaBase],[TarifaIp],[Revisar],[Origen2026],[UltimaModificacion],[Observacion])
 VALUES(1,@o,@d,@eo,@ed,@u,@cf,@op,@pe,@co,@v,@ot,@t2,@te,@bc,0,0,@rev,@o26,SYSDATETIME(),@obs);
              SELECT CAST(SCOPE_IDENTITY() AS INT);";
        await using var cn = await Db.AbrirAsync(Conn);
        // An Id above 0 selects the update, otherwise the insert. A blank BaseCalculo is stored as
        // ABIERTO, the same default ListarTarifasAsync applies to null.
        return (await cn.ExecuteScalarAsync<int?>(t.Id > 0 ? upd : ins,
            new { id = t.Id, o = t.Origen ?? "", d = t.Destino ?? "", eo = t.EstadoOrigen ?? "", ed = t.EstadoDestino ?? "", u = t.Unidad ?? "",
                cf = t.ProyCostoFijo, op = t.ProyOperador, pe = t.ProyPeajes, co = t.ProyCombustible, v = t.ProyViaticos, ot = t.ProyOtros,
                t2 = t.Tarifa2026, te = t.TarifaExtra, bc = string.IsNullOrWhiteSpace(t.BaseCalculo) ? "ABIERTO" : t.BaseCalculo,
                rev = t.Revisar, o26 = t.Origen2026 ?? "", obs = t.Observacion })) ?? 0;
    }

    public async Task<List<TmsTarifaRuta>> ListarTarifasAsync()
    {
        // Only rows with Activo=1 are returned. ISNULL gives callers empty strings rather than
        // nulls.
        const string sql = @"SELECT Id, Origen, Destino, ISNULL(EstadoOrigen,'') AS EstadoOrigen, ISNULL(EstadoDestino,'') AS EstadoDestino, ISNULL(Unidad,'') AS Unidad,
 ProyCostoFijo, ProyOperador, ProyPeajes, ProyCombustible, ProyViaticos, ProyOtros, Tarifa2026, TarifaExtra,
 ISNULL(BaseCalculo,'ABIERTO') AS BaseCalculo, Revisar, ISNULL(Origen2026,'') AS Origen2026, ISNULL(Observacion,'') AS Observacion
 FROM dbo.TmsTarifaRuta WHERE Activo=1 ORDER BY Origen, Destino";
        await using var cn = await Db.AbrirAsync(Conn);
        return (await cn.QueryAsync<TmsTarifaRuta>(sql)).ToList();
    }

    #endregion

    public async Task<List<TmsClienteLite>> BuscarClientesAsync(string? q, int max = 20)
    {
        try
        {
            using var cn = new SqlConnection(Conn);
            var texto = (q ?? "").Trim();
            // Input is trimmed and cut to 80 characters before the LIKE pattern is built.
            if (texto.Length > 80) texto = texto.Substring(0, 80);
            // The bracket is escaped first so the brackets added for % and _ are not escaped
            // again. Example: 50%_a becomes %50[%][_]a%.
            var patron = "%" + texto.Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]") + "%";
            return await cn.SpTmsClienteBuscar(texto, patron, max);
        }
        catch (Exception ex)
        {
            // Any failure is logged and returns an empty list, which looks the same to callers as
            // a search with no matches.
            _log.LogError(ex, "[TMS] BuscarClientesAsync fallo");
            return new List<TmsClienteLite>();
        }
    }

    // --- Utilidades de lookup de tarifa ---

    /// <summary>Dos conjuntos de tokens coinciden si ninguno está vacío y uno contiene al otro.</summary>
    private static bool TokensCoinciden(HashSet<string> a, HashSet<string> b)
    {
        // An empty set never matches, so an origin or destination with no tokens finds no tariff.
        // Example: {MONTERREY} against {MONTERREY, NL} matches by containment.
        if (a.Count <= 0 || b.Count <= 0) return false;
        if (a.SetEquals(b) || a.IsSubsetOf(b)) return true;
        return b.IsSubsetOf(a);
    }

    /// <summary>
    /// Compara un dato de la tarifa con el consultado: tarifa sin ese dato o consulta vacía no descartan;
    /// si no, igualdad sin distinguir mayúsculas.
    /// </summary>
    internal static bool RutaCoincide(string? tarifa, string consulta)
    {
        // The tariff value is trimmed but consulta is compared as given, and a null consulta
        // throws at the Length check.
        if (string.IsNullOrWhiteSpace(tarifa)) return true;      // tarifa sin ese dato = no descarta
        if (consulta.Length == 0) return true;                   // sin valor capturado, no descarta
        return tarifa.Trim().Equals(consulta, StringComparison.OrdinalIgnoreCase);
    }

    public async Task CambiarEstadoSilencioso(int viajeId, string estado)
    {
        // Only a false result is logged and swallowed. Exceptions thrown by CambiarEstadoAsync
        // still reach the caller.
        var (ok, msg) = await CambiarEstadoAsync(viajeId, estado);
        if (!ok)
            _log.LogWarning("[TMS] CambiarEstadoSilencioso viaje={Id} estado={E} fallo: {Msg}", viajeId, estado, msg);
    }

    // ====================================================================
    //  GASTOS REALES — captura por conductor + flujo de aprobación
    // ====================================================================

    public async Task<(bool ok, string? msg)> CambiarEstadoAprobacionAsync(int gastoId, bool aprobado, string usuario)
    {
        using var cn = new SqlConnection(Conn);
        // Only a return value of 1 counts as success. Any other value gives the same fixed
        // message.
        return await cn.SpTmsGastoAprobacion(gastoId, aprobado, Db.Txt(usuario, 80)) == 1
            ? (true, null)
            : (false, "No se pudo actualizar el gasto.");
    }

    public async Task<int> GuardarGastoRealAsync(TmsGastoReal g, string usuario)
    {
        // These assignments change the caller's object, so it holds the trimmed and limited values
        // after the call. Concepto is only trimmed, not length-limited.
        g.Concepto = (g.Concepto ?? "").Trim();                       // todos los lookups son EXACTOS en T-SQL (rompe el JOIN si hay espacios)
        g.Descripcion = Db.Txt(g.Descripcion, 200);                   // VARCHAR(200)
        g.ChoferTelefono = Db.Txt(g.ChoferTelefono, 15);              // NVARCHAR(15)
        g.AdjuntoUrl = Db.Txt(g.AdjuntoUrl, 500);                     // NVARCHAR(500)
        g.UuidCFDI = Db.Txt(g.UuidCFDI, 200);                         // NVARCHAR(200)
        g.RfcEmisor = Db.Txt(g.RfcEmisor, 13);                        // NVARCHAR(13)
        g.FolioFiscal = Db.Txt(g.FolioFiscal, 200);                   // NVARCHAR(200)
        g.Origen = Db.Txt(g.Origen, 80);                              // VARCHAR(80)
        using var cn = new SqlConnection(Conn);
        // A null result from the upsert is returned as 0.
        return await cn.SpTmsGastoRealUpsert(g, usuario) ?? 0;
    }

    public async Task EliminarTarifaAsync(int id)
    {
        await using var cn = await Db.AbrirAsync(Conn);
        // The row is removed outright, not marked inactive. An Id that does not exist deletes
        // nothing and is not reported.
        await cn.ExecuteAsync("DELETE FROM dbo.TmsTarifaRuta WHERE Id=@id", new { id });
    }
}
