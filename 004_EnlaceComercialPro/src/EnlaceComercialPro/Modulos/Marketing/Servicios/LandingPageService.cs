/*
 * Stores each company's landing pages in dbo.LandingPages through Dapper, opening a new connection
 * from IConexionMaestra on every call. Editor reads and writes filter by EmpresaOrigen.
 * GuardarAsync normalises the slug with Slugify, rejects it if any other row uses it, and filters
 * the thank-you redirect with ValidarUrlGracias. It also sanitises the HTML and CSS, then inserts
 * a 'Borrador' row or updates an existing one. PublicarAsync switches Estado, and
 * GetBySlugPublicoAsync returns only 'Publicada' rows. The public sanitising wrappers reuse the
 * saving filters, and the view and lead counters are updated by id alone.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Dapper;
using EnlaceComercialPro.Modulos.Plataforma.Datos;
using Ganss.Xss;

namespace EnlaceComercialPro.Modulos.Marketing.Servicios
{
    /// <summary>CRUD y carga de landing pages.</summary>
    public class LandingPageService : ILandingPageService
    {
        private readonly IConexionMaestra _db;
        /// <summary>
        /// One column list is shared by every SELECT, so list, single and public reads fill the
        /// same LandingPage fields; Usuario and FechaModificacion are written but never read back.
        /// </summary>
        private const string Cols = @"IdLanding, EmpresaOrigen, Slug, Nombre, Titulo, HtmlContenido, CssContenido,
            CamposJson, Origen, Campania, RedirectGracias, PixelMeta, PixelGoogle, Estado, Vistas, Leads, FechaCreacion";

        public LandingPageService(IConexionMaestra db) { _db = db; }

        /// <summary>"Hola Mundo Compra ya!!" -> "hola-mundo-compra-ya". Minusculas, sin acentos, guiones, max 120.</summary>
        public string Slugify(string s)
        {
            // FormD splits accented letters into a base letter plus combining marks, which the
            // next regex deletes, so 'Canción' becomes 'cancion'.
            s = (s ?? "").Trim().ToLowerInvariant().Normalize(System.Text.NormalizationForm.FormD);
            s = Regex.Replace(s, @"\p{Mn}", "");                      // quita diacriticos/acentos
            // Trimming dashes here turns ' ¡Oferta! ' into 'oferta' rather than '-oferta-'.
            s = Regex.Replace(s, @"[^a-z0-9]", "-").Trim('-');        // no alfanumericos -> '-'
            s = Regex.Replace(s, @"-+", "-");                         // colapsa guiones repetidos
            // Cutting at 120 can leave a trailing dash, which is trimmed again, so the result may
            // be shorter than 120.
            if (s.Length > 120) s = s.Substring(0, 120).Trim('-');
            // Null or input with no letters or digits, such as '!!!', ends up empty and becomes
            // 'formulario', so every saved page gets a non-empty slug.
            return string.IsNullOrEmpty(s) ? "formulario" : s;
        }

        public async Task<IReadOnlyList<LandingPage>> ListarAsync(string empresa)
        {
            using var cn = _db.AbrirMaestra();
            return (await cn.QueryAsync<LandingPage>($@"SELECT {Cols} FROM dbo.LandingPages
                WHERE EmpresaOrigen=@emp ORDER BY FechaCreacion DESC", new { emp = empresa })).ToList();
        }

        public async Task<LandingPage> GetAsync(int id, string empresa)
        {
            using var cn = _db.AbrirMaestra();
            // Both id and company must match, so an id owned by another company returns null just
            // like a missing one.
            return await cn.QueryFirstOrDefaultAsync<LandingPage>(
                $"SELECT {Cols} FROM dbo.LandingPages WHERE IdLanding=@id AND EmpresaOrigen=@emp", new { id, emp = empresa });
        }

        public async Task<LandingPage> GetBySlugPublicoAsync(string slug)
        {
            using var cn = _db.AbrirMaestra();
            // There is no company filter here, so this lookup depends on slugs being unique across
            // the whole table, which GuardarAsync enforces; the input is trimmed and lowercased to
            // match the stored form, and drafts return null.
            return await cn.QueryFirstOrDefaultAsync<LandingPage>(
                $"SELECT {Cols} FROM dbo.LandingPages WHERE Slug=@slug AND Estado='Publicada'",
                new { slug = (slug ?? "").Trim().ToLowerInvariant() });
        }

        /// <summary>Acepta una ruta local o una URL http/https absoluta; cualquier otra cosa (javascript:, data:...) => null.</summary>
        internal static string ValidarUrlGracias(string u)
        {
            if (string.IsNullOrWhiteSpace(u)) return null;
            u = u.Trim();
            if (u.Length > 500) return null;
            // A single leading slash is accepted as a local path; '//host' and '/\host' skip this
            // branch because browsers can read them as another host, so they must pass the
            // absolute-URL checks below.
            if (u.StartsWith("/") && !u.StartsWith("//") && !u.StartsWith("/\\")) return u;
            if (!Uri.TryCreate(u, UriKind.Absolute, out var uri)) return null;
            // Only http and https pass, so 'javascript:alert(1)' parses as absolute yet returns
            // null.
            if (!uri.Scheme.Equals(Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase)
                && !uri.Scheme.Equals(Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase)) return null;
            // Returns the trimmed input, not the parsed Uri's text.
            return u;
        }

        // Sanitizador server-side: es el editor visual quien guarda el HTML/CSS, asi que NO se confia en el cliente.
        private static readonly HtmlSanitizer Sanitizer = HtmlSafe();
        /// <summary>
        /// Built once and shared through the static field; class, style and id attributes are added
        /// so editor layouts survive, while the listed tags are removed from the allowed set.
        /// </summary>
        private static HtmlSanitizer HtmlSafe()
        {
            var s = new HtmlSanitizer();
            s.AllowedAttributes.Add("class"); s.AllowedAttributes.Add("style"); s.AllowedAttributes.Add("id");
            foreach (var t in new[] { "script","iframe","object","embed","style","link","meta","base","form","input" })
                s.AllowedTags.Remove(t);
            return s;
        }
        /// <summary>
        /// Null and empty values pass through unchanged, so a cleared field stays cleared.
        /// </summary>
        private static string SanitizarHtml(string html) { return string.IsNullOrEmpty(html) ? html : Sanitizer.Sanitize(html); }

        /// <summary>Publico: sanitiza HTML con el mismo criterio que el guardado (reusa Sanitizer). Solo para PUBLICAR.</summary>
        public static string SanitizarHtmlPublico(string html) { return SanitizarHtml(html); }

        /// <summary>Publico: elimina url javascript:/data:, expression y behavior del CSS (mismo filtrado que guardado). Solo para PUBLICAR.</summary>
        public static string SanitizarCssPublico(string css) { return SanitizarCss(css); }

        /// <summary>Elimina contenido CSS peligroso: url(javascript:/data:), expression() y behavior.
        /// El editor es interno, pero el CSS viene de donde sea => no se confia en el cliente.</summary>
        private static string SanitizarCss(string css)
        {
            if (string.IsNullOrEmpty(css)) return css;
            // Deshace los escapes de la 'u' antes de aplicar los regex
            css = css.Replace("\\75 ", "u").Replace("&#x75;", "u");
            css = Regex.Replace(css, @"url\s*\(\s*['""]?\s*javascript\s*:[^)]*\)", "", RegexOptions.IgnoreCase);
            css = Regex.Replace(css, @"url\s*\(\s*['""]?\s*data\s*:[^)]*\)", "", RegexOptions.IgnoreCase);
            css = Regex.Replace(css, @"expression\s*\([^)]*\)", "", RegexOptions.IgnoreCase);
            // Removes behavior declarations up to the next ';' or '}', leaving that delimiter in
            // place so the surrounding rule keeps its shape.
            css = Regex.Replace(css, @"behavior\s*:[^;}]*", "", RegexOptions.IgnoreCase);
            return css;
        }

        /// <summary>Crear (IdLanding==0) o actualizar. Unicidad de slug; valida y normaliza campos.</summary>
        public async Task<(bool ok, string error, int id)> GuardarAsync(LandingPage lp, string empresa, string usuario)
        {
            // A blank slug falls back to the name, and the result always goes through Slugify, so
            // a typed 'Mi URL' is stored as 'mi-url'.
            var slug = Slugify(string.IsNullOrWhiteSpace(lp.Slug) ? lp.Nombre : lp.Slug);   // siempre normaliza
            if (string.IsNullOrWhiteSpace(lp.Nombre)) return (false, "El nombre de la landing es obligatorio.", 0);
            lp.RedirectGracias = ValidarUrlGracias(lp.RedirectGracias);                     // vacio, ruta local o http/https; descarta javascript:/data:
            using var cn = _db.AbrirMaestra();
            // Excluding the row's own id lets an update keep its slug; a new page has IdLanding 0,
            // so every existing row counts. All companies are checked because public URLs resolve
            // by slug alone.
            var dup = await cn.ExecuteScalarAsync<int>(
                "SELECT COUNT(1) FROM dbo.LandingPages WHERE Slug=@slug AND IdLanding<>@id",
                new { slug, id = lp.IdLanding });
            if (dup > 0) return (false, $"Ya existe una landing con la URL /{slug}. Cambia el nombre o la URL.", 0);

            // The update also filters by company, so an id from another company changes nothing
            // and is reported as not found; Estado, counters and FechaCreacion stay as they were.
            if (lp.IdLanding > 0)
            {
                var n = await cn.ExecuteAsync(@"UPDATE dbo.LandingPages SET Slug=@Slug, Nombre=@Nombre, Titulo=@Titulo,
                    HtmlContenido=@HtmlContenido, CssContenido=@CssContenido, CamposJson=@CamposJson, Origen=@Origen, Campania=@Campania,
                    RedirectGracias=@RedirectGracias, PixelMeta=@PixelMeta, PixelGoogle=@PixelGoogle, FechaModificacion=SYSUTCDATETIME()
                    WHERE IdLanding=@IdLanding AND EmpresaOrigen=@emp",
                    new { lp.IdLanding, Slug = slug, lp.Nombre, lp.Titulo, HtmlContenido = SanitizarHtml(lp.HtmlContenido), CssContenido = SanitizarCss(lp.CssContenido), lp.CamposJson,
                          lp.Origen, lp.Campania, lp.RedirectGracias, lp.PixelMeta, lp.PixelGoogle, emp = empresa });
                return n > 0 ? (true, null, lp.IdLanding) : (false, "No se encontró la landing.", 0);
            }
            // New rows start as 'Borrador' with zero views and leads, and OUTPUT
            // INSERTED.IdLanding returns the generated key from the same statement.
            var id = await cn.ExecuteScalarAsync<int>(@"INSERT INTO dbo.LandingPages
                (EmpresaOrigen, Slug, Nombre, Titulo, HtmlContenido, CssContenido, CamposJson, Origen, Campania,
                 RedirectGracias, PixelMeta, PixelGoogle, Estado, Vistas, Leads, FechaCreacion, Usuario)
                OUTPUT INSERTED.IdLanding VALUES
                (@emp, @Slug, @Nombre, @Titulo, @HtmlContenido, @CssContenido, @CamposJson, @Origen, @Campania,
                 @RedirectGracias, @PixelMeta, @PixelGoogle, N'Borrador', 0, 0, SYSUTCDATETIME(), @usuario)",
                new { emp = empresa, Slug = slug, lp.Nombre, lp.Titulo, HtmlContenido = SanitizarHtml(lp.HtmlContenido), CssContenido = SanitizarCss(lp.CssContenido), lp.CamposJson, lp.Origen, lp.Campania,
                      lp.RedirectGracias, lp.PixelMeta, lp.PixelGoogle, usuario });
            return (true, null, id);
        }

        public async Task EliminarAsync(int id, string empresa)
        {
            using var cn = _db.AbrirMaestra();
            // Deleting an id that is missing or owned by another company affects no rows and
            // raises no error.
            await cn.ExecuteAsync("DELETE FROM dbo.LandingPages WHERE IdLanding=@id AND EmpresaOrigen=@emp", new { id, emp = empresa });
        }

        public async Task PublicarAsync(int id, string empresa, bool publicar)
        {
            using var cn = _db.AbrirMaestra();
            // true sets 'Publicada', which GetBySlugPublicoAsync requires, and false returns the
            // page to 'Borrador'.
            await cn.ExecuteAsync("UPDATE dbo.LandingPages SET Estado=@e, FechaModificacion=SYSUTCDATETIME() WHERE IdLanding=@id AND EmpresaOrigen=@emp",
                new { e = publicar ? "Publicada" : "Borrador", id, emp = empresa });
        }

        public async Task<bool> GuardarDisenoAsync(int id, string empresa, string html, string css)
        {
            using var cn = _db.AbrirMaestra();
            // Writes only the design fields, sanitised the same way as GuardarAsync, and returns
            // false when no row matches both id and company.
            var n = await cn.ExecuteAsync(@"UPDATE dbo.LandingPages SET HtmlContenido=@html, CssContenido=@css, FechaModificacion=SYSUTCDATETIME()
                 WHERE IdLanding=@id AND EmpresaOrigen=@emp", new { html = SanitizarHtml(html), css = SanitizarCss(css), id, emp = empresa });
            return n > 0;
        }

        /// <summary>
        /// The counter is incremented inside a single SQL UPDATE rather than read and written back,
        /// and any exception is swallowed, so a failed count never reaches the page that triggered
        /// it.
        /// </summary>
        public async Task IncVistaAsync(int id) { try { using var cn = _db.AbrirMaestra(); await cn.ExecuteAsync("UPDATE dbo.LandingPages SET Vistas=Vistas+1 WHERE IdLanding=@id", new { id }); } catch { } }
        /// <summary>
        /// Same pattern as IncVistaAsync, applied to Leads.
        /// </summary>
        public async Task IncLeadAsync(int id) { try { using var cn = _db.AbrirMaestra(); await cn.ExecuteAsync("UPDATE dbo.LandingPages SET Leads=Leads+1 WHERE IdLanding=@id", new { id }); } catch { } }
    }
}
