using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services.Crm.Empresas;

/// <summary>
/// Sincroniza ECRMP_Empresas desde LORLEREL (catálogo global de clientes).
/// Match por BusinessEntityID o, si la empresa no está vinculada, por RFC; si no hay RFC, el cliente se omite y se cuenta como SinRFC.
/// </summary>
public class EmpresasSyncService : IEmpresasSyncService
{
    private readonly ICrmDbContext _crmDb;
    private readonly ICompanyContext _empresaLorlerel;

    public EmpresasSyncService(ICrmDbContext crmDb, ICompanyContext empresaLorlerel)
    {
        _crmDb = crmDb;
        _empresaLorlerel = empresaLorlerel;
    }

    /// <summary>
    /// Every LORLEREL error is returned in Error rather than thrown, with the counters left as they
    /// were at that point.
    /// </summary>
    public async Task<SincronizacionResultado> SincronizarDesdeLorlerelAsync(string usuario)
    {
        var resultado = new SincronizacionResultado();
        var cs = _empresaLorlerel.ConnectionString;
        // With no active LORLEREL company, nothing is read or written and all counters stay at
        // zero.
        if (string.IsNullOrEmpty(cs)) { resultado.Error = "No hay empresa LORLEREL activa."; return resultado; }

        // 1. Leer clientes de LORLEREL
        List<LorlerelRow> clientes;
        try
        {
            using var conLorlerel = new SqlConnection(cs);
            // Only customers whose DeletedOn is NULL are read. Direccion joins Street and
            // HouseNumber with a space, so Street "Juárez" and HouseNumber "12" give "Juárez 12".
            // A NULL HouseNumber gives just the street, and a NULL Street makes Direccion NULL.
            clientes = (await conLorlerel.QueryAsync<LorlerelRow>(@"
                    SELECT
                        b.BusinessEntityID,
                        ISNULL(b.OfficialName, b.[Name]) AS RazonSocial,
                        b.[Name] AS NombreComercial,
                        b.RFC,
                        b.PhoneNumber AS Telefono,
                        b.EMail AS Email,
                        b.WebSite AS SitioWeb,
                        b.Street + ISNULL(' ' + b.HouseNumber, '') AS Direccion,
                        b.City AS Ciudad,
                        b.[State] AS Estado,
                        b.ZipCode AS CodigoPostal
                    FROM orgCustomer c WITH (NOLOCK)
                    INNER JOIN orgBusinessEntity b WITH (NOLOCK) ON b.BusinessEntityID = c.BusinessEntityID
                    WHERE c.DeletedOn IS NULL")).AsList();
        }
        catch (Exception ex)
        {
            // The CRM connection is opened only after this read succeeds, so a failed read leaves
            // ECRMP_Empresas untouched.
            resultado.Error = $"BD LORLEREL no compatible o sin acceso: {ex.Message}";
            return resultado;
        }

        // 2. Upsert en ECRMP_Empresas por BusinessEntityID o RFC
        using var crm = _crmDb.OpenConnection();
        // The MERGE matches on BusinessEntityID, or on RFC only for CRM rows not yet linked. A
        // match then stores the BusinessEntityID. NULL LORLEREL values keep the existing CRM value,
        // except RazonSocial and RFC, which are always overwritten.
        foreach (var cli in clientes)
        {
            // Procesadas counts every row read, including those skipped below.
            resultado.Procesadas++;

            if (string.IsNullOrWhiteSpace(cli.RFC))
            {
                resultado.SinRFC++;
                continue;
            }
            // RazonSocial is written without an ISNULL fallback, so a blank value would overwrite
            // the CRM one. It already falls back to Name only when OfficialName is NULL.
            if (string.IsNullOrWhiteSpace(cli.RazonSocial))
                continue;

            // MERGE por BusinessEntityID o RFC: inserta o actualiza
            await crm.ExecuteAsync(@"
                    MERGE ECRMP_Empresas AS tgt
                    USING (SELECT @BusinessEntityID AS BusinessEntityID, @RFC AS RFC) AS src
                       ON tgt.BusinessEntityID = src.BusinessEntityID
                          OR (tgt.BusinessEntityID IS NULL AND tgt.RFC = src.RFC)
                    WHEN MATCHED THEN UPDATE SET
                        NombreComercial = ISNULL(@NombreComercial, tgt.NombreComercial),
                        RazonSocial = @RazonSocial,
                        RFC = @RFC,
                        Telefono = ISNULL(@Telefono, tgt.Telefono),
                        Email = ISNULL(@Email, tgt.Email),
                        SitioWeb = ISNULL(@SitioWeb, tgt.SitioWeb),
                        Direccion = ISNULL(@Direccion, tgt.Direccion),
                        Ciudad = ISNULL(@Ciudad, tgt.Ciudad),
                        Estado = ISNULL(@Estado, tgt.Estado),
                        CodigoPostal = ISNULL(@CodigoPostal, tgt.CodigoPostal),
                        BusinessEntityID = @BusinessEntityID
                    WHEN NOT MATCHED THEN INSERT
                        (NombreComercial, RazonSocial, RFC, Telefono, Email, SitioWeb,
                         Direccion, Ciudad, Estado, CodigoPostal, Estatus, AsignadoA,
                         BusinessEntityID, CreadoPor, FechaCreacion)
                    VALUES
                        (@NombreComercial, @RazonSocial, @RFC, @Telefono, @Email, @SitioWeb,
                         @Direccion, @Ciudad, @Estado, @CodigoPostal, 'ACTIVA', @Usuario,
                         @BusinessEntityID, @Usuario, GETDATE())
                    OUTPUT $action;",
                new
                {
                    cli.BusinessEntityID, cli.NombreComercial, cli.RazonSocial, cli.RFC,
                    cli.Telefono, cli.Email, cli.SitioWeb,
                    cli.Direccion, cli.Ciudad, cli.Estado, cli.CodigoPostal,
                    Usuario = usuario
                });

            // Contabilizar
            var existia = await crm.ExecuteScalarAsync<int>(
                "SELECT COUNT(*) FROM ECRMP_Empresas WHERE BusinessEntityID = @id", new { id = cli.BusinessEntityID });
            // (Este conteo ya es post-merge; simplificamos: contamos los que se crearon recientemente)
            var creadaHoy = await crm.ExecuteScalarAsync<int>(@"
                    SELECT COUNT(*) FROM ECRMP_Empresas
                    WHERE BusinessEntityID = @id AND DATEDIFF(SECOND, FechaCreacion, GETDATE()) < 10",
                new { id = cli.BusinessEntityID });

            if (creadaHoy > 0) resultado.Nuevas++;
            else resultado.Actualizadas++;
        }

        return resultado;
    }

    /// <summary>
    /// Property names must match the column aliases in the query, because Dapper maps them by name.
    /// </summary>
    private sealed class LorlerelRow
    {
        public int BusinessEntityID { get; set; }
        public string? RazonSocial { get; set; }
        public string? NombreComercial { get; set; }
        public string? RFC { get; set; }
        public string? Telefono { get; set; }
        public string? Email { get; set; }
        public string? SitioWeb { get; set; }
        public string? Direccion { get; set; }
        public string? Ciudad { get; set; }
        public string? Estado { get; set; }
        public string? CodigoPostal { get; set; }
    }
}
