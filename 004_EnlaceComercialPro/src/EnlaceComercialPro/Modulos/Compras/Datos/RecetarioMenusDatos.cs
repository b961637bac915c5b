/*
 * Static Dapper helpers that run SQL, some inline and the rest from RecetarioMenusSql, on a
 * connection the caller opens and owns. They cover a menu's catalogs (plants, users, warehouses),
 * its header and dishes, recipe yields and ingredients, and its requisitions. Methods that take an
 * IDbTransaction pass it to every command, so a caller can group writes into one unit, such as
 * replacing a menu's dishes or deleting a requisition and inserting a new header and lines. None
 * of them commits or rolls back.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Compras.Modelos;

namespace EnlaceComercialPro.Modulos.Compras.Datos;

public static class RecetarioMenusDatos
{
    /// <summary>
    /// ExecuteScalarAsync&lt;int?&gt; gives null when the user-table lookup finds no row, so a
    /// missing table yields false rather than an exception.
    /// </summary>
    public static async Task<bool> TablaMenusAsync(IDbConnection db) =>
        (await db.ExecuteScalarAsync<int?>(
            "select 1 from sysobjects where name='Sis_MenusCarta' and xtype='U'")) == 1;

    /// <summary>
    /// Dapper fills the value tuple by column position, so the select order (id, then name) must
    /// match the tuple.
    /// </summary>
    public static async Task<List<(int Id, string Nombre)>> PlantasAsync(IDbConnection db) =>
        (await db.QueryAsync<(int, string)>(
            "select idPlanta Id, Nombre from Plantas order by Nombre")).ToList();

    /// <summary>
    /// Only users named as UsuarioComedor or AutorizaComedor on some menu are listed. The name
    /// falls back to the user code when NombreC is null or empty, and "order by 2" sorts by that
    /// display name.
    /// </summary>
    public static async Task<List<(int Id, string Nombre)>> EncargadosAsync(IDbConnection db) =>
        (await db.QueryAsync<(int, string)>("""
select Usuario Id, isnull(nullif(NombreC,''), Usuario) Nombre from tablaUsuarios
where Usuario in (select distinct UsuarioComedor from Sis_MenusCarta where UsuarioComedor is not null)
   or Usuario in (select distinct AutorizaComedor from Sis_MenusCarta where AutorizaComedor is not null)
order by 2
""")).ToList();

    /// <summary>
    /// Same existence check as TablaMenusAsync, for tablaUsuarios.
    /// </summary>
    public static async Task<bool> HayTablaUsuariosAsync(IDbConnection db) =>
        (await db.ExecuteScalarAsync<int?>(
            "select 1 from sysobjects where name='tablaUsuarios' and xtype='U'")) == 1;

    /// <summary>
    /// Rows come back as dynamic objects and include only users with ActivoU = 1.
    /// </summary>
    public static Task<IEnumerable<object>> UsuariosInternosAsync(IDbConnection db) =>
        db.QueryAsync("select Usuario, NombreC from tablaUsuarios where ActivoU = 1 order by Usuario");

    // tablaAlmacenes tiene ActivoA y NO tiene columna Principal
    public static Task<IEnumerable<object>> AlmacenesAsync(IDbConnection db) =>
        db.QueryAsync("select idAlmacen, Nombre, ActivoA from tablaAlmacenes order by ActivoA desc, Nombre");

    // Existencia real del id (el modelo trae Id=0 sin catalogo)
    public static async Task<bool> ExistePlantaAsync(IDbConnection db, int id) =>
        await db.ExecuteScalarAsync<int>(
            "select count(*) from [Plantas] where [idPlanta]=@id", new { id }) > 0;

    public static Task<int> ContarUsuariosAsync(IDbConnection db, IEnumerable<string> us) =>
        db.ExecuteScalarAsync<int>(
            "select count(*) from [tablaUsuarios] where [Usuario] in @us", new { us });

    /// Reemplaza encargados (Sis_MenusCarta_Usuarios) del menú con `alta` como
    /// UsuarioAlta, dentro de la transacción recibida.
    public static async Task ReemplazarEncargadosAsync(IDbConnection db,
        System.Data.IDbTransaction tx, int id, IEnumerable<string> usuarios,
        string alta)
    {
        // The delete runs before the insert inside the same transaction, so a failed insert can be
        // rolled back with the delete. An empty usuarios sequence leaves the menu with no
        // managers.
        await db.ExecuteAsync(
            "delete from [Sis_MenusCarta_Usuarios] where [idMenu]=@id",
            new { id }, tx);
        // Passing a sequence makes Dapper execute the insert once per user, with the same id and
        // alta on every row.
        await db.ExecuteAsync("""
insert into [Sis_MenusCarta_Usuarios] ([idMenu],[Usuario],[FechaAlta],[UsuarioAlta])
values (@id,@u,getdate(),@alta)
""", usuarios.Select(u => new { id, u, alta }), tx);
    }

    public static async Task<IEnumerable<MenuRow>> MenusActivosAsync(IDbConnection db, int? idPlanta) =>
        await db.QueryAsync<MenuRow>(RecetarioMenusSql.MenusActivos, new { idPlanta });

    public static async Task<IEnumerable<DetRow>> DetalleDeMenusAsync(IDbConnection db, IEnumerable<int> ids) =>
        await db.QueryAsync<DetRow>(RecetarioMenusSql.DetalleDeMenus, new { ids });

    /// <summary>
    /// One tuple per menu and requisition row, mapped by position as (menu, requisition, state).
    /// </summary>
    public static async Task<List<(int IdMenu, int IdRequisicion, string Estado)>> RequisicionesDeMenusAsync(
        IDbConnection db, IEnumerable<int> ids) =>
        (await db.QueryAsync<(int, int, string)>(RecetarioMenusSql.RequisicionesDeMenus, new { ids }))
            .ToList();

    public static async Task<MenuRow?> MenuConPlantaAsync(IDbConnection db, int id) =>
        await db.QueryFirstOrDefaultAsync<MenuRow>(RecetarioMenusSql.MenuConPlanta, new { id });

    public static async Task<IEnumerable<DetRow>> DetalleDeMenuAsync(IDbConnection db, int id) =>
        await db.QueryAsync<DetRow>(RecetarioMenusSql.DetalleDeMenu, new { id });

    /// <summary>
    /// With no matching row the value tuple is default, so callers see IdRequisicion 0 and a null
    /// Estado.
    /// </summary>
    public static async Task<(int IdRequisicion, string Estado)> UltimaRequisicionAsync(
        IDbConnection db, int id) =>
        await db.QueryFirstOrDefaultAsync<(int, string)>(RecetarioMenusSql.UltimaRequisicion, new { id });

    public static async Task<int> ContarRecetasActivasAsync(IDbConnection db, IEnumerable<int> rids) =>
        await db.ExecuteScalarAsync<int>("select count(*) from [Recetarios] where [Activo]=1 and [Id] in @rids", new { rids });

    /// <summary>
    /// Runs inside the caller's transaction. Null comes back when the query returns no row.
    /// </summary>
    public static async Task<string?> EstadoRequisicionFirmeAsync(
        IDbConnection db, IDbTransaction tx, int mid) =>
        await db.ExecuteScalarAsync<string>(RecetarioMenusSql.EstadoRequisicionFirme, new { mid }, tx);

    /// <summary>
    /// Returns the affected row count. A result of 0 means no row matched id.
    /// </summary>
    public static Task<int> ActualizarMenuAsync(IDbConnection db, IDbTransaction tx,
        int id, string nombre, int p, DateTime f, int dias, int com,
        decimal? pv, string notas, string u) =>
        db.ExecuteAsync(RecetarioMenusSql.ActualizarMenu,
            new { nombre, p, f, dias, com, pv, notas, u, id }, tx);

    public static Task<int> BorrarDetalleMenuAsync(IDbConnection db, IDbTransaction tx, int mid) =>
        db.ExecuteAsync(RecetarioMenusSql.BorrarDetalleMenu, new { mid }, tx);

    /// <summary>
    /// Returns the first column of the first row produced by InsertarMenu, converted to int.
    /// </summary>
    public static async Task<int> InsertarMenuAsync(IDbConnection db, IDbTransaction tx,
        string nombre, int p, DateTime f, int dias, int com,
        decimal? pv, string notas, string u) =>
        await db.ExecuteScalarAsync<int>(RecetarioMenusSql.InsertarMenu,
            new { nombre, p, f, dias, com, pv, notas, u }, tx);

    /// <summary>
    /// Each element of det is bound by property name to the statement's parameters, and Dapper runs
    /// the statement once per element.
    /// </summary>
    public static Task<int> InsertarDetalleMenuAsync(IDbConnection db, IDbTransaction tx,
        IEnumerable<object> det) =>
        db.ExecuteAsync(RecetarioMenusSql.InsertarMenuPlatillos, det, tx);

    public static Task<MenuRow?> MenuActivoAsync(IDbConnection db, int id) =>
        db.QueryFirstOrDefaultAsync<MenuRow>(RecetarioMenusSql.MenuActivo, new { id });

    public static async Task<int> DuplicarMenuAsync(IDbConnection db, IDbTransaction tx,
        int id, MenuRow m, string nombre, DateTime f, string u)
    {
        int nid = await db.ExecuteScalarAsync<int>(RecetarioMenusSql.InsertarMenuCabecera,
            new { nombre, p = m.IdPlanta, f, d = m.Dias, c = m.Comensales,
                pv = m.PrecioVenta, n = m.Notas, u }, tx);
        await db.ExecuteAsync(RecetarioMenusSql.DuplicarMenuPlatillos,
            new { nuevo = nid, id }, tx);
        return nid;
    }

    /// <summary>
    /// Turns the query's count into a flag: any value above 0 is true.
    /// </summary>
    public static async Task<bool> TieneRequisicionFirmeAsync(IDbConnection db, int id) =>
        await db.ExecuteScalarAsync<int>(RecetarioMenusSql.TieneRequisicionFirme, new { id }) > 0;

    // Activar/Desactivar
    public static Task<int> CambiarActivoMenuAsync(IDbConnection db, int id, bool a, string u) =>
        db.ExecuteAsync(RecetarioMenusSql.CambiarActivoMenu, new { a, u, id });

    /// <summary>
    /// Runs without a transaction and returns how many rows changed.
    /// </summary>
    public static Task<int> CancelarRequisicionesBorradorAsync(IDbConnection db, int id) =>
        db.ExecuteAsync(RecetarioMenusSql.CancelarRequisicionesBorrador, new { id });

    public static async Task<MenuRow?> MenuParaRequisicionAsync(IDbConnection db, int id) =>
        await db.QueryFirstOrDefaultAsync<MenuRow>(RecetarioMenusSql.MenuParaRequisicion, new { id });

    public static async Task<bool> ExisteAlmacenAsync(IDbConnection db, int? d) =>
        await db.ExecuteScalarAsync<int>(
            "select count(*) from [tablaAlmacenes] where [idAlmacen]=@d", new { d }) > 0;

    public static async Task<IEnumerable<DetRow>> PlatillosDeMenuAsync(IDbConnection db, int id) =>
        await db.QueryAsync<DetRow>(RecetarioMenusSql.PlatillosDeMenu, new { id });

    /// <summary>
    /// Builds a map from each tuple's first value to its second; rows (7, 10) and (9, 4) give {7:
    /// 10, 9: 4}.
    /// </summary>
    public static async Task<Dictionary<int, int>> RendimientosAsync(IDbConnection db, IEnumerable<int> rids)
    {
        var rend = await db.QueryAsync<(int, int)>(RecetarioMenusSql.RendimientosRecetario, new { rids });
        // ToDictionary throws if the query returns the same first value twice.
        return rend.ToDictionary(x => x.Item1, x => x.Item2);
    }

    // Ingredientes de varias recetas en una sola consulta
    public static async Task<IEnumerable<IngRow>> IngredientesDeRecetasAsync(IDbConnection db, IEnumerable<int> rids) =>
        await db.QueryAsync<IngRow>(RecetarioMenusSql.IngredientesDeRecetas, new { rids });

    // Lock del menú dentro de la transacción
    public static Task<int> CandadoRequisicionMenuAsync(IDbConnection db, IDbTransaction tx, int id) =>
        db.ExecuteScalarAsync<int>(RecetarioMenusSql.CandadoRequisicionMenu,
            new { res = RecetarioMenusSql.CandadoRequisicionMenuLinea(id) }, tx);

    // Última requisición del menú (cualquier estado)
    public static Task<(int Id, string Estado)> UltimaRequisicionBloqueadaAsync(
        IDbConnection db, IDbTransaction tx, int id) =>
        db.QueryFirstOrDefaultAsync<(int, string)>(RecetarioMenusSql.UltimaRequisicionBloqueada, new { id }, tx);

    /// <summary>
    /// Returns the number of rows deleted for requisition r.
    /// </summary>
    public static Task<int> BorrarRequisicionAsync(IDbConnection db, IDbTransaction tx, int r) =>
        db.ExecuteAsync(RecetarioMenusSql.BorrarRequisicion, new { r }, tx);

    /// <summary>
    /// Returns the first column of the first row produced by InsertarRequisicion as an int.
    /// descontar and the optional warehouse are passed through unchanged.
    /// </summary>
    public static async Task<int> InsertarRequisicionAsync(IDbConnection db, IDbTransaction tx,
        int id, int p, int? depot, decimal costo, string u, bool descontar) =>
        await db.ExecuteScalarAsync<int>(RecetarioMenusSql.InsertarRequisicion,
            new { id, p, depot, costo, u, descontar }, tx);

    /// <summary>
    /// Dapper executes the insert once per ReqLin, all within tx, and returns the summed affected
    /// rows.
    /// </summary>
    public static Task<int> InsertarLineasRequisicionAsync(IDbConnection db, IDbTransaction tx,
        IEnumerable<ReqLin> lineas) =>
        db.ExecuteAsync(RecetarioMenusSql.InsertarLineasRequisicion, lineas, tx);
}
