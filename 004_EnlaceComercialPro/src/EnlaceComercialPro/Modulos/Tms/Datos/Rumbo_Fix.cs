/*
 * Reads and writes, through Dapper on a caller-supplied IDbConnection, the catalogs behind a
 * waybill complement: vehicles and trailers, delivery locations with their addresses and
 * postal-code names, and the addenda and complement definitions tied to a client or module. Every
 * statement text comes from Q.Sel with a fixed number, and each method is one round trip that
 * opens no connection and commits nothing itself. Methods taking an IDbTransaction run inside the
 * caller's transaction, so several writes can be grouped and rolled back together.
 */
namespace EnlaceComercialPro.Modulos.Tms.Datos;
using Dapper;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Tms.Modelos;
public static class CartaPorteCatalogosDatos {
    public static async Task<List<object>> VehiculosAsync(IDbConnection db) => (await db.QueryAsync(Q.Sel(14027))).Cast<object>().ToList();
    /// <summary>
    /// Builds one statement by joining three texts, the middle one chosen by esRemolque, so
    /// vehicles and trailers share the same outer query; a null scalar becomes 0, so 0 means no
    /// matching row was found.
    /// </summary>
    public static async Task<long> PlacaDuplicadaAsync(IDbConnection db, IDbTransaction? tx, bool esRemolque, string placa, long id) { var sp=esRemolque?Q.Sel(14022):Q.Sel(14021); return (await db.ExecuteScalarAsync<long?>(Q.Sel(14023)+sp+Q.Sel(14024),new{placa,id},tx))??0; }
    /// <summary>
    /// Chooses the update statement by esRemolque and returns the affected row count, which is 0
    /// when no row matched.
    /// </summary>
    public static Task<int> ActualizarVehiculoAsync(IDbConnection db, IDbTransaction tx, bool esRemolque, object p) => db.ExecuteAsync(esRemolque?Q.Sel(14008):Q.Sel(14007),p,tx);
    public static Task<long> InsertarVehiculoAsync(IDbConnection db, IDbTransaction tx, object p) => db.ExecuteScalarAsync<long>(Q.Sel(14009),p,tx);
    /// <summary>
    /// Runs without a transaction, so it takes effect on its own, outside any edit the caller has
    /// open.
    /// </summary>
    public static Task<int> BajaVehiculoAsync(IDbConnection db, long id) => db.ExecuteAsync(Q.Sel(14010),new{id});
    public static async Task<List<object>> UbicacionesAsync(IDbConnection db) => (await db.QueryAsync(Q.Sel(14026))).Cast<object>().ToList();
    /// <summary>
    /// Dapper fills the tuple by column position, first into eid and second into addrId; when no
    /// row matches, the default (0, null) comes back, so eid 0 means the RFC was not found.
    /// </summary>
    public static Task<(long eid,string? addrId)> EmpresaPorRfcAsync(IDbConnection db,string rfc)=>db.QueryFirstOrDefaultAsync<(long,string?)>(Q.Sel(14011),new{rfc});
    public static Task<CpNombresCpRow?> NombresCpAsync(IDbConnection db,string cp,string col)=>db.QueryFirstOrDefaultAsync<CpNombresCpRow>(Q.Sel(14012),new{cp,col});
    public static async Task<long> UbicacionDuplicadaAsync(IDbConnection db,IDbTransaction? tx,string nombre,long id) { string q=Q.Sel(14025); return (await db.ExecuteScalarAsync<long?>(q,new{n=nombre,id},tx))??0; }
    public static Task<CpUbicRowDb?> UbicacionParaActualizarAsync(IDbConnection db,IDbTransaction tx,long id) => db.QueryFirstOrDefaultAsync<CpUbicRowDb>(Q.Sel(14013),new{id},tx);
    /// <summary>
    /// True only when the returned count is above 0.
    /// </summary>
    public static async Task<bool> DomicilioUsadoAsync(IDbConnection db,IDbTransaction? tx,long addressDetailId,long ubicacionId)=>(await db.ExecuteScalarAsync<int>(Q.Sel(14020),new{a=addressDetailId,id=ubicacionId},tx))>0;
    public static Task ActualizarDomicilioAsync(IDbConnection db,IDbTransaction tx,object p)=>db.ExecuteAsync(Q.Sel(14014),p,tx);
    public static Task<long> InsertarDomicilioAsync(IDbConnection db,IDbTransaction tx,object p)=>db.ExecuteScalarAsync<long>(Q.Sel(14015),p,tx);
    public static Task ActualizarUbicacionAsync(IDbConnection db,IDbTransaction tx,long id,string nombre,long beId,long addressDetailId)=>db.ExecuteAsync(Q.Sel(14016),new{n=nombre,be=beId,a=addressDetailId,id},tx);
    /// <summary>
    /// Needs an existing address detail id, such as the value InsertarDomicilioAsync returns, and
    /// yields the scalar the insert produces.
    /// </summary>
    public static Task<long> InsertarUbicacionAsync(IDbConnection db,IDbTransaction tx,string nombre,long beId,long addressDetailId)=>db.ExecuteScalarAsync<long>(Q.Sel(14017),new{n=nombre,be=beId,a=addressDetailId},tx);
    public static Task<int> BajaUbicacionAsync(IDbConnection db,long id)=>db.ExecuteAsync(Q.Sel(14018),new{id});
    public static Task<CpCpRow?> CodigoPostalAsync(IDbConnection db,string cp,string col)=>db.QueryFirstOrDefaultAsync<CpCpRow>(Q.Sel(14019),new{cp,col});
}
/// <summary>
/// Looks up a booking's entities and addenda and manages the complement definition assigned to a
/// module.
/// </summary>
public static class CartaPorteComplementoDatos {
    private const string _defPorModulo = @"
            SELECT TOP 1 AddendaDefinicionID FROM engAddendaDefinicion
            WHERE DeletedOn IS NULL AND ISNULL(Activado,0) <> 0 AND TipoModeloID = 2
              AND ([XML] LIKE '%ObtenerCadena{TransportV3.XMLComplemento}%' OR [XML] LIKE '%ObtenerCadena{Transport.XMLComplemento}%')
            ORDER BY AddendaDefinicionID";
    private const string _defPorId = @"
            SELECT COUNT(*) FROM engAddendaDefinicion
            WHERE AddendaDefinicionID = @id AND DeletedOn IS NULL AND ISNULL(Activado,0) <> 0 AND TipoModeloID = 2
              AND ([XML] LIKE '%ObtenerCadena{TransportV3.XMLComplemento}%' OR [XML] LIKE '%ObtenerCadena{Transport.XMLComplemento}%')";
    /// <summary>
    /// Tuple filled by column position; a document with no row yields (0, 0, 0).
    /// </summary>
    public static Task<(long docId,long beId,long oBeId)> DocumentoAsync(IDbConnection db,long documentId)=>db.QueryFirstOrDefaultAsync<(long,long,long)>(Q.Sel(14028),new{id=documentId});
    /// <summary>
    /// A missing addenda comes back as 0 rather than null.
    /// </summary>
    public static async Task<long> AddendaDelClienteAsync(IDbConnection db,long businessEntityId,long ownedBusinessEntityId)=>(await db.ExecuteScalarAsync<long?>(Q.Sel(14035),new{be=businessEntityId,own=ownedBusinessEntityId}))??0;
    public static Task<int> EsDefinicionCcpAsync(IDbConnection db,long id)=>db.ExecuteScalarAsync<int>(Q.Sel(14029),new{id});
    /// <summary>
    /// Returns (0, 0) when the module has no row.
    /// </summary>
    public static Task<(int esD,long mid)> ComplementoDelModuloAsync(IDbConnection db,long moduleId)=>db.QueryFirstOrDefaultAsync<(int,long)>(Q.Sel(14030),new{m=moduleId});
    public static Task<string?> NombreDefinicionAsync(IDbConnection db,long id)=>db.ExecuteScalarAsync<string?>(Q.Sel(14031),new{id});
    /// <summary>
    /// Runs with no parameters, inside tx when one is given.
    /// </summary>
    public static Task<int> CandadoDefinicionAsync(IDbConnection db,IDbTransaction? tx)=>db.ExecuteScalarAsync<int>(Q.Sel(14032),null,tx);
    public static async Task<long> DefinicionCcpAsync(IDbConnection db,IDbTransaction? tx)=>(await db.ExecuteScalarAsync<long?>(Q.Sel(14036),null,tx))??0;
    public static Task<long> InsertarDefinicionAsync(IDbConnection db,IDbTransaction tx,string nombre,string plantilla)=>db.ExecuteScalarAsync<long>(Q.Sel(14033),new{nombre,plantilla},tx);
    /// <summary>
    /// Returns the affected row count, 0 when no row matched the module.
    /// </summary>
    public static Task<int> AsignarAlModuloAsync(IDbConnection db,IDbTransaction tx,long definicionId,long moduleId)=>db.ExecuteAsync(Q.Sel(14034),new{def=definicionId,m=moduleId},tx);
}
