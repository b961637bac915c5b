/*
 * Two POST endpoints write purchasing recipe-book data: one replaces the list of users in charge
 * of a plant, the other creates or edits a multi-day menu and its dishes. Each endpoint first
 * rejects bad input, then opens a connection, checks the tables and the plant, and confirms the
 * referenced rows exist and are active. Only after those checks does it open a transaction for the
 * writes. Any exception is logged as a warning and answered with a generic 500.
 */
using System.Data;
using Dapper;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Compras.Controllers;


    public partial class RecetarioController : ControllerBase
    {
        #region REQUEST / DISPATCH

        // ------- Encargados por planta -------
        [HttpPost("encargados/guardar")]
        public async Task<IActionResult> GuardarEncargados([FromBody] EncargadosReq req)
        {
            // The role check runs before any input is read or the database is touched.
            if (!EsMando) return StatusCode(403, new { mensaje = "Solo un mando puede asignar encargados." });
            // Entries for which Limpio returns null are dropped. The rest are deduplicated
            // ignoring case and silently capped at 50, so the expected count compared at the
            // existence check matches the list actually saved.
            var usuarios = (req?.Usuarios ?? new List<string>())
                .Select(u => Limpio(u, 100))
                .Where(u => u != null)
                .Select(u => u!)
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .Take(50)
                .ToList();
            try
            {
                using var cn = Db();
                await cn.OpenAsync();
                if (!await TablaMenusAsync(cn)) return SinTabla();
                if (!await RecetariouiController.PlantaValidaAsync(cn, req.IdPlanta)) return NotFound(new { mensaje = "Planta no existe." });
                // The check expects one active row per distinct name. For example, three names
                // with only two active users give a count of 2, not 3, and the request is
                // rejected. An empty list skips the check, so the plant's assignment is replaced
                // with nobody.
                if (usuarios.Count > 0 && await cn.ExecuteScalarAsync<int>(
                    "SELECT COUNT(*) FROM dbo.Usuario WHERE Usuario IN @us AND Activo=1", new { us = usuarios }) != usuarios.Count)
                    return BadRequest(new { mensaje = "Uno o mas usuarios no existen o estan inactivos." });

                using var tx = cn.BeginTransaction();
                await ReemplazarEncargadosAsync(cn, tx, req.IdPlanta, usuarios, Usuario);
                tx.Commit();
                return Ok(new { ok = true });
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "Recetario guardarEncargados fallo");
                return StatusCode(500, new { mensaje = "No se pudo guardar el menu. Contacta a sistemas si se repite." });
            }
        }

        // ------- Menus CRUD -------
        [HttpPost("menus/guardar")]
        public async Task<IActionResult> GuardarMenu([FromBody] MenuReq req)
        {
            var nombre = Limpio(req?.Nombre, 200);
            if (req == null || nombre == null) return BadRequest(new { mensaje = "Nombre requerido." });
            if (!req.FechaInicio.HasValue) return BadRequest(new { mensaje = "Fecha de inicio requerida." });
            if (req.Dias < 1 || req.Dias > 31) return BadRequest(new { mensaje = "Los dias deben ser entre 1 y 31." });
            if (req.Comensales < 1 || req.Comensales > 5000) return BadRequest(new { mensaje = "Comensales debe ser entre 1 y 5000." });
            if (req.PrecioVenta is decimal pv && (pv < 0m || pv > 5000m)) return BadRequest(new { mensaje = "Precio de venta invalido." });

            // Null entries and those with RecetaId of zero or less are discarded rather than
            // rejected, and the 1000 limit applies after this filtering.
            var detalle = (req.Detalle ?? new List<MenuDetReq>()).Where(d => d != null && d.RecetaId > 0).ToList();
            if (detalle.Count > 1000) return BadRequest(new { mensaje = "Demasiados platillos en el menu (max. 1000)." });
            foreach (var d in detalle)
            {
                // Tiempo is normalized in place, so the uppercased value is both validated here
                // and inserted later.
                d.Tiempo = (d.Tiempo ?? "").Trim().ToUpperInvariant();
                if (!Tiempos.Contains(d.Tiempo)) return BadRequest(new { mensaje = "Tiempo de servicio invalido." });
                // Each dish's day must fall inside the menu's length. With Dias=7, Dia=8 is
                // rejected.
                if (d.Dia < 1 || d.Dia > req.Dias) return BadRequest(new { mensaje = "Dia fuera del rango del menu." });
                if (d.Porciones < 1 || d.Porciones > 5000) return BadRequest(new { mensaje = "Porciones fuera de rango (1-5000)." });
            }
            try
            {
                using var cn = Db();
                await cn.OpenAsync();
                if (!await TablaMenusAsync(cn)) return SinTabla();
                if (!await RecetariouiController.PlantaValidaAsync(cn, req.IdPlanta)) return BadRequest(new { mensaje = "Planta no existe." });
                // Ids are deduplicated so that several dishes using the same recipe still match a
                // single counted row.
                var recetaIds = detalle.Select(d => d.RecetaId).Distinct().ToList();
                if (recetaIds.Count > 0 && await cn.ExecuteScalarAsync<int>(
                    "SELECT COUNT(*) FROM dbo.RecetarioReceta WHERE Id IN @ids AND Activo=1", new { ids = recetaIds }) != recetaIds.Count)
                    return BadRequest(new { mensaje = "Uno o mas platillos no existen o estan inactivos." });

                using var tx = cn.BeginTransaction();
                var fechaIni = req.FechaInicio.Value.Date;
                // A price of zero is stored as null, and negatives were already rejected, so only
                // positive prices are saved.
                decimal? precio = (req.PrecioVenta is decimal v && v > 0m) ? v : (decimal?)null;
                var notas = Limpio(req.Notas, 500);
                int id;
                // A positive MenuId means edit an existing menu; otherwise a new one is inserted.
                if (req.MenuId is int mid && mid > 0)
                {
                    // Editing is refused with 409 when the active menu's Estado is anything other
                    // than BORRADOR.
                    var conflicto = await cn.ExecuteScalarAsync<string>(
                        "SELECT Estado FROM dbo.RecetarioMenu WHERE Id=@id AND Activo=1 AND Estado<>'BORRADOR'", new { id = mid }, tx);
                    if (conflicto != null) return Conflict(new { mensaje = $"Ya existe un menu con ese nombre y planta para la fecha {conflicto.ToLowerInvariant()}." });
                    var upd = await cn.ExecuteAsync(@"
UPDATE dbo.RecetarioMenu SET Nombre=@n, IdPlanta=@p, FechaInicio=@f, Dias=@d, Comensales=@c, PrecioVenta=@pv,
Notas=@no, UsuarioModifica=@u, FechaModifica=GETDATE() WHERE Id=@id AND Activo=1",
                        new { n = nombre, p = req.IdPlanta, f = fechaIni, d = req.Dias, c = req.Comensales, pv = precio, no = notas, u = Usuario, id = mid }, tx);
                    // Returning here leaves the transaction uncommitted, and it is rolled back
                    // when disposed.
                    if (upd == 0) return NotFound(new { mensaje = "Menu no encontrado." });
                    // Existing active detail rows are soft-deactivated before the new set is
                    // inserted, which gives replace semantics. Reversing the order would also
                    // deactivate the freshly inserted rows.
                    await cn.ExecuteAsync("UPDATE dbo.RecetarioMenuDetalle SET Activo=0, UsuarioModifica=@u, FechaModifica=GETDATE() WHERE IdMenu=@id AND Activo=1", new { u = Usuario, id = mid }, tx);
                    id = mid;
                }
                else
                {
                    // OUTPUT INSERTED.Id returns the new menu's identity, which keys the detail
                    // rows.
                    id = await cn.ExecuteScalarAsync<int>(@"
INSERT INTO dbo.RecetarioMenu(Nombre, IdPlanta, FechaInicio, Dias, Comensales, PrecioVenta, Notas, UsuarioRegistro, FechaRegistro, Activo)
OUTPUT INSERTED.Id VALUES (@n,@p,@f,@d,@c,@pv,@no,@u,GETDATE(),1);",
                        new { n = nombre, p = req.IdPlanta, f = fechaIni, d = req.Dias, c = req.Comensales, pv = precio, no = notas, u = Usuario }, tx);
                }
                // Dapper runs this insert once per element. An empty detail list inserts nothing,
                // so an edit then leaves the menu with no active dishes.
                await cn.ExecuteAsync(@"
INSERT INTO dbo.RecetarioMenuDetalle(IdMenu, RecetaId, Dia, Tiempo, Porciones, UsuarioRegistro, FechaRegistro, Activo)
VALUES (@idM,@r,@d,@t,@p,@u,GETDATE(),1);",
                    detalle.Select(d => new { idM = id, r = d.RecetaId, d = d.Dia, t = d.Tiempo, p = d.Porciones, u = Usuario }), tx);
                tx.Commit();
                return Ok(new { ok = true, menuId = id });
            }
            catch (Exception ex)
            {
                _log.LogWarning(ex, "Recetario guardarMenu fallo");
                return StatusCode(500, new { mensaje = "No se pudo guardar el menu. Contacta a sistemas si se repite." });
            }
        }

        #endregion
    }
