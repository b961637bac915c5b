/*
 * Serves the recipe-book screens from a single controller with three POST endpoints. Each endpoint
 * opens its own connection from Db(), and the two menu endpoints first confirm with
 * TablaMenusAsync that the menus table exists. Listar loads menus, their recipe details and
 * requirements in three batched queries, costs every recipe once through a shared engine, and then
 * groups the results by MenuID in memory. Consultar assembles the filter catalogs and the caller's
 * permissions, and BuscarProducto runs a product search for autocomplete. Any exception is logged
 * with the endpoint's name, and the caller only receives a generic 500 message.
 */
using EnlaceComercialPro.Modulos.Compras.Controllers.ApiUtils;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;
using EnlaceSuite.Shared;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers
{
    public partial class RecetarioController
    {
        /// <summary>POST /api/recetario/listar — menús (filtrables por planta) con conteos y costo de sus recetas.</summary>
        [HttpPost("listar")]
        public async Task<IActionResult> Listar(int? idPlanta)
        {
            try
            {
                using var cn = Db();
                await cn.OpenAsync();
                // If the table check fails, the method returns SinTabla's response before running
                // any query.
                if (!await TablaMenusAsync(cn)) return SinTabla();

                var filas = (await RecetarioDatos.MenusAsync(cn, idPlanta)).ToList();
                var ids = filas.Select(m => m.MenuID).ToList();
                // With no menus, the detail and requirement queries are skipped, and the response
                // is an empty items list.
                var detalles = ids.Count == 0
                    ? new List<DetRow>()
                    : (await RecetarioDatos.DetallesAsync(cn, ids)).ToList();
                var requis = ids.Count == 0
                    ? new List<(int MenuID, int Orden, string Producto)>()
                    : await RecetarioDatos.RequisitosAsync(cn, ids);

                var motor = await CargarMotorAsync(cn);
                // Costs are computed once for all recipe IDs and looked up by RecetaID, so one
                // engine load serves every menu.
                var costos = await CostosRecetasAsync(cn, motor, detalles.Select(d => d.RecetaID));
                var items = filas.Select(m =>
                {
                    var recetas = detalles.Where(d => d.MenuID == m.MenuID).ToList();
                    // Recipes without an entry in costos still count toward instrucciones but are
                    // left out of costo and recetas.
                    var conCosto = recetas
                        .Where(d => costos.ContainsKey(d.RecetaID))
                        .Select(d => costos[d.RecetaID])
                        .ToList();
                    // costo is null rather than 0 when no recipe has a cost. For example, a menu
                    // with 3 recipes, of which 2 have totals of 10 and 5, gives instrucciones 3,
                    // costo 15 and two entries in recetas.
                    return new
                    {
                        id = m.MenuID,
                        nombre = m.Nombre,
                        idPlanta = m.IdPlanta,
                        planta = m.Planta,
                        descripcion = m.Descripcion,
                        instrucciones = recetas.Count,
                        requisitos = requis.Count(r => r.Item1 == m.MenuID),
                        costo = conCosto.Count == 0 ? default(decimal?) : conCosto.Sum(c => c.Item3.Total),
                        recetas = conCosto.Select(c => new { receta = c.Item1, req = c.Item2, costo = c.Item3.Total }).ToList(),
                        porciones = m.Porciones,
                        notas = m.Notas
                    };
                }).ToList();
                return Ok(new { items });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Recetario.Listar falló");
                return StatusCode(500, new { mensaje = "Error al consultar." });
            }
        }

        /// <summary>POST /api/recetario/consultar — catálogos para los filtros: plantas, usuarios y almacenes.</summary>
        [HttpPost("consultar")]
        public async Task<IActionResult> Consultar()
        {
            try
            {
                using var cn = Db();
                await cn.OpenAsync();
                if (!await TablaMenusAsync(cn)) return SinTabla();

                // Catalog 1 supplies the plants, and catalog 2 entries are attached as encargados
                // to the plant whose id matches their Item1.
                var en = await RecetarioDatos.CatalogoAsync(cn, 1);
                var prin = await RecetarioDatos.CatalogoAsync(cn, 2);

                IEnumerable<object> usuarios = Array.Empty<object>();
                bool mando = EsMando;
                // The parameter is only queried for users where EsMando is true, and everyone else
                // gets an empty usuarios array.
                bool disp = mando && await RecetarioDatos.ParametroActivoAsync(cn, 1345);
                if (disp) usuarios = await RecetarioDatos.ListaAsync(cn, 365);
                var almacenes = await RecetarioDatos.ListaAsync(cn, 1291);

                return Ok(new
                {
                    plantas = en.Select(x => new
                    {
                        id = x.Item1,
                        nombre = x.Item2,
                        encargados = prin.Where(p => p.Item1 == x.Item1).Select(p => p.Item2),
                        editable = EsMando
                    }),
                    usuarios,
                    almacenes,
                    puedeAsignar = EsMando,
                    usuario = Usuario
                });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Recetario.Consultar falló");
                return StatusCode(500, new { mensaje = "Error al consultar." });
            }
        }

        /// <summary>POST /api/recetario/buscar-producto — autocompletado para buscar producto.</summary>
        [HttpPost("buscar-producto")]
        public async Task<IActionResult> BuscarProducto(string q)
        {
            // A null result from Limpio becomes an empty string, and any text under 2 characters
            // returns an empty list without opening a connection.
            var texto = Limpio(q, 50) ?? "";
            if (texto.Length < 2) return Ok(new { items = Array.Empty<object>() });
            try
            {
                using var cn = Db();
                await cn.OpenAsync();
                var lista = await RecetarioDatos.BuscarProductosAsync(cn, texto);
                return Ok(new { items = lista });
            }
            catch (Exception ex)
            {
                _log.LogError(ex, "Recetario.BuscarProducto falló");
                return StatusCode(500, new { mensaje = "Error al consultar." });
            }
        }
    }
}
