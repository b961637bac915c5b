/*
 * Reads and writes of the module's customer screen (ClientesSdkController), written from its calls.
 * They run over the ERP's own customer tables, the ones the older Controllers/CatalogosController
 * reads for the same routes (orgBusinessEntity, orgBusinessEntityMainInfo, orgCustomer,
 * orgSupplier, orgCustomerType, engRefCombo), with the columns named as the controller reads them.
 * Every value goes in as a parameter. The movement log is the program's audit table, written
 * through BitacoraDatos.
 */
using System.Data;
using Dapper;
using Microsoft.Data.SqlClient;
using SynoBex.Modulos.Contabilidad.Datos;

namespace EnlaceComercialPro.Modulos.Ventas.Datos;

public static class SdkDatabaseHelper
{
    /// <summary>
    /// The ERP keeps a customer's block flag in orgCustomer.BlackListStatusID; it is reported under
    /// the name the callers look for, Bloqueado.
    /// </summary>
    public static async Task<HashSet<string>> GetClienteColumnsAsync(SqlConnection db)
    {
        var cols = (await db.QueryAsync<string>(
            "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @tabla",
            new { tabla = "orgCustomer" })).ToHashSet(StringComparer.OrdinalIgnoreCase);
        if (cols.Contains("BlackListStatusID")) cols.Add("Bloqueado");
        return cols;
    }

    /// <summary>
    /// estado 1 blocks, any other value (the callers send 2) lifts the block: the ERP's value for a
    /// customer off the black list is 0, and any value above 0 counts as blocked. Returns the rows
    /// changed, 0 when no customer has that id.
    /// </summary>
    public static Task<int> SetClienteBloqueadoAsync(SqlConnection db, int id, int estado) =>
        db.ExecuteAsync("UPDATE orgCustomer SET BlackListStatusID = @valor WHERE BusinessEntityID = @id",
            new { valor = estado == 1 ? 1 : 0, id });

    public static Task InsertLogMovimientoAsync(SqlConnection db, string usuario, string detalle) =>
        BitacoraDatos.EscribirAsync(db, usuario, "CLIENTES_SDK", detalle, null, null);

    /// <summary>
    /// The customer list, at most <paramref name="maximo"/> rows, with the block state as
    /// EstaBloqueado and the RFC (main info, else the entity key) as RFC. An installation without the
    /// block column lists every customer as not blocked unless it is deleted.
    /// </summary>
    public static async Task<IEnumerable<dynamic>> GetClientesAsync(SqlConnection db, int maximo)
    {
        var lista = (await GetClienteColumnsAsync(db)).Contains("Bloqueado") ? "oc.BlackListStatusID" : "0";
        return await db.QueryAsync($@"
            SELECT TOP (@maximo) c.*, cust.CustomerTypeID,
                   CAST(CASE WHEN ISNULL(cust.Lista, 0) > 0 OR cust.Baja IS NOT NULL THEN 1 ELSE 0 END AS BIT) AS EstaBloqueado,
                   ISNULL(NULLIF(m.OfficialNumber, ''), b.BusinessEntityKey) AS RFC
            FROM vwLBSCustomerList c WITH(NOLOCK)
            INNER JOIN orgBusinessEntity b WITH(NOLOCK) ON b.BusinessEntityID = c.BusinessEntityID
            OUTER APPLY (SELECT TOP 1 mi.OfficialNumber FROM orgBusinessEntityMainInfo mi WITH(NOLOCK)
                         WHERE mi.BusinessEntityID = c.BusinessEntityID) m
            OUTER APPLY (SELECT TOP 1 oc.CustomerTypeID, {lista} AS Lista, oc.DeletedOn AS Baja FROM orgCustomer oc WITH(NOLOCK)
                         WHERE oc.BusinessEntityID = c.BusinessEntityID) cust
            WHERE c.Deleted = 0
            ORDER BY c.BusinessEntityID", new { maximo });
    }

    /// <summary>
    /// The SAT catalogues of the customer form (CFDI use, payment method and form, tax regime) from
    /// the ERP's combo table, and the customer types.
    /// </summary>
    public static async Task<(IEnumerable<dynamic> UsoCfdi, IEnumerable<dynamic> MetodoPago, IEnumerable<dynamic> FormaPago,
        IEnumerable<dynamic> RegimenFiscal, IEnumerable<dynamic> TiposCliente)> GetCatalogosClienteAsync(SqlConnection db)
    {
        Task<IEnumerable<dynamic>> Combo(string grupo) => db.QueryAsync(
            "SELECT Custom1 AS Id, SUBSTRING(ItemValue, 1, 100) AS Nombre FROM engRefCombo WHERE CboGroupName = @grupo ORDER BY ItemValue",
            new { grupo });

        var usoCfdi = await Combo("Anexo20v40_UsoCFDI");
        var metodoPago = await Combo("Anexo20v33_MetodoDePago");
        var formaPago = await Combo("Anexo20v33_FormaPago");
        var regimenFiscal = await Combo("Anexo20v40_RegimenFiscal");
        var tipos = await db.QueryAsync(
            "SELECT CustomerTypeID AS Id, CustomerTypeName AS Nombre FROM orgCustomerType WHERE DeletedOn IS NULL ORDER BY CustomerTypeName");
        return (usoCfdi, metodoPago, formaPago, regimenFiscal, tipos);
    }

    /// <summary>
    /// Activo is 1 while neither the entity nor its customer row is deleted; EsSistema is 1 for the
    /// company's own entities (IsOwned). Null when the id is no customer.
    /// </summary>
    public static Task<dynamic?> GetClienteEstadoAsync(SqlConnection db, long id) =>
        db.QueryFirstOrDefaultAsync(@"
            SELECT TOP 1 CASE WHEN b.DeletedOn IS NULL AND oc.DeletedOn IS NULL THEN 1 ELSE 0 END AS Activo,
                   CASE WHEN ISNULL(b.IsOwned, 0) = 1 THEN 1 ELSE 0 END AS EsSistema
            FROM orgBusinessEntity b WITH(NOLOCK)
            INNER JOIN orgCustomer oc WITH(NOLOCK) ON oc.BusinessEntityID = b.BusinessEntityID
            WHERE b.BusinessEntityID = @id", new { id });

    /// <summary>
    /// A live customer whose RFC, without spaces, hyphens or dots and upper-cased, equals
    /// <paramref name="rfcNormalizado"/>; Id and RazonSocial, or null.
    /// </summary>
    public static Task<dynamic?> BuscarClienteDuplicadoPorRfcAsync(SqlConnection db, string rfcNormalizado) =>
        db.QueryFirstOrDefaultAsync(@"
            SELECT TOP 1 b.BusinessEntityID AS Id, b.OfficialName AS RazonSocial
            FROM orgBusinessEntity b WITH(NOLOCK)
            INNER JOIN orgCustomer oc WITH(NOLOCK) ON oc.BusinessEntityID = b.BusinessEntityID
            LEFT JOIN orgBusinessEntityMainInfo m WITH(NOLOCK) ON m.BusinessEntityID = b.BusinessEntityID
            WHERE b.DeletedOn IS NULL
              AND UPPER(REPLACE(REPLACE(REPLACE(ISNULL(NULLIF(m.OfficialNumber, ''), b.BusinessEntityKey), ' ', ''), '-', ''), '.', '')) = @rfcNormalizado",
            new { rfcNormalizado });

    public static Task<IEnumerable<dynamic>> GetClientesParaRecalcularTipoPersonaAsync(SqlConnection db) =>
        EntidadesConTipoPersonaAsync(db, "orgCustomer");

    public static Task<IEnumerable<dynamic>> GetProveedoresParaRecalcularTipoPersonaAsync(SqlConnection db) =>
        EntidadesConTipoPersonaAsync(db, "orgSupplier");

    // Live, not own entities of the given role table (a constant of this class, never input), with
    // their RFC and stored person type (BusinessEntityTypeID: 1 moral, 2 física).
    private static Task<IEnumerable<dynamic>> EntidadesConTipoPersonaAsync(SqlConnection db, string tablaRol) =>
        db.QueryAsync($@"
            SELECT b.BusinessEntityID, b.OfficialName AS Nombre, b.BusinessEntityTypeID AS TipoPersona,
                   ISNULL(NULLIF(m.OfficialNumber, ''), b.BusinessEntityKey) AS RFC
            FROM orgBusinessEntity b WITH(NOLOCK)
            OUTER APPLY (SELECT TOP 1 mi.OfficialNumber FROM orgBusinessEntityMainInfo mi WITH(NOLOCK)
                         WHERE mi.BusinessEntityID = b.BusinessEntityID) m
            WHERE b.DeletedOn IS NULL AND ISNULL(b.IsOwned, 0) = 0
              AND EXISTS (SELECT 1 FROM {tablaRol} r WITH(NOLOCK) WHERE r.BusinessEntityID = b.BusinessEntityID)");

    public static Task ActualizarTipoPersonaAsync(SqlConnection db, int tipoPersona, long id, IDbTransaction? tx) =>
        db.ExecuteAsync(
            "UPDATE orgBusinessEntity SET BusinessEntityTypeID = @tipoPersona, BusinessEntityCompanyTypeID = @tipoPersona WHERE BusinessEntityID = @id",
            new { tipoPersona, id }, tx);

    /// <summary>
    /// The customer with that RFC in one company's database, with its fiscal address, contact,
    /// type and billing defaults, or null. Phone and e-mail are read where the installation has
    /// those columns.
    /// </summary>
    public static async Task<dynamic?> BuscarClientePorRfcAsync(SqlConnection db, string rfc)
    {
        var cols = (await db.QueryAsync<string>(
            "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @tabla",
            new { tabla = "orgBusinessEntityMainInfo" })).ToHashSet(StringComparer.OrdinalIgnoreCase);
        var telefono = cols.Contains("Phone1") ? "m.Phone1" : "CAST(NULL AS NVARCHAR(50))";
        var correo = cols.Contains("Email") ? "m.Email" : "CAST(NULL AS NVARCHAR(200))";
        return await db.QueryFirstOrDefaultAsync($@"
            SELECT TOP 1 b.OfficialName AS Nombre,
                   ISNULL(NULLIF(m.OfficialNumber, ''), b.BusinessEntityKey) AS RFC,
                   m.AddressFiscalStreet AS DireccionCalle, m.AddressFiscalExtNumber AS DireccionNoExt,
                   m.AddressFiscalIntNumber AS DireccionNoInt, m.AddressFiscalZipCode AS DireccionCP,
                   m.AddressFiscalMunicipality AS Colonia, m.AddressFiscalCity AS Ciudad,
                   m.AddressFiscalStateProvince AS Estado,
                   {telefono} AS TelefonoFijo, {correo} AS CorreoElectronico,
                   oc.CustomerTypeID AS TipoClienteID, oc.ReceptorUsoCFDI AS UsoCFDI, oc.MetodoPago, oc.FormaPago,
                   cfd.TaxRegime AS RegimenFiscal
            FROM orgBusinessEntity b WITH(NOLOCK)
            INNER JOIN orgCustomer oc WITH(NOLOCK) ON oc.BusinessEntityID = b.BusinessEntityID
            LEFT JOIN orgBusinessEntityMainInfo m WITH(NOLOCK) ON m.BusinessEntityID = b.BusinessEntityID
            LEFT JOIN orgBusinessEntityCFD cfd WITH(NOLOCK) ON cfd.BusinessEntityID = b.BusinessEntityID
            WHERE b.DeletedOn IS NULL
              AND UPPER(LTRIM(RTRIM(ISNULL(NULLIF(m.OfficialNumber, ''), b.BusinessEntityKey)))) = @rfc", new { rfc });
    }
}
