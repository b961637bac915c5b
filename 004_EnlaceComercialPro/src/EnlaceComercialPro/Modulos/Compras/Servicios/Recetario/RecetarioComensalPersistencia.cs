/*
 * Diners per menu from the importer's Preparaciones sheet, written to the active menus
 * (MenuSemanal.Comensales). Rows beyond the cap, unknown ids and non-positive counts become
 * warnings.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using EnlaceComercialPro.Modulos.Compras.Servicios.Recetario.Conexiones;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;

public static class RecetarioComensalPersistencia
{
    /// <summary>
    /// Returns how many menu rows were updated and how many plan rows were read, the latter capped
    /// at max.
    /// </summary>
    public static async Task<(int escritos, int filasLeidas)> AplicarPlatosPorMenuActivoAsync(SqlConnection db,
        bool tablaRecetas, bool tablaMenus, IEnumerable<(string idMenu, int comensales)> plan,
        Dictionary<string, string> planteles, List<ImpMenuRecetaLink> enlaces, string usuario, int max, List<string> avisos)
    {
        int escritos = 0, leidas = 0;
        if (!tablaMenus) { avisos.Add("Sin tabla de menús: no se aplicaron los platos por planta."); return (0, 0); }
        foreach (var (idMenu, comensales) in plan)
        {
            // The counter rises before the check. With max 3, the fourth row adds the warning,
            // stops the loop and sets leidas back to 3.
            if (++leidas > max) { avisos.Add($"Plan por planta: se leyeron sólo {max} fila(s)."); leidas = max; break; }
            if (comensales <= 0) { avisos.Add($"Menú {idMenu}: platos {comensales} no aplicados."); continue; }
            // A non-numeric id is warned about and skipped before any SQL runs.
            if (!int.TryParse(idMenu, out var id)) { avisos.Add($"Menú {idMenu}: id no numérico."); continue; }
            int n = await db.ExecuteAsync(@"UPDATE dbo.MenuSemanal SET Comensales=@c WHERE IdMenu=@id AND Activo=1",
                new { c = comensales, id });
            // Zero rows updated means the id is unknown or the menu is inactive. n is added either
            // way, so escritos counts only the rows changed.
            if (n == 0) avisos.Add($"Menú {idMenu}: no existe o no está activo.");
            escritos += n;
        }
        return (escritos, leidas);
    }
}
