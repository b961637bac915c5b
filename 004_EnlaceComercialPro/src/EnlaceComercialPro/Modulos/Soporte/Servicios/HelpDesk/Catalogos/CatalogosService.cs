/*
 * Reads the help-desk catalogs (reply templates, categories and tags) and reads or saves one
 * ticket's classification with Dapper queries. Every method opens its own connection through the
 * injected context and disposes it when the method returns, so no state is shared between calls
 * beyond that context. Categories get a display path built in memory from their parent. Saving a
 * classification overwrites the ticket's category and then replaces its whole tag set.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Crm.Servicios;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using System.Data;
using System.Linq;
using EnlaceComercialPro.Services.Crm;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.HelpDesk.Catalogos;

/// <summary>
/// Implementación del servicio de Catálogos.
/// </summary>
public class CatalogosService : ICatalogosService
{
    private readonly ICrmDbContext _db;

    public CatalogosService(ICrmDbContext db)
    {
        _db = db;
    }

    public async Task<IReadOnlyList<PlantillaItem>> ListarPlantillasAsync(string? categoria = null)
    {
        using var connection = _db.OpenConnection();

        // A null, empty or whitespace category leaves out the filter and lists every template,
        // active or not; the parameter is still passed but the SQL does not use it.
        var where = string.IsNullOrWhiteSpace(categoria) ? "" : "WHERE p.Categoria = @Categoria";
        var sql = $@"
            SELECT p.IdPlantilla, p.Nombre, p.Asunto, p.Cuerpo, p.Categoria, p.IdEmpresa,
                   ISNULL(p.Activo, 1) AS Activo,
                   p.IdUsuarioCreacion, p.FechaCreacion, p.IdUsuarioActualizacion, p.FechaActualizacion
            FROM dbo.Help_PlantillasRespuesta p
            {where}
            ORDER BY p.Nombre";
        var rows = await connection.QueryAsync<PlantillaItem>(sql, new { Categoria = categoria });
        return rows.ToList();
    }

    public async Task<IReadOnlyList<CategoriaItem>> ListarCategoriasAsync()
    {
        using var connection = _db.OpenConnection();

        var rows = (await connection.QueryAsync<CategoriaItem>(
            "SELECT IdCategoria, Nombre, IdPadre, ISNULL(Orden, 0) AS Orden, ISNULL(Activo, 1) AS Activo FROM dbo.Help_Categorias ORDER BY Orden, Nombre"))
            .ToList();

        // Construir ruta completa (Padre > Hijo) para pintar lineas vigentes sin ambigüedad.
        var dictNombres = rows.ToDictionary(x => x.IdCategoria, x => x);
        // The path goes up only one level. With parent "Hardware" and child "Impresoras" the path
        // is "Hardware > Impresoras", and a grandchild shows only its direct parent's name before
        // its own. A category whose IdPadre matches no loaded row shows just its own name.
        foreach (var c in rows)
        {
            if (c.IdPadre.HasValue && dictNombres.TryGetValue(c.IdPadre.Value, out var padre))
                c.RutaCompleta = padre.Nombre + " > " + c.Nombre;
            else
                c.RutaCompleta = c.Nombre;
        }

        return rows;
    }

    public async Task<IReadOnlyList<TagItem>> ListarTagsAsync()
    {
        using var connection = _db.OpenConnection();
        var rows = await connection.QueryAsync<TagItem>(
            "SELECT IdTag, Nombre, Color, ISNULL(Activo, 1) AS Activo FROM dbo.Help_Tags WHERE ISNULL(Activo, 1) = 1 ORDER BY Nombre");
        return rows.ToList();
    }

    public async Task<ClasificacionTicket> GetClasificacionAsync(int idTicket)
    {
        using var connection = _db.OpenConnection();

        // Lee categoria desde Ats_Ticket
        var ticket = new ClasificacionTicket();

        // Leer campos opcionales y construir explícitamente (compatibilidad con tipos dinámicos de Dapper)
        var dyn = await connection.QueryFirstOrDefaultAsync<dynamic>(
            "SELECT ISNULL(IdCategoria, 0) AS IdCategoria, (SELECT TOP 1 Nombre FROM dbo.Help_Categorias WHERE IdCategoria = t.IdCategoria) AS CategoriaNombre FROM dbo.Ats_Ticket t WHERE IdTicket = @Id",
            new { Id = idTicket });

        // ISNULL turns a missing category into 0, so an existing ticket with no category gets
        // IdCategoria 0. An unknown ticket returns an empty classification that may still list
        // tags.
        if (dyn != null && dyn.IdCategoria != null)
        {
            ticket.IdCategoria = (int)dyn.IdCategoria;
            string cat = (string)(dyn.CategoriaNombre ?? "");
            var padre = dyn.CategoriaPadre as string;
            ticket.CategoriaRuta = !string.IsNullOrEmpty(padre) ? padre + " > " + cat : cat;
        }
        // These tags are not filtered by Activo, so inactive tags stay visible on tickets that
        // already carry them.
        var tags = await connection.QueryAsync<TagItem>(@"
            SELECT h.IdTag, t.Nombre, t.Color
              FROM dbo.Help_HilosTags h
              INNER JOIN dbo.Help_Tags t ON t.IdTag = h.IdTag
             WHERE h.IdTicket = @Id", new { Id = idTicket });
        ticket.Tags = tags.ToList();

        return ticket;
    }

    public async Task GuardarClasificacionAsync(int idTicket, GuardarClasificacionRequest req)
    {
        using var connection = _db.OpenConnection();
        using var tx = connection.BeginTransaction();

        await connection.ExecuteAsync(
            "UPDATE dbo.Ats_Ticket SET IdCategoria = @Cat WHERE IdTicket = @Id",
            new { Id = idTicket, Cat = req.IdCategoria }, tx);

        // Deleting every existing link first makes the saved tags replace the old set, so a null
        // or empty IdsTags clears all of the ticket's tags.
        await connection.ExecuteAsync(
            "DELETE FROM dbo.Help_HilosTags WHERE IdTicket = @Id",
            new { Id = idTicket }, tx);

        if (req.IdsTags is not null && req.IdsTags.Length > 0)
        {
            // Repeated and non-positive ids are dropped before inserting, so [3, 3, 0, 5] inserts
            // only 3 and 5.
            var distinct = req.IdsTags.Distinct().Where(x => x > 0);
            foreach (var tag in distinct)
            {
                await connection.ExecuteAsync(
                    "INSERT INTO dbo.Help_HilosTags (IdTicket, IdTag) VALUES (@IdTicket, @IdTag)",
                    new { IdTicket = idTicket, IdTag = tag }, tx);
            }
        }

        tx.Commit();
    }
}
