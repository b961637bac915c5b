/*
 * Serves the payroll spreadsheet import page only to users who pass the policy, module and
 * permission filters, and holds static helpers that convert raw database values into decimals and
 * flags.
 */
using EnlaceComercialPro.Data;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Text.Json;

namespace EnlaceComercialPro.Modulos.Nomina.Controllers;

[Authorize(Policy = "Interno")]
[Route("nomina/importar-fit")]
[RequiresModule("MOD_NOMINA", "MOD_FACTURAS_SDK", "MOD_COMERCIAL", "MOD_PEDIDOS")]
[RequiresPermission("Nomina.ImportarFit")]
public partial class ImportFitController : Controller
{
    // ── Helpers de parseo ────────────────────────────────────────────────────
    static decimal? ToNullableDecimal(object? value)
        => value is null ? null : Convert.ToDecimal(value);

    /// <summary>
    /// A null value yields the fallback, so ToDecimalOrDefault(null, 16m) returns 16 while
    /// ToDecimalOrDefault(5, 16m) returns 5.
    /// </summary>
    static decimal ToDecimalOrDefault(object? value, decimal fallback)
        => value is null ? fallback : Convert.ToDecimal(value);

    // Azure SQL envia columnas BIT (pagar_iva_retenido) como bool.
    static bool ToBool(object? value)
        => value is not null && Convert.ToBoolean(value);

    // sp_CalcularNomina retorna ISR y ISO en el dataset pero con nombres de columna variables.
    // Busca el primer nombre que exista en el SqlDataReader; devuelve 0 si no se encuentra.
    static decimal ReadFirstDecimal(SqlDataReader reader, params string[] candidates)
    {
        // Names are tried in the given order, so the earliest present, non-null column wins.
        foreach (var col in candidates)
        {
            // GetOrdinal throws IndexOutOfRangeException for an absent name; catching it moves on
            // to the next candidate, as does a NULL value.
            try { var ord = reader.GetOrdinal(col); if (!reader.IsDBNull(ord)) return Convert.ToDecimal(reader.GetValue(ord)); }
            catch (IndexOutOfRangeException) { }
        }
        // Reached when the list is empty or every candidate is absent or NULL.
        return 0m;
    }
}
