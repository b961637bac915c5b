/*
 * Searches the customer catalog in the company's LORLEREL database and links a chosen customer into
 * the CRM database, first as a company in Cat_Empresas_PROSPECTOS and then as a prospect in
 * Prospects. Both searches run the same catalog query and then mark each result against the CRM,
 * matching on BusinessEntityID, which holds the LORLEREL cidclienteproveedor. Linking a prospect
 * always links the company first, so its id can be stored in EmpresaProspectoID. Each method opens
 * and disposes its own connections. Schema probes go through CrmCache keyed by database name, and
 * a check for a database named Enlace decides whether rows are filtered and tagged by
 * EmpresaActual.
 */
using EnlaceComercialPro.Services.Crm;
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;
using System.Data;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.ClientesLorlerel;

/// <summary>
/// Works on two databases: the LORLEREL database from the company's connection string and the CRM
/// database from _crmDb.
/// </summary>
public class ClientesLorlerelService : IClientesLorlerelService
{
    /// <summary>
    /// _crmDb opens CRM connections; _company supplies both the LORLEREL connection string and
    /// EmpresaActual, the value matched against EmpresaID.
    /// </summary>
    private readonly ICrmDbContext _crmDb;
    private readonly ICompanyContext _company;

    public ClientesLorlerelService(ICrmDbContext crmDb, ICompanyContext company)
    {
        _crmDb = crmDb;
        _company = company;
    }

    /// <summary>
    /// Returns an already opened connection that the caller must dispose. A blank connection string
    /// throws ClientesLorlerelAvisoException before any connection is attempted.
    /// </summary>
    private SqlConnection AbrirLorlerel()
    {
        var cs = _company.ConnectionString;
        if (string.IsNullOrWhiteSpace(cs))
            throw new ClientesLorlerelAvisoException("Selecciona una empresa con base LORLEREL.");
        var conn = new SqlConnection(cs);
        conn.Open();
        return conn;
    }

    /// <summary>
    /// Busca en el catálogo de clientes de LORLEREL por id / RFC / nombre y
    /// marca <c>YaEsProspecto</c> cuando el cliente ya es prospecto del CRM.
    /// </summary>
    public async Task<IReadOnlyList<ClienteBriteVextem>> BuscarAsync(string texto, int limite = 25)
    {
        // The catalog search runs first, and then the CRM lookup sets YaEsProspecto and
        // IdProspectoExistente on the same item objects, which are returned.
        var rows = await CacheMetaBusqueda(texto, limite);
        await AplicarYaPertenece(rows);
        return rows;
    }

    /// <summary>
    /// Mismo criterio que <see cref="BuscarAsync"/>; marca
    /// <c>YaEsEmpresa</c> cuando el cliente ya pertenece al catálogo de
    /// empresas (<c>Cat_Empresas_PROSPECTOS</c>).
    /// </summary>
    public async Task<IReadOnlyList<ClienteBriteVextem>> BuscarParaEmpresaAsync(string texto, int limite = 25)
    {
        var rows = await CacheMetaBusqueda(texto, limite);
        await AplicarYaEsEmpresa(rows);
        return rows;
    }

    /// <summary>
    /// Runs the catalog query against LORLEREL and returns at most limite customers, ordered by
    /// ccodigocliente; it never touches the CRM.
    /// </summary>
    private async Task<List<ClienteBriteVextem>> CacheMetaBusqueda(string texto, int limite = 25)
    {
        using var lorlerel = AbrirLorlerel();
        var fk = await CrmCache.GetOrAddMetadataAsync(lorlerel.Database, "FKTipoClienteProveedorInfo2",
            () => SqlMapper.ExecuteScalarAsync<int>(
                lorlerel, "SELECT TOP 1 iIDCampoInfoClaveCliProve FROM dbo.TInfoAdicionalClieProv " +
                         "WHERE cNomCampoInfo = 'Perfil'"));
        // A count of zero means no 'Perfil' field was found, so the search stops with a
        // user-facing exception instead of returning unfiltered rows.
        if (fk == 0) throw new ClientesLorlerelAvisoException("Esta empresa no tiene el catálogo 'Perfil' en LORLEREL.");
        // Built from the raw text, so a search for "ABC" becomes "%ABC%" for the code, RFC and
        // name filters.
        var likeText = "%" + texto + "%";

        // Teléfono / correo: columnas opcionales del cliente, solo se leen si existen.
        var columnas = await CrmCache.GetOrAddMetadataAsync(lorlerel.Database, "ColumnasTCliente",
            async () => (await SqlMapper.QueryAsync<string>(
                lorlerel, "SELECT name FROM sys.columns WHERE object_id = OBJECT_ID('dbo.TCliente')"))
                .ToHashSet(StringComparer.OrdinalIgnoreCase));
        // Columns missing from TCliente are replaced by NULL literals, so the selected column
        // list, and with it the mapped result, keeps the same shape on every database.
        var telefono = columnas.Contains("cTelefono1") ? "c.cTelefono1 AS Telefono" : "NULL AS Telefono";
        var email = columnas.Contains("Email") ? "c.Email AS Email" : "NULL AS Email";

        // Oferta comercial (ofrece producto / ofrece servicio) — columna
        // opcional: solo se incluye el flag si el catálogo tiene esa opción.
        var campoOferta = await CrmCache.GetOrAddMetadataAsync(lorlerel.Database, "CampoOfertaComercial",
            async () => (await SqlMapper.QueryAsync<string>(
                lorlerel, "SELECT cNomCampoInfo FROM dbo.TInfoAdicionalClieProv WHERE bActivo = 1"))
                .ToHashSet(StringComparer.OrdinalIgnoreCase));
        // These flags are the constant 1 when an active field with that name exists, otherwise
        // NULL; they are the same for every row and do not depend on the customer.
        var ofreceProducto = campoOferta.Contains("Ofrece Producto") ? "1 AS OfreceProducto" : "NULL AS OfreceProducto";
        var ofreceServicio = campoOferta.Contains("Ofrece Servicio") ? "1 AS OfreceServicio" : "NULL AS OfreceServicio";

        // Keeps only customers with ctipocliente = 3 whose Perfil description is not 'PROVEEDOR';
        // a customer with no Perfil counts as '' and stays. For texto "123", TRY_CONVERT gives 123
        // and matches that id, and "123" also matches as a substring; for "ABC", TRY_CONVERT
        // yields NULL, so only the LIKE filters can match.
        var sql = $@"SELECT TOP (@lim) c.cidclienteproveedor AS BusinessEntityID, c.ccodigocliente, c.crfc, c.crazonsocial,
                ctInfo.cDescripcion,
                paInfo.cDescripcion AS Pais,
                {telefono}, {email},
                {ofreceProducto}, {ofreceServicio}
            FROM dbo.TCliente c
            LEFT JOIN dbo.TInfoAdicionalClieProv Info2 ON Info2.cIdGuidInfo = c.cIdGuidListaPrecio
                AND Info2.iIDCampoInfoClaveCliProve = (SELECT TOP 1 iIDCampoInfoClaveCliProve FROM dbo.TInfoAdicionalClieProv
                                                       WHERE cNomCampoInfo = 'Perfil')
            LEFT JOIN dbo.TInfoAdicionalClieProv ctInfo ON ctInfo.iIDInfoClaveCliProve = Info2.iIDInfoClaveCliProve
            LEFT JOIN dbo.TInfoAdicionalClieProv paInfo ON paInfo.iIDClave_Cliro = c.cCodigoPais
            WHERE c.ctipocliente = 3
              AND UPPER(COALESCE(ctInfo.cDescripcion,'')) <> 'PROVEEDOR'
              AND (
                    @texto IS NULL
                 OR c.cidclienteproveedor = TRY_CONVERT(int, @texto)
                 OR c.ccodigocliente LIKE @likeText
                 OR c.crfc LIKE @likeText
                 OR c.crazonsocial LIKE @likeText
              )
            ORDER BY c.ccodigocliente";

        // Blank or whitespace text is sent as NULL, which makes "@texto IS NULL" true, so the
        // query returns the first limite customers with no text filter.
        var textoPat = string.IsNullOrWhiteSpace(texto) ? null : texto;
        return (await lorlerel.QueryAsync<ClienteBriteVextem>(sql, new { lim = limite, texto = textoPat, likeText })).ToList();
    }

    /// <summary>Rellena <c>YaEsProspecto</c> contra el catálogo de prospectos del CRM.</summary>
    private async Task AplicarYaPertenece(List<ClienteBriteVextem> rows)
    {
        // An empty result returns early, before an IN clause with an empty list would be sent to
        // the CRM.
        if (rows.Count == 0) return;
        var ids = rows.Select(r => r.BusinessEntityID).ToArray();
        using var crm = _crmDb.OpenConnection();
        var empresa = _company.EmpresaActual;
        var hayMaestra = false;
        // Any failure in the database probe is swallowed and hayMaestra stays false, so the query
        // below runs with no EmpresaID filter.
        try { hayMaestra = (await CrmCache.GetOrAddMetadataAsync(crm.Database, "CrmMaestraExiste",
            () => crm.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM sys.databases WHERE name = 'Enlace'"))) > 0; }
        catch { /* mantiene local */ }
        var porEmpresa = hayMaestra && !string.IsNullOrWhiteSpace(empresa);
        // With a filter, both prospects of the current company and those with a NULL EmpresaID are
        // accepted, but the company's own rows are ranked first (Orden 0 before 1).
        var orden = porEmpresa ? "CASE WHEN EmpresaID = @origen THEN 0 ELSE 1 END" : "0";
        var maestraWhere = porEmpresa ? " AND (EmpresaID = @origen OR EmpresaID IS NULL)" : "";
        var existentes = await crm.QueryAsync<(int Eagle, int Id, int Orden)>(
            "SELECT BusinessEntityID, ProspectID, " + orden + " AS Orden FROM dbo.Prospects WHERE BusinessEntityID IN @ids" + maestraWhere,
            new { ids, origen = empresa });
        // One prospect id per customer: if customer 7 has prospect 40 with a NULL EmpresaID and
        // prospect 52 for the current company, 52 wins. Without the filter every Orden is 0, and
        // the first row returned wins.
        var mapa = existentes.GroupBy(x => x.Eagle)
                             .ToDictionary(g => g.Key, g => g.OrderBy(x => x.Orden).First().Id);
        foreach (var r in rows)
            if (mapa.TryGetValue(r.BusinessEntityID, out var idProspecto))
            {
                r.YaEsProspecto = true;
                r.IdProspectoExistente = idProspecto;
            }
    }

    /// <summary>
    /// Same pattern as AplicarYaPertenece, but against Cat_Empresas_PROSPECTOS, and it sets
    /// YaEsEmpresa and IdEmpresaExistente.
    /// </summary>
    private async Task AplicarYaEsEmpresa(List<ClienteBriteVextem> rows)
    {
        if (rows.Count == 0) return;
        var ids = rows.Select(r => r.BusinessEntityID).ToArray();
        using var crm = _crmDb.OpenConnection();
        var empresa = _company.EmpresaActual;
        var hayMaestra = false;
        try { hayMaestra = (await CrmCache.GetOrAddMetadataAsync(crm.Database, "CrmMaestraExiste",
            () => crm.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM sys.databases WHERE name = 'Enlace'"))) > 0; }
        catch { /* mantiene local */ }
        // Unlike the prospect lookup, rows with a NULL EmpresaID are not accepted here when
        // filtering by company.
        var maestraWhere = hayMaestra && !string.IsNullOrWhiteSpace(empresa) ? " AND EmpresaID = @origen" : "";
        var existentes = await crm.QueryAsync<(int Eagle, int Id)>(
            "SELECT BusinessEntityID, ProspectoID FROM dbo.Cat_Empresas_PROSPECTOS WHERE BusinessEntityID IN @ids" + maestraWhere,
            new { ids, origen = empresa });
        // Duplicate rows for one customer are resolved by taking the first row returned, with no
        // ranking.
        var mapa = existentes.GroupBy(x => x.Eagle)
                             .ToDictionary(g => g.Key, g => g.First().Id);
        foreach (var r in rows)
            if (mapa.TryGetValue(r.BusinessEntityID, out var idEmpresa))
            {
                r.YaEsEmpresa = true;
                r.IdEmpresaExistente = idEmpresa;
            }
    }

    /// <summary>
    /// Vincula el cliente LORLEREL como prospecto del CRM: primero lo asegura
    /// como empresa; si ya hay un prospecto para el cliente o la empresa, lo
    /// liga a ella; si no, crea uno con los datos de la empresa.
    /// </summary>
    public async Task<int> VincularComoProspectoAsync(int businessEntityId, string usuario)
    {
        // The company is ensured first, and it may be created here, so the prospect can point at
        // it through EmpresaProspectoID.
        var empresaId = await VincularComoEmpresaAsync(businessEntityId, usuario);
        using var crm = _crmDb.OpenConnection();
        var empresa = _company.EmpresaActual;
        var hayMaestra = false;
        try { hayMaestra = (await CrmCache.GetOrAddMetadataAsync(crm.Database, "CrmMaestraExiste",
            () => crm.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM sys.databases WHERE name = 'Enlace'"))) > 0; }
        catch { /* mantiene local */ }
        var maestraWhere = hayMaestra && !string.IsNullOrWhiteSpace(empresa)
            ? " AND (EmpresaID = @origen OR EmpresaID IS NULL)" : "";
        // MIN returns one row even with no match, where it holds NULL, so idExistente is null
        // exactly when no prospect matches either the customer or the company. The lowest matching
        // ProspectID is reused.
        var idExistente = await crm.QueryFirstOrDefaultAsync<int?>(
            "SELECT MIN(ProspectID) FROM dbo.Prospects WHERE (BusinessEntityID = @be" + maestraWhere + ") OR EmpresaProspectoID = @emp",
            new { be = businessEntityId, emp = empresaId, origen = empresa });
        if (idExistente.HasValue)
        {
            // Reusing a prospect also (re)links it to this company, which may replace a different
            // EmpresaProspectoID it had before.
            await crm.ExecuteAsync("UPDATE dbo.Prospects SET EmpresaProspectoID = @emp WHERE ProspectID = @id",
                new { emp = empresaId, id = idExistente.Value });
            return idExistente.Value;
        }

        var datosEmpresa = await crm.QueryFirstOrDefaultAsync<dynamic>(
            "SELECT RazonSocial AS Nombre, Email, Telefono, RFC FROM dbo.Cat_Empresas_PROSPECTOS WHERE ProspectoID = @id",
            new { id = empresaId });
        // The new prospect copies its data from the CRM company row, not from LORLEREL. If that row
        // is not found, the name falls back to "S/A" and the other fields stay null.
        string nombre = (string?)datosEmpresa?.Nombre ?? "S/A";
        string? correo = (string?)datosEmpresa?.Email;
        string? telefono = (string?)datosEmpresa?.Telefono;
        string? rfc = (string?)datosEmpresa?.RFC;

        const string sqlProspecto = @"
INSERT INTO dbo.Prospects
    (RazonSocial, Email, Telefono, RFC, BusinessEntityID, EmpresaProspectoID, UsuarioCreacion)
SELECT @Nombre, @Correo, @Telefono, @RFC, @Be, @Emp, @Usuario
WHERE NOT EXISTS (SELECT 1 FROM dbo.Prospects WITH (UPDLOCK, HOLDLOCK) WHERE EmpresaProspectoID = @Emp);
SELECT MIN(ProspectID) FROM dbo.Prospects WHERE EmpresaProspectoID = @Emp;";

        // The row is inserted only if no prospect points at the company yet, holding a range lock
        // during the check, so a concurrent link reuses it; the final SELECT returns its id.
        return await crm.ExecuteScalarAsync<int>(sqlProspecto, new
        {
            Nombre = nombre,
            Correo = correo,
            Telefono = telefono,
            RFC = rfc,
            Be = businessEntityId,
            Emp = empresaId,
            Usuario = usuario
        });
    }

    /// <summary>
    /// Vincula el cliente LORLEREL como EMPRESA del CRM (catálogo
    /// Cat_Empresas_PROSPECTOS): si ya existe devuelve su id; si no, la crea
    /// con razón social, RFC, teléfono y correo del cliente LORLEREL.
    /// </summary>
    public async Task<int> VincularComoEmpresaAsync(int businessEntityId, string usuario)
    {
        // Returns the ProspectoID of the company row for this customer, creating it when none
        // matches.
        using var crm = _crmDb.OpenConnection();
        var empresa = _company.EmpresaActual;
        var hayMaestra = false;
        try { hayMaestra = (await CrmCache.GetOrAddMetadataAsync(crm.Database, "CrmMaestraExiste",
            () => crm.ExecuteScalarAsync<int>("SELECT COUNT(*) FROM sys.databases WHERE name = 'Enlace'"))) > 0; }
        catch { /* mantiene local */ }
        var porEmpresa = hayMaestra && !string.IsNullOrWhiteSpace(empresa);
        var maestraWhere = porEmpresa ? " AND EmpresaID = @origen" : "";
        var filtroEmpresa = porEmpresa ? " AND EmpresaID = @EmpresaOrigen" : "";
        // Whenever the Enlace database exists, new rows are tagged with EmpresaID and 'Compartida'
        // capa values, even when EmpresaActual is blank and the lookups are not filtered by
        // company.
        var empresaFlags = hayMaestra ? ", EmpresaID, OrigenCapa, SalidaCapa" : "";
        var empresaVals = hayMaestra ? ", @EmpresaOrigen, N'Compartida', N'Compartida'" : "";
        // Appended after END, so this becomes the ELSE of "IF @id IS NULL": a row found inside the
        // batch gets SalidaCapa = 'Compartida' only if it was NULL, and a row just inserted is
        // left alone.
        var marcaCapa = hayMaestra
            ? @"
ELSE
    UPDATE dbo.Cat_Empresas_PROSPECTOS SET SalidaCapa = N'Compartida' WHERE ProspectoID = @id AND SalidaCapa IS NULL;"
            : "";
        // A fast path: if the company already exists, the id is returned without opening LORLEREL.
        var idExistente = await crm.QueryFirstOrDefaultAsync<int?>(
            "SELECT ProspectoID FROM dbo.Cat_Empresas_PROSPECTOS WHERE BusinessEntityID = @be" + maestraWhere,
            new { be = businessEntityId, origen = empresa });
        if (idExistente.HasValue)
            return idExistente.Value;

        // Reached only when no company row was found, and it reuses the same cached TCliente
        // column probe as the search.
        using var lorlerel = AbrirLorlerel();
        var columnas = await CrmCache.GetOrAddMetadataAsync(lorlerel.Database, "ColumnasTCliente",
            async () => (await SqlMapper.QueryAsync<string>(
                lorlerel, "SELECT name FROM sys.columns WHERE object_id = OBJECT_ID('dbo.TCliente')"))
                .ToHashSet(StringComparer.OrdinalIgnoreCase));
        var telefono = columnas.Contains("cTelefono1") ? "c.cTelefono1 AS Telefono" : "NULL AS Telefono";
        var email = columnas.Contains("Email") ? "c.Email AS Email" : "NULL AS Email";

        var cliente = await lorlerel.QueryFirstOrDefaultAsync<dynamic>(
            $"SELECT c.crazonsocial AS RazonSocial, c.crfc AS RFC, {telefono}, {email} FROM dbo.TCliente c WHERE c.cidclienteproveedor = @be",
            new { be = businessEntityId });
        // An unknown cidclienteproveedor throws ArgumentException and nothing is written to the
        // CRM.
        if (cliente == null) throw new ArgumentException("No se encontró el cliente LORLEREL.");
        string razon = (string)cliente.RazonSocial ?? "S/A";
        string? rfc = (string?)cliente.RFC;
        // RFC is normalized, so " abc123 " becomes "ABC123"; a blank value becomes null, which
        // later gives RfcOk = 0.
        rfc = string.IsNullOrWhiteSpace(rfc) ? null : rfc.Trim().ToUpperInvariant();

        // The batch repeats the existence check inside one statement, so a row created after the
        // lookup above is reused instead of inserted again. SCOPE_IDENTITY supplies the new
        // ProspectoID, and the final SELECT returns whichever id was chosen.
        var sqlInsert = $@"
DECLARE @id INT = (SELECT TOP 1 ProspectoID FROM dbo.Cat_Empresas_PROSPECTOS
                   WHERE BusinessEntityID = @Be{filtroEmpresa});
IF @id IS NULL
BEGIN
    INSERT INTO dbo.Cat_Empresas_PROSPECTOS
        (BusinessEntityID, RazonSocial, RFC, RFCValido, Telefono, Email, UsuarioCreacion, Eliminado{empresaFlags})
    VALUES
        (@Be, @Razon, @Rfc, @RfcOk, @Telefono, @Email, @Usuario, 0{empresaVals});
    SET @id = CAST(SCOPE_IDENTITY() AS INT);
END{marcaCapa}
SELECT @id;";

        // EmpresaOrigen is always sent; the SQL uses it only when hayMaestra added the EmpresaID
        // filter or columns.
        return await crm.ExecuteScalarAsync<int>(sqlInsert, new
        {
            Be = businessEntityId,
            Rfc = rfc,
            RfcOk = !string.IsNullOrEmpty(rfc) ? 1 : 0,
            Razon = razon,
            Telefono = (string?)cliente.Telefono,
            Email = (string?)cliente.Email,
            Usuario = usuario,
            EmpresaOrigen = empresa
        });
    }
}
