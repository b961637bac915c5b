/*
 * Builds sales-entry support data from the database through Dapper and shared connections and
 * optional transactions. Customer ledger accounts are resolved first from an explicit assignment
 * per business entity and definition, and then from a catalog match on the legal name with or
 * without its company-type suffix or on the tax id. Definition rows are read and classified with
 * text heuristics, a SQL fragment is built to filter definitions by document alias, and single
 * catalog accounts and the owning company are looked up. A role check grants access to
 * administrative roles or to the requested permission.
 */
using System.Security.Claims;
using Dapper;
using Microsoft.Data.SqlClient;

namespace EnlaceComercialPro.Services.Contabilidad;

/// <summary>
/// Utilidades compartidas para la generación automática de pólizas de venta.
/// </summary>
public static partial class ContabilidadPolizaHelpers
{
    /// <summary>
    /// Fallback used by NormalizarPrefijo when the supplied customers prefix is missing or
    /// malformed.
    /// </summary>
    public const string PrefijoClientesDefault = "1113";
    public const string PrefijoBancosDefault = "1112";

    /// <summary>
    /// Campos mínimos de una fila de <c>DefinicionesCuentaPoliza</c> que necesita el resto de
    /// la capa contable.
    /// </summary>
    public sealed class DefinicionPolizaInfo
    {
        public int Id { get; init; }
        public string Nombre { get; init; } = string.Empty;
        public int TipoPolizaID { get; init; }
        /// <summary>
        /// Computed in ObtenerDefinicionAsync from the type, code and name rather than read from a
        /// column.
        /// </summary>
        public bool EsCancelacion { get; init; }
        public bool AplicaFacturaCliente { get; init; }
    }

    /// <summary>
    /// Accepts only a trimmed value of exactly four digit characters. For example, " 1114 " gives
    /// "1114", while "111" or "11A4" give porDefecto.
    /// </summary>
    public static string NormalizarPrefijo(string? prefijo, string porDefecto)
    {
        var p = (prefijo ?? string.Empty).Trim();
        return p.Length == 4 && p.All(char.IsDigit) ? p : porDefecto;
    }

    /// <summary>
    /// Devuelve candidatos de búsqueda contra CatalogoCuentas a partir de razón social y RFC.
    /// El Contacto/BusinessEntity suele llamarse sin la figura societaria ("...SA DE CV"),
    /// mientras el catálogo conserva el nombre legal completo, por lo que ambas variantes
    /// se prueban contra SAT, DescripcionMatriz y FiscalName.
    /// </summary>
    public static (string Completo, string Base) NombresCliente(string? razonSocial)
    {
        var completo = (razonSocial ?? string.Empty).Trim();
        var baseNombre = completo;
        string[] figuras =
        {
            " S DE RL", " S. DE R.L", " SA DE CV", " S.A. DE C.V", " S A DE C V",
            " SAPI", " S DE R L", " A.C"
        };

        // Each suffix is searched in the already shortened name, in array order. idx > 0 leaves a
        // name that starts with a suffix untouched, so the base is never emptied that way.
        foreach (var fig in figuras)
        {
            var idx = baseNombre.IndexOf(fig, StringComparison.OrdinalIgnoreCase);
            if (idx > 0) baseNombre = baseNombre.Substring(0, idx);
        }

        // For "Comercial Norte, SA DE CV", the cut at " SA DE CV" leaves "Comercial Norte,", and
        // the trailing comma and spaces are removed here.
        baseNombre = baseNombre.Trim().TrimEnd(',').Trim();
        return (completo, baseNombre);
    }

    public static async Task<List<string>> BuscarCuentaClienteEnCatalogoAsync(
        SqlConnection db,
        string? razonSocial,
        string? rfc,
        string prefijo,
        SqlTransaction? trx = null)
    {
        var (nombreCompleto, nombreBase) = NombresCliente(razonSocial);
        var rfcTrim = (rfc ?? string.Empty).Trim();

        // With neither a name nor a tax id there is nothing to match, so the query is skipped.
        if (nombreCompleto.Length == 0 && rfcTrim.Length == 0)
            return new List<string>();

        // The pattern checks are plain string comparisons. With prefix "1113", a code must start
        // with "1113", sort after "111303", contain a hyphen and be a leaf node. The tax id clause
        // applies only when a tax id was given.
        var codigos = await db.QueryAsync<string>(
            @"SELECT CODIGO
              FROM CatalogoCuentas
              WHERE CODIGO LIKE @pref + '%'
                AND CODIGO > @pref + '03'
                AND CODIGO LIKE '%-%'
                AND NODO = 'H'
                AND ((@full <> '' AND (SAT = @full OR DescripcionMatriz = @full OR FiscalName = @full))
                     OR (@short <> '' AND (SAT = @short OR DescripcionMatriz = @short OR FiscalName = @short))
                     OR (@rfc <> '' AND FiscalName = @rfc))",
            new
            {
                pref = prefijo.Trim(),
                full = nombreCompleto,
                @short = nombreBase,
                rfc = rfcTrim
            }, trx);

        // Blank codes are dropped and case-insensitive duplicates are merged, so the caller's
        // count reflects distinct accounts.
        return codigos
            .Where(c => !string.IsNullOrWhiteSpace(c))
            .Select(c => c.Trim())
            .Distinct(StringComparer.OrdinalIgnoreCase)
            .ToList();
    }

    public static async Task<string?> ResolverCuentaClienteVentaAsync(
        SqlConnection db,
        long businessEntityId,
        string? razonSocial,
        string? rfc,
        int polizaDefinitionId,
        string? prefijoClientes,
        SqlTransaction? trx = null)
    {
        var prefijo = NormalizarPrefijo(prefijoClientes, PrefijoClientesDefault);
        // Text used only in error messages, falling back to the entity id when there is no legal
        // name.
        var estadoPendiente = string.IsNullOrWhiteSpace(razonSocial)
            ? $"id {businessEntityId}"
            : razonSocial.Trim();

        // An explicit assignment for this entity and definition takes priority over any name
        // matching. It must pass the same prefix, lower bound and hyphen rules as the catalog
        // search, the one listed code is excluded, and the lowest ClaveCuenta wins when several
        // rows qualify.
        var asignada = await db.QueryFirstOrDefaultAsync<string>(
            @"SELECT TOP 1 dc.N_CTA_IA
              FROM DetalleCuentaCliente dc
              WHERE dc.BusinessEntityID = @bid
                AND dc.PolizaDefinitionID = @defId
                AND dc.N_CTA_IA LIKE @pref + '%'
                AND dc.N_CTA_IA NOT IN ('60301-01')
                AND dc.N_CTA_IA > @pref + '03'
                AND dc.N_CTA_IA LIKE '%-%'
              ORDER BY dc.ClaveCuenta",
            new { bid = businessEntityId, defId = polizaDefinitionId, pref = prefijo }, trx);

        if (!string.IsNullOrWhiteSpace(asignada))
            return asignada.Trim();

        var candidatas = await BuscarCuentaClienteEnCatalogoAsync(db, razonSocial, rfc, prefijo, trx);

        // Only an unambiguous single match is accepted automatically.
        if (candidatas.Count == 1)
            return candidatas[0];

        if (candidatas.Count > 1)
        {
            // Ambiguity is reported instead of being resolved, and at most five example codes are
            // listed.
            throw new PolizaConfiguracionException(
                $"El cliente '{estadoPendiente}' coincide con {candidatas.Count} auxiliares del catálogo bajo {prefijo} " +
                $"(por ejemplo: {string.Join(", ", candidatas.Take(5))}). " +
                "Asigna la cuenta correcta en el catálogo contable del cliente (pestaña Alertas a contabilización) y vuelve a generar.");
        }

        throw new PolizaConfiguracionException(
            $"El cliente '{estadoPendiente}' no tiene cuenta contable bajo {prefijo} en el catálogo (SAT, DescripcionMatriz o FiscalName). " +
            "Asigna su cuenta en el catálogo contable (pestaña Alertas a contabilización) para poder generar la póliza.");
    }

    public static async Task<long> ObtenerOwnedBusinessEntityIdAsync(SqlConnection db, SqlTransaction? trx = null)
    {
        // Picks the lowest-numbered active principal owner when several are flagged.
        var id = await db.QueryFirstOrDefaultAsync<long?>(
            @"SELECT TOP 1 BusinessEntityID
              FROM BusinessEntity
              WHERE EsPropietarioPrincipal = 1
                AND IdSystemStatus = 1
              ORDER BY BusinessEntityID",
            transaction: trx);

        // Both a missing row and a non-positive id count as not configured.
        if (id is null or <= 0)
            throw new PolizaConfiguracionException("No se encontró la entidad propietaria (principal) activa en BusinessEntity.");

        return id.Value;
    }

    /// <summary>
    /// Devuelve el fragmento SQL que acota las definiciones de póliza al alias de documento
    /// indicado ('1' o '2'); la forma del fragmento depende de la configuración encontrada en la base.
    /// </summary>
    public static async Task<string> FiltroFacturaClienteSqlAsync(
        SqlConnection db,
        string aliasDoc,
        SqlTransaction? trx = null)
    {
        // Limiting aliasDoc to "1" or "2" means only those literals are interpolated into the
        // returned fragment.
        if (aliasDoc is not ("1" or "2"))
            throw new ArgumentException("aliasDoc debe ser '1' o '2'.", nameof(aliasDoc));

        // Counts every enabled config row for this alias that is current by its flag and by its
        // end date, compared against today's date with no time part.
        var habilitado = await db.ExecuteScalarAsync<int>(
            @"SELECT COUNT(1)
              FROM PolizaAliasDocumentoConfig
              WHERE Habilitado = 1
                AND AliasDocumento = @aliasDoc
                AND (Vigente IS NULL OR Vigente = 1)
                AND (VigenteHasta IS NULL OR VigenteHasta >= CAST(GETDATE() AS date))",
            new { aliasDoc }, trx);

        // Any count above zero produces the EXISTS form. A count of zero yields the bare
        // TipoPolizaID filter with a reminder comment. The fragment expects
        // the caller's query to alias the definitions table as dp.
        return habilitado > 0
            ? $"dp.TipoPolizaID = {aliasDoc} AND EXISTS (SELECT 1 FROM PolizaAliasDocumentoConfig pac WHERE pac.AliasDocumento = '{aliasDoc}' AND pac.Habilitado = 1) /* alias '{aliasDoc}' */"
            : $"dp.TipoPolizaID = {aliasDoc} /* alias '{aliasDoc}' inactivo o fuera de vigencia en PolizaAliasDocumentoConfig — verifica la configuración */";
    }

    /// <summary>
    /// Lee una fila de <c>DefinicionesCuentaPoliza</c> y deriva
    /// <see cref="DefinicionPolizaInfo.EsCancelacion"/> y <see cref="DefinicionPolizaInfo.AplicaFacturaCliente"/>.
    /// Devuelve <c>null</c> cuando no existe la definición para que el llamador lance la excepción con su propio mensaje.
    /// </summary>
    public static async Task<DefinicionPolizaInfo?> ObtenerDefinicionAsync(
        SqlConnection db,
        int defId,
        SqlTransaction? trx = null)
    {
        var row = await db.QueryFirstOrDefaultAsync(
            @"SELECT Id, Nombre, Codigo, TipoPoliza, TipoPolizaID
              FROM DefinicionesCuentaPoliza
              WHERE Id = @defId",
            new { defId }, trx);

        if (row == null) return null;

        // Null columns become empty strings, so the checks below never see null. Codigo is used
        // only for classification.
        string cod = ((string?)row.Codigo ?? string.Empty).Trim();
        string naturaleza = ((string?)row.TipoPoliza ?? string.Empty).Trim();
        string descr = ((string?)row.Nombre ?? string.Empty).Trim();
        string descrLower = descr.ToLowerInvariant();

        // Cancelación: egreso con código F08, o descripción que menciona la cancelación.
        bool esCancelacion = naturaleza.Equals("Egreso", StringComparison.OrdinalIgnoreCase) && cod.StartsWith("F08", StringComparison.OrdinalIgnoreCase)
            || descrLower.Contains("cancelaci");

        // Factura de cliente: venta, factura o naturaleza de ingreso, salvo ajustes, notas o reversos.
        bool aplicaFacturaCliente =
            (descrLower.Contains("venta")
             || descrLower.Contains("factura")
             || naturaleza.Equals("Ingreso", StringComparison.OrdinalIgnoreCase))
            && !descrLower.Contains("ajuste")
            && !descrLower.Contains("nota")
            && !descrLower.Contains("reverso");

        return new DefinicionPolizaInfo
        {
            Id = Convert.ToInt32(row.Id),
            Nombre = descr,
            TipoPolizaID = Convert.ToInt32((object?)row.TipoPolizaID ?? 0),
            EsCancelacion = esCancelacion,
            AplicaFacturaCliente = aplicaFacturaCliente
        };
    }

    /// <summary>
    /// Busca una cuenta en <c>CatalogoCuentas</c> por <c>ALIAS</c> y devuelve un
    /// <see cref="PolizaDefinitionEngine.PolizaLinea"/>, o <c>null</c> si el alias está vacío
    /// o la cuenta no existe.
    /// </summary>
    public static async Task<PolizaDefinitionEngine.PolizaLinea?> ResolverCuentaCatalogoAsync(
        SqlConnection db,
        string alias,
        SqlTransaction? trx = null)
    {
        if (string.IsNullOrWhiteSpace(alias)) return null;

        var row = await db.QueryFirstOrDefaultAsync(
            @"SELECT TOP 1 CatalogID, CODIGO, NOMBRE
              FROM CatalogoCuentas
              WHERE ALIAS = @alias",
            new { alias = alias.Trim() }, trx);

        if (row == null) return null;

        return new PolizaDefinitionEngine.PolizaLinea
        {
            CatalogID = Convert.ToInt32(row.CatalogID),
            Cuenta = (string?)row.CODIGO ?? alias.Trim(),
            NombreCta = (string?)row.NOMBRE ?? string.Empty
        };
    }

    /// <summary>
    /// Unauthenticated or null users are always denied.
    /// </summary>
    public static bool UsuarioTienePermiso(ClaimsPrincipal? user, string permiso)
    {
        if (user?.Identity?.IsAuthenticated != true) return false;

        // A user holding any of these three roles passes every permission check.
        if (user.IsInRole("Administrador")
            || user.IsInRole("SoporteSistema")
            || user.IsInRole("DesarrolladorPrincipal"))
            return true;

        // Otherwise the permission name itself must be one of the user's roles.
        return user.IsInRole(permiso);
    }
}
