/*
 * Builds the issuing company's header data from the accounting database. One query reads a client
 * row joined to its address. The columns are trimmed and mapped into name, tax ID, a composed
 * address, phone, email and an embedded logo. Any failure leaves the remaining fields empty.
 */
using System;
using System.IO;
using System.Linq;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using Dapper;
using System.Data;

namespace EnlaceComercialPro.Models
{
    public class EmpresaEmisoraDto
    {
        public string OfficialName { get; set; } = "";
        public string TaxID { get; set; } = "";
        public string Direccion { get; set; } = "";
        public string Telefono { get; set; } = "";
        public string Email { get; set; } = "";
        public string LogoDataUri { get; set; } = "";   // “data:image/png;base64,...”

        // Cargador desde Lorlerel
        public static async Task<EmpresaEmisoraDto> CargarAsync(IDbConnection db)
        {
            var e = new EmpresaEmisoraDto();

            try
            {
                // Dapper fills the tuple by position, so the SELECT column order must match the
                // tuple order. With no matching row the tuple is default and every field stays
                // empty. With several matches the first returned is used, and the query has no
                // ORDER BY.
                var row = await db.QueryFirstOrDefaultAsync<(
                    string? OfficialName, string? TaxID,
                    string? Street, string? ExteriorNumber, string? InteriorNumber,
                    string? Colony, string? City,
                    string? State, string? Postcode, string? Country
                )>(@"
                SELECT  cli.CLIE_RAZONSOCIAL,
                        COALESCE(cdg.CDG_RFC,''),
                        COALESCE(cdg.CDG_CALLE,''),
                        COALESCE(cdg.CDG_NUMEROEXTERIOR,''),
                        cdg.CDG_NUMEROINTERIOR,
                        COALESCE(cdg.CDG_COLONIA,''),
                        COALESCE(cdg.CDG_CIUDAD,''),
                        COALESCE(cdg.CDG_ESTADO,''),
                        COALESCE(cdg.CDG_CODIGOPOSTAL,''),
                        COALESCE(cdg.CDG_PAIS,'')
                FROM Lorlerel_DESARROLLO..admClientes cli
                JOIN Lorlerel_DESARROLLO..admCatalogoDomicilios cdg ON cdg.CDG_CODIGOCLIENTE=cli.CLIE_CLAVE
                WHERE cli.CLIE_CODIGOCLIENTE='C00015' OR cli.CLIE_CODIGOCLIENTE='Celula'");

                e.OfficialName = (row.OfficialName ?? "").Trim();
                e.TaxID = (row.TaxID ?? "").Trim();

                // Example: street "Av. Uno", number "10", colony "Centro", city "Leon", interior
                // "B" gives "Av. Uno 10 Centro, Leon Int: B". The double space from joining "
                // Int:" is collapsed by the Replace.
                var calleNumero = string.Join(" ", row.Street, row.ExteriorNumber).Trim();
                var coloniaCiudad = string.Join(", ", row.Colony, row.City).Trim(' ', ',');
                e.Direccion = string.Join(" ",
                    calleNumero,
                    coloniaCiudad,
                    string.IsNullOrWhiteSpace(row.InteriorNumber)
                        ? "" : $" Int: {row.InteriorNumber.Trim()}"
                ).Replace("  ", " ").Trim(' ', ',');

                // Phone and email are read from the fifth and sixth address columns, the state and
                // postal code, as the tuple positions dictate.
                e.Telefono = (row.State ?? "").Trim();
                e.Email = (row.Postcode ?? "").Trim();

                var rutaLogo = (row.Country ?? "").Trim();     // temporal reutilización
                // The logo is embedded only when the path exists and the file is under 300,000
                // bytes. Otherwise LogoDataUri stays empty.
                if (!string.IsNullOrWhiteSpace(rutaLogo) && File.Exists(rutaLogo) && new FileInfo(rutaLogo).Length < 300_000)
                {
                    var ext = Path.GetExtension(rutaLogo).ToLowerInvariant().TrimStart('.');
                    // Only png and jpeg (or jpg) keep their own type. Any other extension is labelled
                    // svg+xml.
                    string mime = ext switch
                    {
                        "png" => "png",
                        "jpeg" => "jpeg",
                        "jpg" => "jpeg",
                        _ => "svg+xml"
                    };
                    var bytes = await System.IO.File.ReadAllBytesAsync(rutaLogo);
                    var base64 = Convert.ToBase64String(bytes);
                    e.LogoDataUri = $"data:image/{mime};base64,{base64}";
                }
            }
            catch { /* opcional */ }

            // Because the catch swallows every exception, the returned object may be partly
            // filled, with fields set before the failure and the rest empty.
            return e;
        }
    }
}
