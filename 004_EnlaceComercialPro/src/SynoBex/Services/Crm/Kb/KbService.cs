/*
 * Stores and reads knowledge-base categories and articles with Dapper, and each method opens its
 * own connection from the injected context and disposes it when it returns. Reads LEFT JOIN
 * articles to their category, so an article without a category still appears with null category
 * fields. Saves use an id greater than zero to pick UPDATE over INSERT, and an INSERT returns the
 * new identity through OUTPUT INSERTED. Slugify fills a blank slug before either save. Public slug
 * lookups only see published articles, and views and votes increment counters on the article row.
 */
using System.Text.RegularExpressions;
using Dapper;
using SynoBex.Models.Crm;

namespace SynoBex.Services.Crm.Kb;

public class KbService : IKbService
{
    /// <summary>
    /// Only used to open a connection per call; no connection is kept between methods.
    /// </summary>
    private readonly ICrmDbContext _db;

    public KbService(ICrmDbContext db)
    {
        _db = db;
    }

    // ===== Categorías =====
    public async Task<IEnumerable<KbCategoriaDto>> ListarCategoriasAsync(bool soloActivas)
    {
        // ArticulosCount counts only published articles of each category; soloActivas false binds
        // 0, which turns off the Activa filter and returns every category.
        using var c = _db.OpenConnection();
        return await c.QueryAsync<KbCategoriaDto>(@"
                SELECT c.IdCategoria, c.Nombre, c.Slug, c.Descripcion, c.Icono, c.Orden, c.Activa,
                       (SELECT COUNT(*) FROM ECRMP_KB_Articulos a
                          WHERE a.IdCategoria = c.IdCategoria AND a.Publicado = 1) AS ArticulosCount
                FROM ECRMP_KB_Categorias c
                WHERE (@solo = 0 OR c.Activa = 1)
                ORDER BY c.Orden, c.Nombre",
            new { solo = soloActivas ? 1 : 0 });
    }

    /// <summary>
    /// Matches the slug exactly and returns null when none matches, inactive categories included;
    /// ArticulosCount is not selected, so Dapper does not set it here.
    /// </summary>
    public async Task<KbCategoriaDto?> GetCategoriaPorSlugAsync(string slug)
    {
        using var c = _db.OpenConnection();
        return await c.QueryFirstOrDefaultAsync<KbCategoriaDto>(@"
                SELECT IdCategoria, Nombre, Slug, Descripcion, Icono, Orden, Activa
                FROM ECRMP_KB_Categorias WHERE Slug = @s", new { s = slug });
    }

    public async Task<int> GuardarCategoriaAsync(KbCategoriaDto req)
    {
        // Fills a blank slug from Nombre on the caller's own object, e.g. "Facturación
        // Electrónica" becomes "facturacion-electronica"; a null or blank Nombre yields an empty
        // slug.
        if (string.IsNullOrWhiteSpace(req.Slug)) req.Slug = Slugify(req.Nombre);
        using var c = _db.OpenConnection();
        // IdCategoria above zero means update, and the given id is returned even if no row
        // matched; zero or negative falls through to insert.
        if (req.IdCategoria > 0)
        {
            await c.ExecuteAsync(@"
                    UPDATE ECRMP_KB_Categorias SET
                        Nombre = @Nombre, Slug = @Slug, Descripcion = @Descripcion,
                        Icono = @Icono, Orden = @Orden, Activa = @Activa
                    WHERE IdCategoria = @IdCategoria", req);
            return req.IdCategoria;
        }
        return await c.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_KB_Categorias (Nombre, Slug, Descripcion, Icono, Orden, Activa)
                OUTPUT INSERTED.IdCategoria
                VALUES (@Nombre, @Slug, @Descripcion, @Icono, @Orden, @Activa)", req);
    }

    public async Task EliminarCategoriaAsync(int id)
    {
        using var c = _db.OpenConnection();
        // Articles survive the category delete; clearing their IdCategoria first leaves none
        // pointing at the removed id, and they then list with null category name and slug.
        await c.ExecuteAsync("UPDATE ECRMP_KB_Articulos SET IdCategoria = NULL WHERE IdCategoria = @id", new { id });
        await c.ExecuteAsync("DELETE FROM ECRMP_KB_Categorias WHERE IdCategoria = @id", new { id });
    }

    // ===== Artículos =====
    public async Task<IEnumerable<KbArticuloDto>> ListarArticulosAsync(int? idCategoria, bool soloPublicados, string? texto)
    {
        // Each filter switches off on null: @cat null skips the category, solo 0 shows drafts, and
        // blank texto makes @t null so the LIKE never applies. For texto "vpn", @lt is "%vpn%",
        // matched against Titulo, Resumen or Tags. Contenido is not selected. Most viewed come
        // first, and the newer one wins a tie.
        using var c = _db.OpenConnection();
        return await c.QueryAsync<KbArticuloDto>(@"
                SELECT a.IdArticulo, a.IdCategoria, a.Slug, a.Titulo, a.Resumen, a.Tags,
                       a.Publicado, a.Vistas, a.VotosPositivos, a.VotosNegativos,
                       a.CreadoPor, a.FechaCreacion, a.FechaActualizacion,
                       cat.Nombre AS CategoriaNombre, cat.Slug AS CategoriaSlug
                FROM ECRMP_KB_Articulos a
                LEFT JOIN ECRMP_KB_Categorias cat ON cat.IdCategoria = a.IdCategoria
                WHERE (@cat IS NULL OR a.IdCategoria = @cat)
                  AND (@solo = 0 OR a.Publicado = 1)
                  AND (@t IS NULL OR a.Titulo LIKE @lt OR a.Resumen LIKE @lt OR a.Tags LIKE @lt)
                ORDER BY a.Vistas DESC, a.FechaCreacion DESC",
            new
            {
                cat = idCategoria,
                solo = soloPublicados ? 1 : 0,
                t = string.IsNullOrWhiteSpace(texto) ? null : texto,
                lt = $"%{texto}%",
            });
    }

    /// <summary>
    /// Returns the article with Contenido whether or not it is published, unlike the slug lookup
    /// below.
    /// </summary>
    public async Task<KbArticuloDto?> GetArticuloAsync(int id)
    {
        using var c = _db.OpenConnection();
        return await c.QueryFirstOrDefaultAsync<KbArticuloDto>(@"
                SELECT a.IdArticulo, a.IdCategoria, a.Slug, a.Titulo, a.Resumen, a.Contenido, a.Tags,
                       a.Publicado, a.Vistas, a.VotosPositivos, a.VotosNegativos,
                       a.CreadoPor, a.FechaCreacion, a.FechaActualizacion,
                       cat.Nombre AS CategoriaNombre, cat.Slug AS CategoriaSlug
                FROM ECRMP_KB_Articulos a
                LEFT JOIN ECRMP_KB_Categorias cat ON cat.IdCategoria = a.IdCategoria
                WHERE a.IdArticulo = @id", new { id });
    }

    /// <summary>
    /// An unpublished article is invisible here and yields null, the same as an unknown slug.
    /// </summary>
    public async Task<KbArticuloDto?> GetArticuloPorSlugAsync(string slug)
    {
        using var c = _db.OpenConnection();
        return await c.QueryFirstOrDefaultAsync<KbArticuloDto>(@"
                SELECT a.IdArticulo, a.IdCategoria, a.Slug, a.Titulo, a.Resumen, a.Contenido, a.Tags,
                       a.Publicado, a.Vistas, a.VotosPositivos, a.VotosNegativos,
                       a.CreadoPor, a.FechaCreacion, a.FechaActualizacion,
                       cat.Nombre AS CategoriaNombre, cat.Slug AS CategoriaSlug
                FROM ECRMP_KB_Articulos a
                LEFT JOIN ECRMP_KB_Categorias cat ON cat.IdCategoria = a.IdCategoria
                WHERE a.Slug = @s AND a.Publicado = 1", new { s = slug });
    }

    public async Task<int> GuardarArticuloAsync(KbArticuloDto req, string usuario)
    {
        // Same blank-slug fallback as categories, taken from Titulo.
        if (string.IsNullOrWhiteSpace(req.Slug)) req.Slug = Slugify(req.Titulo);
        using var c = _db.OpenConnection();
        // The update stamps FechaActualizacion and leaves CreadoPor, Vistas and the vote counters
        // untouched; usuario is not used on this path.
        if (req.IdArticulo > 0)
        {
            await c.ExecuteAsync(@"
                    UPDATE ECRMP_KB_Articulos SET
                        IdCategoria = @IdCategoria, Slug = @Slug, Titulo = @Titulo,
                        Resumen = @Resumen, Contenido = @Contenido, Tags = @Tags,
                        Publicado = @Publicado, FechaActualizacion = GETDATE()
                    WHERE IdArticulo = @IdArticulo", req);
            return req.IdArticulo;
        }
        // The anonymous object adds usuario as CreadoPor; Vistas, votes and FechaCreacion are not
        // supplied by this insert.
        return await c.ExecuteScalarAsync<int>(@"
                INSERT INTO ECRMP_KB_Articulos
                    (IdCategoria, Slug, Titulo, Resumen, Contenido, Tags, Publicado, CreadoPor)
                OUTPUT INSERTED.IdArticulo
                VALUES (@IdCategoria, @Slug, @Titulo, @Resumen, @Contenido, @Tags, @Publicado, @Usuario)",
            new { req.IdCategoria, req.Slug, req.Titulo, req.Resumen, req.Contenido, req.Tags, req.Publicado, Usuario = usuario });
    }

    public async Task EliminarArticuloAsync(int id)
    {
        using var c = _db.OpenConnection();
        // View rows go first, so no ECRMP_KB_Vistas row is left referring to the deleted article
        // id.
        await c.ExecuteAsync("DELETE FROM ECRMP_KB_Vistas WHERE IdArticulo = @id", new { id });
        await c.ExecuteAsync("DELETE FROM ECRMP_KB_Articulos WHERE IdArticulo = @id", new { id });
    }

    public async Task<bool> RegistrarVistaAsync(int idArticulo, string? ip, string? userAgent)
    {
        using var c = _db.OpenConnection();
        // One batch logs the view row and bumps the Vistas counter. The result is always true, and
        // a database error surfaces as an exception instead.
        await c.ExecuteAsync(@"
                INSERT INTO ECRMP_KB_Vistas (IdArticulo, Ip, UserAgent) VALUES (@id, @ip, @ua);
                UPDATE ECRMP_KB_Articulos SET Vistas = Vistas + 1 WHERE IdArticulo = @id;", new { id = idArticulo, ip, ua = userAgent });
        return true;
    }

    public async Task<bool> VotarAsync(int idArticulo, bool positivo)
    {
        using var c = _db.OpenConnection();
        // The column name is one of two fixed literals, so only those names reach the SQL text,
        // while the id stays a parameter. The result is false when no article has that id.
        var col = positivo ? "VotosPositivos" : "VotosNegativos";
        var n = await c.ExecuteAsync($"UPDATE ECRMP_KB_Articulos SET {col} = {col} + 1 WHERE IdArticulo = @id", new { id = idArticulo });
        return n > 0;
    }

    // ===== Utilidades =====
    public static string Slugify(string? input)
    {
        // Null or blank input returns "" rather than the "articulo" fallback below.
        if (string.IsNullOrWhiteSpace(input)) return "";
        var s = input.Trim().ToLowerInvariant();
        // FormD splits an accented letter into its base letter plus a NonSpacingMark, and dropping
        // the marks strips accents, so "ñ" becomes "n".
        var normalized = s.Normalize(System.Text.NormalizationForm.FormD);
        var sb = new System.Text.StringBuilder();
        foreach (var ch in normalized)
        {
            if (System.Globalization.CharUnicodeInfo.GetUnicodeCategory(ch) != System.Globalization.UnicodeCategory.NonSpacingMark)
                sb.Append(ch);
        }
        s = sb.ToString().Normalize(System.Text.NormalizationForm.FormC);
        // Every run of characters outside a-z0-9 becomes one hyphen. Example: " ¿Cómo Configurar
        // VPN? " trims and lowercases to "¿cómo configurar vpn?", loses the accent to "¿como
        // configurar vpn?", then becomes "-como-configurar-vpn-".
        s = Regex.Replace(s, @"[^a-z0-9]+", "-");
        // Trim('-') removes edge hyphens, so the example ends as "como-configurar-vpn".
        s = Regex.Replace(s, @"-+", "-").Trim('-');
        // When nothing survives, as with input "¿?", the slug is "articulo".
        return string.IsNullOrEmpty(s) ? "articulo" : s;
    }
}
