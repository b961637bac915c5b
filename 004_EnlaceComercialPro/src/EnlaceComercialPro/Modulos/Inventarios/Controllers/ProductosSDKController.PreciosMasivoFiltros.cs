/*
 * Validates and assembles SQL fragments for a bulk price change to the product catalog, and serves
 * the Matrix (variant parent) endpoints. ValidarMasivo rejects bad requests; the Build* helpers
 * then compose a filter WHERE, a rounded new-price expression, and a WHERE that keeps only rows
 * where that expression yields a value. All of them bind the value through an @val parameter
 * supplied by the caller. CanonMasivo and TokenMasivo turn the normalized request plus the
 * affected-row total into an HMAC token, so a later step can require the same operation and count.
 * The Matrix endpoints list attributes with their values, write a product's attribute slots to two
 * tables in one transaction, and expand its matriz_Id keys into a priced breakdown.
 * ValidarMasivo, ValidarCampo, BuildExprNuevoPrecio, BuildWhereMasivo, the three Matrix endpoints and
 * EliminarMasivoReq/GeneralReq repeated members of Controllers/ProductosSDKController.cs (same names and
 * routes, another catalogue): they stand there only.
 */
using EnlaceComercialPro.Filters;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Data.SqlClient;
using System.Globalization;
using System.Security.Claims;
using System.Text.Json;
using System.Security.Cryptography;
using EnlaceComercialPro.Services;

namespace EnlaceComercialPro.Modulos.Inventarios.Controllers
{
    public partial class ProductosSDKController : ControllerBase
    {
        // ===== Actualización masiva de precios (Catálogo de Productos) =====

        /// <summary>
        /// The filter is empty when category and type are blank and no ID is positive; for example
        /// IDs [0, -3] count as empty here.
        /// </summary>
        private static bool FiltroMasivoVacio(MasivoPreciosFiltro f)
            => (f.Categoria == null || f.Categoria.Trim().Length == 0)
            && (f.Tipo == null || f.Tipo.Trim().Length == 0)
            && (f.IDs == null || !f.IDs.Any(i => i > 0));

        // Precio a escribir: el calculado, redondeado a 2 decimales.
        private static string BuildExprEscrita(MasivoPreciosReq req)
            => "ROUND(" + BuildExprNuevoPrecio(req) + ",2)";

        // WHERE alcanzable para la fórmula: el del filtro, con el precio a escribir no nulo.
        private static string BuildWhereValido(MasivoPreciosReq req, string where)
        {
            // Rows where the computed price is NULL, for example when the source column is NULL,
            // are left out of the scope.
            var valido = where + " AND " + BuildExprEscrita(req) + " IS NOT NULL";
            // For descuento the extra condition makes the WHERE match no row at all once @val
            // reaches 100.
            if ((req.Operacion ?? "").ToLowerInvariant() == "descuento")
                valido = valido + " AND @val < 100";
            return valido;
        }

        // Token de ejecución: el HMAC ata los parámetros canónicos de la operación al total de productos afectados.
        private string CanonMasivo(MasivoPreciosReq req)
        {
            // The uppercased connection string serves as the company part of the canon, so a token
            // from one database does not match another.
            var cliKeyC = (_connectionString ?? "").ToUpperInvariant();
            // A null filter is canonized as an empty one, so canon building does not throw before
            // validation.
            var f = req.Filtro ?? new MasivoPreciosFiltro();
            // Normalization makes equivalent requests hash alike: IDs [5,3,5,0] become [3,5], text
            // is trimmed, and Valor uses invariant format with up to 5 decimals, so 1.123456
            // becomes "1.12346". Property order is fixed by the anonymous type.
            return JsonSerializer.Serialize(new
            {
                empresa = cliKeyC, usuario = (User.Identity?.Name ?? "").ToUpperInvariant(),
                categoria = (f.Categoria ?? "").Trim(), tipo = (f.Tipo ?? "").Trim(),
                ids = (f.IDs ?? new()).Where(i => i > 0).Distinct().OrderBy(i => i).ToArray(),
                soloDisponibles = f.SoloDisponibles, campo = ValidarCampo(req.Campo), operacion = (req.Operacion ?? "").ToLowerInvariant(),
                valor = req.Valor.ToString("0.#####", CultureInfo.InvariantCulture), confirmarTodos = req.ConfirmarTodos
            });
        }
        /// <summary>
        /// The token changes if any canonical field or the affected total changes, so a preview
        /// token with total 120 fails once the scope holds 121 rows.
        /// </summary>
        private static string TokenMasivo(string canon, int total)
        {
            using var h = new HMACSHA256(_masivoHmacKey);
            // The total is appended after a "|" separator in invariant culture; the hash is
            // returned as uppercase hex.
            return Convert.ToHexString(h.ComputeHash(System.Text.Encoding.UTF8.GetBytes(canon + "|" + total.ToString(CultureInfo.InvariantCulture))));
        }

        /// <summary>
        /// The lower bound is inclusive and the upper bound exclusive: 1 passes, 4999.99 passes,
        /// and 5000 fails.
        /// </summary>
        internal static bool PctValido(decimal p)
            => p >= 1 && p < 5000;
    }
}
