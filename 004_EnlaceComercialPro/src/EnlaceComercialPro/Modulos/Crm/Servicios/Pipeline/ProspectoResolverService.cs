/*
 * Finds or creates rows in dbo.ProspectosCRM and returns their ID, each public method using a
 * different match key: company for renewals, e-mail for inbound contacts, and the pair of
 * business-entity ID and origin company for pipeline apps. Each method first takes the lowest
 * matching ID, so repeat calls with the same key return the same row. Only when nothing matches
 * does it insert. Renewals go through the pipeline repository and are linked afterwards; the other
 * two insert directly with OUTPUT INSERTED.ID.
 */
using EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline;
using EnlaceComercialPro.Services.Crm;
using Dapper;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Pipeline
{
    public sealed class ProspectoResolverService : IProspectoResolverService
    {
        private readonly ICrmDbContext _db;
        private readonly IPipelineRepository _pipeline;

        public ProspectoResolverService(ICrmDbContext db, IPipelineRepository pipeline)
        {
            _db = db;
            _pipeline = pipeline;
        }

        /// <summary>
        /// Returns the oldest prospect already tied to idEmpresa; otherwise it saves a new lead
        /// through the pipeline repository and then stamps it with the company.
        /// </summary>
        public async Task<int> ObtenerOCrearRenovacionAsync(
            int idEmpresa, string cliente, string telefono, string correo, string rfc, string dueno)
        {
            using var conn = _db.OpenConnection();
            // The match is on ClienteEmpleadorID alone, with no origin-company filter, so a row
            // created by the BEID method with the same number also counts as a match.
            var existenteId = await conn.ExecuteScalarAsync<int?>(
                "SELECT TOP 1 ID FROM dbo.ProspectosCRM WHERE ClienteEmpleadorID = @e ORDER BY ID ASC",
                new { e = idEmpresa });
            // A null result or an ID of zero or less falls through to creation.
            if (existenteId is > 0) return existenteId.Value;

            var nombreLead = cliente ?? "(Sin nombre)";
            // Blank or whitespace-only optional fields are stored as null rather than empty text,
            // and the save is attributed to "Sistema".
            var leadId = await _pipeline.GuardarAsync(new Modelos.ProspectoReq
            {
                Nombre = "Renovación - " + nombreLead,
                Empresa = nombreLead,
                Correo = string.IsNullOrWhiteSpace(correo) ? null : correo,
                Telefono = string.IsNullOrWhiteSpace(telefono) ? null : telefono,
                RFC = string.IsNullOrWhiteSpace(rfc) ? null : rfc,
                Origen = "Bridge",
                Estatus = "Nuevo",
                AsignadoA = string.IsNullOrWhiteSpace(dueno) ? null : dueno
            }, "Sistema");

            // The company link is a separate UPDATE and runs only for a positive ID; a
            // non-positive result from GuardarAsync is returned to the caller unchanged.
            if (leadId > 0)
                await conn.ExecuteAsync(
                    "UPDATE dbo.ProspectosCRM SET ClienteEmpleadorID = @e WHERE ID = @p",
                    new { e = idEmpresa, p = leadId });
            return leadId;
        }

        public async Task<int> ObtenerOCrearPorCorreoAsync(string correo, string nombre, string origen)
        {
            // A blank e-mail is rejected before any connection opens, because it is the only match
            // key.
            if (string.IsNullOrWhiteSpace(correo))
                throw new ArgumentException("El correo es obligatorio.", nameof(correo));

            using var conn = _db.OpenConnection();

            // Exact comparison on the e-mail exactly as passed, with no trimming or case folding
            // by this code.
            var existenteId = await conn.ExecuteScalarAsync<int?>(
                "SELECT TOP 1 ID FROM dbo.ProspectosCRM WHERE Correo = @e ORDER BY ID ASC",
                new { e = correo });
            if (existenteId is > 0) return existenteId.Value;

            // The @e value fills both Empresa and Correo, and @n fills both Nombre and
            // NombreContacto; the row always starts as Nuevo, Frio and Inbound, with an empty
            // postal code.
            var nuevoId = await conn.ExecuteScalarAsync<int>(@"
INSERT INTO dbo.ProspectosCRM (
    Nombre, Empresa, Correo, Estatus, TemperaturaLead, Origen,
    FechaCreacion, FechaUltimoContacto, CEP,
    NombreContacto, CodigoPostal
)
OUTPUT INSERTED.ID
VALUES (
    @n, @e, @e, N'Nuevo', N'Frio', @o,
    GETDATE(), GETDATE(), N'Inbound',
    @n, N''
);",
                new
                {
                    n = Recortar(string.IsNullOrWhiteSpace(nombre) ? correo : nombre, 200),
                    e = Recortar(correo, 200),
                    o = origen
                });

            return nuevoId;
        }

        /// <summary>Un BusinessEntityID por fila puede servir a varias apps pipeline; cada una conserva su ID local en esta tabla.</summary>
        public async Task<int> ObtenerOCrearClientePorBeidAsync(
            long businessEntityId,
            string empresaOrigen,
            string nombre,
            string correo,
            string? telefono,
            string origen)
        {
            // The origin company is part of the match key, so the method refuses to run without
            // it.
            if (string.IsNullOrWhiteSpace(empresaOrigen))
                throw new InvalidOperationException("IdEmpresa de la app pipeline no configurado.");

            using var conn = _db.OpenConnection();

            // Rows whose EmpresaOrigenId is NULL never match here; ProspectosEmpresaOrigenBackfill
            // fills that column on older rows.
            var existenteId = await conn.ExecuteScalarAsync<int?>(@"
SELECT TOP 1 ID FROM dbo.ProspectosCRM
WHERE ClienteEmpleadorID = @beid AND EmpresaOrigenId = @emp
ORDER BY ID ASC;",
                new { beid = businessEntityId, emp = empresaOrigen });
            if (existenteId is > 0) return existenteId.Value;

            // A blank name becomes a placeholder built from the ID, for example 42 gives "Lead
            // Bitrix #42". That name is stored in Nombre, Empresa and NombreContacto, while e-mail
            // and phone go in as given.
            var nombreLead = string.IsNullOrWhiteSpace(nombre)
                ? $"Lead Bitrix #{businessEntityId}"
                : nombre.Trim();

            var nuevoId = await conn.ExecuteScalarAsync<int>(@"
INSERT INTO dbo.ProspectosCRM (
    Nombre, Empresa, Correo, Telefono,
    Estatus, TemperaturaLead, Origen,
    FechaCreacion, FechaUltimoContacto, CEP,
    NombreContacto, CodigoPostal,
    ClienteEmpleadorID, EmpresaOrigenId
)
OUTPUT INSERTED.ID
VALUES (
    @n, @n, @correo, @telefono,
    N'Nuevo', N'Frio', @o,
    GETDATE(), GETDATE(), N'Inbound',
    @n, N'',
    @beid, @emp
);",
                new
                {
                    n = nombreLead,
                    correo = correo,
                    telefono = telefono,
                    o = origen,
                    beid = businessEntityId,
                    emp = empresaOrigen
                });

            return nuevoId;
        }

        /// <summary>
        /// Keeps the first max characters, so a 250-character e-mail is stored as its first 200.
        /// The input must be non-null.
        /// </summary>
        private static string Recortar(string s, int max)
            => s.Length <= max ? s : s.Substring(0, max);
    }
}
