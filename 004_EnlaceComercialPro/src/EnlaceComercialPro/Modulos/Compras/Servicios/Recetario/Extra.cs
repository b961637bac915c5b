/*
 * 503 answer of the recipe book when a table it needs is not there yet, naming the table.
 */
using Microsoft.AspNetCore.Mvc;

namespace EnlaceComercialPro.Modulos.Compras.Servicios.Recetario;

public static class Extra
{
    public static IActionResult Sql(ControllerBase c, string tabla) => c.StatusCode(503, new
    {
        ok = false, mensaje = $"Esta función no está disponible todavía. Aplica primero el SQL: {tabla}."
    });
}
