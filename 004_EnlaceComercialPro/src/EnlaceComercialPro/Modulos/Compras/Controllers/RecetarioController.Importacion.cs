/*
 * Writing core of the recipe importer (api/recetario/importar): recipes with their ingredient
 * lines, menus and menu-recipe links, on the tables the recipe book's own SQL uses, inside the
 * import's scope. Replace (reemplazar) rewrites a recipe's lines; combine keeps the lines of a
 * recipe that already has some.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario.Conexiones;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class RecetarioController
    {
        /// <summary>
        /// Writes imported recipes with their ingredient lines, weekly menus and menu-recipe links
        /// through direct SQL on the connection it is given. Each writer first turns the text id
        /// into a positive integer with IdNumerico, which throws ArgumentException for text that is
        /// not a number, zero or a negative value, so a bad id stops that writer before it writes
        /// anything for that item. Recipe rows are created when missing and then get their lines
        /// rewritten. Menus and links are updated in place when they exist and inserted only when
        /// their rows are missing.
        /// </summary>
        static int IdNumerico(string? id, string que)
            => int.TryParse(id, out var n) && n > 0 ? n : throw new ArgumentException($"{que} «{id}» no es un número.");

        /// <summary>
        /// Recipes are written one after another, and a bad id throws out of the loop at that
        /// recipe.
        /// </summary>
        private static async Task RecetaLogicaSharedAsync_Insert(SqlConnection db, List<ReceUtil.RecetaImportada> recs,
            bool reemplazar, string usuario, List<string?> categorias, bool unidadesConocidas)
        {
            foreach (var rc in recs)
            {
                int id = IdNumerico(rc.Id, "IdReceta");
                // A case-insensitive match in categorias keeps the list's spelling, so Codigo
                // "pan" with a listed "PAN" stores "PAN", and an unmatched code is stored as
                // given.
                var cat = categorias.FirstOrDefault(c => string.Equals(c, rc.Codigo, StringComparison.OrdinalIgnoreCase)) ?? rc.Codigo;
                var texto = ReceUtil.TextoBusqueda(rc.Nombre, rc.Lineas.Select(l => (l.Insumo ?? "", l.CategoriaPlanta ?? "")));
                bool existe = await db.QueryUnoAsync<int>("SELECT COUNT(1) FROM dbo.Receta WHERE IdReceta=@id", new { id }) > 0;
                // A new recipe uses its id for both IdReceta and IdIngrediente. An existing recipe
                // skips its lines only when combining and it already has some, so an existing
                // recipe without lines still gets lines.
                if (!existe)
                    await db.ExecuteAsync(@"
INSERT INTO dbo.Receta (IdReceta, IdIngrediente, Nombre, CategoriaPlanta, Texto_Busqueda, Usuario_Creador, FechaCreacion, Activo)
VALUES (@id, @id, @n, @c, @t, @usr, SYSUTCDATETIME(), 1)",
                        new { id, n = Limpio(rc.Nombre, 270), c = Limpio(cat, 180), t = texto, usr = usuario });
                else if (!reemplazar
                    && await db.QueryUnoAsync<int>("SELECT COUNT(1) FROM dbo.RecetaInsumo WHERE IdReceta=@id", new { id }) > 0)
                    continue;
                // The delete runs before the inserts, so replacing never leaves old and new lines
                // together.
                await db.ExecuteAsync("DELETE FROM dbo.RecetaInsumo WHERE IdReceta=@id", new { id });
                // The counter is pre-incremented, so three lines get Consecutivo 1, 2 and 3.
                int k = 0;
                // Comentarios goes in as a decimal parsed with invariant culture, and text that
                // does not parse is stored as null.
                foreach (var l in rc.Lineas)
                    await db.ExecuteAsync(@"
INSERT INTO dbo.RecetaInsumo (IdReceta, IdIngrediente, Consecutivo, CategoriaPlanta,
 Insumo, Cantidad, Medida, CostoUnidad, Comentarios, Pasos)
VALUES (@id, @id, @k, @cat, @ins, @qty, @med, @cu, @com, @pas)",
                        new { id, k = ++k, cat = Limpio(l.CategoriaPlanta, 180), ins = Limpio(l.Insumo, 260), qty = l.Cantidad,
                            med = Limpio(l.Medida, 50), cu = l.CostoUnidad,
                            com = decimal.TryParse(l.Comentarios, System.Globalization.NumberStyles.Number,
                                System.Globalization.CultureInfo.InvariantCulture, out var cm) ? cm : (decimal?)null,
                            pas = Limpio(l.Pasos, 2000) });
            }
        }

        private static async Task RecetaLogicaSharedAsync_EscribirMenu(SqlConnection db, ImpMenu m, string usuario)
        {
            int id = IdNumerico(m.IdMenu, "IdMenu");
            // COALESCE keeps the stored diner count when Platos is null.
            int n = await db.ExecuteAsync(@"UPDATE dbo.MenuSemanal SET Comensales=COALESCE(@c, Comensales) WHERE IdMenu=@id",
                new { c = m.Platos, id });
            // A matched row ends the write, and the insert runs only when no menu had that id.
            if (n > 0) return;
            // The insert takes the first plant whose code equals Planta, and no match inserts
            // nothing. The dates run from today in UTC to six days later, and the import id and
            // user go only into Observacion.
            await db.ExecuteAsync(@"
INSERT INTO dbo.MenuSemanal (IdPlanta, FechaInicio, FechaFin, Comensales, Dias, Observacion, Activo)
SELECT TOP (1) p.IdPlanta, CAST(SYSUTCDATETIME() AS date), DATEADD(day, 6, CAST(SYSUTCDATETIME() AS date)), COALESCE(@c, 0), 7, @obs, 1
 FROM dbo.EsPlantas p WHERE p.Codigo=@pl",
                new { c = m.Platos, obs = $"Importado ({m.IdMenu}) por {usuario}", pl = m.Planta });
        }

        private static async Task RecetaLogicaSharedAsync_EscribirEnlaceMenu(SqlConnection db, ImpMenuRecetaLink l,
            string usuario, string? planta, bool sinUnidades)
        {
            int m = IdNumerico(l.IdMenu, "IdMenu"), r = IdNumerico(l.IdReceta, "IdReceta");
            // @@ROWCOUNT reflects the UPDATE, so a link is inserted, with order 5 when none is
            // sent, only when none existed and the menu does.
            await db.ExecuteAsync(@"
UPDATE dbo.MenuSemanalDetalle SET OrdenServicio=COALESCE(@o, OrdenServicio) WHERE IdMenu=@m AND IdReceta=@r;
IF @@ROWCOUNT = 0 AND EXISTS (SELECT 1 FROM dbo.MenuSemanal WHERE IdMenu=@m)
  INSERT INTO dbo.MenuSemanalDetalle (IdMenu, IdReceta, OrdenServicio) VALUES (@m, @r, COALESCE(@o, 5))",
                new { o = l.OrdenServicio, m, r });
        }
    }
}
