/*
 * Builds a tax and billing snapshot for one CRM company by id, degrading step by step instead of
 * throwing. GetFiscalAsync first reads the CRM row for the linked entity id, origin company and
 * EmpGUID, falling back to empresas.dbo.Empresas on a SqlException. It then opens the origin
 * company's own database, requires its MyCompany EmpGUID to match, and fills the tax fields from
 * whichever MyCompany columns exist. Last it totals balances, invoice counts and 12-month sales
 * and lists up to 250 invoices and orders. A failure in this second database keeps the data
 * already gathered and only sets a notice in Error.
 */
#pragma warning disable CS1591
using EnlaceComercialPro.Services.Crm;
using Dapper;
using EnlaceComercialPro.Services;
using Microsoft.Data.SqlClient;
using Microsoft.Extensions.Logging;

namespace EnlaceComercialPro.Modulos.Crm.Servicios.Empresas;

/// <summary>
/// DTO total para el seguimiento de Empresa. Consolida la informaci?n
/// operativa y fiscal de la empresa.
/// </summary>
public class EmpresaFiscalDto
{
    // Identidad y Origen
    public string? EmpresaOrigen { get; set; }
    /// <summary>
    /// Set true only once a positive entity id is found and, when an origin company is known, its
    /// EmpGUID matches MyCompany.
    /// </summary>
    public bool Vinculado { get; set; }
    /// <summary>
    /// Stays 0 whenever the early unlinked return is taken.
    /// </summary>
    public long BusinessEntityId { get; set; }
    /// <summary>
    /// Null after a full success; otherwise it holds the message of the first step that stopped or
    /// degraded the lookup.
    /// </summary>
    public string? Error { get; set; }

    // Datos
    public string? RazonFiscal { get; set; }
    public string? RfcFiscal { get; set; }
    public string? RegimenFiscal { get; set; }
    public string? UsoCFDI { get; set; }
    public string? CalleFiscal { get; set; }
    public string? ColoniaFiscal { get; set; }
    public string? CiudadFiscal { get; set; }
    public string? EstadoFiscal { get; set; }
    public string? CpFiscal { get; set; }
    public string? PaisFiscal { get; set; }
    public string? EmailFiscal { get; set; }

    // Estad?sticas Financieras (Facturaci?n)
    public decimal SaldoPorCobrar { get; set; }
    /// <summary>
    /// Counts every row for the entity, paid or not.
    /// </summary>
    public int TotalFacturas { get; set; }
    /// <summary>
    /// Sum of Costo over purchases dated within the last 12 months, counted from today's date at
    /// midnight.
    /// </summary>
    public decimal Facturado12m { get; set; }
    
    // Listados de Historial
    public List<FacturaFiscalDto> Facturas { get; set; } = new();
    public List<PedidoFiscalDto> Pedidos { get; set; } = new();
}

/// <summary>
/// The shown implementation never returns null; problems are reported through Vinculado and Error.
/// </summary>
public interface IEmpresaFiscalService
{
    Task<EmpresaFiscalDto?> GetFiscalAsync(int idEmpresa);
}

/// <summary>
/// Reads the CRM through _crm and each company's database through a connection string from
/// _company.
/// </summary>
public class EmpresaFiscalService : IEmpresaFiscalService
{
    private readonly ICrmDbContext _crm;
    private readonly IConnectionStringAccessor _ecp;
    private readonly ICompanyContext _company;
    private readonly ILogger<EmpresaFiscalService> _logger;

    public EmpresaFiscalService(
        ICrmDbContext crm,
        IConnectionStringAccessor ecp,
        ICompanyContext company,
        ILogger<EmpresaFiscalService> logger)
    {
        _crm = crm;
        _ecp = ecp;
        _company = company;
        _logger = logger;
    }

    /// <summary>
    /// Dapper fills these properties by matching the column aliases of the tax query, so a renamed
    /// alias leaves its property null.
    /// </summary>
    private sealed class CrmCompanyRow { 
        public string? RazonFiscal { get; set; } public string? RfcFiscal { get; set; } public string? RegimenFiscal { get; set; } public string? UsoCFDI { get; set; }
        public string? CalleFiscal { get; set; } public string? ColoniaFiscal { get; set; } public string? CiudadFiscal { get; set; } 
        public string? EstadoFiscal { get; set; }
        public string? CpFiscal { get; set; } public string? PaisFiscal { get; set; } public string? EmailFiscal { get; set; } 
    }

    public async Task<EmpresaFiscalDto?> GetFiscalAsync(int idEmpresa)
    {
        var result = new EmpresaFiscalDto();
        long? identityId = null;
        string? empresaOrigen = null;
        string? empGuid = null;

        // 1) Resolver la entidad fiscal, la empresa de origen y su EmpGUID desde el CRM
        using (var db = _crm.OpenConnection())
        {
            // Only a SqlException switches to the fallback table; other errors propagate to the
            // caller.
            try
            {
                var empObj = await db.QueryFirstOrDefaultAsync<dynamic>(
                    "SELECT TOP 1 BusinessEntityId, Empresa, EmpGUID FROM dbo.Empresa WITH (NOLOCK) WHERE Id = @id",
                    new { id = idEmpresa });
                // With no row for the id, all three values stay null and the method returns
                // unlinked below.
                if (empObj != null)
                {
                    // The dynamic column may be null or any integer type; Convert.ToInt64 handles
                    // both int and bigint.
                    identityId = empObj.BusinessEntityId == null ? null : Convert.ToInt64(empObj.BusinessEntityId);
                    empresaOrigen = (string)empObj.Empresa;
                    empGuid = (string)empObj.EmpGUID;
                }
            }
            catch (SqlException)
            {
                // The fallback leaves empresaOrigen null, which later skips the EmpGUID check and
                // passes null to GetConnectionStringFor.
                identityId = await db.QueryFirstOrDefaultAsync<long?>("SELECT TOP 1 ID FROM empresas.dbo.Empresas WITH(NOLOCK) WHERE MivavikID = @id", new { id = idEmpresa });
                empGuid = await db.QueryFirstOrDefaultAsync<string>("SELECT TOP 1 EmpGUID FROM empresas.dbo.Empresas WITH(NOLOCK) WHERE MivavikID = @id", new { id = idEmpresa });
            }
        }

        result.EmpresaOrigen = empresaOrigen;

        // Zero or negative ids count as unmapped, e.g. an id of 0 returns Vinculado false and
        // BusinessEntityId 0.
        if (identityId is null || identityId <= 0)
        {
            result.Vinculado = false;
            result.Error = "No se encontró registro fiscal o falta mapeo de empresa.";
            return result;
        }

        result.Vinculado = true;
        result.BusinessEntityId = identityId.Value;

        // 2) Datos fiscales desde la empresa enlazada (MyCompany de su propia base de datos).
        try
        {
            // The connection is disposed when the outer try block ends, after every query below
            // has run.
            using var ecp = new SqlConnection(_company.GetConnectionStringFor(empresaOrigen));

            // Con empresa de origen, el EmpGUID enlazado en MyCompany debe coincidir con el del CRM.
            if (!string.IsNullOrWhiteSpace(empresaOrigen))
            {
                string? mcKey = null;
                // A failed lookup leaves mcKey null, which then fails the match and reports the
                // company as unlinked.
                try
                {
                    mcKey = await ecp.QueryFirstOrDefaultAsync<string>(
                        "SELECT TOP 1 EmpGUID FROM dbo.MyCompany WITH(NOLOCK) WHERE ID=@beid ORDER BY ID;",
                        new { beid = identityId.Value });
                }
                catch
                {
                }

                // Comparison trims and ignores case, so " abc " in MyCompany matches "ABC" from
                // the CRM; a blank CRM EmpGUID is always unlinked.
                if (string.IsNullOrWhiteSpace(empGuid)
                    || !string.Equals(mcKey?.Trim(), empGuid.Trim(), StringComparison.OrdinalIgnoreCase))
                {
                    result.Vinculado = false;
                    result.Error = "Esta empresa del cliente no está enlazada con ninguna empresa en el sistema. Asígnela en el filtro para mostrar los RFC/virtual.";
                    return result;
                }
            }

            try
            {
                // The factory reads every column name of dbo.MyCompany into a case-insensitive
                // set, requested under this database's name and a fixed key.
                var miCols = await CrmCache.GetOrAddMetadataAsync(
                    ecp.Database,
                    "__MyCompanyCols",
                    async () => (await ecp.QueryAsync<string>(
                            "SELECT name FROM sys.columns WHERE object_id = OBJECT_ID('dbo.MyCompany');"))
                        .ToHashSet(StringComparer.OrdinalIgnoreCase));

                // Exact-name match in the order given: with only CodigoPostal present,
                // {"CP","CodigoPostal"} yields "mc.CodigoPostal"; with neither, the SQL literal
                // NULL, so that field comes back null.
                string C(string[] cands)
                {
                    foreach (var x in cands) if (miCols.Contains(x)) return $"mc.{x}";
                    return "NULL";
                }

                // Substring match: the fragment "RFC" accepts a column such as RfcEmisor.
                // Fragments are tried in order, but among several matching columns the pick
                // follows the set's enumeration order.
                string F(string[] frags)
                {
                    foreach (var x in frags)
                    {
                        var c = miCols.FirstOrDefault(y => y.IndexOf(x, StringComparison.OrdinalIgnoreCase) >= 0);
                        if (c is not null) return $"mc.{c}";
                    }
                    return "NULL";
                }

                // Only column names taken from sys.columns or the literal NULL enter the text; the
                // entity id is passed as the parameter @beid.
                var sqlFiscal = $@"
                    SELECT TOP 1
                        {C(new[] { "Empresa" })} AS RazonFiscal,
                        {F(new[] { "RFC", "Rfc", "RfcEmisor", "IdFiscal" })} AS RfcFiscal,
                        {F(new[] { "Calle", "Calle1", "IntNumero1", "ExtNumero1" })} AS CalleFiscal,
                        {C(new[] { "Colonia" })} AS ColoniaFiscal,
                        {C(new[] { "Ciudad", "Municipio", "Poblacion" })} AS CiudadFiscal,
                        {C(new[] { "Estado" })} AS EstadoFiscal,
                        {C(new[] { "CP", "CodigoPostal" })} AS CpFiscal,
                        {C(new[] { "Pais", "Pa?s" })} AS PaisFiscal,
                        {C(new[] { "TipoRegimen" })} AS RegimenFiscal,
                        {C(new[] { "CorreoElectronico", "Email" })} AS EmailFiscal
                    FROM dbo.MyCompany mc WITH(NOLOCK)
                    WHERE mc.ID = @beid;";
                // No MyCompany row returns null and leaves every tax field unset.
                var fiscal = await Dapper.SqlMapper.QueryFirstOrDefaultAsync<CrmCompanyRow>(ecp, sqlFiscal, new { beid = result.BusinessEntityId });


                if (fiscal != null)
                {
                    result.RazonFiscal = fiscal.RazonFiscal;
                    result.RfcFiscal = fiscal.RfcFiscal;
                    result.RegimenFiscal = fiscal.RegimenFiscal;
                    result.UsoCFDI = fiscal.UsoCFDI;
                    result.CalleFiscal = fiscal.CalleFiscal;
                    result.ColoniaFiscal = fiscal.ColoniaFiscal;
                    result.CiudadFiscal = fiscal.CiudadFiscal;
                    result.EstadoFiscal = fiscal.EstadoFiscal;
                    result.CpFiscal = fiscal.CpFiscal;
                    result.PaisFiscal = fiscal.PaisFiscal;
                    result.EmailFiscal = fiscal.EmailFiscal;
                }
            }
            catch
            {
            }

            // 3) Facturas, pedidos y saldo, calculados en la base de datos de la empresa enlazada.
            result.SaldoPorCobrar = await Dapper.SqlMapper.ExecuteScalarAsync<decimal>(
                ecp,
                "SELECT ISNULL(SUM(Saldo), 0) FROM dbo.v_CartaDetalleTotalesErp WHERE Empresa_ID = @beid AND Saldo > 0.01;",
                new { beid = result.BusinessEntityId });

            result.TotalFacturas = await Dapper.SqlMapper.ExecuteScalarAsync<int>(
                ecp,
                "SELECT COUNT(*) FROM dbo.v_CartaDetalleTotalesErp WHERE Empresa_ID = @beid;",
                new { beid = result.BusinessEntityId });

            // Looks up the first v_62 column whose name fits %Empresa%ID%, requested under this
            // database's name and its own key.
            var erpCol = await CrmCache.GetOrAddMetadataAsync(
                ecp.Database,
                "__v62EmpresaCol",
                async () => await ecp.QueryFirstOrDefaultAsync<string>(
                    "SELECT TOP 1 name FROM sys.columns WHERE object_id = OBJECT_ID('dbo.v_62') AND name LIKE '%Empresa%ID%';"));
            // With no matching column the query uses Vendedor_EmpresaID.
            if (erpCol is null) erpCol = "Vendedor_EmpresaID";
            // The column name is spliced into the text because SQL parameters cannot name columns.
            result.Facturado12m = await Dapper.SqlMapper.ExecuteScalarAsync<decimal>(
                ecp,
                $@"SELECT ISNULL(SUM(Costo), 0) FROM dbo.v_62 WHERE {erpCol} = @beid AND Fecha_de_la_Compra >= DATEADD(month, -12, CAST(GETDATE() AS DATE));",
                new { beid = result.BusinessEntityId });

            // Newest 250 rows first; Proveedor carries the entity id as text rather than a name.
            var facturas = await Dapper.SqlMapper.QueryAsync<FacturaFiscalDto>(
                ecp,
                $@"SELECT TOP 250
                        Remision AS Documento,
                        CAST({erpCol} AS nvarchar(50)) AS Proveedor,
                        Fecha_de_la_Compra AS FechaEmision,
                        Costo AS Importe
                  FROM dbo.v_62
                  WHERE {erpCol} = @beid
                  ORDER BY Fecha_de_la_Compra DESC;",
                new { beid = result.BusinessEntityId });
            result.Facturas = facturas.ToList();

            // Work-order surtidos from v_62 (parent order + quantity + order date).
            var pedidos = await Dapper.SqlMapper.QueryAsync<PedidoFiscalDto>(
                ecp,
                @"SELECT TOP 250
                        Orden_de_produccion_ID AS Numero,
                        Fecha_de_la_Compra AS Fecha,
                        Cantidad AS Importe
                   FROM dbo.v_62
                   WHERE Vendedor_EmpresaID = @beid
                     AND Orden_de_produccion_ID IS NOT NULL
                   ORDER BY Fecha_de_la_Compra DESC;",
                new { beid = result.BusinessEntityId });
            // This query always filters on Vendedor_EmpresaID and skips rows without a production
            // order, whatever column erpCol resolved to.
            result.Pedidos = pedidos.ToList();
        }
        catch (Exception ex)
        {
            // Leave the mapped data above and surface a soft notice instead of failing the whole panel.
            _logger.LogWarning(
                ex,
                "EmpresaFiscal virtual finance source unavailable for CRM {CrmId} (empresas.Id {Identity}); billing tab data skipped.",
                idEmpresa,
                result.BusinessEntityId);
            // Values assigned before the failing query stay, e.g. SaldoPorCobrar remains set if
            // the invoice count fails.
            result.Error = "Datos virtuales de Starsoft no disponibles; se muestran solo los datos mapeados.";
        }

        return result;
    }
}

public class FacturaFiscalDto
{
    public string Folio { get; set; }
    /// <summary>
    /// Fecha is nullable here and on PedidoFiscalDto, so a row may carry no date and any
    /// display must handle that.
    /// </summary>
    public DateTime? Fecha { get; set; }
    public decimal Total { get; set; }
    public decimal Saldo { get; set; }
    public bool Timbrada { get; set; }
}

public class PedidoFiscalDto
{
    public int IdPedido { get; set; }
    public DateTime? Fecha { get; set; }
    public string Estatus { get; set; }
    public bool Facturado { get; set; }
}
