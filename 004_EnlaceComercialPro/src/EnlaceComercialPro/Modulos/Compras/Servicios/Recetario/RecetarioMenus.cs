/*
 * Weekly-menu writes of the recipe book over RecetarioMenusDatos: save a menu with its dishes,
 * duplicate it to new dates, switch it on or off and turn it into a purchase requisition. A menu
 * whose requisition is already firm changes only in the hands of a manager (Mando). Bad input is
 * an ArgumentException, which the API answers with 400. Multi-step writes run in one transaction.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Compras.Datos;
using EnlaceComercialPro.Modulos.Compras.Modelos;
using Microsoft.Data.SqlClient;
using static EnlaceComercialPro.Modulos.Compras.Controllers.RecetarioController;

namespace EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;

/// <summary>
/// All methods are static and take an open or closed connection; validation and the
/// firm-requisition check run before any transaction is opened, so bad input never starts a write.
/// </summary>
public static class RecetarioMenus
{
    /// <summary>Service types by OrdenServicio, matching the menu's meal columns.</summary>
    static readonly (int Id, string Clave, string Nombre)[] TiposServicio =
    {
        (0, "Desayuno", "Desayuno"), (1, "Comida", "Comida"), (2, "Cena", "Cena"),
        (3, "ComidaEsp", "Comida especial"), (4, "Merienda", "Merienda")
    };

    /// <summary>
    /// Projects the five service types, in Id order, into objects with lowercase id, clave and
    /// nombre.
    /// </summary>
    public static object TipoServicioDto() => TiposServicio.Select(t => new { id = t.Id, clave = t.Clave, nombre = t.Nombre }).ToList();

    public static object MenuDto(Dictionary<string, object?> r)
    {
        // A missing column yields null instead of throwing, so rows lacking some columns still
        // produce a DTO.
        object? V(string c) => r.TryGetValue(c, out var v) ? v : null;
        // tiempos lists each service type whose column holds the boolean true; null, false or a
        // non-bool value such as an int 1 is left out. For example, Desayuno true and Cena false
        // give ["Desayuno"].
        return new
        {
            id = V("IdMenu"), idPlanta = V("IdPlanta"), fechaInicio = V("FechaInicio"), fechaFin = V("FechaFin"),
            comensales = V("Comensales"), dias = V("Dias"), observacion = V("Observacion"),
            tiempos = TiposServicio.Where(t => V(t.Clave) is true).Select(t => t.Clave).ToList(),
            promocional = V("Promocional"), precioTiempo = V("PrecioTiempo"), activo = V("Activo")
        };
    }

    /// <summary>
    /// A manager skips the lookup entirely; anyone else is stopped with an ArgumentException once
    /// the menu has a firm requisition.
    /// </summary>
    static async Task RevisarFirmeAsync(SqlConnection db, int id, bool esMando)
    {
        if (!esMando && await RecetarioMenusDatos.TieneRequisicionFirmeAsync(db, id))
            throw new ArgumentException("El menú ya tiene una requisición firme: sólo un mando puede cambiarlo.");
    }

    public static async Task<(int id, int renglones)> GuardarMenuEstructuraAsync(SqlConnection db, MenuReq req, string usuario, bool esMando)
    {
        // The short-circuit means a zero or negative IdPlanta is rejected without querying the
        // database.
        if (req.IdPlanta <= 0 || !await RecetarioMenusDatos.ExistePlantaAsync(db, req.IdPlanta))
            throw new ArgumentException("Elige una planta válida.");
        // This null check is what makes the later FechaInicio.Value calls safe.
        if (req.FechaInicio == null) throw new ArgumentException("Indica la fecha de inicio del menú.");
        // Dias also bounds each dish's Dia below, so a dish can never fall past the menu's last
        // day.
        if (req.Dias < 1 || req.Dias > 31) throw new ArgumentException("Los días del menú deben estar entre 1 y 31.");
        if (req.Comensales < 0) throw new ArgumentException("Los comensales no pueden ser negativos.");
        // A null PrecioVenta passes; only a negative value is rejected.
        if (req.PrecioVenta is decimal pv && pv < 0) throw new ArgumentException("El precio de venta debe ser cero o positivo.");
        var det = req.Detalle ?? new List<MenuDetReq>();
        foreach (var d in det)
        {
            // With Dias 7, a dish on Dia 8 fails with "Día 8 fuera del menú (1–7)".
            if (d.Dia < 1 || d.Dia > req.Dias) throw new ArgumentException($"Día {d.Dia} fuera del menú (1–{req.Dias}).");
            // Tiempo must equal one of the five Clave values ignoring case; it is stored as sent,
            // so "comida" passes and is inserted in lowercase.
            if (!TiposServicio.Any(t => string.Equals(t.Clave, d.Tiempo, StringComparison.OrdinalIgnoreCase)))
                throw new ArgumentException($"Tiempo de servicio desconocido: «{d.Tiempo}».");
            if (d.RecetaId <= 0) throw new ArgumentException("Cada preparación necesita su receta.");
            if (d.Porciones <= 0) throw new ArgumentException("Las porciones deben ser mayores que 0.");
        }
        // Only an existing menu id is checked; a new menu cannot have a requisition yet.
        if (req.MenuId is int mid0 && mid0 > 0) await RevisarFirmeAsync(db, mid0, esMando);

        // Every write from here to CommitAsync uses this scope's transaction; an exception before
        // the commit leaves it uncommitted.
        await using var scope = await ReceUtil.BeginScopeAsync(db);
        var tx = scope.Transaccion;
        // Null name or notes are stored as empty strings, trimmed otherwise.
        string nombre = (req.Nombre ?? "").Trim(), notas = (req.Notas ?? "").Trim();
        int id;
        if (req.MenuId is int mid && mid > 0)
        {
            // Zero affected rows means no menu has that id, and the throw comes before any dish is
            // deleted.
            if (await RecetarioMenusDatos.ActualizarMenuAsync(db, tx, mid, nombre, req.IdPlanta, req.FechaInicio.Value.Date,
                    req.Dias, req.Comensales, req.PrecioVenta, notas, usuario) == 0)
                throw new ArgumentException("Menú no encontrado.");
            // Saving replaces the whole dish list: old rows are deleted and the request's rows
            // inserted anew, so an empty Detalle clears the menu.
            await RecetarioMenusDatos.BorrarDetalleMenuAsync(db, tx, mid);
            id = mid;
        }
        else
            id = await RecetarioMenusDatos.InsertarMenuAsync(db, tx, nombre, req.IdPlanta, req.FechaInicio.Value.Date,
                req.Dias, req.Comensales, req.PrecioVenta, notas, usuario);
        // Each dish row carries the menu id as mid, whether it was just inserted or updated.
        if (det.Count > 0)
            await RecetarioMenusDatos.InsertarDetalleMenuAsync(db, tx,
                det.Select(d => (object)new { mid = id, d.Dia, d.Tiempo, d.RecetaId, d.Porciones }));
        await scope.CommitAsync();
        // renglones is the number of dish rows sent, not a count read back from the database.
        return (id, det.Count);
    }

    public static async Task<int> DuplicarMenuAsync(SqlConnection db, int id, DateTime inicio, DateTime fin,
        int? comensales, int? dias, string? observacion, string usuario)
    {
        // Equal dates are allowed and give a one-day menu.
        if (fin < inicio) throw new ArgumentException("La fecha final no puede ser anterior a la inicial.");
        var m = await RecetarioMenusDatos.MenuActivoAsync(db, id) ?? throw new ArgumentException("Menú no encontrado.");
        // A positive dias wins; otherwise the span is counted inclusively, so dates six days apart
        // give 7.
        m.Dias = dias is > 0 ? dias.Value : (fin - inicio).Days + 1;
        // A null comensales keeps the source menu's count.
        if (comensales is int c) { if (c < 0) throw new ArgumentException("Los comensales no pueden ser negativos."); m.Comensales = c; }
        // Null keeps the source notes, while an empty string clears them.
        if (observacion != null) m.Notas = observacion.Trim();
        await using var scope = await ReceUtil.BeginScopeAsync(db);
        // The copy keeps the source's name and gets only the start date; fin serves only to derive
        // Dias.
        int nid = await RecetarioMenusDatos.DuplicarMenuAsync(db, scope.Transaccion, id, m, m.Nombre, inicio, usuario);
        await scope.CommitAsync();
        return nid;
    }

    public static async Task<bool> SetMenuActivoConexoAsync(SqlConnection db, int id, bool activo, string usuario, bool esMando)
    {
        // Only switching a menu off is guarded; reactivating needs no check.
        if (!activo) await RevisarFirmeAsync(db, id, esMando);
        if (await RecetarioMenusDatos.CambiarActivoMenuAsync(db, id, activo, usuario) == 0)
            throw new ArgumentException("Menú no encontrado.");
        // Draft requisitions are cancelled only after the state change succeeded, and outside any
        // transaction.
        if (!activo) await RecetarioMenusDatos.CancelarRequisicionesBorradorAsync(db, id);
        return activo;
    }

    /// <summary>
    /// Quantity of each ingredient: its recipe quantity × the dish's portions ÷ the recipe's yield
    /// (1 when unknown), summed over the menu's dishes of the chosen service types (all when none).
    /// </summary>
    public static Dictionary<(int InsumoId, string? Unidad), decimal> Explosion(IEnumerable<DetRow> platillos,
        IReadOnlyDictionary<int, int> rendimientos, IEnumerable<IngRow> ingredientes, IList<string>? grupos)
    {
        // A null or empty grupos keeps every dish; otherwise dishes are matched to groups by
        // Tiempo, ignoring case.
        var usar = platillos.Where(p => grupos == null || grupos.Count == 0
            || grupos.Any(g => string.Equals(g, p.Tiempo, StringComparison.OrdinalIgnoreCase))).ToList();
        var porReceta = ingredientes.GroupBy(i => i.RecetaID).ToDictionary(g => g.Key, g => g.ToList());
        var res = new Dictionary<(int, string?), decimal>();
        foreach (var p in usar)
        {
            // A dish whose recipe has no ingredient rows adds nothing.
            if (!porReceta.TryGetValue(p.RecetaID, out var ings)) continue;
            // A missing, zero or negative yield becomes 1, which also avoids dividing by zero.
            decimal rend = rendimientos.TryGetValue(p.RecetaID, out var r) && r > 0 ? r : 1;
            foreach (var i in ings)
            {
                // The unit is part of the key, so one ingredient listed in two units stays on two
                // separate lines.
                var k = (i.InsumoID, i.Unidad);
                // Cantidad 2 for a 10-portion recipe served in 30 portions adds 2 × 30 ÷ 10 = 6.
                res[k] = res.GetValueOrDefault(k) + i.Cantidad * p.Porciones / rend;
            }
        }
        return res;
    }

    public static async Task<int> GenerarRequisicionAsync(SqlConnection db, int id, string usuario,
        IList<string>? grupos, MenuStockSemana? stock, bool esMando)
    {
        var m = await RecetarioMenusDatos.MenuParaRequisicionAsync(db, id) ?? throw new ArgumentException("Menú no encontrado.");
        if (!m.Activo) throw new ArgumentException("El menú no está activo.");
        var platillos = (await RecetarioMenusDatos.PlatillosDeMenuAsync(db, id)).ToList();
        var rids = platillos.Select(p => p.RecetaID).Distinct().ToList();
        var cant = Explosion(platillos, await RecetarioMenusDatos.RendimientosAsync(db, rids),
            await RecetarioMenusDatos.IngredientesDeRecetasAsync(db, rids), grupos);
        // This also fires when grupos filters out every dish, and it runs before any transaction
        // is opened.
        if (cant.Count == 0) throw new ArgumentException("El menú no tiene ingredientes que pedir.");

        await using var scope = await ReceUtil.BeginScopeAsync(db);
        var tx = scope.Transaccion;
        // Called first inside the transaction, before the latest requisition is read.
        await RecetarioMenusDatos.CandadoRequisicionMenuAsync(db, tx, id);
        var ult = await RecetarioMenusDatos.UltimaRequisicionBloqueadaAsync(db, tx, id);
        // An Id of 0 means the menu has no requisition yet.
        if (ult.Id > 0)
        {
            // A non-open requisition blocks everyone except a manager, whose new requisition is
            // added while the old one is kept.
            if (!string.Equals(ult.Estado, "ABIERTA", StringComparison.OrdinalIgnoreCase) && !esMando)
                throw new ArgumentException($"El menú ya tiene una requisición en estado {ult.Estado}.");
            // An open requisition is deleted and then replaced by the new one inside the same
            // transaction.
            if (string.Equals(ult.Estado, "ABIERTA", StringComparison.OrdinalIgnoreCase))
                await RecetarioMenusDatos.BorrarRequisicionAsync(db, tx, ult.Id);
        }
        int rid = await RecetarioMenusDatos.InsertarRequisicionAsync(db, tx, id, m.IdPlanta, null, 0m, usuario, true);
        await RecetarioMenusDatos.InsertarLineasRequisicionAsync(db, tx,
            cant.Select(c => new ReqLin { Rid = rid, Iid = c.Key.InsumoId, Up = c.Key.Unidad ?? "", Cant = Math.Round(c.Value, 4) }));
        await scope.CommitAsync();
        return rid;
    }
}
