/*
 * Trims a purchase code and appends a looked-up suffix when one is found. Also withdraws a
 * payment's authorization: it reads the payment id from the body, runs the core step, resolves the
 * order for that id and logs the result before returning it unchanged.
 */
using Dapper;
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Configuration;
using System.IO.Compression;
using System.Text.Json;


#pragma warning disable CS1998
namespace EnlaceComercialPro.Modulos.Compras.Controllers

{
    public partial class ComprasFlujoController : ControllerBase
    {
        /// <summary>
        /// Agrega al código el sufijo que devuelva la búsqueda; si no hay sufijo
        /// o la búsqueda falla, devuelve el código tal cual (recortado).
        /// </summary>
        private static async Task<string> ResolverCodigoConSufijoAsync(string code, Func<string, Task<string>> buscar)
        {
            // A null code becomes empty, and surrounding spaces are dropped, so " A12 " becomes
            // "A12".
            var codigo = (code ?? "").Trim();
            // An empty code returns at once without calling the lookup.
            if (codigo.Length == 0) return codigo;

            try
            {
                var sufijo = await buscar(codigo);
                // For "A12" with suffix " 3 " the result is "A12-3"; a blank or null suffix leaves
                // "A12".
                return string.IsNullOrWhiteSpace(sufijo)
                    ? codigo
                    : string.Concat(codigo, "-", sufijo.Trim());
            }
            catch
            {
                // Any exception from the lookup is swallowed, so the caller always gets the
                // trimmed code.
                return codigo;
            }
        }

        /// <summary>
        /// Desautoriza un pago y registra el resultado en la bitácora.
        /// </summary>
        [NonAction]
        public async Task<IActionResult> DesautorizarPago(JsonElement body)
        {
            var pagoId = JsonLong(body, "pago_general_id");
            var resultado = await DesautorizarPagoCore(body);
            // The order is resolved only after the core step has finished.
            var ocId = await ResolverOcAsync(pagoId);
            await BitacoraDeResultadoAsync("DesautorizarPago", resultado, ocId, pagoId, null, null);
            return resultado;
        }
    }
}
