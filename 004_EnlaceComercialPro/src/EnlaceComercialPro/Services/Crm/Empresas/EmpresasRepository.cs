/*
 * Reads and writes company records and builds the summary shown in the 360 view. Each method opens
 * and disposes its own connection from the injected context. GetVista360Async gathers the company,
 * its contacts, and counts of licences, active quotes and open tickets, then derives a clamped
 * health score from them. GuardarAsync chooses between insert and update based on the request id,
 * and EliminarAsync removes the contacts and the company in one transaction.
 */
using Dapper;
using EnlaceComercialPro.Models.Crm;

namespace EnlaceComercialPro.Services.Crm.Empresas;

/// <summary>Implementación del repositorio de Empresas con Dapper sobre SQL Server.</summary>
public class EmpresasRepository : IEmpresasRepository
{
    private readonly ICrmDbContext _db;

    public EmpresasRepository(ICrmDbContext db)
    {
        _db = db;
    }

    /// <summary>
    /// Blank or whitespace-only filters become NULL, which makes their condition in the WHERE
    /// clause always true. The search text is wrapped in % for a contains match, so "acme" becomes
    /// "%acme%". Any % or _ the user types acts as a LIKE wildcard.
    /// </summary>
    public async Task<IEnumerable<Empresa>> ListarAsync(string? texto, string? sector, string? estatus)
    {
        using var cn = _db.OpenConnection();
        const string sql = @"
                SELECT IdEmpresa, NombreComercial, RazonSocial, RFC, Telefono, Email, SitioWeb,
                       Direccion, Ciudad, Estado, CodigoPostal, Sector, Estatus, AsignadoA,
                       BusinessEntityID, FechaCreacion
                FROM ECRMP_Empresas
                WHERE (@texto IS NULL OR RazonSocial LIKE @likeTexto OR NombreComercial LIKE @likeTexto
                       OR RFC LIKE @likeTexto OR Email LIKE @likeTexto)
                  AND (@sector IS NULL OR Sector = @sector)
                  AND (@estatus IS NULL OR Estatus = @estatus)
                ORDER BY FechaCreacion DESC";
        return await cn.QueryAsync<Empresa>(sql, new
        {
            texto = string.IsNullOrWhiteSpace(texto) ? null : texto,
            sector = string.IsNullOrWhiteSpace(sector) ? null : sector,
            estatus = string.IsNullOrWhiteSpace(estatus) ? null : estatus,
            likeTexto = $"%{texto}%"
        });
    }

    public async Task<Empresa?> GetAsync(int id)
    {
        using var cn = _db.OpenConnection();
        // Returns null when no company has that id.
        return await cn.QueryFirstOrDefaultAsync<Empresa>(
            @"SELECT IdEmpresa, NombreComercial, RazonSocial, RFC, Telefono, Email, SitioWeb,
                         Direccion, Ciudad, Estado, CodigoPostal, Sector, Estatus, AsignadoA,
                         BusinessEntityID, FechaCreacion
                  FROM ECRMP_Empresas WHERE IdEmpresa = @id", new { id });
    }

    public async Task<EmpresaVista360> GetVista360Async(int idEmpresa)
    {
        using var cn = _db.OpenConnection();

        // The contacts and the licence count are still queried when the company is not found. In
        // that case the quote and ticket figures keep their default values.
        var vista = new EmpresaVista360
        {
            Empresa = await cn.QueryFirstOrDefaultAsync<Empresa>(
                @"SELECT IdEmpresa, NombreComercial, RazonSocial, RFC, Telefono, Email, SitioWeb,
                             Direccion, Ciudad, Estado, CodigoPostal, Sector, Estatus, AsignadoA,
                             BusinessEntityID, FechaCreacion
                      FROM ECRMP_Empresas WHERE IdEmpresa = @id", new { id = idEmpresa })
        };

        // Contactos
        var contactos = await cn.QueryAsync<ContactoEmpresa>(@"
                SELECT IdContacto, IdEmpresa, Nombre, Puesto, Correo, Telefono, EsPrincipal
                FROM ECRMP_Contactos WHERE IdEmpresa = @id
                ORDER BY EsPrincipal DESC, Nombre", new { id = idEmpresa });
        vista.Contactos = new List<ContactoEmpresa>(contactos);

        // Conteos asociados
        vista.LicenciasActivas = await cn.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM ECRMP_Licencias WHERE IdEmpresa = @id AND Estatus = 'VIGENTE'",
            new { id = idEmpresa });

        var emp = vista.Empresa;
        if (emp is not null)
        {
            // Quotes belong to prospects, which are matched to the company by BusinessEntityID or
            // by RFC. The aggregate always returns exactly one row, and ISNULL turns an empty SUM
            // into 0. Dapper maps the two columns to the tuple by position.
            var (cnt, valor) = await cn.QueryFirstOrDefaultAsync<(int, decimal)>(@"
                    SELECT
                        COUNT(*) AS cnt,
                        ISNULL(SUM(c.ImporteTotal), 0) AS valor
                    FROM ECRMP_Cotizaciones c
                    INNER JOIN ECRMP_Prospectos p ON p.IdProspecto = c.IdProspecto
                    WHERE c.Estatus = 'VIGENTE'
                      AND (p.BusinessEntityID = @beId OR p.RFC = @rfc)",
                new { beId = emp.BusinessEntityID, rfc = emp.RFC });
            vista.CotizacionesActivas = cnt;
            vista.ValorCotizacionesActivas = valor;

            // Only tickets in the four listed states count as open.
            vista.TicketsAbiertos = await cn.ExecuteScalarAsync<int>(@"
                    SELECT COUNT(*) FROM ECRMP_HelpDesk_Tickets t
                    INNER JOIN ECRMP_Prospectos p ON p.IdProspecto = t.IdProspecto
                    WHERE t.Estado IN ('NUEVO','EN_PROCESO','EN_ESPERA_CLIENTE','ESPERA')
                      AND (p.BusinessEntityID = @beId OR p.RFC = @rfc)",
                new { beId = emp.BusinessEntityID, rfc = emp.RFC });
        }

        // Health score heurístico: parte de 100, descuenta por tickets abiertos y suma por licencias activas.
        var score = 100 - (vista.TicketsAbiertos * 10) + (vista.LicenciasActivas * 5);
        // Example: 2 open tickets and 3 licences give 100 - 20 + 15 = 95. No tickets and 6
        // licences give 130, which is clamped to 100. 12 tickets and no licences give -20, which
        // is clamped to 0.
        if (score < 0) score = 0;
        if (score > 100) score = 100;
        vista.HealthScore = score;

        return vista;
    }

    public async Task<int> GuardarAsync(EmpresaReq req, string? usuario)
    {
        using var cn = _db.OpenConnection();
        // A positive IdEmpresa means update, and the same id is returned even if no row matched. A
        // null or non-positive id inserts a new company. A null Estatus keeps the stored value on
        // update and becomes ACTIVA on insert. CreadoPor is written only on insert.
        if (req.IdEmpresa is int id && id > 0)
        {
            await cn.ExecuteAsync(@"
                    UPDATE ECRMP_Empresas SET
                        NombreComercial = @NombreComercial, RazonSocial = @RazonSocial, RFC = @RFC,
                        Telefono = @Telefono, Email = @Email, SitioWeb = @SitioWeb,
                        Direccion = @Direccion, Ciudad = @Ciudad, Estado = @Estado,
                        CodigoPostal = @CodigoPostal, Sector = @Sector,
                        Estatus = ISNULL(@Estatus, Estatus), AsignadoA = @AsignadoA
                    WHERE IdEmpresa = @IdEmpresa", req);
            return id;
        }
        return await cn.ExecuteScalarAsync<int>(@"
                    INSERT INTO ECRMP_Empresas
                        (NombreComercial, RazonSocial, RFC, Telefono, Email, SitioWeb,
                         Direccion, Ciudad, Estado, CodigoPostal, Sector, Estatus, AsignadoA, CreadoPor)
                    OUTPUT INSERTED.IdEmpresa
                    VALUES (@NombreComercial, @RazonSocial, @RFC, @Telefono, @Email, @SitioWeb,
                            @Direccion, @Ciudad, @Estado, @CodigoPostal, @Sector,
                            ISNULL(@Estatus,'ACTIVA'), @AsignadoA, @CreadoPor)",
            new
            {
                req.NombreComercial,
                req.RazonSocial,
                req.RFC,
                req.Telefono,
                req.Email,
                req.SitioWeb,
                req.Direccion,
                req.Ciudad,
                req.Estado,
                req.CodigoPostal,
                req.Sector,
                req.Estatus,
                req.AsignadoA,
                CreadoPor = usuario
            });
    }

    public async Task EliminarAsync(int id)
    {
        using var cn = _db.OpenConnection();
        // Contacts are deleted before the company, so none are left pointing at it. If either
        // delete throws, Commit is never reached, and disposing the uncommitted transaction rolls
        // back both deletes.
        using var tx = cn.BeginTransaction();
        await cn.ExecuteAsync("DELETE FROM ECRMP_Contactos WHERE IdEmpresa = @id", new { id }, tx);
        await cn.ExecuteAsync("DELETE FROM ECRMP_Empresas WHERE IdEmpresa = @id", new { id }, tx);
        tx.Commit();
    }
}
