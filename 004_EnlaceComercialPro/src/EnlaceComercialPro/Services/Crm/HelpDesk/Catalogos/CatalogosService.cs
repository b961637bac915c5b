/*
 * Reads and writes help-desk lookup data with Dapper: active response templates, active categories
 * with a parent-child display path, tags, and the category and tags assigned to a ticket. Each
 * method opens its own connection from the injected context and disposes it on return.
 * GetClasificacionAsync and GuardarClasificacionAsync are the read and write halves of a ticket's
 * classification. Saving replaces the category and the entire tag list, so callers must send the
 * complete desired set.
 */
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.Catalogos;

public class CatalogosService : ICatalogosService
{
    private readonly ICrmDbContext _db;

    public CatalogosService(ICrmDbContext db)
    {
        _db = db;
    }

    // ==========================================================
    // Plantillas
    // ==========================================================
    public async Task<IReadOnlyList<PlantillaItem>> ListarPlantillasAsync(string? categoria = null)
    {
        using var c = _db.OpenConnection();
        // The filter is added only when categoria has content; otherwise @cat is bound but unused
        // and all active templates are returned. The value always travels as a parameter, never as
        // SQL text.
        var where = string.IsNullOrWhiteSpace(categoria) ? "" : " AND Categoria = @cat";
        var rows = await c.QueryAsync<PlantillaItem>($@"
                SELECT IdPlantilla, Nombre, Cuerpo, Categoria
                FROM ECRMP_HelpDesk_Plantillas
                WHERE Activa = 1{where}
                ORDER BY Categoria, Nombre", new { cat = categoria });
        return rows.ToList();
    }

    // ==========================================================
    // Categorías
    // ==========================================================
    // Calcula RutaCompleta = "Soporte › SAT" cuando es sub-categoría.
    public async Task<IReadOnlyList<CategoriaItem>> ListarCategoriasAsync()
    {
        using var c = _db.OpenConnection();
        // Ordering by ISNULL(IdPadre, IdCategoria) places each root category next to its children.
        var rows = (await c.QueryAsync<CategoriaItem>(@"
                SELECT IdCategoria, IdPadre, Nombre, Orden
                FROM ECRMP_HelpDesk_Categorias
                WHERE Activa = 1
                ORDER BY ISNULL(IdPadre, IdCategoria), Orden, Nombre")).ToList();

        var byId = rows.ToDictionary(x => x.IdCategoria);
        foreach (var cat in rows)
        {
            // The path covers a single level. A child of "Soporte" named "SAT" becomes "Soporte ›
            // SAT". A child whose parent is inactive, and therefore not loaded, shows only its own
            // name.
            if (cat.IdPadre.HasValue && byId.TryGetValue(cat.IdPadre.Value, out var padre))
                cat.RutaCompleta = $"{padre.Nombre} › {cat.Nombre}";
            else
                cat.RutaCompleta = cat.Nombre;
        }
        return rows;
    }

    // ==========================================================
    // Tags
    // ==========================================================
    public async Task<IReadOnlyList<TagItem>> ListarTagsAsync()
    {
        using var c = _db.OpenConnection();
        var rows = await c.QueryAsync<TagItem>(@"
                SELECT IdTag, Nombre, Color FROM ECRMP_HelpDesk_Tags ORDER BY Nombre");
        return rows.ToList();
    }

    // ==========================================================
    // Clasificación del ticket
    // ==========================================================
    public async Task<ClasificacionTicket> GetClasificacionAsync(int idTicket)
    {
        using var c = _db.OpenConnection();

        var cls = new ClasificacionTicket();

        // Categoría actual
        var row = await c.QueryFirstOrDefaultAsync<dynamic?>(@"
                SELECT t.IdCategoria, c.Nombre AS CategoriaNombre, cp.Nombre AS PadreNombre
                FROM ECRMP_HelpDesk_Tickets t
                LEFT JOIN ECRMP_HelpDesk_Categorias c ON c.IdCategoria = t.IdCategoria
                LEFT JOIN ECRMP_HelpDesk_Categorias cp ON cp.IdCategoria = c.IdPadre
                WHERE t.IdTicket = @id", new { id = idTicket });

        // The row is null when the ticket does not exist, and IdCategoria is null when it has no
        // category; in both cases the returned classification keeps its defaults.
        if (row != null && row.IdCategoria != null)
        {
            cls.IdCategoria = (int?)row.IdCategoria;
            string nombre = row.CategoriaNombre ?? "";
            var padre = row.PadreNombre as string;
            // A root category has no parent name, so only its own name is shown.
            cls.CategoriaRuta = string.IsNullOrEmpty(padre) ? nombre : $"{padre} › {nombre}";
        }

        // Tags
        var tags = await c.QueryAsync<TagItem>(@"
                SELECT tg.IdTag, tg.Nombre, tg.Color
                FROM ECRMP_HelpDesk_Tickets_Tags tt
                INNER JOIN ECRMP_HelpDesk_Tags tg ON tg.IdTag = tt.IdTag
                WHERE tt.IdTicket = @id
                ORDER BY tg.Nombre", new { id = idTicket });
        // A ticket with no tags gets an empty list.
        cls.Tags = tags.ToList();

        return cls;
    }

    /// <summary>
    /// Three separate statements run on one connection with no explicit transaction. The UPDATE
    /// writes req.IdCategoria as given, so a null clears the category. The DELETE removes every
    /// existing tag link before the new links are inserted.
    /// </summary>
    public async Task GuardarClasificacionAsync(int idTicket, GuardarClasificacionRequest req)
    {
        using var c = _db.OpenConnection();

        await c.ExecuteAsync(
            "UPDATE ECRMP_HelpDesk_Tickets SET IdCategoria = @c WHERE IdTicket = @id",
            new { id = idTicket, c = req.IdCategoria });

        await c.ExecuteAsync(
            "DELETE FROM ECRMP_HelpDesk_Tickets_Tags WHERE IdTicket = @id",
            new { id = idTicket });

        // A null or empty IdsTags leaves the ticket with no tags after the delete above.
        if (req.IdsTags is { Length: > 0 })
        {
            // Duplicates and non-positive ids are dropped before inserting; for example, [3, 3, 0,
            // 5] inserts only 3 and 5.
            foreach (var t in req.IdsTags.Distinct().Where(x => x > 0))
            {
                await c.ExecuteAsync(@"
                        INSERT INTO ECRMP_HelpDesk_Tickets_Tags (IdTicket, IdTag)
                        VALUES (@id, @t)", new { id = idTicket, t = t });
            }
        }
    }
}
