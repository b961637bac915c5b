/*
 * Reads active customers from a BriteVex company database and links them to CRM prospects. Both
 * methods open the BriteVex connection through OpenLorlerel and open and dispose their own
 * connections on each call. BuscarAsync first confirms that the database exposes vwLBSCustomerList
 * and probes INFORMATION_SCHEMA for optional columns, so the query never names a column that is
 * missing. It then runs a filtered TOP query and flags the rows whose BusinessEntityID already has
 * a row in ECRMP_Prospectos. VincularComoProspectoAsync returns an existing prospect id when there
 * is one; otherwise it reads the customer from BriteVex and inserts a prospect through a guarded
 * insert that returns the id.
 */
using System.Data;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services.Crm.HelpDesk.ClientesLorlerel;

/// <summary>
/// Busca en LORLEREL i® Comercial Premium los clientes activos (Deleted = 0) y alimenta
/// el prospecto CRM sin duplicados. Nunca inserta en LORLEREL. Solo lee.
/// </summary>
public class ClientesLorlerelService : IClientesLorlerelService
{
    private readonly IConfiguration    _config;
    private readonly ICrmDbContext     _crmDb;

    public ClientesLorlerelService(IConfiguration config, ICrmDbContext crmDb)
    {
        _config = config;
        _crmDb  = crmDb;
    }

    // ── Apertura de conexión BriteVex ───────────────────────────────────────

    private SqlConnection OpenLorlerel()
    {
        // A missing connection string is coerced to empty, so a missing key and a blank value
        // raise the same error.
        var enc = _config.GetConnectionString("ConexionIBC") ?? "";
        if (string.IsNullOrWhiteSpace(enc))
            throw new InvalidOperationException(
                "ConexionIBC no está configurada. Conecta una empresa BriteVex en ECP primero.");

        // The stored value is encrypted, and decryption can still yield a blank string, so it is
        // checked a second time.
        var cs = SecureConfigService.Decrypt(enc);
        if (string.IsNullOrWhiteSpace(cs))
            throw new InvalidOperationException(
                "ConexionIBC está vacía tras descifrar. Reconfigura la conexión a BriteVex.");

        var conn = new SqlConnection(cs);
        // The connection is opened synchronously and handed to the caller, which owns it and must
        // dispose it; both callers do so with using.
        conn.Open();
        return conn;
    }

    // ── Búsqueda ────────────────────────────────────────────────────────────

    public async Task<IReadOnlyList<ClienteBriteVextem>> BuscarAsync(
        string? texto, int limite = 25)
    {
        // The using disposes the connection even when the guard below throws.
        using var cp = OpenLorlerel();

        // Guard: la BD activa debe ser una empresa BriteVex (no ECP vacía).
        var hasView = await cp.ExecuteScalarAsync<int>(
            "SELECT COUNT(*) FROM INFORMATION_SCHEMA.VIEWS WHERE TABLE_NAME = 'vwLBSCustomerList'");
        // A count of zero means the view is absent. This is checked before any other query,
        // because the main SELECT depends on the view.
        if (hasView == 0)
            throw new InvalidOperationException(
                $"La BD activa ({cp.Database}) no es una empresa BriteVex " +
                "(falta vwLBSCustomerList). Conecta una empresa BriteVex Comercial Premium " +
                "desde el switch de empresa de ECP.");

        // Detectar columnas opcionales (pueden variar entre instalaciones).
        var mainCols = (await cp.QueryAsync<string>(
            "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS " +
            "WHERE TABLE_NAME='orgBusinessEntityMainInfo'"))
            .ToHashSet(StringComparer.OrdinalIgnoreCase);

        // When a column is missing, a typed NULL carrying the same name keeps m.Phone1 and m.Email
        // valid in the outer SELECT and in the WHERE clause.
        var selPhone = mainCols.Contains("Phone1") ? "mi.Phone1" : "CAST(NULL AS NVARCHAR(50)) AS Phone1";
        var selEmail = mainCols.Contains("Email")  ? "mi.Email"  : "CAST(NULL AS NVARCHAR(200)) AS Email";

        // Detectamos dinámicamente si existe orgCustomer y usamos esas columnas para saber si está bloqueado.
        var customerCols = (await cp.QueryAsync<string>(
            "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS " +
            "WHERE TABLE_NAME='orgCustomer'"))
            .ToHashSet(StringComparer.OrdinalIgnoreCase);

        // A NULL BlackListStatusID is treated as 0 and a NULL DeletedOn as not deleted, so a
        // missing column leaves EstaBloqueado at 0.
        var selBlackList = customerCols.Contains("BlackListStatusID")
            ? "oc.BlackListStatusID"
            : "CAST(NULL AS INT) AS BlackListStatusID";
        var selDeleted   = customerCols.Contains("DeletedOn")
            ? "oc.DeletedOn"
            : "CAST(NULL AS DATETIME) AS DeletedOn";

        // RFC falls back from OfficialNumber to BusinessEntityKey and then to a fixed placeholder,
        // and NULLIF treats empty strings as missing. TOP 1 in each OUTER APPLY keeps one row per
        // customer even when it has several info rows. Only column fragments chosen above are
        // interpolated; the search text goes in as parameters.
        var sql = $"""
            SELECT TOP (@lim)
                c.BusinessEntityID,
                b.OfficialName AS Nombre,
                b.CompanyTypeName AS CompanyTypeName,
                ISNULL(NULLIF(m.OfficialNumber, ''), ISNULL(NULLIF(b.BusinessEntityKey, ''), '0000000000000')) AS RFC,
                m.Phone1 AS Telefono,
                m.Email AS Email,
                CAST(NULL AS NVARCHAR(100)) AS Ciudad,
                CASE WHEN ISNULL(cust.BlackListStatusID, 0) > 0 OR cust.DeletedOn IS NOT NULL
                     THEN CAST(1 AS BIT) ELSE CAST(0 AS BIT) END AS EstaBloqueado
            FROM vwLBSCustomerList c WITH(NOLOCK)
            INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID
            OUTER APPLY (SELECT TOP 1 mi.OfficialNumber, {selPhone}, {selEmail}
                         FROM orgBusinessEntityMainInfo mi WITH(NOLOCK)
                         WHERE mi.BusinessEntityID = c.BusinessEntityID) m
            OUTER APPLY (SELECT TOP 1 {selBlackList}, {selDeleted}
                         FROM orgCustomer oc WITH(NOLOCK)
                         WHERE oc.BusinessEntityID = c.BusinessEntityID) cust
            WHERE c.Deleted = 0
              AND (@texto IS NULL
                   OR b.OfficialName LIKE @likeText
                   OR m.OfficialNumber LIKE @likeText
                   OR m.Phone1 LIKE @likeText
                   OR m.Email LIKE @likeText)
            ORDER BY b.OfficialName
            """;

        // For example, texto "ana" becomes "%ana%". A null or whitespace texto is sent as NULL, so
        // "@texto IS NULL" admits every active customer and likeText is ignored.
        var likeText = $"%{texto}%";
        // limite feeds TOP (@lim), so at most 25 rows come back by default.
        var rows = (await cp.QueryAsync<ClienteBriteVextem>(sql, new
        {
            lim = limite,
            texto = string.IsNullOrWhiteSpace(texto) ? null : texto,
            likeText
        })).ToList();

        // Marcar cuáles ya son prospecto en CRM
        if (rows.Count > 0)
        {
            // Dapper expands the array into an IN list. The lookup is skipped for an empty result,
            // which would otherwise produce an empty IN list.
            var ids = rows.Select(r => r.BusinessEntityID).ToArray();
            using var crm = _crmDb.OpenConnection();
            // ToDictionary throws if ECRMP_Prospectos holds two rows for one BusinessEntityID. The
            // guarded insert below keeps this service from creating such duplicates.
            var mapa = (await crm.QueryAsync<(int BE, int Id)>(
                "SELECT BusinessEntityID, IdProspecto FROM ECRMP_Prospectos WHERE BusinessEntityID IN @ids",
                new { ids }))
                .ToDictionary(x => x.BE, x => x.Id);

            foreach (var r in rows)
            {
                // Rows with no prospect are left as Dapper built them.
                if (mapa.TryGetValue(r.BusinessEntityID, out var idP))
                {
                    r.YaEsProspecto = true;
                    r.IdProspectoExistente = idP;
                }
            }
        }

        return rows;
    }

    // ── Vincular BriteVex cliente → prospecto CRM (crea si no existe) ───────

    public async Task<int> VincularComoProspectoAsync(int businessEntityId, string usuario)
    {
        // The CRM connection stays open across the BriteVex read and the insert.
        using var crm = _crmDb.OpenConnection();

        // The existing prospect is checked before touching BriteVex, so repeated calls return the
        // same IdProspecto instead of inserting again.
        var idEx = await crm.QueryFirstOrDefaultAsync<int?>(
            "SELECT TOP 1 IdProspecto FROM ECRMP_Prospectos WHERE BusinessEntityID = @be",
            new { be = businessEntityId });
        if (idEx.HasValue) return idEx.Value;

        // BriteVex is contacted only when no prospect exists yet.
        using var cp = OpenLorlerel();

        // Detectar columnas opcionales en orgBusinessEntityMainInfo (pueden variar por instalación
        // de BriteVex). Se usa SELECT dinámico para evitar errores si no existen.
        var cols = (await cp.QueryAsync<string>(
            "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS " +
            "WHERE TABLE_NAME='orgBusinessEntityMainInfo'"))
            .ToHashSet(StringComparer.OrdinalIgnoreCase);

        // The OUTER APPLY always exposes Phone1 and Email, either real or NULL, so both branches
        // resolve to a valid column.
        var selPhone = cols.Contains("Phone1") ? "m.Phone1" : "CAST(NULL AS NVARCHAR(50))";
        var selEmail = cols.Contains("Email")  ? "m.Email"  : "CAST(NULL AS NVARCHAR(200))";

        // Leer datos básicos del cliente desde BRITEVEX (solo lectura)
        var cliente = await cp.QueryFirstOrDefaultAsync(
            $"""
            SELECT b.OfficialName AS Nombre, m.OfficialNumber AS RFC,
                   {selPhone} AS Telefono, {selEmail} AS Email
            FROM vwLBSCustomerList c WITH(NOLOCK)
            INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON c.BusinessEntityID = b.BusinessEntityID
            OUTER APPLY (SELECT TOP 1 mi.OfficialNumber,
                                      {(cols.Contains("Phone1") ? "mi.Phone1" : "CAST(NULL AS NVARCHAR(50)) AS Phone1")},
                                      {(cols.Contains("Email") ? "mi.Email" : "CAST(NULL AS NVARCHAR(200)) AS Email")}
                         FROM orgBusinessEntityMainInfo mi WITH(NOLOCK)
                         WHERE mi.BusinessEntityID = c.BusinessEntityID) m
                WHERE c.BusinessEntityID = @be AND c.Deleted = 0
            """,
            new { be = businessEntityId });

        // An unknown id, or a customer with Deleted other than 0, stops here before anything is
        // written to the CRM.
        if (cliente is null)
            throw new ArgumentException("Cliente BriteVex no encontrado.");

        // The BriteVex official name fills both Nombre and Empresa. A null name becomes "(sin
        // nombre)" for Nombre but an empty string for Empresa. RFC has no fallback here, unlike in
        // BuscarAsync, so it can be null.
        var nombre   = (string?)cliente.Nombre   ?? "(sin nombre)";
        var empresa  = (string?)cliente.Nombre   ?? "";
        var correo   = (string?)cliente.Email;
        var telefono = (string?)cliente.Telefono;
        var rfc      = (string?)cliente.RFC;

        // The row is inserted only if no prospect exists for the BusinessEntityID, holding a range
        // lock during the check. The final SELECT returns the prospect's identity. FechaRegistro
        // uses the CRM server's clock.
        const string ins = """
            INSERT INTO ECRMP_Prospectos
                (Nombre, Empresa, Correo, Telefono, Origen, Estatus, AsignadoA,
                 RFC, BusinessEntityID, FechaRegistro)
            SELECT @Nombre, @Empresa, @Correo, @Telefono, 'LORLEREL', 'NUEVO', @Usuario,
                    @RFC, @Be, GETDATE()
            WHERE NOT EXISTS (SELECT 1 FROM ECRMP_Prospectos WITH (UPDLOCK, HOLDLOCK)
                              WHERE BusinessEntityID = @Be);
            SELECT TOP 1 IdProspecto FROM ECRMP_Prospectos
            WHERE BusinessEntityID = @Be ORDER BY IdProspecto;
            """;

        // ExecuteScalarAsync returns the first column of the first row, and that row comes from
        // the trailing SELECT, since the INSERT returns none. If two calls race, the later INSERT
        // adds nothing and both calls get the same lowest IdProspecto.
        return await crm.ExecuteScalarAsync<int>(ins, new
        {
            Nombre  = nombre,
            Empresa = empresa,
            Correo  = correo,
            Telefono= telefono,
            Usuario = usuario,
            RFC     = rfc,
            Be      = businessEntityId
        });
    }
}
