/*
 * Keeps a support knowledge base of categories and articles in the database, with each public
 * method opening its own connection and disposing it when it finishes. Before anything is written,
 * the save methods turn names or titles into slugs, make each slug unique in its table, clean
 * article HTML and normalize category icons. Deletes and votes run several statements in one
 * transaction so that either all of them apply or none do. Search builds LIKE patterns from user
 * text, and views and votes are recorded per visitor address.
 */
using Dapper;
using Ganss.Xss;
using EnlaceComercialPro.Services.Crm;
using EnlaceComercialPro.Modulos.Soporte.Modelos;
using System.Globalization;
using System.Text;

namespace EnlaceComercialPro.Modulos.Soporte.Servicios.Kb
{
    public class KbService : IKbService
    {
        /// <summary>
        /// Connection source shared by every method. No connection is kept between calls, so calls
        /// may run in any order.
        /// </summary>
        private readonly ICrmDbContext _db;

        public KbService(ICrmDbContext db) => _db = db;

        /// <summary>Sanea el HTML antes de guardar o de mostrarlo (contenido editado por admin).</summary>
        public static string SanitizarHtml(string html)
            => string.IsNullOrEmpty(html) ? html : _sanitizer.Sanitize(html);

        /// <summary>
        /// One sanitizer instance is shared by all calls to SanitizarHtml. The runtime sets it up
        /// before the static method first uses it, even though it is declared after that method.
        /// </summary>
        private static readonly HtmlSanitizer _sanitizer = new();

        // =====================================================================
        // Categorías
        // =====================================================================

        public async Task<IEnumerable<KbCategoriaDto>> ListarCategoriasAsync(bool soloActivas)
        {
            using var c = _db.OpenConnection();
            // soloActivas is sent as 1 or 0 rather than as a bool.
            return await c.QueryAsync<KbCategoriaDto>(
                "PA_WEB_SOP_KB_CATEGORIA_LISTAR",
                new { solo = soloActivas ? 1 : 0 });
        }

        public async Task<KbCategoriaDto?> GetCategoriaPorSlugAsync(string slug)
        {
            using var c = _db.OpenConnection();
            return await c.QueryFirstOrDefaultAsync<KbCategoriaDto>(
                "PA_WEB_SOP_KB_CATEGORIA_OBTENER", new { s = slug });
        }

        /// <summary>Normaliza el icono: lo recorta, lo pasa a minúsculas, le asegura el prefijo
        /// y devuelve null si el resultado no es un nombre de icono válido.</summary>
        public static string? NormalizarIcono(string? icono)
        {
            if (string.IsNullOrWhiteSpace(icono)) return null;

            var txt = icono.Trim().ToLowerInvariant();
            // A leading "fa-" is dropped so that the name is rebuilt with the "bi-" prefix.
            // Example: " FA-Home " becomes "fa-home", then "home", then "bi-home".
            if (txt.StartsWith("fa-")) txt = txt[3..].Trim();

            if (!txt.StartsWith("bi-")) txt = "bi-" + txt;

            // Only lowercase letters, digits and hyphens may follow the prefix. "bi-star fill"
            // fails because of the space and gives null, so the category is stored with no icon.
            return System.Text.RegularExpressions.Regex.IsMatch(txt, @"^bi-[a-z0-9-]+$") ? txt : null;
        }

        public async Task<int> GuardarCategoriaAsync(KbCategoriaDto req)
        {
            // An empty slug falls back to the name. Slugify runs before the uniqueness check, so
            // the check compares cleaned values.
            req.Slug = Slugify(string.IsNullOrWhiteSpace(req.Slug) ? req.Nombre : req.Slug);
            req.Icono = NormalizarIcono(req.Icono);

            using var c = _db.OpenConnection();
            // The current id is passed so that a category keeping its own slug does not clash with
            // itself.
            req.Slug = await SlugUnicoAsync(c, "WEB_SOP_KB_CATEGORIA", "ID_CATEGORIA", req.Slug, req.IdCategoria);

            // A positive id means update and the same id is returned. Otherwise the insert
            // procedure returns the new id as a scalar.
            if (req.IdCategoria > 0)
            {
                await c.ExecuteAsync(
                    "PA_WEB_SOP_KB_CATEGORIA_ACTUALIZAR",
                    req);
                return req.IdCategoria;
            }

            return await c.ExecuteScalarAsync<int>(
                "PA_WEB_SOP_KB_CATEGORIA_GUARDAR",
                req);
        }

        public async Task EliminarCategoriaAsync(int id)
        {
            using var c = _db.OpenConnection();
            using var tx = c.BeginTransaction();

            // Articles are released from the category before it is deleted. Nothing is kept unless
            // Commit is reached, because disposing an uncommitted transaction rolls it back.
            await c.ExecuteAsync("PA_WEB_SOP_KB_CATEGORIA_LIBERAR_ARTICULOS",
                new { id }, tx);
            await c.ExecuteAsync("PA_WEB_SOP_KB_CATEGORIA_ELIMINAR",
                new { id }, tx);

            tx.Commit();
        }

        // =====================================================================
        // Artículos
        // =====================================================================

        public async Task<IEnumerable<KbArticuloDto>> ListarArticulosAsync(int? idCategoria, bool soloPublicados, string? texto)
        {
            using var c = _db.OpenConnection();
            // The LIKE metacharacters [, %, _ and ^ are wrapped in brackets so they match
            // literally. "[" is replaced first so the brackets added later are not escaped again.
            // Example: "50%" becomes "%50[%]%". Null text gives "%%", and in that case t is sent
            // as null.
            var pattern = $"%{(texto ?? "").Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]").Replace("^", "[^]")}%";
            return await c.QueryAsync<KbArticuloDto>(
                "PA_WEB_SOP_KB_ARTICULO_LISTAR",
                new
                {
                    cat = idCategoria,
                    solo = soloPublicados ? 1 : 0,
                    t = string.IsNullOrWhiteSpace(texto) ? null : texto,
                    lt = pattern
                });
        }

        /// <summary>Busca los artículos más relevantes para sugerir al usuario mientras
        /// describe su incidente.</summary>
        public async Task<IEnumerable<KbArticuloDto>> BuscarSugeridosAsync(string texto, int top = 5)
        {
            using var c = _db.OpenConnection();
            // Only words of four or more characters count, and at most the first four of them.
            // Example: "No puedo imprimir la factura" keeps "puedo", "imprimir" and "factura".
            var palabras = (texto ?? "")
                .Split(new[] { ' ', ',', '.', ';', ':' }, StringSplitOptions.RemoveEmptyEntries)
                .Where(w => w.Length >= 4)
                .Take(4)
                .ToArray();

            // The kept words are joined with % into "%puedo%imprimir%factura%", which matches text
            // containing them in that order. When no word qualifies the pattern is "%", which
            // matches everything.
            var patron = palabras.Length > 0
                ? "%" + string.Join("%", palabras) + "%"
                : "%";

            return await c.QueryAsync<KbArticuloDto>(
                "PA_WEB_SOP_KB_ARTICULO_BUSCAR_SUGERIDOS",
                new { QUERY_TEXTO = texto ?? "", QUERY_PATRON = patron, TOP_SIZE = top });
        }

        public async Task<KbArticuloDto?> GetArticuloAsync(int id)
        {
            using var c = _db.OpenConnection();
            return await c.QueryFirstOrDefaultAsync<KbArticuloDto>(
                "PA_WEB_SOP_KB_ARTICULO_OBTENER",
                new { id });
        }

        public async Task<KbArticuloDto?> GetArticuloPorSlugAsync(string slug)
        {
            using var c = _db.OpenConnection();
            return await c.QueryFirstOrDefaultAsync<KbArticuloDto>(
                "PA_WEB_SOP_KB_ARTICULO_OBTENER_SLUG",
                new { s = slug });
        }

        public async Task<int> GuardarArticuloAsync(KbArticuloDto req, string usuario)
        {
            req.Slug = Slugify(string.IsNullOrWhiteSpace(req.Slug) ? req.Titulo : req.Slug);
            // Content is sanitized on every save, so stored HTML has already passed through the
            // sanitizer.
            req.Contenido = SanitizarHtml(req.Contenido);

            using var c = _db.OpenConnection();
            req.Slug = await SlugUnicoAsync(c, "WEB_SOP_KB_ARTICULO", "ID_ARTICULO", req.Slug, req.IdArticulo);

            // Si la categoría indicada no existe, el artículo se guarda sin categoría
            if (req.IdCategoria is > 0)
            {
                // A count of zero means the category is missing, and the id is then cleared rather
                // than rejected.
                var noExiste = await c.ExecuteScalarAsync<int>(
                    "PA_WEB_SOP_KB_CATEGORIA_EXISTE",
                    new { idc = req.IdCategoria.Value }) == 0;

                if (noExiste) req.IdCategoria = null;
            }

            if (req.IdArticulo > 0)
            {
                await c.ExecuteAsync(
                    "PA_WEB_SOP_KB_ARTICULO_ACTUALIZAR",
                    req);
                return req.IdArticulo;
            }

            // Only the listed fields and the caller's user name go to the insert, and the new id
            // comes back as a scalar.
            return await c.ExecuteScalarAsync<int>(
                "PA_WEB_SOP_KB_ARTICULO_INSERTAR",
                new
                {
                    req.IdCategoria,
                    req.Slug,
                    req.Titulo,
                    req.Resumen,
                    req.Contenido,
                    req.Tags,
                    req.Publicado,
                    Usuario = usuario
                });
        }

        public async Task EliminarArticuloAsync(int id)
        {
            using var c = _db.OpenConnection();
            using var tx = c.BeginTransaction();

            // Views and the other related rows are removed first, then the article itself, all
            // inside one transaction.
            await c.ExecuteAsync("PA_WEB_SOP_KB_ARTICULO_ELIMINAR_VISTAS",
                new { id }, tx);
            await c.ExecuteAsync("PA_WEB_SOP_KB_ARTICULO_ELIMINAR_TICKETS",
                new { id }, tx);
            await c.ExecuteAsync("PA_WEB_SOP_KB_ARTICULO_ELIMINAR",
                new { id }, tx);

            tx.Commit();
        }

        /// <summary>Registra la vista de un artículo desde el portal del cliente. IP y
        /// navegador se recortan antes de guardarse.</summary>
        public async Task<bool> RegistrarVistaAsync(int idArticulo, string? ip, string? userAgent)
        {
            // The address is cut to 50 characters and the user agent to 200. A null address is
            // sent as an empty string, while a null user agent stays null.
            if (ip != null && ip.Length > 50) ip = ip[..50];
            if (userAgent != null && userAgent.Length > 200) userAgent = userAgent[..200];

            using var c = _db.OpenConnection();
            var ins = await c.ExecuteAsync(
                "PA_WEB_SOP_KB_ARTICULO_REGISTRAR_VISTA",
                new { id = idArticulo, ip = ip ?? "", ua = userAgent });

            // Returns true when the procedure reports at least one affected row.
            return ins > 0;
        }

        /// <summary>Registra un voto (útil o no útil) del artículo y actualiza su contador.
        /// Un voto repetido desde la misma IP no se cuenta y devuelve false.</summary>
        public async Task<bool> VotarAsync(int idArticulo, bool positivo, string? ip)
        {
            // A blank address becomes null and is sent as DBNull.
            string? ipNormalizado = string.IsNullOrWhiteSpace(ip) ? null : ip.Trim();

            using var c = _db.OpenConnection();
            using var tx = c.BeginTransaction();

            try
            {
                // The vote row is inserted first. A duplicate vote from the same address makes
                // this call throw, so the counter below is not touched.
                await c.ExecuteAsync(
                    "PA_WEB_SOP_KB_ARTICULO_REGISTRAR_VOTO",
                    new { id = idArticulo, util = positivo, ip = ipNormalizado ?? (object)DBNull.Value },
                    tx);

                // The column name is picked from two fixed names, never taken from input.
                var columna = positivo ? "VOTOS_POSITIVOS" : "VOTOS_NEGATIVOS";
                var filas = await c.ExecuteAsync(
                    $"UPDATE WEB_SOP_KB_ARTICULO SET {columna} = {columna} + 1 WHERE ID_ARTICULO = @id",
                    new { id = idArticulo },
                    tx);

                tx.Commit();
                // Returns true only when an article row had its counter increased.
                return filas > 0;
            }
            catch (Microsoft.Data.SqlClient.SqlException ex)
                when (ex.Number == 2627 || ex.Number == 2601)
            {
                // Voto ya registrado para esta IP; sin cambios.
                tx.Rollback();
                return false;
            }
        }

        private static async Task<string> SlugUnicoAsync(System.Data.IDbConnection c, string tabla, string colId, string? slug, int idActual)
        {
            // An empty slug falls back to "nota".
            var baseSlug = string.IsNullOrWhiteSpace(slug) ? "nota" : slug;
            var candidato = baseSlug;
            var i = 1;

            // While another row already holds the candidate slug, a numeric suffix is added.
            // Because i starts at 1, the first suffix is 2. Example: with "guia" taken, the result
            // is "guia-2", then "guia-3". A new row passes id 0, which excludes nothing.
            while (await c.ExecuteScalarAsync<int>(
                $"SELECT COUNT(1) FROM {tabla} WHERE SLUG = @s AND {colId} <> @id",
                new { s = candidato, id = idActual }) > 0)
            {
                candidato = $"{baseSlug}-{++i}";
            }
            return candidato;
        }

        /// <summary>Convierte un texto a un slug simple (sin acentos ni caracteres raros).</summary>
        public static string Slugify(string input)
        {
            if (string.IsNullOrWhiteSpace(input)) return "";

            // FormD splits accented letters into a base letter plus a combining mark, and the loop
            // then drops those marks. Example: "Cómo" becomes "como".
            var normalizado = input.Trim().ToLowerInvariant().Normalize(NormalizationForm.FormD);
            var sb = new StringBuilder();
            foreach (var ch in normalizado)
            {
                if (CharUnicodeInfo.GetUnicodeCategory(ch) != UnicodeCategory.NonSpacingMark)
                    sb.Append(ch);
            }
            var s = sb.ToString().Normalize(NormalizationForm.FormC);
            // This removes everything except a–z, 0–9, whitespace and hyphens, including
            // underscores. Example: " Cómo Instalar_VPN! " becomes "como instalarvpn".
            s = System.Text.RegularExpressions.Regex.Replace(s, @"[^a-z0-9\s-]", "");
            // Runs of whitespace become one hyphen and edge hyphens are trimmed, giving
            // "como-instalarvpn". If nothing is left, the result is "nota".
            s = System.Text.RegularExpressions.Regex.Replace(s, @"[\s_]+", "-").Trim('-');
            return s.Length > 0 ? s : "nota";
        }
    }
}
