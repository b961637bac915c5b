/*
 * Serves a stored payment receipt PDF by its reception folio, and holds two helpers for checking
 * access and validating uploads. The receipt lookup joins the payment to its counter-receipt to
 * find the owning BusinessEntityID. Administrative roles pass; any other user must have a matching
 * ClienteId claim. UsuarioPuedeAccederCR applies the same role-then-owner rule to a
 * counter-receipt id, and IsValidPdf checks an uploaded file's leading bytes.
 */
using System.Security.Claims;
using EnlaceComercialPro.Filters;
using Dapper;
using EnlaceSuite.Shared.Models;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.Data.SqlClient;
using System.Data;
using System.Text;

namespace EnlaceComercialPro.Controllers
{
    public partial class ContraReciboController : Controller
    {
        /// <summary>
        /// NonAction stops MVC from treating this method as an action, so its HttpGet route is not
        /// mapped from here.
        /// </summary>
        [NonAction] // route served by the fuller copy
        [HttpGet("/api/EnlaceComercialPro/ver-comprobante-pago/{folio}")]
        public async Task<IActionResult> VerComprobantePago(string folio)
        {
            using var db = new SqlConnection(_connectionString);

            var pago = await db.QueryFirstOrDefaultAsync<dynamic>(@"
                SELECT p.RutaArchivo, c.BusinessEntityID
                FROM ECP_PagosRecibidos p
                INNER JOIN ECP_ContraRecibos c ON p.IdContraRecibo = c.IdContraRecibo
                WHERE p.FolioRecepcion = @folio", new { folio });

            // A folio with no payment row, or whose counter-receipt is absent from the inner join,
            // gives 404.
            if (pago == null) return NotFound();

            if (!User.IsInRole("Admin") && !User.IsInRole("Administrador") && !User.IsInRole("Gerente") && !User.IsInRole("Supervisor"))
            {
                var myClient = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
                // A missing or non-numeric claim fails TryParse and returns Forbid. The dynamic
                // BusinessEntityID is cast to long for the comparison.
                if (!long.TryParse(myClient, out long myId) || myId != (long)pago.BusinessEntityID)
                    return Forbid();
            }

            string path = pago.RutaArchivo;
            // An empty stored path, or a file no longer on disk, returns 404 rather than throwing.
            if (string.IsNullOrEmpty(path) || !System.IO.File.Exists(path)) return NotFound();

            return File(System.IO.File.ReadAllBytes(path), "application/pdf");
        }

        // ── Helper ─────────────────────────────────────────────────────────

        /// <summary>
        /// Verifica que el usuario actual pueda acceder a este ContraRecibo.
        /// Admin/Supervisor → todos los CR.
        /// Proveedor → solo los que le corresponden (BusinessEntityID == su claim).
        /// </summary>
        private async Task<bool> UsuarioPuedeAccederCR(int idContraRecibo)
        {
            // Roles administrativos: acceso completo
            if (User.IsInRole("Admin") || User.IsInRole("Administrador") ||
                User.IsInRole("Gerente") || User.IsInRole("Supervisor"))
                return true;

            // Proveedor: solo si el CR es suyo
            var myClientId = User.Claims.FirstOrDefault(c => c.Type == "ClienteId")?.Value;
            // A missing, non-numeric, zero or negative claim denies access before any query runs.
            if (!long.TryParse(myClientId, out long myCli) || myCli <= 0)
                return false;

            using var db = new SqlConnection(_connectionString);
            var ownerCli = await db.QueryFirstOrDefaultAsync<long?>(
                "SELECT BusinessEntityID FROM ECP_ContraRecibos WHERE IdContraRecibo = @id",
                new { id = idContraRecibo });

            // A null result means no row has that id, so access is denied.
            return ownerCli.HasValue && ownerCli.Value == myCli;
        }

        /// <summary>Valida que el archivo sea un PDF real (revisa magic bytes).</summary>
        private bool IsValidPdf(IFormFile? file)
        {
            // A file shorter than five bytes cannot hold the five-byte signature.
            if (file == null || file.Length < 5) return false;
            using var reader = new BinaryReader(file.OpenReadStream());
            byte[] signature = reader.ReadBytes(5);
            return Encoding.ASCII.GetString(signature) == "%PDF-";
        }
    }
}
